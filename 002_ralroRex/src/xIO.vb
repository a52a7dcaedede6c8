Imports System.IO

''' <summary>
''' File helpers that log what they do.
''' </summary>
Public Module xIO

    Public Function FileExists(fileName As String) As Boolean
        Return Not String.IsNullOrEmpty(fileName) AndAlso File.Exists(fileName)
    End Function

    ''' <summary>
    ''' Throws FileNotFoundException with messageFormat ({0} is the file name) when the file is
    ''' missing.
    ''' </summary>
    Public Sub FileExists_ThrowException(fileName As String, messageFormat As String)
        If Not FileExists(fileName) Then Throw New FileNotFoundException(F(messageFormat, fileName), fileName)
    End Sub

    ''' <summary>
    ''' Deletes the file if it is there; a missing file is not an error.
    ''' </summary>
    Public Sub DeleteFile(fileName As String)
        If FileExists(fileName) Then
            Logger.Log("Delete: " & fileName)
            File.Delete(fileName)
        End If
    End Sub

    ''' <summary>
    ''' Every host address of the local IPv4 networks this machine is on (networks of up to 1022
    ''' hosts; larger ones are not walked), without its own addresses.
    ''' </summary>
    Public Function GetSubnetIPs() As IEnumerable(Of Net.IPAddress)
        Dim result As New List(Of Net.IPAddress)
        For Each nic In Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces
            If nic.OperationalStatus <> Net.NetworkInformation.OperationalStatus.Up OrElse nic.NetworkInterfaceType = Net.NetworkInformation.NetworkInterfaceType.Loopback Then Continue For
            For Each unicast In nic.GetIPProperties.UnicastAddresses
                If unicast.Address.AddressFamily <> Net.Sockets.AddressFamily.InterNetwork OrElse unicast.IPv4Mask Is Nothing Then Continue For
                Dim address = ToUInt32(unicast.Address), mask = ToUInt32(unicast.IPv4Mask)
                Dim network = address And mask, broadcast = network Or Not mask
                If broadcast - network > 1023UI Then Continue For
                For host = network + 1UI To broadcast - 1UI
                    If host <> address Then result.Add(FromUInt32(host))
                Next
            Next
        Next
        Return result
    End Function

    Private Function ToUInt32(address As Net.IPAddress) As UInteger
        Dim bytes = address.GetAddressBytes
        Return (CUInt(bytes(0)) << 24) Or (CUInt(bytes(1)) << 16) Or (CUInt(bytes(2)) << 8) Or bytes(3)
    End Function

    Private Function FromUInt32(value As UInteger) As Net.IPAddress
        Return New Net.IPAddress({CByte(value >> 24), CByte((value >> 16) And &HFFUI), CByte((value >> 8) And &HFFUI), CByte(value And &HFFUI)})
    End Function

    ''' <summary>
    ''' True when something accepts a TCP connection on the address and port within a second.
    ''' </summary>
    Public Function PortOpen(address As Net.IPAddress, port As Integer) As Boolean
        Using client As New Net.Sockets.TcpClient
            Try
                Return client.ConnectAsync(address, port).Wait(1000) AndAlso client.Connected
            Catch ex As AggregateException
                Return False
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Starts a program and gives it waitMilliseconds to get going; hidden starts it without a
    ''' window.
    ''' </summary>
    Public Function Process_Start(fileName As String, arguments As String, workingDirectory As String, waitMilliseconds As Integer, hidden As Boolean) As Process
        Logger.Log($"Start: {fileName} {arguments}")
        Dim started = Process.Start(New ProcessStartInfo(fileName, arguments) With {
            .WorkingDirectory = If(workingDirectory = "", IO.Path.GetDirectoryName(fileName), workingDirectory),
            .UseShellExecute = False,
            .CreateNoWindow = hidden
        })
        started.WaitForExit(waitMilliseconds)
        Return started
    End Function

End Module
