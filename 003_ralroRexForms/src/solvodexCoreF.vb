Option Compare Text

Imports solvodexClasses
Imports solvodexConstants
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports System.IO.Ports
Imports System.Net.Mail
Imports System.Management

''' <summary>
''' Shared helpers for a Windows Forms client: date and image conversions, rendering signature
''' strokes, self-update checks against a gateway, a settings class backed by a Key,Value CSV file,
''' modal prompt wrappers and a per-machine encrypted credential store. Most methods log "Enter" and
''' "Exit" and rethrow whatever Logger.LogException_LogOnly returns. Every ImageToBase64 overload
''' ends in the Image overload, which disposes the image it is given. UpdateAvailable,
''' GetApplicationLatestStableVersion and GetVersions share the module-level host and version cache
''' fields, and the .NET version is fetched lazily on first use. SettingsBase loads from the CSV
''' into its public fields, then writes back only the values that differ from a fresh instance, plus
''' any keys the file already held. The prompt helpers throw instead of showing UI when running as a
''' website.
''' </summary>
Public Module solvodexCoreF

    ''' <summary>
    ''' The test string can only parse when the culture reads the month first, since 24 cannot be a
    ''' month, so this flag is True on month-first systems.
    ''' </summary>
    Public IsAmericanDateSystem As Boolean = Date.TryParse("11/24/81", Now)

    ''' <summary>
    ''' Converts a day-first date string to month/day/year by swapping its first two parts, and
    ''' returns the input unchanged on month-first systems.
    ''' </summary>
    Public Function NzAmericanDate(Value) As String
        ' Null and blank input give "" without any parsing.
        Dim _Value As String = Nz(Value, "").Trim
        If _Value = "" Then
            Return ""
        End If
        ' On month-first systems the value is assumed to be in that order already.
        If IsAmericanDateSystem Then
            Return _Value
        End If
        Dim Seperator As String
        ' Exactly two separators are required: "24/11/1981" or "24-11-1981" are accepted, while
        ' "24.11.1981" and "2019/1" throw.
        If InStrCount(_Value, "/") = 2 Then
            Seperator = "/"
        ElseIf InStrCount(_Value, "-") = 2 Then
            Seperator = "-"
        Else
            Throw New Exception("Unsupported Value: " & _Value)
        End If

        ' Only the first two parts swap: "24-11-1981" becomes "11/24/1981", always joined with "/"
        ' whatever separator came in.
        Dim ary As String() = Split(_Value, Seperator, , vbTextCompare)
        Return ary(1) & "/" & ary(0) & "/" & ary(2)
    End Function
    ''' <summary>
    ''' Loads the file as an image and encodes it through the Image overload; a missing file throws
    ''' before any load is tried.
    ''' </summary>
    Public Function ImageToBase64(FileName As String, ImageFormat As Imaging.ImageFormat) As String

        Try
            Logger.Log("Enter")

            FileExists_ThrowException(FileName, "File not found: {0}")

            ' The Image overload also disposes this image, so the outer Using disposes it a second
            ' time.
            Using Image As Drawing.Image = Drawing.Image.FromFile(FileName, True)
                Return ImageToBase64(Image, ImageFormat)
            End Using
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try

    End Function
    ''' <summary>
    ''' Saves the image into memory in the requested format and returns that data as Base64. The
    ''' image is disposed here, so callers hand over ownership and must not use it afterward.
    ''' </summary>
    Public Function ImageToBase64(Image As Drawing.Image, ImageFormat As Imaging.ImageFormat) As String

        Try
            Logger.Log("Enter")

            Using MS As New IO.MemoryStream()
                ' Disposing the caller's image inside the MemoryStream block frees it as soon as
                ' it has been saved.
                Using _Image As Drawing.Image = Image
                    _Image.Save(MS, ImageFormat)
                End Using

                Return Convert.ToBase64String(MS.ToArray())
            End Using
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try

    End Function
    ''' <summary>
    ''' Decodes the bytes to an image and re-encodes it in the requested format; the stream stays
    ''' open until encoding ends because GDI+ reads an image from its source stream.
    ''' </summary>
    Public Function ImageToBase64(Image() As Byte, ImageFormat As Imaging.ImageFormat) As String

        Try
            Logger.Log("Enter")

            Using MS As New IO.MemoryStream(Image)
                Return ImageToBase64(Drawing.Image.FromStream(MS), ImageFormat)
            End Using
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try

    End Function
    ''' <summary>
    ''' Decodes from the caller's stream without disposing it, so the caller keeps ownership of the
    ''' stream.
    ''' </summary>
    Public Function ImageToBase64(Image As IO.Stream, ImageFormat As Imaging.ImageFormat) As String
        Try
            Logger.Log("Enter")

            Return ImageToBase64(Drawing.Image.FromStream(Image), ImageFormat)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try

    End Function
    ''' <summary>
    ''' Decodes Base64 text into an image the caller must dispose.
    ''' </summary>
    Public Function Base64ToImage(Base64 As String) As Drawing.Image

        Try
            Logger.Log("Enter")

            ' Spaces are turned back into "+" because form-URL decoding changes "+" into a space.
            ' The MemoryStream is left open, since the returned image still reads from it.
            Return Drawing.Image.FromStream(New IO.MemoryStream(Convert.FromBase64String(Base64.Replace(" ", "+"))))
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try

    End Function
    Public Function ScreenWorkingArea() As Rectangle
        Return Screen.PrimaryScreen.WorkingArea
    End Function
    ''' <summary>
    ''' Draws pen strokes on a white bitmap. Points is a "^"-separated list of "x,y" pairs, where
    ''' "~" or "0,65535" ends a stroke. The caller owns the returned bitmap.
    ''' </summary>
    Public Function PointsToBitmap(Points As String) As Bitmap
        Try
            Dim Pen As New Pen(Color.Black, 2)

            ' The canvas is at least 100x100 and grows to the largest coordinate seen. For
            ' "10,20^30,150^~" width stays 100, height becomes 150, and the bitmap is 101x151.
            Dim w As Integer = 100
            Dim h As Integer = 100

            For Each Entry In Points.Split("^")
                If Entry <> "~" Then
                    Dim ary As String() = Entry.Split(",")
                    If NzInt(ary(0)) > w Then w = NzInt(ary(0))
                    If NzInt(ary(1)) > h Then
                        ' Y values of 65535 or more are left out of the height, so the "0,65535"
                        ' stroke marker does not stretch the canvas.
                        If NzInt(ary(1)) < 65535 Then
                            h = NzInt(ary(1))
                        End If
                    End If
                End If
            Next

            ' One pixel is added to each side so the largest coordinate falls inside the bitmap.
            Dim B As New Bitmap(w + 1, h + 1)
            Dim G As Graphics = Graphics.FromImage(B)
            G.Clear(Color.White)

            Dim L As New List(Of Point)
            For Each Entry In Points.Split("^")
                Dim ary As String() = Entry.Split(",")

                ' On a stroke marker the gathered points are drawn as one polyline, then cleared
                ' for the next stroke.
                If Entry = "0,65535" OrElse Entry = "~" Then
                    If L.Count Then
                        ' DrawLines needs at least two points, so a single tap is drawn as a short
                        ' line to the point offset by one pixel on each axis.
                        If L.Count = 1 Then L.Add(New Point(L(0).X + 1, L(0).Y + 1))

                        G.DrawLines(Pen, L.ToArray)
                        L.Clear()
                    End If
                Else
                    L.Add(New Point(NzInt(ary(0)), NzInt(ary(1))))
                End If

            Next
            G.Dispose()
            Pen.Dispose()
            Return B
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        End Try
    End Function
    ''' <summary>
    ''' Downloads the updater into an "Updater" folder next to the application, starts it with the
    ''' program's short name, then ends this process. Failures are shown to the user and the program
    ''' keeps running.
    ''' </summary>
    Public Sub ProgramUpdate()

        Try
            Logger.Log("Enter")

            Dim DownloadPath As String = ralroRex.xGateway.Url(ralroRex.xGateway.eHost.xBeta, "dl/")
            Dim FileName As String = "updater.exe"

            ' Short name example: "My App_Test" becomes "myapp" (spaces removed, lowercased, then
            ' "_test" stripped).
            Dim Name As String = ApplicationProductName().Replace(" ", "").ToLower.Replace("_test", "")
            Dim UpdaterDirectory As String = Path.Combine(ApplicationDirectoryPath, "Updater")
            If Directory.Exists(UpdaterDirectory) = False Then Directory.CreateDirectory(UpdaterDirectory)

            DownloadFile(DownloadPath & FileName, Path.Combine(UpdaterDirectory, FileName), 120000, "", False)
            ' Environment.Exit follows at once, so nothing after the updater starts runs in this
            ' process.
            Process.Start(Path.Combine(UpdaterDirectory, FileName), Name)
            Environment.Exit(0)
        Catch ex As Exception
            Logger.LogException_MsgBox(ex)
        Finally
            Logger.Log("Exit")
        End Try

    End Sub
    ''' <summary>
    ''' Module-level state for the version checks: the gateway host queried, the cached latest
    ''' stable version, and the cached latest .NET version.
    ''' </summary>
    Private MyHost As ralroRex.xGateway.eHost = ralroRex.xGateway.eHost.solvodexHost
    Private MyLatestStableVersion As String = ""
    Private MyLatestDotNetVersion As String = ""
    ''' <summary>
    ''' Compares the newest stable version on the gateway with the running version and returns False
    ''' on any failure, so update prompts never raise errors.
    ''' </summary>
    Public Function UpdateAvailable(ProgramName As String) As Boolean
        Try
            If MyLatestDotNetVersion.IsNullOrWhiteSpace Then
                MyLatestDotNetVersion = GetLatestDotNetVersion()
            End If

            ' Both strings carry the same "_x86_" and .NET suffix, so only the version numbers can
            ' make Latest greater than Old.
            Dim Latest As New ProgramVersion(GetApplicationLatestStableVersion(ProgramName) & "_x86_" & MyLatestDotNetVersion)
            Dim Old As New ProgramVersion(ApplicationVersion & "_x86_" & MyLatestDotNetVersion)

            Return Latest > Old

        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Returns the cached version when set; otherwise it is the highest VersionNumber among the
    ''' filtered gateway versions. Any failure, including an empty list, gives "".
    ''' </summary>
    Public Function GetApplicationLatestStableVersion(ProgramName As String) As String

        Try
            If MyLatestStableVersion <> "" Then
                Return MyLatestStableVersion
            End If

            ' Versions are sorted with VersionComparer.Comparer rather than by plain string order.
            Return (GetVersions(ProgramName.ToLower)?.OrderByDescending(Function(V As ProgramVersion) V.VersionNumber, VersionComparer.Comparer)).FirstOrDefault.VersionNumber
        Catch ex As Exception
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Posts an empty body to the gateway's "versions/{name}" endpoint, expecting a comma-separated
    ''' list of version strings back.
    ''' </summary>
    Private Function GetVersions(ProgramName As String) As IEnumerable(Of ProgramVersion)
        Dim L As New HashSet(Of ProgramVersion)

        Try

            Logger.Log("Enter")
            Logger.Log("Software name: " & ProgramName)

            If MyLatestDotNetVersion.IsNullOrWhiteSpace Then
                MyLatestDotNetVersion = GetLatestDotNetVersion()
            End If

            Dim args As New Specialized.NameValueCollection
            Dim client = New xWeb.xWebClient(12000)

            Dim result As String = client.UploadString(New Uri(ralroRex.xGateway.Url(MyHost, $"versions/{ProgramName}")), "POST", "")
            ' Only entries that are Stable, x86 and built for the cached latest .NET version are
            ' kept; the HashSet merges entries that ProgramVersion counts as equal.
            For Each Entry In result.Split(",")
                Dim PV As New ProgramVersion(Entry)
                If PV.FriendlyReleaseType = "Stable" Then
                    If PV.OsVersion = "x86" Then
                        If PV.DotNetVersion = MyLatestDotNetVersion Then
                            L.Add(PV)
                        End If
                    End If
                End If
            Next

            Return L
        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            ' On any failure an empty sequence is returned, so callers see "no versions" rather
            ' than an exception.
            Return New List(Of ProgramVersion)
        Finally
            Logger.Log("Exit")
        End Try

    End Function
    ''' <summary>
    ''' Saves a transaction's signature as "&lt;RefNum&gt;.jpg" in the folder. Errors are only
    ''' logged, so a failed save never stops the caller.
    ''' </summary>
    Public Sub SaveSignature(Response As ralroRex.xGateway.Transaction.Response, DestinationFolder As String)

        Try
            Logger.Log("Enter")

            ' Without a signature or a destination folder, nothing is written.
            If Response.xSignature <> "" AndAlso DestinationFolder <> "" Then
                If Directory.Exists(DestinationFolder) = False Then Directory.CreateDirectory(DestinationFolder)

                Response.xSignature_Save(Path.Combine(DestinationFolder, Response.xRefNum & ".jpg"))
            End If

        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Sub
    ''' <summary>
    ''' Settings held as public fields, read from and written to a Key,Value CSV file. Derived types
    ''' need a public parameterless constructor, because FilterDefaultValues creates a fresh
    ''' instance to get the defaults.
    ''' </summary>
    Public Class SettingsBase
        Implements IymwDictionary
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Loads the CSV into the fields, then applies the fallback and alias rules that follow, so
        ''' they must run after ToClass.
        ''' </summary>
        Public Sub Load(FileName As String)

            Try
                Logger.Log("Enter")

                Dim DV As New DataView(CSVToDataTable(FileName, False, True))
                ' An empty file is an error rather than an all-default settings object.
                If DV.Count = 0 Then Throw New Exception("Settings: No data found")

                Dim D As New solvodexDictionary(DV, "Key", "Value")
                D.ToClass(Me)

                ' When a log folder is set, the global logger is replaced with one writing a daily
                ' file there, before the remaining steps log anything.
                If Logger_Path <> "" Then
                    Logger = New solvodexLogger(Path.Combine(Logger_Path, "${shortdate}.log"), Nothing, Nothing, Nothing)
                End If

                ' SourceKey, when set, takes precedence over xKey.
                xKey = Nz(SourceKey, xKey)

                ' The merchant name and phone fall back to CorpName and CorpNumber when not set.
                Merchant_DBA = Nz(Merchant_DBA, CorpName)
                Merchant_Phone = Nz(Merchant_Phone, CorpNumber)

                ' Either key, ShowMenuGift or ShowGiftMenu, turns on the gift menu.
                ShowMenuGift = ShowMenuGift Or ShowGiftMenu
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex)
            Finally
                Logger.Log("Exit")
            End Try

        End Sub
        ''' <summary>
        ''' Overwrites the file with the "Key,Value" header followed by one "key,value" line per
        ''' setting from ToList.
        ''' </summary>
        Public Sub Save(FilePath As String, Optional RemoveDefaultValues As Boolean = True)

            Try
                Logger.Log("Enter")

                File.WriteAllLines(FilePath, {"Key,Value"})
                File.AppendAllLines(FilePath, ToList(RemoveDefaultValues, ","))
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex)
            Finally
                Logger.Log("Exit")
            End Try

        End Sub
        ''' <summary>
        ''' Keeps every key already in the file (rows after the header) in AvailableSettings, then
        ''' rewrites it, so those keys survive even when they now equal their defaults.
        ''' </summary>
        Public Sub Update(Filepath As String, Optional RemoveDefaultValues As Boolean = True)

            Try
                Logger.Log("Enter")

                Dim A As String() = File.ReadAllLines(Filepath)

                For i = 1 To A.Length - 1
                    AvailableSettings.Add(A(i).Split(",")(0))
                Next

                Save(Filepath, RemoveDefaultValues)
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex)
            Finally
                Logger.Log("Exit")
            End Try

        End Sub
        ''' <summary>
        ''' Builds "key&lt;Delimiter&gt;value" lines from the settings fields, either all of them or
        ''' only non-default ones, followed by the AdditionalParameters entries.
        ''' </summary>
        Public Function ToList(Optional RemoveDefaultValues As Boolean = False, Optional Delimiter As String = ",") As List(Of String)

            Try
                Logger.Log("Enter")

                Dim L As New List(Of String)

                Dim D As solvodexDictionary
                If RemoveDefaultValues Then
                    D = FilterDefaultValues()
                Else
                    D = Me.ToDictionary()
                End If

                L.AddRange(From x In D Select x.Key & Delimiter & x.Value)
                L.AddRange(From x In AdditionalParameters Select x.Key & Delimiter & x.Value)

                Return L
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex)
            Finally
                Logger.Log("Exit")
            End Try

        End Function
        ''' <summary>
        ''' Collects every public field whose value differs from a new instance, or whose name is in
        ''' AvailableSettings. For example, PrinterName "Zebra" is included, while RequireAVS left
        ''' at True is omitted unless listed.
        ''' </summary>
        Public Function FilterDefaultValues() As solvodexDictionary

            Try
                Logger.Log("Enter")

                Dim D As New solvodexDictionary
                Dim T As Type = Me.GetType
                ' The runtime type is instantiated, so a derived class is compared against its own
                ' defaults, not SettingsBase's.
                Dim EmptySettings As Object = Activator.CreateInstance(T)

                For Each F As FieldInfo In T.GetFields
                    ' Values are compared after Nz, and under Option Compare Text, so strings that
                    ' differ only in case count as equal.
                    If AvailableSettings.Contains(F.Name) OrElse Nz(F.GetValue(Me), "") <> Nz(F.GetValue(EmptySettings), "") Then
                        D.Add(F.Name, Nz(F.GetValue(Me), ""))
                    End If
                Next

                Return D
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex)
            Finally
                Logger.Log("Exit")
            End Try

        End Function
        ''' <summary>
        ''' Copies this object's values into Destination, then applies AdditionalParameters on top
        ''' so extra keys can also set its fields; Destination is returned for chaining.
        ''' </summary>
        Public Function ToClass(Destination As SettingsBase) As SettingsBase
            CType(Me, IymwDictionary).ToClass(Destination, False)
            AdditionalParameters.ToClass(Destination)

            Return Destination
        End Function

        ''' <summary>
        ''' Extra key/value pairs carried alongside the fields and written after them by ToList.
        ''' </summary>
        Public Property AdditionalParameters As New solvodexDictionary Implements IymwDictionary_Core.AdditionalParameters
        Public Property ListType As solvodexDictionary.EnumListTypes = 0 Implements IymwDictionary.ListType
        ''' <summary>
        ''' Keys listed here are always written by FilterDefaultValues, even when they match the
        ''' default.
        ''' </summary>
        Public Property AvailableSettings As New HashSet(Of String)

        Public xKey As String = ""
        Public PrinterName As String = ""
        Public PrinterName2 As String = ""
        Public PrinterName_Reporting As String = ""

        Public DeviceName As String = ""
        Public DeviceComPort As String = ""
        Public DeviceBaud As String = ""
        Public DeviceParity As String = ""
        Public DeviceDataBits As String = ""
        Public DeviceIP As String = ""
        Public DevicePort As String = ""
        Public DevicePassword As String = ""

        Public Signature_Message2 As String = ""
        Public Signature_Message3 As String = ""
        Public Signature_Message4 As String = ""
        Public Signature_Message5 As String = ""

        Public EnableDeviceSwipe As Boolean
        Public Custom01Alias As String = ""
        Public Custom02Alias As String = ""
        Public ReceiptFormat As String = ""

        'Menu: Other
        Public ShowMenuOther As Boolean = False
        Public ShowMenuOther_EWic As Boolean = False
        Public ShowMenuOther_Save As Boolean = False
        Public ShowMenuOther_AuthOnly As Boolean = False
        Public ShowMenuOther_PostAuth As Boolean = False

        Public ShowMenuOther_BatchUpload As Boolean = False
        Public ShowMenuOther_BatchUpload_Check As Boolean = False
        Public ShowMenuOther_BatchUpload_CC As Boolean = False
        Public ShowMenuOther_BatchUpload_SFTP As Boolean = False

        Public ShowMenuOther_PC_BatchUpload As Boolean = False

        Public ShowMenuSettings As Boolean = True
        Public ShowMenuSettings_CustomerReceipt As Boolean = True
        Public ShowMenuSettings_MerchantReceipt As Boolean = True

        Public ShowMenuSettings_CustomerReceipt_ChangePrinter As Boolean = True
        Public ShowMenuSettings_MerchantReceipt_ChangePrinter As Boolean = True
        Public ShowMenuSettings_CustomerReceipt_TurnOnOff As Boolean = True
        Public ShowMenuSettings_MerchantReceipt_TurnOnOff As Boolean = True
        Public BatchUpload_CC_Internal As Boolean = False


        'Menu: Support
        Public ShowMenuSupport As Boolean = True
        Public ShowMenuSupport_Void As Boolean = False

        Public ShowMenuGift As Boolean = False
        Public ShowMenuSearch As Boolean = True

        Public PromptForDebit As Boolean = False
        Public GiftRewardExp As Boolean = False

        'Receipt
        Public RequireSignature As Boolean = False
        ''' <summary>
        ''' A decimal threshold; the field is read and written as a setting but not used elsewhere
        ''' in this module.
        ''' </summary>
        Public EnableDeviceSignature_MinAmount As Decimal = 0@
        Public RequireSignatureKeyed As Boolean = True
        Public RequireAVS As Boolean = True
        Public RequireCVV As Boolean = True
        Public RequireAVS_Zip As Boolean = False
        Public Debug As Boolean = False

        Public MID As String = ""
        Public FSA As Boolean = False
        Public SslLibrary As String = ""

        Public Merchant_DBA As String = ""
        Public Merchant_Phone As String = ""

        Public AllowDuplicate As Boolean = False

        Public ExitFormIfApproved As Boolean = False
        Public ExitFormIfNotApproved As Boolean = False
        Public ExitFormOnDeviceError As Boolean = False
        Public EnableKeyedEntry As Boolean = True
        Public EnableStoredAccount As Boolean = False
        Public EnableSilentMode As Boolean = False
        Public EnableMultipleKeys As Boolean = False
        Public EnableWelcomeScreen As Boolean = True
        Public EnableServiceFee As Boolean = False
        ''' <summary>
        ''' {0} is filled by the caller, and "&amp;S" marks S as the ALT access key in WinForms
        ''' text.
        ''' </summary>
        Public StoredAccount_Message As String = "Use {0} (ALT + &S)"

        Public RequireLastFourVerification As Boolean = False

        'Receipt
        Public Receipt_Merchant_Disabled As Boolean = False
        Public Receipt_Customer_Disabled As Boolean = False
        Public Receipt_AuthOnly_Disabled As Boolean = False

        Public Logger_Path As String = ""

        Public PC_BatchUpload As String = ""


        Public Sub GetGatewayURL()

        End Sub

        Public FormHeight As Integer = 0
        Public FormWidth As Integer = 0
        Public FormTimeout As Integer = 0

        Public HideAdditionalInfo As Boolean = False

        Public ShowMenu As Boolean = True
        Public ShowMenuDebit As Boolean = False
        Public ShowMenuAllowDuplicate As Boolean = True
        Public ShowMenuInstallments As Boolean = False
        Public ShowKeyPad As Boolean = False

        Public ShowCenterScreen As Boolean = False

        Public RecognizeEBT As Boolean
        Public RequireSignatureDebit As Boolean = False
        Public RequireSignatureGift As Boolean = True
        Public RequireReportingPIN As Boolean = False
        ''' <summary>
        ''' CorpName, CorpNumber, ShowGiftMenu and SourceKey are read by Load only as fallbacks or
        ''' aliases for other fields.
        ''' </summary>
        Public CorpName As String = ""
        Public CorpNumber As String = ""
        Public ShowGiftMenu As Boolean = False
        Public SourceKey As String = ""
    End Class
    ''' <summary>
    ''' Shows a modal drop-down of ComboBoxValues and returns the form's ReturnValue. The form is
    ''' disposed after the value is read.
    ''' </summary>
    Public Function solvodexDropDownBoxEx(Prompt As String, ComboBoxValues() As String, ShowCheckBox As Boolean, Optional SelectText As String = "Select", Optional CheckBoxText As String = "", Optional Title As String = "", Optional DefaultSelectedValue As String = "", Optional FormHeight As Integer = 150, Optional LabelHeight As Integer = 15, Optional TopMost As Boolean = False, Optional ShowMaximizeBox As Boolean = True, Optional ShowInTaskbar As Boolean = False, Optional FormWidth As Integer = 310) As String

        ' A website has no desktop UI, so the prompt is raised as an exception carrying the prompt
        ' text.
        If solvodexCore.IsWebsite Then
            Throw New Exception("Drop Down Box Prompt: " & Prompt)
        Else
            Using F As New frmDropDownBox(TopMost, ShowMaximizeBox, ShowInTaskbar)
                F.ShowDialog(Prompt, ComboBoxValues, ShowCheckBox, SelectText, CheckBoxText, Title, DefaultSelectedValue, FormHeight, LabelHeight, FormWidth)
                Return F.ReturnValue
            End Using
        End If
    End Function
    ''' <summary>
    ''' Shows the dictionary's keys and returns the value mapped to the chosen key, or "" when
    ''' nothing maps to the returned text.
    ''' </summary>
    Public Function solvodexDropDownBoxEx(Prompt As String, ComboBoxKeyValuePairs As solvodexDictionary, ShowCheckBox As Boolean, Optional SelectText As String = "Select", Optional CheckBoxText As String = "", Optional Title As String = "", Optional DefaultSelectedValue As String = "", Optional FormHeight As Integer = 150, Optional LabelHeight As Integer = 15, Optional TopMost As Boolean = False, Optional FormWidth As Integer = 310) As String

        Dim Value As String = ""
        ' This overload always shows the maximize box and keeps the form out of the taskbar.
        Value = ComboBoxKeyValuePairs.TryGetValue(solvodexDropDownBoxEx(Prompt, ComboBoxKeyValuePairs.Keys.ToArray, ShowCheckBox, SelectText, CheckBoxText, Title, DefaultSelectedValue, FormHeight, LabelHeight, TopMost, True, False, FormWidth))
        Return Nz(Value, "")

    End Function
    ''' <summary>
    ''' Takes URL-encoded pairs such as "a=1&amp;b=2" and prompts only when there is a choice. Empty
    ''' data throws, for example Prompt "Terminal:" gives "Missing Data: Terminal".
    ''' </summary>
    Public Function solvodexDropDownBoxEx_DefaultValue(Prompt As String, URLEncodedData As String, ShowCheckBox As Boolean, Optional SelectText As String = "Select", Optional CheckBoxText As String = "", Optional Title As String = "", Optional DefaultSelectedValue As String = "", Optional FormHeight As Integer = 150, Optional LabelHeight As Integer = 15, Optional TopMost As Boolean = False, Optional ShowInactive_Test As Boolean = False, Optional ErrorMessage_NoData As String = "Missing Data: {0}") As String

        If URLEncodedData = "" Then
            Throw New Exception(F(ErrorMessage_NoData, Prompt.Replace(":", "").Trim))
        End If

        ' A bare value with no "=" is treated as a single entry under the key "Primary".
        If URLEncodedData.Contains("=") = False Then URLEncodedData = "Primary=" & URLEncodedData

        Dim D As New solvodexDictionary(URLEncodedData)

        ' With exactly one entry its value is returned without showing any form.
        Select Case D.Count
            Case 1
                Return D.FirstOrDefault.Value
            Case Else
                Return solvodexDropDownBoxEx(Prompt, D, ShowCheckBox, SelectText, CheckBoxText, Title, DefaultSelectedValue, FormHeight, LabelHeight, TopMost)
        End Select

    End Function
    ''' <summary>
    ''' Prompts for a whole number. Blank, non-digit or too-large input returns 0, so 0 cannot be
    ''' told apart from a typed "0".
    ''' </summary>
    Public Function solvodexInputBoxNumeric(Prompt As String, Optional Title As String = "", Optional DefaultResponse As String = "", Optional ShowInvalidNumberMsgBox As Boolean = True) As Integer

        Dim Number As String = solvodexInputBox(Prompt, Title, DefaultResponse)
        If Number = "" Then
            Return 0
        ElseIf IsNumeric_0to9(Number) = False Then
            If ShowInvalidNumberMsgBox Then
                Logger.MsgBox("Invalid Number.")
            End If
            Return 0
        Else
            Try
                ' Digit-only text can still overflow Integer, e.g. "99999999999", which lands in
                ' the Catch and gives 0.
                Return CInt(Number)
            Catch ex As Exception
                If ShowInvalidNumberMsgBox Then
                    Logger.MsgBox("Invalid Number.")
                End If
                Return 0
            End Try
        End If

    End Function
    ''' <summary>
    ''' Keeps prompting until a valid decimal within limits is entered, or returns Nothing (0) when
    ''' the input is left blank. Limits of 0 mean unbounded.
    ''' </summary>
    Public Function solvodexInputBoxDecimal(Prompt As String, Optional Title As String = "", Optional DefaultResponse As String = "", Optional MinAmount As Decimal = 0@, Optional MaxAmount As Decimal = 0@) As Decimal

        Try
            Logger.Log("Enter")

            Dim Reason As String = ""
' Each retry puts the previous error message above the prompt.
tryagain:

            Try
                Dim ValueString As String = modInputBox.solvodexFormInputBox({Reason, Prompt}.ToJoin(vbCrLf), Title, DefaultResponse, 360, True, False)

                If ValueString = "" Then
                    Return Nothing
                End If

                Dim Value As Decimal
                If Decimal.TryParse(ValueString, Value) = False Then
                    Throw New Exception("Invalid Decimal")
                End If

                ' When only MaxAmount is set, MinAmount stays 0, so negative values are still
                ' rejected. With limits 1 and 100, an entry of 150 reshows the prompt with
                ' "Invalid Amount (Maximum: 100)".
                If MinAmount = 0 AndAlso MaxAmount = 0 Then
                    Return Value
                ElseIf Value < MinAmount Then
                    Throw New Exception(F("Invalid Amount (Minimum: {0})", MinAmount))
                ElseIf MaxAmount <> 0 AndAlso Value > MaxAmount Then
                    Throw New Exception(F("Invalid Amount (Maximum: {0})", MaxAmount))
                Else
                    Return Value
                End If

            Catch ex As Exception
                Logger.LogException_LogOnly(ex)
                ' Validation errors are swallowed here and fed into the retry, so only failures
                ' outside this block leave the loop.
                Reason = ex.Message
            End Try

            GoTo tryagain

        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try

    End Function
    ''' <summary>
    ''' Shows the modal input box and returns its text; with InputRequired_ThrowException, blank
    ''' input throws Exception_Info.
    ''' </summary>
    Public Function solvodexInputBox(Prompt As String, Optional Title As String = "", Optional DefaultResponse As String = "", Optional InputRequired_ThrowException As Boolean = False) As String
        Try
            Logger.Log("Enter")

            If IsWebsite Then
                Throw New Exception("Input Box Prompt: " & Prompt)
            Else

                ' A blank Title falls back to ApplicationTitle.
                Dim Value As String = modInputBox.solvodexFormInputBox(Prompt, Nz(Title, ApplicationTitle), DefaultResponse, 360, False, False)

                If InputRequired_ThrowException AndAlso Value = "" Then
                    Throw New Exception_Info("Input Required")
                End If
                Return Value
            End If

        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try

    End Function
    ''' <summary>
    ''' Returns a value stored AES-256 encrypted under Root. On the first call it takes the
    ''' plaintext from temp.log in the temp folder, removes that file and saves the encrypted copy
    ''' in DataFile.
    ''' </summary>
    Public Function GetLocalCredential(Prompt As String, Root As String, DataFile As String, SaltFile As String, Phrase As String) As String

        Try
            Logger.Log("Enter")

            If Directory.Exists(Root) = False Then Directory.CreateDirectory(Root)

            Dim DataFilePath As String = Path.Combine(Root, DataFile)
            Dim SaltFilePath As String = Path.Combine(Root, SaltFile)

            ' The salt file is written once with a random 20-character string and reused on later
            ' calls.
            If FileExists(SaltFilePath) = False Then
                IO.File.WriteAllText(SaltFilePath, RandomString(20, True))
            End If

            Dim Salt As String = IO.File.ReadAllText(SaltFilePath)

            ' Missing placeholders are appended, so the passphrase always includes salt, computer
            ' name and user name; Phrase "k" becomes "k" & salt & computer & user.
            If Phrase.Contains("{0}") = False Then Phrase &= "{0}"
            If Phrase.Contains("{1}") = False Then Phrase &= "{1}"
            If Phrase.Contains("{2}") = False Then Phrase &= "{2}"

            Dim Passphrase As String = F(Phrase, Salt, ComputerName, Username)

            ' With no stored data, temp.log must exist or "Local Credential Required" is thrown.
            If FileExists(DataFilePath) = False Then
                Dim TempLogger As String = Path.Combine(Path.GetTempPath, "temp.log")
                Dim Value As String = ""

                If FileExists(TempLogger) Then
                    Value = IO.File.ReadAllText(TempLogger)

                    ' The plaintext file is overwritten three times with random text before it is
                    ' deleted.
                    IO.File.WriteAllText(TempLogger, RandomString(500, True))
                    IO.File.WriteAllText(TempLogger, RandomString(500, True))
                    IO.File.WriteAllText(TempLogger, RandomString(500, True))

                    DeleteFile(TempLogger)
                Else
                    Throw New Exception("Local Credential Required")
                End If

                If Value = "" Then Throw New Exception("Invalid Input")
                IO.File.WriteAllText(DataFilePath, Encrypt_AES256(Value, Passphrase))
            End If

            ' Decryption uses the same passphrase, so the stored value only decrypts with the same
            ' salt file, computer name and user name.
            Return Decrypt_AES256(IO.File.ReadAllText(DataFilePath), Passphrase)
        Catch ex As Exception
            Logger.Log(Prompt)
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try

    End Function
End Module
