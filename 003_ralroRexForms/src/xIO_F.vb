#If Config <> "Production" Then
Option Explicit On
Option Strict Off
#End If

Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Public Module xIO_F

#Region "Registry"

#End Region

    Public Function GetPorts() As String()
        Try
            ' The key of these entries is the device ID, so the port name is read from the
            ' entry's Name, for example "COM3" from "USB Serial Port (COM3)".
            Return GetManagementObjects("SELECT * FROM Win32_PnPEntity WHERE Name LIKE '%(COM[0-9]%'", False, "Name").Select(Function(Name) Text.RegularExpressions.Regex.Match(Name, "\((COM[0-9]+)\)").Groups(1).Value).ToArray
        Catch exUnhandled As Exception
            ' Failures are logged and then rethrown to the caller.
            Throw modLogger.Logger.LogException_LogOnly(exUnhandled, "")
        End Try
    End Function

    Public Function GetPrinters() As String()
        Try
            ' Passing True puts "None" first, so a successful lookup never returns an empty list.
            Return GetManagementObjects("SELECT * FROM Win32_Printer", True)
        Catch exUnhandled As Exception
            modLogger.Logger.LogException_LogOnly(exUnhandled, "")
            ' On any error the caller gets an empty array rather than an exception.
            Return {}
        End Try
    End Function

    ''' <summary>
    ''' Without PropertyName, each result is built from the object's path text: everything after the
    ''' first "=", with quotes removed and doubled backslashes halved. For example, a path ending in
    ''' DeviceID="PDF" yields PDF.
    ''' </summary>
    Private Function GetManagementObjects(Query As String, Optional Add_None As Boolean = False, Optional PropertyName As String = "") As String()
        Try
            Dim P As New System.Management.ManagementObjectSearcher(Query)
            Dim Q As New Collections.Generic.List(Of String)
            If Add_None Then Q.Add("None")
            For Each R As System.Management.ManagementObject In P.Get
                ' When a property is named, its value is used and the path parsing below is
                ' skipped.
                If PropertyName <> "" Then Q.Add(CStr(R(PropertyName))) : Continue For
                Q.Add(R.ToString.Substring(R.ToString.IndexOf("=") + 1).Replace(Chr(34), "").Replace("\\", "\"))
            Next
            Return Q.ToArray
        Catch exUnhandled As Exception
            Throw modLogger.Logger.LogException_LogOnly(exUnhandled, "")
        End Try
    End Function

    ''' <summary>
    ''' Reads the 32-bit registry view and throws if CLR4Installed finds no 4.x entry.
    ''' </summary>
    Public Function GetLatestDotNetVersion() As String
        If CLR4Installed() Then
            'Get versions that are 4.x this should sort
            Using Key As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry32).OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\")
                ' A missing key or Release value falls back to "v40".
                If Key Is Nothing OrElse Key.GetValue("Release") Is Nothing Then
                    Return "v40"
                Else
                    ' A Release of 378389 or more, such as 378675, gives "v45"; a lower value,
                    ' such as 378000, gives "v40".
                    If CInt(Key.GetValue("Release")) >= 378389 Then
                        Return "v45"
                    Else
                        Return "v40"
                    End If
                End If
            End Using
        Else
            Throw New Exception(".NET Framework 4.0+ Required (CLR 4.0)")
        End If
    End Function

    Public Function CLR4Installed() As Boolean
        Try
            modLogger.Logger.Log("Enter")
            Using Key As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, "").OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\")
                Dim subkeyNames() As String
                subkeyNames = Key.GetSubKeyNames()
                For Each s As String In subkeyNames
                    ' Looks only under keys starting with "v" and checks each of their direct
                    ' subkeys; a missing Version value counts as "".
                    If s.StartsWith("v") Then
                        Dim subKey As Microsoft.Win32.RegistryKey = Key.OpenSubKey(s)
                        Dim subKeys() As String = subKey.GetSubKeyNames()
                        For Each k As String In subKeys
                            If solvodexCore.Nz(subKey.OpenSubKey(k).GetValue("Version", ""), "").StartsWith("4") Then
                                ' Stops at the first Version that starts with "4".
                                Return True
                            End If
                        Next
                    End If
                Next
            End Using
            Return False
        Catch exUnhandled As Exception
            Throw modLogger.Logger.LogException_LogOnly(exUnhandled, "")
        Finally
            ' Runs on every path, including the early return and any rethrow.
            modLogger.Logger.Log("Exit")
        End Try
    End Function

End Module
