' Shared helpers live in one module, and the Nz family sits at their centre: it turns Nothing,
' DBNull and empty text into fallbacks, and its numeric members pass text through NzValidateNumber
' before converting it. Other groups frame bytes with STX, ETX or ETB and an XOR check byte, hash
' text and files, and mask card numbers and CVV values. Further groups draw random text from a
' cryptographic generator, read Eastern time, run actions under a timeout, load CSV files into
' DataTables and render DataViews as HTML tables. Several values are cached in Static locals on
' first read, including DataEnvironmentLower, ComputerName and the Lambda and GitHub Actions
' checks, so SetDataEnvironment must run before DataEnvironmentLower is read and later environment
' changes are not seen. Option Compare Text makes each = and <> between strings in the module
' ignore case, while String methods such as Contains stay ordinal.
Option Compare Text
Option Explicit On
Option Strict On
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml
Imports Newtonsoft.Json.Linq
Imports NLog

Public Module solvodexCore

#Region "Variables"
    Public ApplicationTitle As String = ""
    Public MyApplicationInfo As New ApplicationInfo
    Public IsWebsite As Boolean = False

    ''' <summary>
    ''' Maps each six-character card prefix to the card-number length that GetEbtLength returns for
    ''' it. Lookups use the default ordinal comparer, so a key must be exactly those six characters,
    ''' not a longer number.
    ''' </summary>
    Private ReadOnly Bin_EBT As New Dictionary(Of String, Integer) From {
        {"987654", 16}, {"507695", 16}, {"507680", 16}, {"610093", 16}, {"507706", 16}, {"507719", 16}, {"507696", 16}, {"507699", 16}, {"507681", 16}, {"600890", 18}, {"507707", 16}, {"507713", 16}, {"508139", 16}, {"508148", 16}, {"507698", 16}, {"627485", 19}, {"507692", 16}, {"601453", 16}, {"507704", 16}, {"601413", 16}, {"507709", 16}, {"504476", 16}, {"600875", 18}, {"600528", 16}, {"507703", 19}, {"507711", 16}, {"610423", 16}, {"507683", 16}, {"507718", 16}, {"507714", 16}, {"508161", 16}, {"508132", 16}, {"507716", 16}, {"610434", 16}, {"586616", 16}, {"507715", 16}, {"507701", 16}, {"600486", 19}, {"507700", 16}, {"508147", 16}, {"507693", 16}, {"600760", 19}, {"507682", 16}, {"610470", 16}, {"507702", 16}, {"610098", 19}, {"601036", 16}, {"622044", 16}, {"507721", 16}, {"507705", 16}, {"507710", 16}, {"507708", 16}, {"507720", 16}, {"800003", 16}, {"610348", 16}, {"610350", 16}, {"610385", 16}, {"610392", 16}, {"610296", 16}, {"505349", 16}, {"610851", 16}
    }

    ''' <summary>
    ''' The _FileSafe variants use an underscore in place of the space and hyphens in place of
    ''' colons so the text can sit in a file name; the _MS and _μS variants add three and six
    ''' fraction digits.
    ''' </summary>
    Public Const FormatDate24hr As String = "yyyy-MM-dd HH:mm:ss"
    Public Const FormatDate24hr_FileSafe As String = "yyyy-MM-dd_HH-mm-ss"
    Public Const FormatDate24hr_MS As String = "yyyy-MM-dd HH:mm:ss.fff"
    Public Const FormatDate24hr_MS_FileSafe As String = "yyyy-MM-dd_HH-mm-ss.fff"
    Public Const FormatDate24hr_μS As String = "yyyy-MM-dd HH:mm:ss.ffffff"
    Public Const FormatDate24hr_μS_FileSafe As String = "yyyy-MM-dd_HH-mm-ss.ffffff"
    Public Const FormatDateOnly_FileSafe As String = "yyyy-MM-dd"
    Public Const FormatTimeOnly As String = "HH:mm:ss"
    Public Const FormatDateTimeNice_US As String = "MM/dd/yyyy h:mm tt"
    Public Const FormatDateTimeUserFriendly_US As String = "M/d/yyyy h:mm tt"
    Public Const FormatDateTimeDefault As String = "M/d/yyyy h:mm:ss tt"
    Public Const FormatDateUserFriendly As String = "M/d/yyyy"

    ''' <summary>
    ''' F expands its {CR} token to this CRLF, and NormalizeCrLf and HTMLEncode treat it as the one
    ''' line ending.
    ''' </summary>
    Public Const CR As String = vbCrLf
    Public Const BR As String = "<br />"

    Public Const NIS As String = "₪"
    Public Const USD As String = "$"
    Public Const CAD As String = "$"
    Public Const GBP As String = "£"
    Public Const EUR As String = "€"
    Public Const Shekel As String = "₪"
    Public Const Dollars As String = "$"

    Public ReadOnly Seconds3 As TimeSpan = TimeSpan.FromSeconds(3)
    Public ReadOnly Seconds15 As TimeSpan = TimeSpan.FromSeconds(15)

    ''' <summary>
    ''' 86400 is 24 × 60 × 60; the week value is 7 × 86400.
    ''' </summary>
    Public Const Seconds_Day As Integer = 86400
    Public Const Seconds_Week As Integer = 604800

    Public Enum EnumYesNo
        Yes
        No
    End Enum

    ''' <summary>
    ''' NotSet comes first, so a default (zero) EnumBoolean reads as NotSet, which NzBool maps to
    ''' False.
    ''' </summary>
    Public Enum EnumBoolean
        [NotSet]
        [True]
        [False]
    End Enum

    ''' <summary>
    ''' Unknown comes first, so DataEnvironment holds Unknown until SetDataEnvironment succeeds.
    ''' </summary>
    Public Enum EnumDataEnvironment
        Unknown
        [DEV]
        [PRD]
        [TST]
        [CAB]
    End Enum

    Public Const IsDevEnvironment As Boolean = False
    Public DataEnvironment As EnumDataEnvironment

    ''' <summary>
    ''' Parses the name into the shared DataEnvironment through TryToEnumItem. A name it cannot
    ''' match throws InvalidValueException, which the Catch logs and rethrows unchanged. Call it
    ''' before anything reads DataEnvironmentLower, because that property caches its first result.
    ''' </summary>
    Public Sub SetDataEnvironment(environment As String)

        Try
            Logger.Log("Enter")

            If Not environment.TryToEnumItem(DataEnvironment) Then Throw New InvalidValueException("Invalid Data Environment")

            Logger.Log($"DataEnvironment: {DataEnvironment}")

        Catch ex As Exception

            Logger.LogException_LogOnly(ex, "")
            Throw

        Finally

            Logger.Log("Exit")

        End Try

    End Sub

    ''' <summary>
    ''' The Static local is filled on the first read and never again, so a read made before
    ''' SetDataEnvironment keeps returning "unknown" after the environment is set.
    ''' </summary>
    ReadOnly Property DataEnvironmentLower As String
        <DebuggerStepThrough>
        Get
            Static _DataEnvironmentLower As String = DataEnvironment.ToString.ToLower
            Return _DataEnvironmentLower
        End Get
    End Property

#End Region

#Region "Classes"

    ''' <summary>
    ''' MaskedCCorAccountNumber_Old keeps its lengths and 1-based Mid positions here: StartLength
    ''' and EndLength are the characters shown at each end, and MaskStart and MaskEnd bound the
    ''' hidden middle.
    ''' </summary>
    Structure MaskedGiftCard
        Dim StartLength As Integer
        Dim MaskStart As Integer
        Dim MaskEnd As Integer
        Dim EndLength As Integer
    End Structure

#End Region

#Region "String"

    ''' <summary>
    ''' Expands the {CR} and {TAB} tokens in any letter case first, then calls String.Format only
    ''' when arguments are passed, so with no arguments other braces stay literal. For example,
    ''' F("Total:{cr}{0}", 5) gives "Total:", a CRLF, then "5".
    ''' </summary>
    <DebuggerStepThrough>
    <Runtime.CompilerServices.Extension()>
    Public Function F(format As String, ParamArray args() As Object) As String
        Dim result As String = format
        result = Replace(result, "{CR}", CR, , , CompareMethod.Text)
        result = Replace(result, "{TAB}", vbTab, , , CompareMethod.Text)

        If args.Count = 0 Then
            result = result
        Else
            result = String.Format(result, args)
        End If

        Return result
    End Function

    <Diagnostics.Conditional("DEBUG")>
    Public Sub WriteF(format As String, ParamArray args() As Object)
    End Sub

    <Diagnostics.Conditional("DEBUG")>
    Public Sub PrintF(format As String, ParamArray args() As Object)
    End Sub

    ''' <summary>
    ''' Each search restarts one character after the previous hit, so overlapping hits count: "aaa"
    ''' holds "aa" twice. The Text compare method lets "AB" match "ab".
    ''' </summary>
    Public Function InStrCount(ByVal text As String, ByVal item As String) As Integer
        Dim result As Integer = 0
        Dim i As Integer = 0

        Do
            i = InStr(i + 1, text, item, CompareMethod.Text)
            If i = 0 Then Exit Do
            result += 1
        Loop

        Return result
    End Function

    ''' <summary>
    ''' String.Contains compares ordinally, so unlike the module's = operator this check is
    ''' case-sensitive. An empty list gives False.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function ContainsStrings(text As String, ParamArray strings As String()) As Boolean
        For Each s As String In strings
            If text.Contains(s) Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Nz turns Nothing, DBNull and empty text into "", and only a non-empty result gets the prefix
    ''' and suffix: IIfNotNull(":", "x") is ":x", and IIfNotNull(":", DBNull.Value) is "".
    ''' </summary>
    <DebuggerStepThrough>
    Public Function IIfNotNull(ByVal prefix As String, ByVal value As Object, Optional suffix As String = "") As String
        Dim result As String = ralroRex.Nz(value)
        If result <> "" Then result = prefix & result & suffix
        Return result
    End Function

    ''' <summary>
    ''' The test is on text, so only a value whose text is exactly "0" is dropped; a decimal 0.00
    ''' gives "0.00" and is wrapped with the prefix and suffix.
    ''' </summary>
    <DebuggerStepThrough>
    Public Function IIfNotZero(ByVal prefix As String, ByVal value As Object, Optional suffix As String = "") As String
        Dim result As String = ralroRex.Nz(value)
        If result <> "0" Then
            result = prefix & result & suffix
        Else
            result = ""
        End If
        Return result
    End Function

    ''' <summary>
    ''' Safely Extracts Value from Object
    ''' </summary>
    ''' <param name="value">The value.</param>
    ''' <param name="nullValue">Value to use when null.</param>
    ''' <returns></returns>
    <DebuggerStepThrough>
    Public Function Nz(ByVal value As DataRowView, ByVal field As String, Optional ByVal nullValue As String = "") As String
        ' Reads the named column from the row view and hands it to the Object overload; an unknown
        ' column name throws from Item before Nz runs.
        Return Nz(value.Item(field), nullValue)
    End Function

    <DebuggerStepThrough>
    Public Function Nz(ByVal value As DataRow, ByVal field As String, Optional ByVal nullValue As String = "") As String
        Return Nz(value.Item(field), nullValue)
    End Function

    ''' <summary>
    ''' Cached Type objects that the Object overload of Nz compares against value.GetType.
    ''' </summary>
    Public ReadOnly Property StringType As Type = GetType(String)
    Public ReadOnly Property DbNullType As Type = GetType(System.DBNull)

    ''' <summary>
    ''' value, or nullValue when value is Nothing or empty text.
    ''' </summary>
    <DebuggerStepThrough>
    Public Function Nz(Of T As Class)(ByVal value As T, ByVal nullValue As T) As T
        ' Only Nothing and zero-length text fall back; whitespace-only text is returned as it is.
        If value Is Nothing OrElse (TypeOf value Is String AndAlso Len(CObj(value).ToString) = 0) Then Return nullValue
        Return value
    End Function

    ''' <summary>
    ''' The match timeout for regular expressions that read outside input.
    ''' </summary>
    Public ReadOnly Property DefaultRegexMatchTimeoutTimeSpan As TimeSpan = TimeSpan.FromSeconds(2)

    ''' <summary>
    ''' Safely Extracts Value from Object
    ''' </summary>
    ''' <param name="value">The value.</param>
    ''' <param name="nullValue">Value to use when null.</param>
    ''' <returns></returns>
    <DebuggerStepThrough>
    Public Function Nz(ByVal value As Object, Optional ByVal nullValue As String = "") As String
        ' Select Case compares Type objects for equality, so only an exact String or DBNull takes
        ' the fallback; any other value, including 0 or False, is returned as its ToString text.
        If value Is Nothing Then
            Return nullValue
        Else

            Select Case value.GetType
                Case StringType

                    If Len(value?.ToString) = 0 Then
                        Return nullValue
                    Else
                        Return CType(value, String)
                    End If

                Case DbNullType

                    Return nullValue

                Case Else

                    Return value.ToString
            End Select
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing if Empty ""
    ''' </summary>
    <DebuggerStepThrough>
    Public Function Zn(ByVal value As String) As String
        ' With Option Compare Text, VB's = treats Nothing and "" as equal, so both return Nothing;
        ' whitespace text is kept.
        If value = "" Then Return Nothing
        Return value
    End Function

    <DebuggerStepThrough>
    Public Function NzDate(ByVal value As DataRowView, ByVal field As String, Optional ByVal nullValue As Date = Nothing) As Date
        Return NzDate(value.Item(field), nullValue)
    End Function

    <DebuggerStepThrough>
    Public Function NzDate(ByVal value As Object, Optional ByVal nullValue As Date = Nothing) As Date

        ' Texts that stand for an empty date. Nz has already turned DBNull and empty text into "",
        ' so those cases also land here and return nullValue before any conversion is tried.
        Static NullValueHash As New HashSet(Of String) From {"",
                                                            "0000-00-00 00:00:00",
                                                            "0000-00-00",
                                                            "0/0/0000 12:00:00 AM",
                                                            "0/0/0000"}

        If value Is Nothing Then
            Return nullValue
        Else

            Dim Temp As String = Nz(value, "")
            If Temp.In(NullValueHash) Then Return nullValue

            '   Handles MySqlDateTime
            '   "Zeros (0 Value) The 'MySqlDateTime' object cannot hold this value because it is outside the valid range which is 1000-01-01 to 9999-12-31
            If value.GetType.Name.Equals("MySqlDateTime", StringComparison.OrdinalIgnoreCase) Then value = Temp

            ' CType on text parses with the current culture, so the same day-and-month text can
            ' read differently per culture, and text that is not a date throws
            ' InvalidCastException.
            Dim dt As Date = CType(value, Date)
            ' A Date equal to Nothing is DateTime.MinValue, so a real MinValue also maps to
            ' nullValue.
            If dt = Nothing Then
                Return nullValue
            Else
                Return dt
            End If

        End If

    End Function

    ''' <summary>
    ''' Subtracts the Unix epoch without any time-zone conversion, so the Date must already be in
    ''' the zone the caller wants counted: midnight one day after the epoch gives 86400. The Double
    ''' of seconds is rounded to the nearest Long.
    ''' </summary>
    Public Function Epoch(value As Date) As Long
        Return CType((value - New DateTime(1970, 1, 1)).TotalSeconds, Long)
    End Function

    ''' <summary>
    ''' Inverse of Epoch. The result has Unspecified kind, so 0 gives midnight of the epoch day with
    ''' no zone attached.
    ''' </summary>
    Public Function EpochToDate(value As Long) As Date
        Return New DateTime(1970, 1, 1).AddSeconds(value)
    End Function

    ''' <summary>
    ''' The integer and decimal converters all pass the text through NzValidateNumber, which
    ''' supplies nullValue's text for empty input. CInt then rounds half to even, so "2.5" gives 2
    ''' and "3.5" gives 4.
    ''' </summary>
    <DebuggerStepThrough>
    Public Function NzInt(value As Object, Optional nullValue As Integer = 0) As Integer
        Return CInt(NzValidateNumber(value, nullValue.ToString))
    End Function

    ''' <summary>
    ''' Text outside -32768 to 32767 overflows CShort and throws.
    ''' </summary>
    <DebuggerStepThrough>
    Public Function NzShort(value As Object, Optional nullValue As Short = 0) As Short
        Return CShort(NzValidateNumber(value, nullValue.ToString))
    End Function

    ''' <summary>
    ''' The text overloads of NzLng, NzDec and NzBool can also be called on the text: "12.5".NzDec.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function NzLng(value As String, Optional nullValue As Long = 0) As Long
        Return NzLng(CObj(value), nullValue)
    End Function

    <DebuggerStepThrough>
    Public Function NzLng(value As Object, Optional nullValue As Long = 0) As Long
        Return CLng(NzValidateNumber(value, nullValue.ToString))
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function NzDec(value As String, Optional nullValue As Decimal = 0) As Decimal
        Return NzDec(CObj(value), nullValue)
    End Function

    <DebuggerStepThrough>
    Public Function NzDec(value As Object, Optional nullValue As Decimal = 0) As Decimal
        Return CDec(NzValidateNumber(value, nullValue.ToString))
    End Function

    ''' <summary>
    ''' amount.NzDec_Round(2): the amount rounded half to even.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function NzDec_Round(value As Decimal, decimals As Integer) As Decimal
        Return NzDec_Round(CObj(value), decimals)
    End Function

    ''' <summary>
    ''' Defaults to MidpointRounding.ToEven, so with 2 decimals 2.345 gives 2.34 and 2.355 gives
    ''' 2.36. Pass AwayFromZero to round halves up.
    ''' </summary>
    <DebuggerStepThrough>
    Public Function NzDec_Round(ByVal value As Object, ByVal decimals As Integer, Optional nullValue As Decimal = 0, Optional midpointRounding As MidpointRounding = MidpointRounding.ToEven) As Decimal
        Return Math.Round(CDec(NzValidateNumber(value, nullValue.ToString)), decimals, midpointRounding)
    End Function

    ''' <summary>
    ''' Scales by ten to the power of decimals, built as the text "1" followed by that many zeros,
    ''' takes the ceiling and scales back: 1.231 with 2 decimals becomes 123.1, its ceiling is 124,
    ''' and the result is 1.24. Ceiling moves toward positive infinity, so -1.239 gives -1.23. The
    ''' factor is an Integer, so decimals must stay between 0 and 9.
    ''' </summary>
    <DebuggerStepThrough>
    Public Function NzDec_RoundUp(ByVal value As Object, ByVal decimals As Integer, Optional nullValue As Decimal = 0) As Decimal
        Dim iValue As Decimal = CDec(NzValidateNumber(value, nullValue.ToString))
        iValue *= CInt("1" & New String("0"c, decimals))
        iValue = Math.Ceiling(iValue) / CInt("1" & New String("0"c, decimals))
        Return iValue
    End Function

    ''' <summary>
    ''' amount.NzDec_RoundDown: rounded down to a whole number, so 2.5 gives 2. The value is first
    ''' rounded to 12 places, so a quotient such as (1 / 3) * 3 counts as the 1 it stands for.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function NzDec_RoundDown(value As Decimal) As Decimal
        ' A value such as 2.9999999999999 (thirteen nines) first rounds to 3 at 12 places, so the
        ' floor gives 3 rather than 2.
        Return NzDec_RoundDown(CObj(Math.Round(value, 12)), 0)
    End Function

    ''' <summary>
    ''' Same scaling as NzDec_RoundUp but with Floor: 1.239 with 2 decimals gives 1.23, and -1.231
    ''' gives -1.24.
    ''' </summary>
    <DebuggerStepThrough>
    Public Function NzDec_RoundDown(ByVal value As Object, ByVal decimals As Integer, Optional nullValue As Decimal = 0) As Decimal
        Dim iValue As Decimal = CDec(NzValidateNumber(value, nullValue.ToString))
        iValue *= CInt("1" & New String("0"c, decimals))
        iValue = Math.Floor(iValue) / CInt("1" & New String("0"c, decimals))
        Return iValue
    End Function

    ''' <summary>
    ''' Returns trimmed text for the callers to convert and rejects two shapes up front. Text with
    ''' commas must be grouped thousands with two decimals, such as 1,234.50, or an accounting
    ''' amount with optional $, grouping and parentheses, such as (1,234.5); "12,34" throws. A
    ''' leading minus is set aside only for that comma check. Text starting with a letter throws,
    ''' and anything else is left for the conversion to accept or reject.
    ''' </summary>
    <DebuggerStepThrough>
    Private Function NzValidateNumber(value As Object, Optional nullValue As String = "") As String
        Static DecimalPercentageRegex As New Regex("^[0-9]+([,]\d{3})*\.\d{2}$", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        Static AccountingNumber As New Regex("^(\$?\d{1,3}((,?\d{3})*)?(\.\d\d?)?|\(\$?\d{1,3}((,?\d{3})*)?(\.\d\d?)?\))$", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        Static InvalidNumeric As New Regex("^[A-Za-z]", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

        Dim result As String = ""

        ' Nz supplies nullValue for Nothing, DBNull or empty text, so with the callers' default an
        ' empty value becomes "0".
        result = Nz(value, nullValue).Trim

        If result.Contains(",") Then
            Dim r As String = result

            If r.StartsWith("-") Then r = Mid(r, 2)

            If Not (DecimalPercentageRegex.IsMatch(r) OrElse AccountingNumber.IsMatch(r)) Then Throw New InvalidValueException("Invalid Value")

        End If

        If InvalidNumeric.IsMatch(result) Then Throw New InvalidValueException(String.Format("{0} is not a valid integer", value))

        Return result
    End Function

    <DebuggerStepThrough>
    Public Function NzBool(ByVal value As DataRowView, ByVal field As String, Optional ByVal yesTrue As Boolean = False) As Boolean
        ' Passes yesTrue on as the convertYesToTrue flag of the Object overload.
        Return NzBool(value.Item(field), yesTrue)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function NzBool(value As String, Optional convertYesToTrue As Boolean = False) As Boolean
        Return NzBool(CObj(value), convertYesToTrue)
    End Function

    ''' <summary>
    ''' A Boolean passes straight through; anything else is compared as lowercase text. "1" and
    ''' "true" give True, "yes" gives convertYesToTrue, and any other text, including "y", "-1" and
    ''' " true" with a leading space, gives False.
    ''' </summary>
    <DebuggerStepThrough>
    Public Function NzBool(ByVal value As Object, Optional ByVal convertYesToTrue As Boolean = False) As Boolean
        If value Is Nothing Then Return False

        If value.GetType.ToString = "System.Boolean" Then
            Return CBool(value)
        Else
            Select Case Nz(value).ToLower
                Case "1", "true"
                    Return True
                Case "yes"
                    Return convertYesToTrue
                Case Else
                    Return False
            End Select
        End If

    End Function

    ''' <summary>
    ''' NotSet gives False; True and False go through their names, which the text overload maps to
    ''' True and False.
    ''' </summary>
    Public Function NzBool(value As EnumBoolean) As Boolean
        If value = EnumBoolean.NotSet Then Return False
        Return NzBool(value.ToString)
    End Function

    ''' <summary>
    ''' True for a real enum type, or for a type whose full name starts with "solvodex." and
    ''' contains "+enum", the form Type.ToString gives a nested type whose name begins with Enum.
    ''' The comparison is done in lowercase.
    ''' </summary>
    Public Function IsEnum(inputType As Type) As Boolean
        Return (inputType.BaseType = GetType(System.Enum)) OrElse (inputType.ToString.ToLower.StartsWith("solvodex.") AndAlso inputType.ToString.ToLower.Contains("+enum"))
    End Function

    ''' <summary>
    ''' Covers the integer and floating TypeCodes only; Char, Boolean and Nullable types (which
    ''' report TypeCode.Object) give False.
    ''' </summary>
    Public Function IsNumericType(theType As Type) As Boolean
        Dim typeCode As TypeCode = Type.GetTypeCode(theType)
        Select Case typeCode
            Case TypeCode.Decimal,
                TypeCode.Double,
                TypeCode.Int16,
                TypeCode.Int32,
                TypeCode.Int64,
                TypeCode.Single,
                TypeCode.UInt16,
                TypeCode.UInt32,
                TypeCode.UInt64,
                TypeCode.Byte,
                TypeCode.SByte
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Only the ASCII digits pass, so signs, decimal points, spaces and other digit scripts fail:
    ''' "-1" and "1.5" give False, and so does empty text.
    ''' </summary>
    <DebuggerStepThrough>
    Public Function IsNumeric_0to9(ByVal number As String) As Boolean
        'Examine each character in the string.
        If number = "" Then Return False

        For x As Integer = 1 To Len(number)
            Select Case Mid(number, x, 1)
                Case "0", "1", "2", "3", "4", "5", "6", "7", "8", "9"
                Case Else
                    Return False
            End Select
        Next

        Return True
    End Function

    ''' <summary>
    ''' Returns True at the first ASCII digit found; empty text gives False.
    ''' </summary>
    Public Function ContainsNumeric_0to9(ByVal number As String) As Boolean
        If number = "" Then Return False

        For x As Integer = 1 To Len(number)
            Select Case Mid(number, x, 1)
                Case "0", "1", "2", "3", "4", "5", "6", "7", "8", "9"
                    Return True
            End Select
        Next

        Return False
    End Function

    ''' <summary>
    ''' Matches a non-empty run of ASCII letters, digits and underscore; the Regex is built anew on
    ''' every call.
    ''' </summary>
    Public Function IsAlphaNumeric(text As String) As Boolean
        Dim rgx As Text.RegularExpressions.Regex = New Text.RegularExpressions.Regex("^[a-zA-Z0-9_]+$", RegexOptions.Singleline)
        Return rgx.Match(text).Success
    End Function

    ''' <summary>
    ''' Accepts only code points 0x21 through 0xA0 plus the space, so tabs, line breaks and letters
    ''' such as é (0xE9) fail. The * quantifier lets empty text pass.
    ''' </summary>
    Public Function IsAlphaNumericSpecialChar(text As String) As Boolean
        Dim rgx As Text.RegularExpressions.Regex = New Text.RegularExpressions.Regex("^[\x21-\xA0 ]*$", RegexOptions.Singleline)
        Return rgx.Match(text).Success
    End Function

    ''' <summary>
    ''' The match includes the line-break character that ends the first line, so "ab", CR, LF, "cd"
    ''' gives "ab" followed by CR. Text with no line break gives "".
    ''' </summary>
    Public Function GetFirstLine(text As String) As String
        Dim rgx As Text.RegularExpressions.Regex = New Text.RegularExpressions.Regex("^(.*?)[\r\n]")
        Return rgx.Match(text).Value
    End Function

    ''' <summary>
    ''' Folds CRLF and lone CR into LF, replaces each pair of LFs once, then turns each LF into
    ''' CRLF. The single pass removes one blank line between two lines: "a", CRLF, CRLF, "b" becomes
    ''' "a", CRLF, "b".
    ''' </summary>
    Public Function NormalizeCrLf(text As String) As String
        Return text.Replace(CR, vbLf).Replace(vbCr, vbLf).Replace(vbLf & vbLf, vbLf).Replace(vbLf, CR)
    End Function

    ''' <summary>
    ''' Reads the text as cents: "1234" gives "12.34" and "5" gives "0.05". The decimal separator
    ''' follows the current culture.
    ''' </summary>
    Public Function FormatAmount(amount As String) As String
        Return (NzDec(amount) / 100).ToString("0.00")
    End Function

    ''' <summary>
    ''' ToTitleCase leaves all-capital words as they are and capitalises a letter that follows a
    ''' digit, so the four IgnoreCase patterns lower the ordinal suffix afterwards. "2nd ave"
    ''' becomes "2Nd Ave" and then "2nd Ave", and "1ST" becomes "1st".
    ''' </summary>
    Public Function ProperCase(ByVal text As String) As String
        Static rNumberRegexSt As New Regex("(?<Number>\d)St", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        Static rNumberRegexNd As New Regex("(?<Number>\d)Nd", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        Static rNumberRegexRd As New Regex("(?<Number>\d)Rd", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        Static rNumberRegexTh As New Regex("(?<Number>\d)Th", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

        If text = "" Then Return ""

        text = Threading.Thread.CurrentThread.CurrentCulture.TextInfo.ToTitleCase(text)
        text = rNumberRegexSt.Replace(text, "${Number}st")
        text = rNumberRegexNd.Replace(text, "${Number}nd")
        text = rNumberRegexRd.Replace(text, "${Number}rd")
        text = rNumberRegexTh.Replace(text, "${Number}th")
        Return text
    End Function

    ''' <summary>
    ''' Each ASCII digit is replaced on its own, so "12a3" with "x" gives "xxax".
    ''' </summary>
    Public Function Replace0to9(input As String, replacement As String) As String
        Static rgx As New Regex("[0-9]", RegexOptions.Compiled)
        Return rgx.Replace(input, replacement)
    End Function

    ''' <summary>
    ''' Re-emits the nodes read from xml through an indenting XmlWriter, copying elements, text,
    ''' declarations and processing instructions, and comments; node kinds outside the Select Case
    ''' are skipped. Without parseDtd the reader gets default settings, under which a DTD throws.
    ''' With it the DTD is parsed, but XmlResolver is Nothing, so no outside resources are fetched.
    ''' </summary>
    Public Function XMLToReadableString(xml As String, Optional parseDtd As Boolean = False) As String
        Dim sb As New Text.StringBuilder

        Dim xrs As New XmlReaderSettings
        xrs.DtdProcessing = DtdProcessing.Parse
        xrs.XmlResolver = Nothing

        Using r As XmlReader = XmlReader.Create(New StringReader(xml), If(parseDtd, xrs, Nothing))

            Dim ws As New XmlWriterSettings
            ws.Indent = True

            Using w As XmlWriter = XmlWriter.Create(sb, ws)

                Do While r.Read()

                    Select Case r.NodeType
                        Case XmlNodeType.Element
                            w.WriteStartElement(r.Name)
                        Case XmlNodeType.Text
                            w.WriteString(r.Value)
                        ' The XML declaration is written back as a processing instruction named
                        ' xml, carrying its original text.
                        Case XmlNodeType.XmlDeclaration,
                             XmlNodeType.ProcessingInstruction
                            w.WriteProcessingInstruction(r.Name, r.Value)
                        Case XmlNodeType.Comment
                            w.WriteComment(r.Value)
                        Case XmlNodeType.EndElement
                            w.WriteFullEndElement()
                    End Select

                Loop

            End Using

        End Using

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Logs a failure and returns the input unchanged. It always uses the default reader settings,
    ''' so text holding a DTD comes back as it was.
    ''' </summary>
    Public Function TryXMLToReadableString(xml As String) As String
        Try
            Return XMLToReadableString(xml)
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "")
            Return xml
        End Try
    End Function

#End Region

#Region "IIn"

    ''' <param name="delimiter">Ex. _</param>
    ''' <param name="values">x, y, z...</param>
    ''' <returns>x _ y _ z</returns>
    Public Function JoinDelimiter(ByVal delimiter As String, ParamArray values As String()) As String
        ' Drops Nothing and empty entries before joining, so blank values do not produce doubled
        ' delimiters.
        Return values.Where(Function(x) x.IsNotNullOrEmpty).ToJoin(delimiter)
    End Function

    ''' <summary>
    ''' Every integer is kept, zeros included, as its Nz text.
    ''' </summary>
    Public Function JoinDelimiter(ByVal delimiter As String, ParamArray values As Integer()) As String
        Dim list As New List(Of String)
        For Each v As Integer In values
            list.Add(Nz(v))
        Next

        Return list.ToArray.ToJoin(delimiter)
    End Function

#End Region

#Region "Credit Card"

    ''' <summary>
    ''' Does an exact key lookup in Bin_EBT, so pass only the six leading characters.
    ''' IsWorldPayEbtTestBin returns False for every input, so the table alone decides.
    ''' </summary>
    Public Function IsEbtBin(bin As String) As Boolean
        Return Bin_EBT.ContainsKey(bin) OrElse IsWorldPayEbtTestBin(bin)
    End Function

    ''' <summary>
    ''' Returns the length stored for the prefix and throws for any prefix IsEbtBin would reject, so
    ''' call IsEbtBin first when the prefix may be unknown.
    ''' </summary>
    Public Function GetEbtLength(bin As String) As Integer

        If Bin_EBT.ContainsKey(bin) Then
            Return Bin_EBT(bin)
        ElseIf IsWorldPayEbtTestBin(bin) Then
            Return 16
        Else
            Throw New Exception("Invalid Bin (L)")
        End If

    End Function

    ''' <summary>
    ''' Builds a new list of the keys on each call; changing the list does not touch Bin_EBT.
    ''' </summary>
    Public Function ListEBTBins() As List(Of String)
        Return Bin_EBT.Keys.ToList
    End Function

    Private Function IsWorldPayEbtTestBin(bin As String) As Boolean
        '   https://developer.worldpay.com/docs/wpg/testing?lang=json#emv-card-data

        Return False
    End Function

#End Region

#Region "Errors"

    ''' <summary>
    ''' Builds the trace with file information and returns the first frame that has a source file
    ''' name, which requires debug symbols. Without any, it falls back to the first frame, and an
    ''' exception that carries no trace gives Nothing.
    ''' </summary>
    Public Function GetCurrentStackFrame(ex As Exception) As StackFrame
        Dim trace As New StackTrace(ex, True)
        For i As Integer = 0 To 0 + trace.FrameCount - 0
            Dim frame As StackFrame = trace.GetFrame(i)
            If frame IsNot Nothing AndAlso frame.GetFileName IsNot Nothing Then
                Return frame
            End If
        Next

        If trace.FrameCount > 0 Then
            Return trace.GetFrame(0)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Adds a "file Line n: " prefix when a frame was found and inserts &lt;br/&gt; before each "
    ''' at" so the stack lines break in HTML. If building that fails, the plain text is returned
    ''' with the second exception appended.
    ''' </summary>
    Public Function GetExceptionInfo(ex As Exception) As String
        Try
            Dim StackFrame As StackFrame = GetCurrentStackFrame(ex)

            Dim Location As String = ""

            If StackFrame IsNot Nothing Then Location = StackFrame.GetFileName & " Line " & Nz(StackFrame.GetFileLineNumber)

            Return IIfNotNull("", Location, ": ") & Replace(ex.ToString, " at", "<br/> at")
        Catch I_exception As Exception
            Return Replace(ex.ToString, " at", "<br/> at") & " Unable to provide additional exception info: " & Replace(I_exception.ToString, " at", "<br/> at")
        End Try
    End Function

#End Region

#Region "Methods"

    ''' <summary>
    ''' Frame 0 is this getter and frame 1 is the method reading the property, so the result is the
    ''' caller's own name; MethodName_Caller reads one frame further up.
    ''' </summary>
    Public ReadOnly Property MethodName(<System.Runtime.CompilerServices.CallerMemberName> Optional callerMemberName As String = Nothing) As String
        Get
            Return New StackTrace().GetFrame(1).GetMethod().Name
        End Get
    End Property

    Public ReadOnly Property MethodName_Caller As String
        Get
            Return New StackTrace().GetFrame(2).GetMethod().Name
        End Get
    End Property

#End Region

#Region "Encoding"

    ''' <summary>
    ''' Returns five "Name: value" lines, each ended by a CRLF through F's {CR} token.
    ''' </summary>
    Public Function AppInfo() As String
        Return F("Application: {0}{CR}", ApplicationProductName) &
               F("Version: {0}{CR}", ApplicationVersion) &
               F("Path: {0}{CR}", ApplicationDirectoryPath) &
               F("ComputerName: {0}{CR}", ComputerName) &
               F("UserName: {0}{CR}", Username)
    End Function

    ''' <summary>
    ''' Decodes HTML entities such as &amp;amp; back to their characters.
    ''' </summary>
    Public Function RemoveHTMLEncoding(ByVal text As String) As String
        Return WebUtility.HtmlDecode(text)
    End Function

    ''' <summary>
    ''' Encodes first so the markup added afterwards is not escaped. It then normalizes line breaks
    ''' and turns each CRLF into "&lt;/br&gt;" and each space into &amp;nbsp;, so "a b", CRLF, "c"
    ''' gives "a&amp;nbsp;b&lt;/br&gt;c".
    ''' </summary>
    Public Function HTMLEncode(ByVal text As String) As String
        '   http://www.w3schools.com/html/html_urlencode.asp

        Return NormalizeCrLf(WebUtility.HtmlEncode(text)).Replace(CR, "</br>").Replace(" ", "&nbsp;")
    End Function

#End Region

#Region "Files"

    ''' <summary>
    ''' The string is decoded before the file is opened, so bad Base64 throws without creating or
    ''' truncating the file. When overwrite is True the file opens with FileMode.Create, which
    ''' replaces an existing file; when False it opens with CreateNew, which throws IOException if
    ''' the file already exists.
    ''' </summary>
    Public Sub Base64ToFile(base64 As String, fileName As String, Optional overwrite As Boolean = True)

        Try
            Logger.Log("Enter")

            '   File To Base64 String: Convert.ToBase64String(bytes)

            Dim bytes() As Byte = Convert.FromBase64String(base64)
            Using fs As FileStream = New FileStream(fileName, CType(IIf(overwrite = True, System.IO.FileMode.Create, System.IO.FileMode.CreateNew), System.IO.FileMode))
                fs.Write(bytes, 0, bytes.Length)
                fs.Close()
            End Using

        Catch ex As Exception

            Throw Logger.LogException_LogOnly(ex, "")

        Finally

            Logger.Log("Exit")

        End Try
    End Sub

#End Region

#Region "Encryption"

    ''' <summary>
    ''' Frames data as STX (0x02), the data, ETX (0x03) and one check byte, which is the XOR of the
    ''' data bytes and ETX, skipping STX. For the single byte 0x31 the frame is 02 31 03 32, since
    ''' 0x31 XOR 0x03 is 0x32. Empty input is returned as it is, without a frame.
    ''' </summary>
    Public Function STX_ETX_LRC(data() As Byte) As Byte()
        '   https://www.cpcsales.com/datasheet/errordetection.pdf

        Dim upper As Integer = data.GetUpperBound(0)
        If upper = -1 Then Return data

        ' The upper bound upper + 3 makes room for STX, ETX and the check byte around the upper +
        ' 1 data bytes; the check byte's slot is still 0 while LRC runs and lies outside its range
        ' anyway.
        Dim newData(upper + 3) As Byte

        newData(0) = &H2

        '   STX (STartX)
        For x As Integer = 0 To upper
            newData(x + 1) = data(x)
        Next

        '   ETX (ETX)
        newData(upper + 2) = &H3

        '   LRC (Longitudinal Redundancy Check)
        newData(upper + 3) = LRC(newData, 1, 1)

        Return newData
    End Function

    ''' <summary>
    ''' Builds the same frame as STX_ETX_LRC but ends the block with ETB, byte 23 (0x17), which the
    ''' check byte also covers. IsSTX_ETX_LRC and RemoveSTX_ETX_LRC accept only the ETX form.
    ''' </summary>
    Public Function STX_ETB_LRC(data() As Byte) As Byte()
        '   https://www.cpcsales.com/datasheet/errordetection.pdf

        Dim upper As Integer = data.GetUpperBound(0)
        If upper = -1 Then Return data

        Dim newData(upper + 3) As Byte

        newData(0) = &H2

        '   STX (STartX)
        For x As Integer = 0 To upper
            newData(x + 1) = data(x)
        Next

        '   ETB(End of TransBlock)
        newData(upper + 2) = 23

        '   LRC (Longitudinal Redundancy Check)
        newData(upper + 3) = LRC(newData, 1, 1)

        Return newData
    End Function

    ''' <summary>
    ''' A frame needs at least STX, one data byte, ETX and the check byte. The check byte is
    ''' recomputed over everything between STX and itself, the same range STX_ETX_LRC used to build
    ''' it.
    ''' </summary>
    Public Function IsSTX_ETX_LRC(data() As Byte) As Boolean
        '   https://www.cpcsales.com/datasheet/errordetection.pdf

        If data.Length < 4 Then Return False
        If data(0) <> &H2 Then Return False    '   STX
        If data(data.Length - 2) <> &H3 Then Return False
        If data(data.Length - 1) <> LRC(data, 1, 1) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Validates the frame first, then copies the bytes between STX and ETX. For 02 31 03 32, upper
    ''' is 3, the result has upper - 2 = 1 byte, and that byte is 0x31.
    ''' </summary>
    Public Function RemoveSTX_ETX_LRC(data() As Byte) As Byte()
        '   https://www.cpcsales.com/datasheet/errordetection.pdf

        If Not IsSTX_ETX_LRC(data) Then Throw New Exception("Invalid Data Framing")

        Dim upper As Integer = data.GetUpperBound(0)

        Dim newData(upper - 3) As Byte

        For x As Integer = 0 To upper - 3
            newData(x) = data(x + 1)
        Next

        Return newData
    End Function

    ''' <summary>
    ''' XORs the bytes from leftOffset through the last index minus rightOffset. The default 1, 1
    ''' skips the first and last bytes, which in a frame are STX and the check byte, and an empty
    ''' range gives 0.
    ''' </summary>
    Public Function LRC(data() As Byte, Optional leftOffset As Integer = 1, Optional rightOffset As Integer = 1) As Byte
        '   https://www.cpcsales.com/datasheet/errordetection.pdf

        Dim result As Byte = 0

        For x As Integer = leftOffset To data.GetUpperBound(0) - rightOffset
            result = result Xor data(x)
        Next

        Return result
    End Function

    ''' <summary>
    ''' ASCII encoding turns each non-ASCII character into "?", so texts that differ only in such
    ''' characters hash the same.
    ''' </summary>
    Public Function MD5(ByVal text As String) As String
        Return MD5(System.Text.Encoding.ASCII.GetBytes(text))
    End Function

    ''' <summary>
    ''' Writes two uppercase hex digits per byte, giving 32 characters for the 16-byte digest.
    ''' </summary>
    Public Function MD5(ByVal data() As Byte) As String
        Dim hashData() As Byte = System.Security.Cryptography.MD5.Create().ComputeHash(data)

        Dim hash As New Text.StringBuilder(hashData.Length)
        For i As Integer = 0 To hashData.Length - 1
            hash.Append(hashData(i).ToString("X2"))
        Next

        Return hash.ToString()
    End Function

    ''' <summary>
    ''' Hashes the file stream from its start and returns lowercase hex; ToHex and
    ''' RemoveHexWhitespace build the text.
    ''' </summary>
    Public Function SHA1(ByVal fileName As String) As String
        Using FS As FileStream = IO.File.OpenRead(fileName)
            FS.Position = 0

            Using sha As System.Security.Cryptography.SHA1 = System.Security.Cryptography.SHA1.Create
                Dim Result As String = sha.ComputeHash(FS).ToHex.RemoveHexWhitespace
                FS.Close()
                Return Result.ToLower
            End Using
        End Using
    End Function

    Public Function SHA256(ByVal fileName As String) As String
        Using FS As FileStream = IO.File.OpenRead(fileName)
            FS.Position = 0

            Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create
                Dim Result As String = sha.ComputeHash(FS).ToHex.RemoveHexWhitespace
                FS.Close()
                Return Result.ToLower
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Unlike the file overload, this result is not lowercased, so its letter case is whatever
    ''' ToHex produces.
    ''' </summary>
    Public Function SHA256(ByVal data() As Byte) As String
        Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create
            Dim Result As String = sha.ComputeHash(data).ToHex.RemoveHexWhitespace
            Return Result
        End Using
    End Function

#End Region

#Region "Masking"

    ''' <summary>
    ''' Hides credit card numbers and other sensitive data
    ''' </summary>
    ''' <param name="text">Text</param>
    ''' <returns></returns>
    <DebuggerStepThrough>
    Public Function MaskSensitiveData(ByVal text As String, Optional basicOnly As Boolean = False) As String

        ' Nothing gives "". Otherwise the text is masked in passes: card numbers first, then long
        ' digit runs just after a card, then CVV values unless basicOnly is set.
        If text Is Nothing Then Return ""

        '   Hide Credit Card
        Dim MatchCollection As MatchCollection = Regex.Matches(text, "([0-9]|[0-9] ){13,19}")
        ' A candidate is 13 to 19 digits, each optionally followed by one space, so numbers
        ' written in groups of four are caught. Once its spaces are removed, a candidate is masked
        ' only if it is all digits and passes solvodexValidate.CreditCard.LuhnCheck.
        For Each m As Match In MatchCollection
            Dim CCNumber As String = m.Value.Replace(" ", "")

            If IsNumeric_0to9(CCNumber) AndAlso solvodexValidate.CreditCard.LuhnCheck(CCNumber) Then

                ' Looks up to 50 characters past the card for a further run of 16 or more digits
                ' or spaces. The card digits are removed from that window first, and each
                ' remaining run of 16 or more digits is replaced by the same number of x's.
                For Each cm As Match In Regex.Matches(text, m.Value & ".{1,50}[0-9 ]{16,99}")

                    For Each cc As Match In Regex.Matches(cm.Value.Replace(CCNumber, ""), "[0-9]{16,99}")
                        text = text.Replace(cc.Value, New String("x"c, cc.Value.Length))
                    Next

                Next

                ' The card keeps its first six and last four digits, the middle becomes x's and
                ' its spaces are dropped, so a 16-digit number becomes six digits, six x's and
                ' four digits.
                text = text.Replace(m.Value, Left(CCNumber, 6) & Replace0to9(Mid(CCNumber, 7, CCNumber.Length - 6 - 4), "x") & Right(CCNumber, 4))
            End If
        Next

        If basicOnly = False Then

            '   CVV/CVW
            Dim Items As New List(Of String) From {"cvv \= N'", "cv=", "cvv=", "cvv"":""", "cv"":""", """xData"":"""}
            ' Each marker is used as a lookbehind, so the 3 or 4 digits right after it are found
            ' in any letter case and their digits turned into x's: cvv=123 becomes cvv=xxx. When a
            ' marker is absent the match is empty and the text stays as it was.
            For Each m As String In Items
                Dim CVV As String = "(?i)(?<=" & m & ")\d{3,4}"
                text = Regex.Replace(text, Regex.Match(text, CVV).Value, Regex.Replace(Regex.Match(text, CVV).Value, "\d", "x"))
            Next
        End If

        Return text
    End Function

    ''' <summary>
    ''' Decides how many characters stay visible and leaves the masking to xMask.MaskString. At the
    ''' start it shows none, the first character, or the first six; six applies only to values of 13
    ''' or more characters and wins over showFirstDigit. At the end it shows four or six. A 16-digit
    ''' card with showBin keeps six leading and four trailing characters.
    ''' </summary>
    Public Function MaskedCCorAccountNumber(ccOrAccount As String, showFirstDigit As Boolean, Optional showBin As Boolean = False, Optional showLastSix As Boolean = False) As String
        If ccOrAccount = "" Then Return ""

        Dim startLength As Integer = 0
        If showFirstDigit = True Then startLength = 1
        If showBin = True AndAlso ccOrAccount.Length >= 13 Then startLength = 6

        Dim endLength As Integer = 4
        If showLastSix Then endLength = 6

        Return xMask.MaskString(ccOrAccount, startLength, endLength)
    End Function

    <Obsolete>
    Public Function MaskedCCorAccountNumber_Old(ccOrAccount As String, showFirstDigit As Boolean, Optional showBin As Boolean = False, Optional showLastSix As Boolean = False) As String
        '   xMask uses int index
        '   xMaskedCcOrAccount uses int hidden characters

        If ccOrAccount = "" Then Return ""

        If ccOrAccount.Length < 13 Then showBin = False

        Dim mk As New MaskedGiftCard
        If showFirstDigit Then
            mk.StartLength = 1
        End If

        If showBin Then
            mk.StartLength = 6
        End If

        If NzInt(mk.StartLength) = 0 Then
            mk.StartLength = 0
        End If

        If showLastSix Then
            mk.EndLength = 6
        End If

        ' A zero EndLength means showLastSix was off, so four trailing characters are shown.
        If NzInt(mk.EndLength) = 0 Then
            mk.EndLength = 4
        End If

        ' MaskStart is the 1-based position right after the shown start. For showFirstDigit with
        ' four shown at the end, StartLength is 1, EndLength 4, MaskStart 2 and MaskEnd 5, so
        ' "1234567890" gives "1xxxxx7890". \w hides letters as well as digits.
        mk.MaskStart = mk.StartLength + 1
        mk.MaskEnd = mk.StartLength + mk.EndLength

        If mk.StartLength = 0 Then mk.MaskEnd += 1

        If ccOrAccount.Length > mk.MaskEnd - 1 Then
            Return Mid(ccOrAccount, 1, mk.StartLength) & Regex.Replace(Mid(ccOrAccount, mk.MaskStart, ccOrAccount.Length - mk.StartLength - mk.EndLength), "\w", "x") & Right(ccOrAccount, mk.EndLength)
        ElseIf ccOrAccount.Length > 4 Then
            Return Regex.Replace(Mid(ccOrAccount, mk.MaskStart, ccOrAccount.Length - mk.MaskEnd), "\w", "x") & Right(ccOrAccount, mk.EndLength)
        Else
            Return Right(ccOrAccount, mk.EndLength)
        End If
    End Function

#End Region

#Region "System"

    Public Function ApplicationVersion() As String
        Return MyApplicationInfo.Version.ToString
    End Function

    Public Function ApplicationDirectoryPath() As String
        Return MyApplicationInfo.DirectoryPath
    End Function

    <DebuggerStepThrough>
    Public Function ApplicationProductName() As String
        Return MyApplicationInfo.ProductName
    End Function

    ''' <summary>
    ''' Joins the parts under the machine-wide application data folder. As Path.Combine does, an
    ''' empty filename adds nothing, and a rooted folder argument replaces the base path.
    ''' </summary>
    Public Function ProgramDataPath(folder As String, Optional filename As String = "") As String
        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), folder, filename)
    End Function

    ''' <summary>
    ''' Uses the current user's roaming application data folder. With addClientName and a filename,
    ''' the CLIENTNAME value and a dot go in front of the file name, so PC7 and log.txt give
    ''' PC7.log.txt; when the variable is unset nothing is added.
    ''' </summary>
    Public Function UserDataPath(folder As String, Optional filename As String = "", Optional addClientName As Boolean = False) As String
        Dim clientName As String = ""
        If addClientName AndAlso filename <> "" Then clientName = ralroRex.IIfNotNull("", ralroRex.ClientName(), ".")
        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), folder, clientName & filename)
    End Function

    ''' <summary>
    ''' Environment.GetEnvironmentVariable returns Nothing for an unset variable, so callers get
    ''' Nothing rather than "" in that case.
    ''' </summary>
    Public Function ClientName() As String
        Try
            Return Environment.GetEnvironmentVariable("CLIENTNAME")
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "")
            Return ""
        End Try
    End Function

    Public Function ProcessArchitecture() As String
        Return RuntimeInformation.ProcessArchitecture.ToString
    End Function

    <DebuggerStepThrough>
    Public Function ComputerName() As String
        ' Computed once: the machine name, plus ":" and the Lambda function name when one is set.
        ' Later changes are not seen.
        Static Value As String = Environment.MachineName & IIfNotNull(":", ralroRex.LambdaFunctionName, "")
        Return Value
    End Function

    <DebuggerStepThrough>
    Public Function Username() As String
        Select Case Environment.OSVersion.Platform
            Case PlatformID.Unix, PlatformID.MacOSX
                Return {Environment.UserDomainName, Environment.UserName}.ToJoin("\")
            Case Else
                Return System.Security.Principal.WindowsIdentity.GetCurrent().Name
        End Select
    End Function

    ''' <summary>
    ''' InStr gives 0 when there is no backslash, so Mid starts at 1 and the whole name is returned.
    ''' </summary>
    Public Function Username_WithoutDomain() As String
        Dim user As String = Username()
        Return Mid(user, InStr(user, "\") + 1)
    End Function

    Public Function UsernameDomain() As String
        Dim user As String = Username()
        Return Mid(user, 1, InStr(user, "\") - 1)
    End Function

    <DebuggerStepThrough>
    Public Function LambdaFunctionName() As String
        ' Read once; Nz turns an unset variable into "".
        Static _lambdaFunctionName As String = ralroRex.Nz(Environment.GetEnvironmentVariable("AWS_LAMBDA_FUNCTION_NAME"))
        Return _lambdaFunctionName
    End Function

    Public ReadOnly Property IsLambdaInstance As Boolean
        <DebuggerStepThrough>
        Get
            Static _IsLambdaInstance As Boolean = Environment.GetEnvironmentVariables.Contains("AWS_LAMBDA_FUNCTION_MEMORY_SIZE") '  AWS_LAMBDA_FUNCTION_NAME only set after referenced in bootstrapper
            Return _IsLambdaInstance
        End Get
    End Property

    Public ReadOnly Property IsGithubActions As Boolean
        <DebuggerStepThrough>
        Get
            ' Under Option Compare Text this = ignores case, so "TRUE" also counts; an unset
            ' variable gives False.
            Static _IsGithubActions As Boolean = Environment.GetEnvironmentVariable("GITHUB_ACTIONS") = "true"
            Return _IsGithubActions
        End Get
    End Property

    ''' <summary>
    ''' Rejection sampling keeps the result unbiased: values at or above the largest multiple of
    ''' maxValue are drawn again. For maxValue 10, UInteger.MaxValue mod 10 is 5, so limit is
    ''' 4294967290, and 0 to 4294967289 splits into equal shares for each digit. maxValue must be
    ''' positive; 0 divides by zero.
    ''' </summary>
    Private Function CryptoRandomNext(rng As System.Security.Cryptography.RandomNumberGenerator, maxValue As Integer) As Integer
        Dim buffer(3) As Byte
        Dim limit As UInteger = UInteger.MaxValue - (UInteger.MaxValue Mod CUInt(maxValue))
        Dim value As UInteger
        Do
            rng.GetBytes(buffer)
            value = BitConverter.ToUInt32(buffer, 0)
        Loop While value >= limit
        Return CInt(value Mod CUInt(maxValue))
    End Function

    ''' <summary>
    ''' Returns length digits as text with leading zeros kept; a length of 0 or less gives "".
    ''' </summary>
    Public Function RandomNumber(length As Integer) As String
        Const Chars As String = "0123456789"

        Threading.Thread.Sleep(20)

        Dim builder As New Text.StringBuilder
        Using rng As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
            For i As Integer = 1 To length
                Dim idx As Integer = CryptoRandomNext(rng, Chars.Length)
                builder.Append(Chars.Substring(idx, 1))
            Next
        End Using

        Return builder.ToString
    End Function

    ''' <summary>
    ''' Draws each character from a pool of 62 letters and digits.
    ''' </summary>
    Public Function RandomString(length As Integer, Optional specialCharacters As Boolean = True) As String
        '   NLog Filtering Unsuppor Special Characters: {, }, \

        Dim Chars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789"
        ' The added punctuation raises the pool to 83 characters and leaves out braces.
        If specialCharacters Then Chars &= ";[]!@#$%&*()-_/*?<>\~"

        Threading.Thread.Sleep(20)

        Dim builder As New Text.StringBuilder
        Using rng As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
            For i As Integer = 1 To length
                Dim idx As Integer = CryptoRandomNext(rng, Chars.Length)
                builder.Append(Chars.Substring(idx, 1))
            Next
        End Using

        Return builder.ToString
    End Function

    ''' <summary>
    ''' Returns Lambda current date time [Eastern Standard]
    ''' </summary>
    ''' <returns>DateTime</returns>
    <DebuggerStepThrough>
    Public Function NowLambda() As DateTime
        ' On Lambda or GitHub Actions the result is UTC converted to Eastern time; anywhere else
        ' it is the machine's local time.
        If IsLambdaInstance OrElse IsGithubActions Then Return ralroRex.NowEastern()
        Return DateTime.Now
    End Function

    <DebuggerStepThrough>
    Public Function TodayLambda() As DateTime
        ' Midnight of NowLambda's day, so it follows the same choice of zone.
        Return ralroRex.NowLambda.Date
    End Function

    ''' <summary>
    ''' Gets Eastern Standard Time
    ''' </summary>
    ''' <returns>Date in Eastern Standard Time</returns>
    Public Function NowEastern() As DateTime

        ' Tries the Windows zone ID first and, if it is not found, the IANA ID used on Linux and
        ' macOS; any other failure is logged and thrown.
        Try

            ' The Eastern zone includes daylight saving, so the offset from UTC is five or four
            ' hours depending on the date.
            Return TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, TimeZoneInfo.FindSystemTimeZoneById("Eastern Standard Time"))

        Catch ex As TimeZoneNotFoundException

            Return TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, TimeZoneInfo.FindSystemTimeZoneById("America/New_York"))

        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        End Try

    End Function

    ''' <summary>
    ''' Gets Eastern Standard Time
    ''' </summary>
    ''' <returns>Date in Eastern Standard Time</returns>
    Public Function UtcToEastern(utcDate As Date) As DateTime

        ' ConvertTimeFromUtc throws ArgumentException for a Date whose Kind is Local, so pass a
        ' Utc or Unspecified value.
        Try

            Return TimeZoneInfo.ConvertTimeFromUtc(utcDate, TimeZoneInfo.FindSystemTimeZoneById("Eastern Standard Time"))

        Catch ex As TimeZoneNotFoundException

            Return TimeZoneInfo.ConvertTimeFromUtc(utcDate, TimeZoneInfo.FindSystemTimeZoneById("America/New_York"))

        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        End Try

    End Function

    ''' <summary>
    ''' Throws Exception_Info rather than OperationCanceledException, so code that catches only the
    ''' latter will not see it.
    ''' </summary>
    Public Sub xThrowIfCancellationRequested(token As Threading.CancellationToken)
        If token.IsCancellationRequested Then Throw New Exception_Info("Cancellation Requested")
    End Sub

    ''' <summary>
    ''' Each overload wraps the action in a task that is created but not started and hands the same
    ''' token to both the task and the action. Cancelling before start keeps the task from running;
    ''' after start, the action has to watch the token itself to stop.
    ''' </summary>
    Public Sub InvokeTimeout(A As Action(Of Threading.CancellationToken), timeout As Integer)
        Dim cts As New Threading.CancellationTokenSource
        InvokeTimeout(New Threading.Tasks.Task(Sub() A(cts.Token), cts.Token), timeout, cts)
    End Sub

    Public Sub InvokeTimeout(Of T)(A As Action(Of T, Threading.CancellationToken), param As T, timeout As Integer)
        Dim cts As New Threading.CancellationTokenSource
        InvokeTimeout(New Threading.Tasks.Task(Sub() A(param, cts.Token), cts.Token), timeout, cts)
    End Sub

    Public Sub InvokeTimeout(Of T1, T2)(A As Action(Of T1, T2, Threading.CancellationToken), param1 As T1, param2 As T2, timeout As Integer)
        Dim cts As New Threading.CancellationTokenSource
        InvokeTimeout(New Threading.Tasks.Task(Sub() A(param1, param2, cts.Token), cts.Token), timeout, cts)
    End Sub

    Public Sub InvokeTimeout(Of T1, T2, T3)(A As Action(Of T1, T2, T3, Threading.CancellationToken), param1 As T1, param2 As T2, param3 As T3, timeout As Integer)
        Dim cts As New Threading.CancellationTokenSource
        InvokeTimeout(New Threading.Tasks.Task(Sub() A(param1, param2, param3, cts.Token), cts.Token), timeout, cts)
    End Sub

    ''' <summary>
    ''' Starts the task and waits up to timeout milliseconds; -1 waits forever. On timeout the token
    ''' is cancelled and Exception_Info is thrown while the task may still be running. An exception
    ''' from the action surfaces from Wait as an AggregateException and is logged and rethrown
    ''' through the Catch.
    ''' </summary>
    Public Sub InvokeTimeout(T As Threading.Tasks.Task, timeout As Integer, cts As Threading.CancellationTokenSource)
        Try
            Logger.Log("Enter")

            T.Start()
            T.Wait(timeout)

            If Not T.IsCompleted Then
                cts.Cancel()
                Throw New Exception_Info(ralroRex.F("Operation timed out (I{0})", timeout))
            End If

        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

#End Region

#Region "Data"

    ''' <summary>
    ''' Reads the whole file, drops one leading CRLF, collapses blank lines, optionally drops the
    ''' first line and removes each apostrophe before parsing. The first remaining line becomes the
    ''' header, with every column typed String. An empty file gives an empty table named DT1.
    ''' </summary>
    Public Function CSVToDataTable(FullFilePath As String, RemoveFirstLine As Boolean, AppendExtraFieldsToLast As Boolean) As DataTable
        Dim ContentsOfFileRead As String = IO.File.ReadAllText(FullFilePath)
        If ContentsOfFileRead.IsNullOrEmpty Then Return New DataTable("DT1")

        If ContentsOfFileRead.Substring(0, 2) = vbCrLf Then ContentsOfFileRead = ContentsOfFileRead.Substring(2)

        ContentsOfFileRead = ralroRex.NormalizeCrLf(ContentsOfFileRead)

        Dim FileText As String
        If RemoveFirstLine Then
            Dim FirstBreak As Integer = ContentsOfFileRead.IndexOf(vbCrLf)
            ' With no line break the whole text was the first line, so nothing remains to parse.
            FileText = If(FirstBreak = -1, "", ContentsOfFileRead.Substring(FirstBreak + 2))
        Else
            FileText = ContentsOfFileRead
        End If

        FileText = FileText.Replace("'", "")

        Dim DT As New DataTable("DT1")

        Using PF As New Microsoft.VisualBasic.FileIO.TextFieldParser(New MemoryStream(Text.Encoding.UTF8.GetBytes(FileText)))
            PF.TextFieldType = FileIO.FieldType.Delimited
            ' Trim(", ") leaves a single comma as the delimiter; quoted fields may contain commas.
            PF.Delimiters = {Trim(", ")}
            PF.HasFieldsEnclosedInQuotes = True

            Dim LineNumber As Integer = 0

            Do Until PF.EndOfData
                LineNumber += 1

                If LineNumber = 1 Then

                    For Each Header As String In PF.ReadFields
                        ' Duplicate header names make Columns.Add throw DuplicateNameException.
                        DT.Columns.Add(Header, Type.GetType("System.String"))
                    Next

                Else
                    Dim NewRow As String() = PF.ReadFields

                    ' A row with fewer fields than columns leaves the rest at their defaults. With
                    ' AppendExtraFieldsToLast, extra fields are folded into the last column, so
                    ' with 3 columns the fields a, b, c, d, e become a, b and "c, d, e". Without
                    ' the flag a longer row makes Rows.Add throw ArgumentException.
                    If AppendExtraFieldsToLast Then
                        If NewRow.Length > DT.Columns.Count Then
                            Dim NewRow_TEMP(), ColumnValue, StoredColumnValue As String

                            ' Walks from the last field down to the column count, appending each
                            ' field to the one before it, so the merged text gathers in the last
                            ' column's slot in its original order.
                            For I As Integer = NewRow.Length - 1 To DT.Columns.Count Step -1
                                ColumnValue = NewRow(I)
                                StoredColumnValue = NewRow(I - 1)

                                NewRow(I - 1) &= ", " & NewRow(I)
                                NewRow(I) = ""

                            Next

                            ReDim NewRow_TEMP(DT.Columns.Count - 1)

                            For I As Integer = 0 To DT.Columns.Count - 1
                                NewRow_TEMP(I) = NewRow(I)
                            Next

                            DT.Rows.Add(NewRow_TEMP)
                        Else
                            DT.Rows.Add(NewRow)
                        End If
                    Else
                        DT.Rows.Add(NewRow)
                    End If

                End If
            Loop

            PF.Close()
        End Using

        Return DT
    End Function

    ''' <summary>
    ''' The first line is a header, repeated at the top of each output file, and every numberOfLines
    ''' data lines go to 1.txt, 2.txt and so on. The final write always runs, so 5 data lines with
    ''' numberOfLines 2 give three files holding 2, 2 and 1 lines, and 4 data lines give a 3.txt
    ''' holding only the header.
    ''' </summary>
    Public Sub SplitFile(inputFile As String, numberOfLines As Integer, outputPath As String)

        Try
            Logger.Log("Enter")

            Using sr As New IO.StreamReader(inputFile)
                Dim header As String = sr.ReadLine
                Dim output As New Text.StringBuilder
                output.AppendLine(header)

                ' The folder is created before the first write; existing files with the same
                ' numbered names are overwritten.
                If IO.Directory.Exists(outputPath) = False Then IO.Directory.CreateDirectory(outputPath)

                Dim fileCount As Integer = 1, lineCount As Integer = 0
                Do While sr.EndOfStream = False
                    Dim line As String = sr.ReadLine
                    output.AppendLine(line)

                    lineCount += 1
                    If lineCount = numberOfLines Then

                        IO.File.WriteAllText(IO.Path.Combine(outputPath, String.Format("{0}.txt", fileCount)), output.ToString)

                        fileCount += 1
                        lineCount = 0
                        output.Clear()
                        output.AppendLine(header)

                    End If
                Loop

                IO.File.WriteAllText(IO.Path.Combine(outputPath, String.Format("{0}.txt", fileCount)), output.ToString)
            End Using

        Catch ex As Exception

            Logger.LogException_LogOnly(ex, "")
            Throw

        Finally

            Logger.Log("Exit")

        End Try
    End Sub

#End Region

#Region "System: Get Unique IDs"

    ''' <summary>
    ''' Counts tenths of a second since midnight on the NowLambda clock, padded to six digits (the
    ''' largest, 863999, still fits), and appends xRight(1) of the managed thread ID. At 01:00:00
    ''' the count part is 036000.
    ''' </summary>
    Public Function GetDailyUniqueID() As String

        Dim i As String = ((NowLambda().Subtract(TodayLambda).TotalSeconds) * 10).ToString("000000")
        Dim Suffix As String = Threading.Thread.CurrentThread.ManagedThreadId.ToString.xRight(1)

        Return i & Suffix

    End Function

    ''' <summary>
    ''' Asks the service for a counter under a key made of Service and the NowLambda date as
    ''' yyyyMMdd, so each day has its own key. At most two requests are made: a reply whose
    ''' xRight(Length) text does not parse as a Long throws at once, a value of 0 tries again, and
    ''' two zeros throw. The result is left-padded with zeros, so 42 with Length 4 gives 0042.
    ''' </summary>
    Public Function GetDailyUniqueID(Service As String, Length As Integer, URL As String) As String

        Try
            Logger.Log("Enter")

            For I As Integer = 1 To 2

                Dim Result As String = GetServiceUniqueID(F("{0}_{1}", Service, NowLambda.ToString("yyyyMMdd")), URL)
                Logger.Log("Result: " & Result)

                Dim ID As Long

                If Long.TryParse(Result.xRight(Length), ID) = False Then Throw New Exception("Unable to obtain ID (1)")
                Logger.Log("ID: " & ID)

                ' ID <> Nothing compares against the Long default, 0.
                If ID <> Nothing Then Return ID.ToString.PadLeft(Length, "0"c)

            Next

            Throw New Exception("Unable to obtain ID (2)")

        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")

        Finally
            Logger.Log("Exit")
        End Try

    End Function

    ''' <summary>
    ''' Uses the same retry and padding as the daily overload, but passes Service on as the key
    ''' unchanged.
    ''' </summary>
    Public Function GetServiceUniqueID(Service As String, Length As Integer, URL As String) As String

        Try
            Logger.Log("Enter")

            For i As Integer = 1 To 2

                Dim Result As String = GetServiceUniqueID(Service, URL)
                Logger.Log("Result: " & Result)

                Dim ID As Long

                If Long.TryParse(Result.xRight(Length), ID) = False Then Throw New Exception("Unable to obtain ID (1)")
                Logger.Log("ID: " & ID)

                If ID <> Nothing Then Return ID.ToString.PadLeft(Length, "0"c)

            Next

            Throw New Exception("Unable to obtain ID (2)")

        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")

        Finally
            Logger.Log("Exit")
        End Try

    End Function

    ''' <summary>
    ''' Sends the JSON of a one-entry dictionary, mapping "Service" to the given name, to URL
    ''' through xWeb.UploadString with the arguments shown, and returns the reply text.
    ''' </summary>
    Private Function GetServiceUniqueID(Service As String, URL As String) As String

        Try

            Logger.Log("Enter")

            Dim Data As New solvodexDictionary("Service", Service)

            Return xWeb.UploadString(URL, Data.ToJSON, "text/plain", 60000, False, "", False)

        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")

        Finally
            Logger.Log("Exit")
        End Try
    End Function

#End Region

#Region "GenerateShortURL"

    ''' <summary>
    ''' url is the prefix of both the request and the returned link, so it must end with its
    ''' separator. The request goes to url plus ShortUrl/CreateLink and the dictionary's query text,
    ''' and the link returned is url plus s/ and the Link token. A Result token other than "A"
    ''' throws with the reply's Error text.
    ''' </summary>
    Public Function GenerateShortUrl(url As String, longUrl As String) As String
        Try
            Logger.Log("Enter")

            Dim Data As New solvodexDictionary

            Data.Add("TargetUrl", longUrl)
            Dim Response As String = xWeb.DownloadString(url & "ShortUrl/CreateLink?" & Data.ToString, "", 60000, "", "", "", False)
            Logger.Log(Response)

            Dim JO As JObject = JObject.Parse(Response)

            If JO.SelectToken("Result").ToString <> "A" Then Throw New Exception(JO.SelectToken("Error").ToString)

            Return url & "s/" & JO.SelectToken("Link").ToString

        Catch ex As Exception
            Throw Logger.LogException(ex, "")

        Finally
            Logger.Log("Exit")
        End Try
    End Function

#End Region

#Region "xAssert"

    ''' <summary>
    ''' Counts the characters in value that equal ch.
    ''' </summary>
    Public Function CountCharacter(value As String, ch As Char) As Integer
        Return value.Count(Function(c As Char) c = ch)
    End Function

#End Region

#Region "Environment"

    ''' <summary>
    ''' VB's = treats Nothing as "", so an unset variable and an empty one both throw. The name and
    ''' value are logged before the check.
    ''' </summary>
    Public Function GetEnvironmentVariable_Required(variableName As String) As String
        Try
            Dim result As String = Environment.GetEnvironmentVariable(variableName)
            Logger.Log($"{variableName}: {result}")

            If result = "" Then Throw New Exception($"Required: {variableName}")
            Return result

        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        End Try
    End Function

#End Region

#Region "DataView: Save as HTML"

    Public Function GetSummaryTableHtml_GrayTheme(DT As DataTable, Optional TableHeaderText As String = "Summary", Optional MoneyFields() As String = Nothing, Optional ColumnList() As String = Nothing, Optional ShowColumnList As Boolean = False, Optional TableWidth As String = "") As String
        Return GetSummaryTableHtml_GrayTheme(DT.DefaultView, TableHeaderText, MoneyFields, ColumnList, ShowColumnList, TableWidth)
    End Function

    Public Function GetSummaryTableHtml_GrayTheme(DV As DataView, Optional TableHeaderText As String = "Summary", Optional MoneyFields() As String = Nothing, Optional ColumnList() As String = Nothing, Optional ShowColumnList As Boolean = False, Optional TableWidth As String = "") As String
        ' The gray theme sets a 3px silver border, left alignment, a gray title row and a silver
        ' column-name row, and always includes column names.
        Return DataViewToHTML(DV, ColumnList, ShowColumnList, MoneyFields, TableWidth, "", "", TableHeaderText, "solid 3px Silver", "left", "Gray", "Silver", "", "", True)
    End Function

    Public Function GetTableHtml_GrayTheme(DT As DataTable, Optional MoneyFields() As String = Nothing) As String
        Return GetTableHtml_GrayTheme(DT.DefaultView, MoneyFields)
    End Function

    Public Function GetTableHtml_GrayTheme(DV As DataView, Optional MoneyFields() As String = Nothing) As String
        ' Same theme with no title row and no column filter.
        Return DataViewToHTML(DV, Nothing, False, MoneyFields, "", "", "", "", "solid 3px Silver", "left", "Gray", "Silver", "", "", True)
    End Function

    Public Function DataTableToHTML(DT As DataTable,
                                    Optional ColumnList() As String = Nothing,
                                    Optional ShowColumnList As Boolean = False,
                                    Optional MoneyFields() As String = Nothing,
                                    Optional TableWidth As String = "",
                                    Optional FontFamily As String = "",
                                    Optional FontColor As String = "",
                                    Optional TableHeaderText As String = "",
                                    Optional BorderStyle As String = "",
                                    Optional AlignTable As String = "Left",
                                    Optional TableHeaderColor As String = "",
                                    Optional FirstRowColor As String = "",
                                    Optional AdditionalTableStyles As String = "",
                                    Optional AdditionalTableFormatting As String = "",
                                    Optional IncludeColumnNames As Boolean = True,
                                    Optional FontSize As String = "",
                                    Optional CellPadding As String = "5",
                                    Optional FirstColumnBold As Boolean = False,
                                    Optional FirstColumnNoWrap As Boolean = True) As String

        ' Passes every setting to DataViewToHTML for the table's default view, so that view's sort
        ' and filter apply.
        Return DataViewToHTML(DT.DefaultView, ColumnList, ShowColumnList, MoneyFields, TableWidth, FontFamily, FontColor, TableHeaderText, BorderStyle, AlignTable, TableHeaderColor, FirstRowColor, AdditionalTableStyles, AdditionalTableFormatting, IncludeColumnNames, FontSize, CellPadding, FirstColumnBold, FirstColumnNoWrap)

    End Function

    Public Function DataViewToHTML(DV As DataView,
                                   Optional ColumnList() As String = Nothing,
                                   Optional ShowColumnList As Boolean = False,
                                   Optional MoneyFields() As String = Nothing,
                                   Optional TableWidth As String = "",
                                   Optional FontFamily As String = "",
                                   Optional FontColor As String = "",
                                   Optional TableHeaderText As String = "",
                                   Optional BorderStyle As String = "",
                                   Optional AlignTable As String = "Left",
                                   Optional TableHeaderColor As String = "",
                                   Optional FirstRowColor As String = "",
                                   Optional AdditionalTableStyles As String = "",
                                   Optional AdditionalTableFormatting As String = "",
                                   Optional IncludeColumnNames As Boolean = True,
                                   Optional FontSize As String = "",
                                   Optional CellPadding As String = "5",
                                   Optional FirstColumnBold As Boolean = False,
                                   Optional FirstColumnNoWrap As Boolean = True) As String

        ' Builds one div holding one table: an optional title row, an optional column-name row,
        ' then one row per record in the view's order. Each title, name and cell text is
        ' HTML-encoded.
        Dim sb As New Text.StringBuilder

        sb.AppendFormat(F("<div align={0}{1}{0}>", """"c, AlignTable))
        ' In this template {0} is the quote character, {1} the width attribute, {2} font-family,
        ' {3} color, {4} the border (solid 1px Silver when empty), {5} extra text inside the style
        ' attribute, {6} extra attribute text after it, {7} the font size (x-small when empty) and
        ' {8} the cell padding.
        sb.AppendFormat(F("<table {1} cellpadding={0}{8}{0} cellspacing={0}0{0} style={0}border: {4}; font-size: {7}; {2} {3} {5}{0} {6}>",
                                                              """"c,
                                                              If(TableWidth <> "", F("width={0}{1}{0}", """"c, TableWidth), ""),
                                                              If(FontFamily <> "", F("font-family: {0};", FontFamily), ""),
                                                              If(FontColor <> "", F("color: {0};", FontColor), ""),
                                                              If(BorderStyle <> "", BorderStyle, "solid 1px Silver"),
                                                              AdditionalTableStyles,
                                                              AdditionalTableFormatting,
                                                              If(FontSize <> "", FontSize, "x-small"),
                                                              CellPadding))

        Dim StyleBlockNoWrap As String = F("style={0}white-space:nowrap;{0}", """"c)

        ' colspan uses the table's full column count, even when ColumnList hides some columns.
        If TableHeaderText <> "" Then sb.Append(F("<tr align={0}left{0} valign={0}top{0} {1}><th colspan={0}{2}{0}>{3}</th></tr>", """"c, If(TableHeaderColor <> "", F("style={0}background-color:{1}{0}", """"c, TableHeaderColor), ""), DV.Table.Columns.Count, WebUtility.HtmlEncode(TableHeaderText)))

        If IncludeColumnNames Then
            sb.Append(F("<tr align={0}left{0} valign={0}top{0} {1}>", """"c, If(FirstRowColor <> "", F("style={0}background-color:{1}{0}", """"c, FirstRowColor), "")))

            For Each DC As DataColumn In DV.Table.Columns
                ' With a ColumnList, a column shows when whether it is listed equals
                ' ShowColumnList: True shows only the listed columns, and False shows all but
                ' them. Names match case-sensitively.
                If ColumnList Is Nothing OrElse ColumnList.Contains(DC.ColumnName) = ShowColumnList Then sb.Append(F("<td {0}><b>{1}</b></td>", If(FirstColumnNoWrap AndAlso DC Is DV.Table.Columns(0), StyleBlockNoWrap, ""), WebUtility.HtmlEncode(DC.ColumnName)))
            Next

            sb.Append("</tr>")
        End If

        For Each Record As DataRowView In DV
            sb.Append(F("<tr align={0}left{0} valign={0}top{0}>", """"c))

            For Each DC As DataColumn In DV.Table.Columns
                If ColumnList Is Nothing OrElse ColumnList.Contains(DC.ColumnName) = ShowColumnList Then

                    Dim ColumnDataAsHtml As String
                    ' Money columns go through FormatCurrency in the current culture; an empty or
                    ' null value stays blank rather than becoming a zero amount.
                    If MoneyFields IsNot Nothing AndAlso MoneyFields.Contains(DC.ColumnName) Then
                        If Nz(Record.Item(DC.ColumnName)) = "" Then
                            ColumnDataAsHtml = ""
                        Else
                            ColumnDataAsHtml = WebUtility.HtmlEncode(FormatCurrency(Nz(Record.Item(DC.ColumnName))))
                        End If
                    Else
                        ColumnDataAsHtml = WebUtility.HtmlEncode(Nz(Record.Item(DC.ColumnName)))
                    End If

                    ' Bold and no-wrap apply to the table's first column whether or not ColumnList
                    ' shows it.
                    If FirstColumnBold AndAlso DC Is DV.Table.Columns(0) Then
                        ColumnDataAsHtml = F("<b>{0}</b>", ColumnDataAsHtml)
                    End If

                    sb.Append(F("<td {0}>{1}</td>", If(FirstColumnNoWrap AndAlso DC Is DV.Table.Columns(0), StyleBlockNoWrap, ""), ColumnDataAsHtml))

                End If
            Next

            sb.Append("</tr>")
        Next

        sb.Append("</table>")
        sb.Append("</div>")

        Return sb.ToString
    End Function

#End Region

#Region "ThreadSafeRandom"

    '   https://stackoverflow.com/questions/19270507/correct-way-to-use-random-in-multithread-application

    Private ReadOnly globalRandom As New Random
    ''' <summary>
    ''' System.Random must not be shared across threads, so each thread gets its own instance on
    ''' first use. Its seed is drawn from globalRandom under a lock, since that instance is itself
    ''' shared by every thread.
    ''' </summary>
    Private ReadOnly threadLocal As New Threading.ThreadLocal(Of Random)(Function() As Random
                                                                             Dim seed As Integer

                                                                             SyncLock globalRandom
                                                                                 seed = globalRandom.Next()
                                                                             End SyncLock

                                                                             Return New Random(seed)
                                                                         End Function)

    Public ReadOnly Property ThreadSafeRandom As Random

        Get
            Return threadLocal.Value
        End Get

    End Property

#End Region

End Module
