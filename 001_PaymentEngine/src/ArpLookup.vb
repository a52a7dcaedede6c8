' Resolves between IPv4 and MAC addresses on Windows through the system ARP table. GetMacAddress
' sends one ARP request for a given address. GetIpAddress reads the whole ARP table into a
' dictionary keyed by MAC. If the MAC is missing, it pings the subnet's other addresses so the OS
' refreshes its ARP cache, then reads the table again. Both public entry points reject Nothing and
' throw PlatformNotSupportedException on any platform other than Win32NT.
Imports System.ComponentModel
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices
Imports ralroRex

Namespace PaymentEngine
Friend Module ArpLookup
    Public Function GetMacAddress(ipAddress As IPAddress) As PhysicalAddress
        If ipAddress Is Nothing Then
            Throw New ArgumentNullException(NameOf(ipAddress))
        End If

        If Environment.OSVersion.Platform.In(PlatformID.Win32NT) Then
            Return GetMacAddressWindows(ipAddress)
        Else
            Throw New PlatformNotSupportedException
        End If

    End Function

    Private Function GetMacAddressWindows(ipAddress As IPAddress) As PhysicalAddress
        ' Packs the four address bytes into a UInt32 in machine byte order, so on a little-endian
        ' machine the value's in-memory layout keeps the address's byte order.
        Dim ip As UInt32 = BitConverter.ToUInt32(ipAddress.GetAddressBytes(), 0)
        ' Six bytes is the length of an Ethernet MAC; its length is passed along with the buffer.
        Dim macAddr = New Byte(5) {}
        Dim macAddrLen = macAddr.Length

        Dim result = NativeMethods.SendARP(ip, 0, macAddr, macAddrLen)

        ' Zero means the ARP request succeeded; any other value is a Win32 error code, wrapped in
        ' Win32Exception.
        If result = 0 Then
            Return New PhysicalAddress(macAddr)
        Else
            Throw New Win32Exception(result)
        End If
    End Function

    Public Function GetIpAddress(macAddress As PhysicalAddress) As IPAddress
        If macAddress Is Nothing Then
            Throw New ArgumentNullException(NameOf(macAddress))
        End If

        If Environment.OSVersion.Platform.In(PlatformID.Win32NT) Then
            Return GetIpAddressWindows(macAddress)
        Else
            Throw New PlatformNotSupportedException
        End If

    End Function

    Private Function GetIpAddressWindows(macAddress As PhysicalAddress) As IPAddress

        Dim devices = GetAllDevicesInArpTable()

        ' The fast path reads only the current ARP cache, with no network traffic.
        If devices.ContainsKey(macAddress) Then
            Return devices(macAddress)

        Else
            ' Only addresses not already in the table are pinged and the replies are ignored;
            ' contacting each host is what makes the OS add its ARP entry before the table is read
            ' again.
            PingAll(xIO.GetSubnetIPs.Except(devices.Values))

            devices = GetAllDevicesInArpTable()

            If devices.ContainsKey(macAddress) Then
                Return devices(macAddress)
            Else
                ' The MAC was missing from the table both before and after the refresh.
                Throw New ArgumentException("Mac Address not found")
            End If
        End If

    End Function

    Private Function GetAllDevicesInArpTable() As Dictionary(Of PhysicalAddress, IPAddress)
        Dim bytesNeeded As Integer = 0
        ' The first call passes a null buffer only to learn the required size in bytesNeeded; its
        ' return value is not checked.
        NativeMethods.GetIpNetTable(IntPtr.Zero, bytesNeeded, False)

        Dim buffer = IntPtr.Zero
        Try
            buffer = Marshal.AllocCoTaskMem(bytesNeeded)
            Dim result = NativeMethods.GetIpNetTable(buffer, bytesNeeded, False)

            If result <> 0 Then
                Throw New Win32Exception(result)
            End If

            Dim dict As New Dictionary(Of PhysicalAddress, IPAddress)
            ' The table starts with an Int32 entry count followed by the rows, so the row base
            ' skips that count; row i sits at ipBase + i * rowSize, e.g. with a 24-byte row, row 2
            ' starts 48 bytes past the base.
            Dim ipBase = New IntPtr(buffer.ToInt64 + Marshal.SizeOf(GetType(Integer))).ToInt64
            Dim rowSize As Integer = Marshal.SizeOf(GetType(NativeMethods.MIB_IPNETROW))

            For i As Integer = 0 To Marshal.ReadInt32(buffer) - 1

                Dim row As NativeMethods.MIB_IPNETROW = Marshal.PtrToStructure(New IntPtr(ipBase + (i * rowSize)), GetType(NativeMethods.MIB_IPNETROW))

                Dim ip = New IPAddress(BitConverter.GetBytes(row.dwAddr))
                Dim macAddr = New PhysicalAddress(New Byte() {row.mac0, row.mac1, row.mac2, row.mac3, row.mac4, row.mac5})

                ' Entries for zeroed, broadcast or multicast addresses are dropped, and when one
                ' MAC appears in several rows only its first IP is kept.
                If IsStandardDevice(macAddr, ip) AndAlso Not dict.ContainsKey(macAddr) Then
                    dict.Add(macAddr, ip)
                End If
            Next

            Return dict

        Finally
            ' Runs on both success and failure, so the unmanaged buffer is released even when
            ' GetIpNetTable reports an error.
            Marshal.FreeCoTaskMem(buffer)
        End Try

    End Function

    Private Function IsStandardDevice(macAddress As PhysicalAddress, ipAddress As IPAddress) As Boolean

        ' Static locals are built on the first call and reused by every later call.
        Static ZEROED_MAC As New PhysicalAddress(New Byte() {0, 0, 0, 0, 0, 0})
        Static BROADCAST_MAC As New PhysicalAddress(New Byte() {255, 255, 255, 255, 255, 255})

        Return Not macAddress.Equals(ZEROED_MAC) AndAlso
               Not macAddress.Equals(BROADCAST_MAC) AndAlso
               Not IsMulticast(ipAddress)

    End Function

    Private Function IsMulticast(ip As IPAddress) As Boolean
        If Not ip.IsIPv6Multicast Then
            Dim highIp = ip.GetAddressBytes()(0)
            If highIp < &HE0 OrElse highIp > &HEF Then Return False
        End If

        Return True
    End Function

    Friend Sub PingAll(ipList As IEnumerable(Of IPAddress))
        Try

            Logger.Log("Enter", "PingAll")
            Dim taskList As New List(Of Task)
            For Each ip In ipList
                ' One task per address, each sending a single ping with a 100 ms timeout.
                taskList.Add(Task.Factory.StartNew(Sub()
                                                       Using png As New Ping
                                                           png.Send(ip, 100)
                                                       End Using
                                                   End Sub))
            Next

            ' Blocks until every ping finishes; a failed ping surfaces here as an exception, which
            ' is logged and then rethrown to the caller.
            Task.WaitAll(taskList.ToArray)

        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "PingAll")
            Throw
        Finally
            Logger.Log("Exit", "PingAll")
        End Try
    End Sub

End Module
End Namespace
