' Parses a version string of the form number_platform_framework, with an optional -release suffix
' and optional _linux or _osx markers. It offers display names, value equality and numeric
' ordering of the number part. Option Compare Text makes every =, <> and Select Case string test
' in this structure case-insensitive. The ordering operators only accept versions whose platform,
' framework and release type are identical.
Option Compare Text

Imports System.Globalization
Imports System.Runtime.CompilerServices

Public Structure ProgramVersion
    Private Const Friendly_x86 As String = "32 Bit [x86]"
    Private Const Friendly_x64 As String = "64 Bit [x64]"
    Private Const Friendly_AnyCPU As String = "Any CPU"
    Private Const Friendly_Net40 As String = ".NET 4.0"
    Private Const Friendly_Net45 As String = ".NET 4.5"
    Private Const Friendly_Net48 As String = ".NET 4.8"

    Public Const ReleaseType_RC As String = "rc"

    Public VersionNumber As String, OsVersion As String, DotNetVersion As String, ReleaseType As String
    Public IsLinux As Boolean
    Public IsOsx As Boolean

    Sub New(version As String)
        If version.IsNullOrWhiteSpace Then Throw New MissingRequiredValueException("Missing: Version")

        ' Lowercasing first makes the marker checks and the stored fields case-free. For example,
        ' "1.2.3_X64_V48-RC_Linux" gives IsLinux True, VersionNumber "1.2.3", OsVersion "x64",
        ' DotNetVersion "v48" and ReleaseType "rc".
        version = version.ToLower()

        If version.Contains("_linux") Then
            IsLinux = True
            version = version.Replace("_linux", "")
        End If

        If version.Contains("_osx") Then
            IsOsx = True
            version = version.Replace("_osx", "")
        End If

        ' appVer is split after the markers are removed, so a marker anywhere in the string
        ' stays out of every field below.
        Dim appVer = version.Split("-"c)
        If appVer.Length < 1 Then Throw New FormatException("Not a valid version format: {" & version & "}")

        ' Only the text between the first and second hyphen is kept as the release type. With no
        ' hyphen it is empty, which FriendlyReleaseType shows as Stable.
        ReleaseType = If(appVer.Length > 1, appVer(1), "")

        Dim verNum = appVer(0).Split("_"c)
        ' At least three underscore parts are required, and any parts after the third are ignored.
        If verNum.Length < 3 Then Throw New FormatException("Not a valid version format: {" & version & "}")

        VersionNumber = verNum(0)
        OsVersion = verNum(1)
        DotNetVersion = verNum(2)
    End Sub

    Public Overrides Function ToString() As String
        ' Rebuilds the lowercased form without the platform markers, so IsLinux and IsOsx do not
        ' appear in the text. The example above prints "1.2.3_x64_v48-rc".
        Return $"{VersionNumber}_{OsVersion}_{DotNetVersion}{If(ReleaseType = "", "", "-" & ReleaseType)}"
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim otherVersion As ProgramVersion = obj
        ' The conversion throws if obj holds another type, and IsLinux and IsOsx take no part in
        ' equality.
        Return VersionNumber = otherVersion.VersionNumber AndAlso OsVersion = otherVersion.OsVersion AndAlso DotNetVersion = otherVersion.DotNetVersion AndAlso ReleaseType = otherVersion.ReleaseType
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' The hash is folded in Long arithmetic and masked to 31 bits before CInt, so the result
        ' is non-negative and never overflows Integer.
        Return CInt(((((17L * 23L) + VersionNumber.GetHashCode()) * 23L + OsVersion.GetHashCode()) * 23L + DotNetVersion.GetHashCode()) * 23L + ReleaseType.GetHashCode() And &H7FFFFFFFL)
    End Function

    Public ReadOnly Property FriendlyOsVersion As String
        Get
            Select Case OsVersion.ToLower()
                Case "x86", "x32"
                    Return Friendly_x86
                Case "x64"
                    Return Friendly_x64
                Case "anycpu"
                    Return Friendly_AnyCPU
                Case Else
                    Return OsVersion
            End Select
        End Get
    End Property

    Public ReadOnly Property FriendlyDotNetVersion As String
        Get
            Select Case DotNetVersion
                Case "v40", "v4.0"
                    Return Friendly_Net40
                Case "v45", "v4.5"
                    Return Friendly_Net45
                Case "v48", "v4.8"
                    Return Friendly_Net48
                Case Else
                    Return DotNetVersion
            End Select
        End Get
    End Property

    Public ReadOnly Property FriendlyReleaseType As String
        Get
            Select Case ReleaseType.ToLower()
                Case Nothing, ""
                    Return "Stable"
                Case ReleaseType_RC
                    Return "Release Candidate"
                Case Else
                    Return CultureInfo.CurrentCulture.TextInfo.ToTitleCase(ReleaseType)
            End Select
        End Get
    End Property

    Public Shared Operator >(x As ProgramVersion, y As ProgramVersion) As Boolean
        ' Dot-separated parts are compared numerically, so "1.10" > "1.9" is True because 10 > 9
        ' at the second part. A non-numeric part makes CInt throw.
        If x.OsVersion <> y.OsVersion OrElse x.ReleaseType <> y.ReleaseType OrElse x.DotNetVersion <> y.DotNetVersion Then Throw New InvalidOperationException("Versions are not compatible")

        Dim xVerNumber = x.VersionNumber.Split("."c)
        Dim yVerNumber = y.VersionNumber.Split("."c)

        For i = 0 To xVerNumber.Length - 1

            ' If y has fewer parts and every shared part matches, this returns False. If x is the
            ' shorter one, the loop ends and also returns False.
            If yVerNumber.Length <= i Then
                Return False
            ElseIf CInt(xVerNumber(i)) <> CInt(yVerNumber(i)) Then
                Return CInt(xVerNumber(i)) - CInt(yVerNumber(i)) > 0
            End If
        Next

        Return False
    End Operator

    Public Shared Operator <(x As ProgramVersion, y As ProgramVersion) As Boolean
        If x.OsVersion <> y.OsVersion OrElse x.ReleaseType <> y.ReleaseType OrElse x.DotNetVersion <> y.DotNetVersion Then Throw New InvalidOperationException("Versions are not compatible")

        Dim xVerNumber = x.VersionNumber.Split("."c)
        Dim yVerNumber = y.VersionNumber.Split("."c)

        For i = 0 To xVerNumber.Length - 1

            ' Unlike the > operator, the same shorter-y case returns True here, and equal versions
            ' give False from both operators.
            If yVerNumber.Length <= i Then
                Return True
            ElseIf CInt(xVerNumber(i)) <> CInt(yVerNumber(i)) Then
                Return CInt(xVerNumber(i)) - CInt(yVerNumber(i)) < 0
            End If
        Next

        Return False
    End Operator

    Public Shared Function ParseVersion(applicationVersion As String) As DateTime
        Try
            Logger.Log("Enter")

            Dim splitApplicationVersion = applicationVersion.Split("."c)
            ' Reads yyMM from the third dot part and dd from the first two characters of the
            ' fourth part. Fewer than four parts, or a fourth part shorter than two characters,
            ' throws, and the exception is logged before being rethrown.
            Return DateTime.ParseExact(splitApplicationVersion(2) + splitApplicationVersion(3).Substring(0, 2), "yyMMdd", DateTimeFormatInfo.InvariantInfo)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function

End Structure
