' Support-request form that collects a user's contact details and issue text, gathers recent
' diagnostic files, and emails them. On submit, the handler collects the newest log files, the
' machine's settings file and debug logs. It then validates the input fields. Only if validation
' passes does it build the HTML body, create a registry report through GetRegistryInfo, and send.
' The subject is built from the merchant DBA and from the merchant ID in the settings file, or
' from the computer name when there is no ID. Option Compare Text makes the = and <> string tests
' in this file case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports ralroRex
Imports ralroRex.Forms
Imports ralroRex.xEmail

Namespace PaymentEngine
Public Class frmEmailSupport

    ''' <summary>
    ''' The status label starts hidden and is only shown by ValidateRequiredFields when a field
    ''' fails a check.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        lblStatus.Hide()

    End Sub

    ''' <summary>
    ''' Attachment paths are gathered before validation, so a failed check drops that work and the
    ''' user can press Submit again after correcting the field.
    ''' </summary>
    Private Sub btnSubmit_Click(sender As Object, e As EventArgs) Handles btnSubmit.Click

        Try
            'PAYENG-402
            lblStatus.Hide()

            ' The merchant DBA from a new request's internal settings becomes part of the email
            ' subject below.
            Dim DBA = (New xTransaction.Request().Settings.Internal.Merchant_DBA)

            ' Mail server, port, credentials and sender addresses are configured here, ahead of
            ' the SendEmail call later in this handler.
            solvodexEmail.solvodexEmailSettings("smtp.sendgrid.net", "587", "apikey", "YOUR_SENDGRID_API_KEY", "ticket@support.example", "", "noreply@mailer.example", "noreply@mailer.example", "noreply@mailer.example", Nothing)

            Dim di = New DirectoryInfo(IO.Path.Combine(Path.GetTempPath(), "xLog"))
            Dim fis As List(Of String) = New List(Of String)
            Dim i As Integer = 0
            ' The counter indexes into the list sorted newest-first by creation time, so item
            ' itself is unused. The loop stops once five paths are collected: with eight logs in
            ' xLog the five newest are taken, and with three logs all three are taken.
            For Each item In di.GetFiles()
                Dim logFile As FileInfo = (From x In di.GetFiles()
                                           Let y = x
                                           Select y
                                           Order By y.CreationTime Descending)(i)
                fis.Add(logFile.FullName)

                If fis.Count() = 5 Then
                    Exit For
                End If
                i += 1
            Next

            di = New DirectoryInfo(solvodexCore.ApplicationDirectoryPath())
            ' The settings file is named after the computer, so a machine called POS1 gives
            ' POS1.setting. FirstOrDefault yields Nothing when the file is absent, and fi is
            ' reused later to read the merchant ID.
            Dim fi As FileInfo = (From x In di.GetFiles(solvodexCore.ComputerName() & ".setting")
                                  Let y = x
                                  Select y).FirstOrDefault()
            If fi IsNot Nothing Then
                fis.Add(fi.FullName)
            End If

            'gets all debug files
            di = New DirectoryInfo(modPaymentEngine.PaymentEnginePath(""))
            i = 0
            ' Only files matching *Debug*.log are taken, newest first. The limit of 10 counts
            ' everything already in fis. Five xLog files plus the settings file leave room for
            ' four debug logs, while five xLog files alone leave room for five.
            For Each item In di.GetFiles("*Debug*.log")
                Dim logFile As FileInfo = (From x In di.GetFiles("*Debug*.log")
                                           Let y = x
                                           Select y
                                           Order By y.CreationTime Descending)(i)
                fis.Add(logFile.FullName)

                If fis.Count() >= 10 Then
                    Exit For
                End If
                i += 1
            Next

            ' Validation runs only at this point; on failure the status label already explains the
            ' problem and nothing is sent.
            If Not ValidateRequiredFields() Then
                Return
            End If
            ' The body is HTML, so the fields are separated with <br/> rather than newlines.
            Dim body = F("Name: {0}<br/>Email: {1}<br/>Phone: {2}<br/>Issue: {3}<br/>", txtName.Text, txtEmail.Text, txtPhone.Text, txtDescription.Text)

            ' The registry report is added after the limit checks, so it can push the total past
            ' ten.
            fis.Add(GetRegistryInfo())
            ' All paths reach SendEmail as one pipe-separated string.
            Dim attachments = Join(fis.ToArray(), "|")

            Dim merchantId As String = ""
            If fi IsNot Nothing Then
                ' The merchant ID comes from the same settings file attached above; without that
                ' file it stays empty.
                Dim sb As New solvodexCoreF.SettingsBase()
                sb.Load(fi.FullName)
                merchantId = Nz(sb.MID, "")
            End If

            ' With DBA "Corner Cafe" and MID "12345" the subject is " Corner Cafe 12345 - Support
            ' Request". With no DBA and no MID it is the computer name followed by " - Support
            ' Request". The application info HTML is appended after the user's details.
            SendEmail("integration@support.example", If(DBA <> "", F(" {0} ", Nz(DBA, "")), "") & If(merchantId <> "", merchantId, ComputerName()) & " - Support Request", body & "<br/><br/>" & solvodexCore.AppInfo().ToHtml(True), "integration@support.example", "Integration", "", "", attachments, True, "", "", "", "", "", 0, Nothing, "", MailPriority.Normal)

            ' Reached only when SendEmail returns without throwing; otherwise the Catch runs and
            ' the form stays open.
            Me.Close()
            MessageBox.Show("Your message has been sent.")

        Catch ex As Exception
            ' Any exception from gathering files, loading settings or sending lands here, tagged
            ' with the handler name.
            modLogger.LogException_MsgBox(ex, "btnSubmit_Click")

        End Try

    End Sub

    ''' <summary>
    ''' Checks name, email, phone and description in that order and stops at the first failure. On
    ''' failure it returns False and places the status label 10 pixels right of the matching label.
    ''' True means every field passed.
    ''' </summary>
    Private Function ValidateRequiredFields() As Boolean

        Dim customerName As String = txtName.Text
        Dim email As String = txtEmail.Text
        Dim phone As String = txtPhone.Text
        Dim description As String = txtDescription.Text
        lblStatus.Text = ""

        If customerName = "" Then
            lblStatus.Text = "Name Required"
            Dim statusLocation As Point = lblName.Location
            statusLocation.X = statusLocation.X + lblName.Width + 10
            lblStatus.Location = statusLocation
            lblStatus.Show()
            Return False
        End If

        If email = "" Then
            lblStatus.Text = "Email Required"
            Dim statusLocation As Point = lblEmail.Location
            statusLocation.X = statusLocation.X + lblEmail.Width + 10
            lblStatus.Location = statusLocation
            lblStatus.Show()
            Return False
        ElseIf Not Regex.IsMatch(Trim(email), "^([_&a-zA-Z0-9-]+(\.[_a-zA-Z0-9-]+)*@[a-zA-Z0-9-]+(\.[a-zA-Z0-9-]+)*(\.[a-zA-Z]{2,6})[,]?)+$") And email <> "" Then
            lblStatus.Text = "Invalid email address"
            Dim statusLocation As Point = lblEmail.Location
            statusLocation.X = statusLocation.X + lblEmail.Width + 10
            lblStatus.Location = statusLocation
            lblStatus.Show()
            Return False
        End If

        If phone = "" Then
            lblStatus.Text = "Phone Required"
            Dim statusLocation As Point = lblPhone.Location
            statusLocation.X = statusLocation.X + lblPhone.Width + 10
            lblStatus.Location = statusLocation
            lblStatus.Show()
            Return False
        ElseIf Not Regex.IsMatch(Trim(phone), "^[0-9-]*$") And phone <> "" Then
            lblStatus.Text = "Invalid phone number"
            Dim statusLocation As Point = lblPhone.Location
            statusLocation.X = statusLocation.X + lblPhone.Width + 10
            lblStatus.Location = statusLocation
            lblStatus.Show()
            Return False
        End If

        If description = "" Then
            lblStatus.Text = "Description Required"
            ' The description message is placed beside lblRequiredField rather than beside a label
            ' of its own.
            Dim statusLocation As Point = lblRequiredField.Location
            statusLocation.X = statusLocation.X + lblRequiredField.Width + 10
            lblStatus.Location = statusLocation
            lblStatus.Show()
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Writes a text report of .NET Framework update and SKU entries from the 32-bit view of HKLM
    ''' into RegInfo.txt in the temp folder. It returns that file's path so the caller can attach
    ''' it.
    ''' </summary>
    Private Function GetRegistryInfo() As String

        Dim fileName As String = Path.Combine(Path.GetTempPath(), "RegInfo.txt")
        ' File.Create truncates any earlier report, so the appending writer starts from an empty
        ' file on each call.
        File.Create(fileName).Dispose()
        Dim fs As StreamWriter = New StreamWriter(fileName, True)

        ' On a 64-bit OS the Wow6432Node segment is inserted into the path. When the key is
        ' missing, regKey is Nothing and only the heading is written.
        Using regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry32).OpenSubKey(F("SOFTWARE\{0}Microsoft\Updates", If(Environment.Is64BitOperatingSystem, "Wow6432Node\", "")))
            fs.WriteLine("Framework Info" & vbCrLf & vbCrLf)
            If regKey IsNot Nothing Then
                For Each sKey As String In regKey.GetSubKeyNames()

                    ' Contains and StartsWith are String methods, so Option Compare Text does not
                    ' affect them and the match is case-sensitive.
                    If sKey.Contains(".NET Framework") OrElse sKey.StartsWith("KB") OrElse sKey.Contains(".NETFramework") Then
                        Using sKeyRegistry As Microsoft.Win32.RegistryKey = regKey.OpenSubKey(sKey)
                            Dim packageName = CType(sKeyRegistry.GetValue("PackageName", ""), String)
                            fs.WriteLine(sKey & " " & packageName)

                            ' The walk goes three levels deep and indents each level further. Only
                            ' the deepest level falls back to Description when PackageName is
                            ' empty.
                            For Each nextKey In sKeyRegistry.GetSubKeyNames()
                                Using nextKeyRegistry As Microsoft.Win32.RegistryKey = sKeyRegistry.OpenSubKey(nextKey)
                                    packageName = CType(nextKeyRegistry.GetValue("PackageName", ""), String)
                                    fs.WriteLine("   " & nextKey & "   " & packageName)
                                    If nextKeyRegistry.SubKeyCount > 0 Then
                                        For Each anotherKey In nextKeyRegistry.GetSubKeyNames()
                                            Using anotherKeyRegistry As Microsoft.Win32.RegistryKey = nextKeyRegistry.OpenSubKey(anotherKey)
                                                packageName = CType(anotherKeyRegistry.GetValue("PackageName", ""), String)
                                                If packageName = "" Then
                                                    packageName = CType(anotherKeyRegistry.GetValue("Description", ""), String)
                                                End If
                                                fs.WriteLine("     " & anotherKey & "  " & packageName)
                                            End Using
                                        Next
                                    End If
                                End Using
                            Next
                        End Using
                    End If

                Next
            End If
        End Using

        Using regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry32).OpenSubKey(F("SOFTWARE\{0}Microsoft\.NETFramework\v4.0.30319\SKUs", If(Environment.Is64BitOperatingSystem, "Wow6432Node\", "")))
            ' Without the SKUs key the writer is closed here, and the report holds only the
            ' updates section.
            If regKey Is Nothing Then
                fs.WriteLine("SKUs path does not exist in user registry.")
                fs.Close()
                Return fileName
            End If

            fs.WriteLine(vbCrLf & vbCrLf & vbCrLf & "SKUs" & vbCrLf & vbCrLf)
            For Each sKey As String In regKey.GetSubKeyNames()

                ' Same name filter and three-level walk as the updates section, applied to the
                ' SKUs key.
                If sKey.Contains(".NET Framework") OrElse sKey.StartsWith("KB") OrElse sKey.Contains(".NETFramework") Then
                    Using sKeyRegistry As Microsoft.Win32.RegistryKey = regKey.OpenSubKey(sKey)
                        Dim packageName = CType(sKeyRegistry.GetValue("PackageName", ""), String)
                        fs.WriteLine(sKey & " " & packageName)

                        For Each nextKey In sKeyRegistry.GetSubKeyNames()
                            Using nextKeyRegistry As Microsoft.Win32.RegistryKey = sKeyRegistry.OpenSubKey(nextKey)
                                packageName = CType(nextKeyRegistry.GetValue("PackageName", ""), String)
                                fs.WriteLine("   " & nextKey & "   " & packageName)
                                If nextKeyRegistry.SubKeyCount > 0 Then
                                    For Each anotherKey In nextKeyRegistry.GetSubKeyNames()
                                        Using anotherKeyRegistry As Microsoft.Win32.RegistryKey = nextKeyRegistry.OpenSubKey(anotherKey)
                                            packageName = CType(anotherKeyRegistry.GetValue("PackageName", ""), String)
                                            If packageName = "" Then
                                                packageName = CType(anotherKeyRegistry.GetValue("Description", ""), String)
                                            End If
                                            fs.WriteLine("     " & anotherKey & "  " & packageName)
                                        End Using
                                    Next
                                End If
                            End Using
                        Next
                    End Using
                End If

            Next
        End Using

        ' Closing flushes the writer so the file is complete before its path is attached.
        fs.Close()
        Return fileName

    End Function

End Class
End Namespace
