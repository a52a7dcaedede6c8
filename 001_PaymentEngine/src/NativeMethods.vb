' Win32 IP Helper declarations for mapping IP addresses to hardware addresses. SendARP fills
' macAddress for a destination IPv4 address; macAddrLength gives the buffer size going in and the
' bytes written coming out. GetIpNetTable copies the ARP table into a caller buffer and reports
' the size it needs in pdwSize when the buffer is too small.
Imports System.Runtime.InteropServices
Imports ralroRex.xGateway


Namespace PaymentEngine
Friend Module NativeMethods
    Declare Function SendARP Lib "IPHlpApi" (
        ByVal destinationIp As UInteger,
        ByVal sourceIp As UInteger,
        ByVal macAddress() As Byte,
        ByRef macAddrLength As Integer) As Integer


    Declare Function GetIpNetTable Lib "IPHlpApi" (
        ByVal pIpNetTable As IntPtr,
        <MarshalAs(UnmanagedType.U4)> ByRef pdwSize As Integer,
        ByVal bOrder As Boolean) As Integer


    ''' <summary>
    ''' The sequential layout and these field sizes must match the native row, which is 24 bytes: 4
    ''' + 4 + 8 MAC bytes + 4 + 4.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure MIB_IPNETROW
        <MarshalAs(UnmanagedType.U4)>
        Public dwIndex As Integer

        ''' <summary>
        ''' Only the first dwPhysAddrLen of the eight MAC bytes hold the address.
        ''' </summary>
        <MarshalAs(UnmanagedType.U4)>
        Public dwPhysAddrLen As Integer

        'This is the MAC address.
        <MarshalAs(UnmanagedType.U1)>
        Public mac0 As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public mac1 As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public mac2 As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public mac3 As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public mac4 As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public mac5 As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public mac6 As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public mac7 As Byte

        <MarshalAs(UnmanagedType.U4)>
        Public dwAddr As Integer

        <MarshalAs(UnmanagedType.U4)>
        Public dwType As Integer
    End Structure
End Module
End Namespace
