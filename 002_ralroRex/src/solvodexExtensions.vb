' Extension methods and helpers for strings, bytes, hex and Base64 text, bit flags, enums,
' DataTables, dictionaries, XML and JSON, exceptions, streams, retries and HTTP requests. Most
' members stand alone; they share only a few private helpers and some Static caches, such as the
' compiled regexes, the XML escape table and the attribute cache. Hex text from ToHex and
' ToHexNullPadRight uses dashes, spaces and angle brackets, and _RemoveHexWhitespace strips those
' again, so that text can go back through HexToBytes. Many methods pass failures through Logger
' and rethrow, and the retry helpers log each attempt with Logger.Log. Option Compare Text makes
' the =, <>, < and Select Case string comparisons here ignore case, which matters in
' IsEmptyZeroFalse, GetQueryString and Between.
Option Compare Text

Imports System.Collections.Concurrent
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Mail
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Every public member is a module-level function. Those marked Extension can be called on their
''' first argument, as in text.ToHex, while others such as ToChrW_Datawire or IsNullable are called
''' as plain functions.
''' </summary>
Public Module solvodexExtensions

#Region " Forwarded "

    ''' <summary>
    ''' Checks if HTTP_X_FORWARDED_FOR header is present.
    ''' </summary>
    Public Function UserHostAddress_Forwarded(forwardedFor As String, userHostAddress As String) As String
        ' The forwarded header is used only when the direct peer address passes IsLocalIP, that
        ' is, when the request came in through a local proxy. Otherwise the peer address itself is
        ' used. On any exception the unprocessed peer address is returned.
        Try
            ' Both raw inputs are logged on every call, before any choice is made.
            modLogger.Logger.Log($"UserHostAddress: {userHostAddress}, HTTP_X_FORWARDED_FOR: {forwardedFor}")

            Dim result As String

            ' IsNotNullOrWhiteSpace stops an empty or blank header from replacing a usable peer
            ' address.
            If IsLocalIP(userHostAddress) AndAlso IsNotNullOrWhiteSpace(forwardedFor) Then
                result = forwardedFor
            Else
                result = userHostAddress

                ' This message is logged whenever the header is not used, including plain requests
                ' that have neither a header nor a proxy.
                modLogger.Logger.Log("Unidentified Load Balancer.")
            End If

            ' A header may carry a comma-separated chain of addresses. The first trimmed entry
            ' containing a dot wins, which prefers an IPv4 entry over IPv6 ones. If no entry has a
            ' dot, the first entry is used.
            If result.Contains(",") Then
                Dim items = SplitTrimAll(result, ","c)
                result = items.FirstOrDefault(Function(x) x.Contains("."))
                If IsNullOrWhiteSpace(result) Then result = items.FirstOrDefault
            End If

            UserHostAddress_Forwarded = result

        Catch Ex As Exception
            modLogger.Logger.LogException(Ex, "")
            ' A failure anywhere above falls back to the peer address exactly as it was received.
            UserHostAddress_Forwarded = userHostAddress
        End Try
    End Function

    ''' <summary>
    ''' Checks if HTTP_X_FORWARDED_FOR header is present.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function UserHostAddress_Forwarded(Request As System.Web.HttpRequest) As String
        ' The header is read through ServerVariables under its HTTP_ server-variable name and
        ' handed, with the peer address, to the string overload.
        Return UserHostAddress_Forwarded(Request.ServerVariables("HTTP_X_FORWARDED_FOR"), Request.UserHostAddress)
    End Function


    ''' <summary>
    ''' Checks if HTTP_X_FORWARDED_FOR header is present.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function UserHostAddress_Forwarded(Request As System.Web.HttpRequestBase) As String
        ' Same selection as the HttpRequest overload, for code that receives the abstract
        ' HttpRequestBase.
        Return UserHostAddress_Forwarded(Request.ServerVariables("HTTP_X_FORWARDED_FOR"), Request.UserHostAddress)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function UrlScheme_Forwarded(Request As System.Web.HttpRequest) As String
        ' Passes the X-Forwarded-Proto server variable and the request's own URL scheme to Nz.
        ' Unlike UserHostAddress_Forwarded, no IsLocalIP check is made on the peer.
        Return Nz(Request.ServerVariables("HTTP_X_FORWARDED_PROTO"), Request.Url.Scheme)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function UrlPort_Forwarded(Request As System.Web.HttpRequest) As Integer
        ' Same pattern for the forwarded port, with NzInt receiving the header text and
        ' Request.Url.Port.
        Return NzInt(Request.ServerVariables("HTTP_X_FORWARDED_PORT"), Request.Url.Port)
    End Function


#End Region


#Region " Is "

    ''' <summary>
    ''' Returns True if the specified Ip Address is a valid local ip (i.e. 10.*, 172.16.*, 192.168.*, 127.0.0.1, ::1)
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function IsLocalIP(ip As String) As Boolean
        ' Matching is by textual prefix or exact text only, with no parsing of the address, so any
        ' string that begins with one of these prefixes counts as local.
        Try
            ' Under Option Compare Text a Nothing ip also equals "", so Nothing returns False here
            ' before StartsWith could throw.
            If ip = "" Then Return False

            If ip.StartsWith("10.") Then Return True
            If ip.StartsWith("172.16.") Then Return True
            If ip.StartsWith("192.168.") Then Return True
            If ip.StartsWith("127.0.0.1") Then Return True
            If ip = "::1" Then Return True

            Return False
        Catch Ex As Exception
            ' Errors are logged only, and the address is reported as not local.
            modLogger.Logger.LogException_LogOnly(Ex, "")
            Return False
        End Try
    End Function

#End Region


#Region " Pad "

    ''' <summary>
    ''' Pads the specified number with zeroes, until it reaches the specified length.
    ''' </summary>
    ''' <example>
    ''' Call (1).PadWithZeroesToLength(8) to return "00000001"
    ''' </example>
    <System.Runtime.CompilerServices.Extension()>
    Public Function PadWithZeroesToLength(ByVal numberToPad As Integer, ByVal desiredLengthOfNumber As Integer) As String
        ' PadLeft never truncates, so a number already longer than the length comes back whole:
        ' 12345 padded to 3 stays "12345".
        Return numberToPad.ToString.PadLeft(desiredLengthOfNumber, "0"c)
    End Function

#End Region


#Region " Math "


    <System.Runtime.CompilerServices.Extension()>
    Public Function Million(value As Integer) As Long
        ' CLng widens the value before the multiplication, so the arithmetic runs in Long: 3000
        ' gives 3,000,000,000, which would overflow Integer.
        Return CLng(value) * 1000 * 1000
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function Billion(value As Long) As Long
        ' Long arithmetic. Inputs above 9,223,372,036 overflow Long and raise OverflowException,
        ' since VB checks integer overflow by default.
        Return value * 1000 * 1000 * 1000
    End Function

#End Region


#Region " Conversions "

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToInt(value As Boolean) As Integer
        ' False maps to 0 and True to 1, unlike CInt(True), which gives -1 in VB.
        If value = False Then Return 0
        Return 1
    End Function


    <System.Runtime.CompilerServices.Extension()>
    Public Function ToIntString(value As Boolean) As String
        ' Gives "0" or "1".
        Return ToInt(value).ToString
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToEnumBoolean(value As Boolean) As solvodexCore.EnumBoolean
        ' True is mapped by name: ToEnumItem parses "True" ignoring case, so EnumBoolean must have
        ' a member of that name, or the call throws after logging.
        If value = False Then Return solvodexCore.EnumBoolean.False
        Return ToEnumItem(Of solvodexCore.EnumBoolean)(value.ToString)
    End Function

#End Region


#Region " Bit Operations "

    <System.Runtime.CompilerServices.Extension()>
    Public Sub RemoveBits(ByRef byteToModify As Byte, bits As Byte)
        ' x Xor (x And bits) clears exactly those bits of bits that are set in x, the same result
        ' as x And Not bits: 1101 with bits 0101 gives 1000.
        byteToModify = (byteToModify Xor (byteToModify And bits))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub AddBits(ByRef byteToModify As Byte, bits As Byte)
        ' Sets every bit that is set in bits and leaves the others as they were.
        byteToModify = (byteToModify Or bits)
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Function ContainsBits(ByRef byteToCheck As Byte, bits As Byte) As Boolean
        ' True only when every bit of bits is set: 0110 contains 0100 but not 0101. A bits value
        ' of 0 always gives True.
        Return (byteToCheck And bits) = bits
    End Function

    ''' <summary>
    ''' Use Index of 1 for first bit.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function HasBitSet(input As Byte, index As Integer, Optional asLittleEndian As Boolean = False) As Boolean
        ' By default index 1 is the most significant bit, so index 1 tests mask 128 and index 8
        ' tests mask 1. asLittleEndian reverses this, so index 1 tests mask 1.
        If index < 1 OrElse index > 8 Then Throw New System.ArgumentOutOfRangeException("Invalid: Index (" & index & ")")
        If asLittleEndian = True Then
            Return (input And CInt(2 ^ (index - 1))) > 0
        Else
            Return (input And CInt(2 ^ (8 - index))) > 0
        End If
    End Function

    ''' <summary>
    ''' Use Index of 1 for first bit.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub TurnBitOn(ByRef input As Byte, index As Integer, Optional asLittleEndian As Boolean = False)
        ' Uses the same index-to-mask mapping as HasBitSet: index 2 sets mask 64 by default and
        ' mask 2 with asLittleEndian.
        If index < 1 OrElse index > 8 Then Throw New System.ArgumentOutOfRangeException("Invalid: Index (" & index & ")")
        If asLittleEndian = True Then
            input = input Or CInt(2 ^ (index - 1))
        Else
            input = input Or CInt(2 ^ (8 - index))
        End If
    End Sub

    ''' <summary>
    ''' Use Index of 1 for first bit.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub TurnBitOff(ByRef input As Byte, index As Integer, Optional asLittleEndian As Boolean = False)
        ' Clears the bit with an And against the inverted mask: index 1 uses 255 - 128 = 127 by
        ' default and 255 - 1 = 254 with asLittleEndian.
        If index < 1 OrElse index > 8 Then Throw New System.ArgumentOutOfRangeException("Invalid: Index (" & index & ")")
        If asLittleEndian = True Then
            input = input And CByte(255 - 2 ^ (index - 1))
        Else
            input = input And CByte(255 - 2 ^ (8 - index))
        End If
    End Sub


#End Region


#Region " Byte Array/Hex "

#Region " ToByteArray "

    'Ported from C#
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToByteArray(hexData As IEnumerable(Of Char)) As Byte()
        ' Count walks the sequence once and the For Each walks it again, so hexData must give the
        ' same characters on both passes, as a string or an array does.
        Dim length As Integer = hexData.Count

        ' Separators are not stripped here, so dashed text such as ToHex output has to go through
        ' RemoveHexWhitespace first, or GetByteValue rejects the dash.
        If length Mod 2 = 1 Then
            Throw New InvalidOperationException("Hex data cannot have an odd number of digits")
        End If

        ' length >> 1 halves the digit count, so six digits give a three-byte array.
        Dim bytes As Byte() = New Byte((length >> 1) - 1) {}
        Dim count As Integer = 0
        ' -1 means no high nibble is pending. The first digit of each pair is stored here, and the
        ' second digit completes the byte.
        Dim currentNibble As Integer = -1
        For Each c As Char In hexData
            If currentNibble < 0 Then
                ' Convert.ToByte throws OverflowException for a character above code 255 before
                ' GetByteValue sees it.
                currentNibble = GetByteValue(Convert.ToByte(c))
            Else
                ' The high nibble is shifted left by 4 and the low nibble added: "1F" gives (1 <<
                ' 4) + 15 = 31.
                bytes(count) = Convert.ToByte((currentNibble << 4) + GetByteValue(Convert.ToByte(c)))
                count += 1
                currentNibble = -1
            End If
        Next
        Return bytes
    End Function

    'Ported from C#
    ' Returns the nibble value according to the given character code.
    Private Function GetByteValue(c As Byte) As Integer
        ' Digits subtract 0x30. Codes below 0x61 subtract 0x37, so "A" (0x41) gives 10. Lowercase
        ' subtracts 0x57, so "a" (0x61) also gives 10.
        Dim value As Integer = c - (If(c < &H3A, &H30, (If(c < &H61, &H37, &H57))))
        ' Results outside 0 to 15 are rejected: "G" gives 16 and a space gives -16. The message
        ' shows the character code, not the character.
        If value > &HF OrElse value < 0 Then
            Throw New ArgumentOutOfRangeException(String.Format("Character '{0}' is not a valid Hex value.", c))
        End If
        Return value
    End Function


#End Region

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetString(data As IEnumerable(Of Byte), Optional encoding As System.Text.Encoding = Nothing) As String
        ' UTF-8 unless another encoding is passed. ToArray copies the sequence, so any
        ' IEnumerable(Of Byte) works.
        If encoding Is Nothing Then encoding = System.Text.Encoding.UTF8
        Return encoding.GetString(data.ToArray)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToHex(value As Byte) As String
        ' For a single byte, BitConverter gives two uppercase digits with no dash, such as "0A".
        Return BitConverter.ToString(New Byte() {value})
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToHex(value As Byte()) As String
        ' Bytes are separated by dashes, as in "0A-FF", and an empty array gives "".
        ' _RemoveHexWhitespace strips these dashes on the way back.
        Return BitConverter.ToString(value)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToChrW(value As Byte()) As String
        ' Each non-zero byte becomes the character with the same code, 0 to 255, so the result is
        ' the Latin-1 reading of the bytes with the zeros left out: {65, 0, 66} gives "AB".
        Dim result As String = ""

        For Each b In value
            'Do Not Add 0 bytes.
            If b <> 0 Then result &= ChrW(b)
        Next

        Return result
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToChrW_HexBlend(value As Byte(), Optional nullValue As String = ".", Optional matchHexFormat As Boolean = False) As String
        ' Builds a printable dump. Zero becomes nullValue, control bytes and bytes from 127 up
        ' become their hex pair, and all other bytes become their character. With the defaults,
        ' {0x41, 0x00, 0x0A} gives "A.<0A>".
        Dim oList As New solvodexList

        For Each b In value
            Select Case b
                Case 0
                    oList.Add(nullValue)
                ' Zero is matched by the first Case, so only 1 to 31 and 127 to 255 reach this
                ' branch.
                Case 1 To 31, Is >= 127
                    If matchHexFormat = False Then
                        oList.Add("<" & b.ToHex & ">")
                    Else
                        ' In matchHexFormat mode, hex pairs lose their brackets and printable
                        ' characters get a leading space. Every entry except nullValue is then two
                        ' characters wide, and the space-joined text lines up with a hex dump:
                        ' {0x41, 0x0A} gives " A 0A".
                        oList.Add(b.ToHex)
                    End If
                Case Else
                    If matchHexFormat = False Then
                        oList.Add(ChrW(b))
                    Else
                        oList.Add(" " & ChrW(b))
                    End If
            End Select
        Next

        If matchHexFormat = False Then
            Return oList.ToJoin("")
        Else
            Return oList.ToJoin(" ")
        End If
    End Function

    ''' <summary>
    ''' Each byte is tested with solvodexCore.IsAlphaNumeric on its own, and the pieces are joined
    ''' with no separator in byte order.
    ''' </summary>
    Public Function ToChrW_Datawire(value As Byte()) As String
        Dim oList As New solvodexList

        For Each b In value
            If solvodexCore.IsAlphaNumeric(ChrW(b)) = True Then
                oList.Add(ChrW(b))
            Else
                ' Each byte that solvodexCore.IsAlphaNumeric rejects is written as "|" plus its
                ' two uppercase hex digits.
                oList.Add("|" & b.ToHex)
            End If
        Next

        Return oList.ToJoin("")
    End Function


    <System.Runtime.CompilerServices.Extension()>
    Public Function ToBase64String(value As Byte()) As String
        Return Convert.ToBase64String(value)
    End Function

#End Region


#Region " To Blocks "

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToBlocks(data As Byte(), blockLength As Integer) As List(Of Byte())
        ' Null data and non-positive lengths are rejected up front; a zero length would divide by
        ' zero below.
        If data Is Nothing Then Throw New ArgumentNullException("Invalid: Data can not be null")
        If blockLength <= 0 Then Throw New ArgumentOutOfRangeException("Invalid: BlockLength must be greater than 0")

        Dim oList As New List(Of Byte())

        ' The / here is floating division, so Math.Ceiling counts a final partial block: 10 bytes
        ' in blocks of 4 gives Ceiling(2.5) = 3 blocks.
        Dim loopMax As Integer = Math.Ceiling(data.Length / blockLength)

        For blockNum As Integer = 0 To loopMax - 1
            Dim bytesToRead As Integer = blockLength
            ' Only the last block can be short, holding data.Length Mod blockLength bytes, which
            ' is 10 Mod 4 = 2 in the example. When the length divides evenly, every block is full.
            ' Empty data gives loopMax 0 and an empty list.
            If blockNum = loopMax - 1 AndAlso (data.Length Mod blockLength) <> 0 Then bytesToRead = (data.Length Mod blockLength)

            Dim block(bytesToRead - 1) As Byte
            ' Each block is a separate array copy, so changing a block leaves data untouched.
            Array.Copy(data, (blockNum * blockLength), block, 0, bytesToRead)
            oList.Add(block)
        Next

        Return oList
    End Function

#End Region


#Region " String - Rot "

    <System.Runtime.CompilerServices.Extension()>
    Public Function Rot(value As String, rotBy As Integer) As String
        ' Applies Rot(Char) to each character. Only ASCII letters change.
        Return New String(value.Select(Function(c) Rot(c, rotBy)).ToArray)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function Rot(value As Char, rotBy As Integer) As Char
        ' A negative shift is refused: with a negative sum, Mod would give a negative offset and a
        ' character outside the alphabet.
        If rotBy < 0 Then Throw New Exception("Invalid: RotBy (" & rotBy & "). Value cannot be negative")
        Dim result As Char = value

        Dim intChar As Integer = Convert.ToInt32(value)

        ' Alphabet Lowercase
        If intChar >= Convert.ToInt32("a"c) AndAlso intChar <= Convert.ToInt32("z"c) Then
            ' The letter's position is shifted and wrapped: "y" is 24, and rotBy 3 gives (24 + 3)
            ' Mod 26 = 1, which is "b". A rotBy of 26 leaves letters unchanged, and non-letters
            ' skip both branches.
            intChar -= 97
            result = Chr(Convert.ToInt32("a"c) + (intChar + rotBy) Mod 26)
            ' Alphabet Uppercase
        ElseIf intChar >= Convert.ToInt32("A"c) AndAlso intChar <= Convert.ToInt32("Z"c) Then
            intChar -= 65
            ' Uppercase letters wrap the same way within A to Z, so their case is kept.
            result = Chr(Convert.ToInt32("A"c) + (intChar + rotBy) Mod 26)
        End If

        Return result
    End Function

#End Region


#Region " String - Hex "

#Region " RemoveHexWhitespace "

    <Runtime.CompilerServices.Extension()>
    Private Function _RemoveHexWhitespace(text As String) As String
        ' Strips the dashes, spaces and angle brackets that ToHex and ToHexNullPadRight write, so
        ' their output parses again. Tabs and line breaks are not removed.
        Return Nz(text, "").Replace("-", "").Replace(" ", "").Replace("<", "").Replace(">", "")
    End Function

    ''' <summary>
    ''' Removes all whitespace. Required for HexToBytes. Throws an exception if not an even length.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function RemoveHexWhitespace(text As String) As String
        Dim result = _RemoveHexWhitespace(text)

        ' The length is checked after stripping, so "0A-F" fails, because its stripped form "0AF"
        ' has three digits.
        If result.Length Mod 2 <> 0 Then Throw New System.ArgumentException("Hexadecimal value length must be even.", "Text")

        Return result
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function FormatUnderscore(text As String) As String
        ' Splits the text into characters and joins them with underscores: "abc" gives "a_b_c".
        Dim oNewString = text.ToArray.ToList.ToJoin_
        Return oNewString
    End Function


    ''' <summary>
    ''' Removes all whitespace. Required for HexToBytes. Returns False if not an even length.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function TryRemoveHexWhitespace(ByRef text As String) As Boolean
        ' The caller's string is replaced by the stripped form even when False is returned.
        text = _RemoveHexWhitespace(text)

        If text.Length Mod 2 <> 0 Then Return False

        Return True
    End Function


#End Region


#Region " To Bytes "

    <System.Runtime.CompilerServices.Extension()>
    Public Function HexToBytes_MaskedValue(value As String) As Byte()
        ' Each lowercase "x" becomes "0" before parsing, so "1x-x2" gives {16, 2}. String.Replace
        ' is ordinal, so an uppercase "X" is not replaced.
        Return HexToBytes(value.Replace("x", "0"))
    End Function

    ''' <summary>
    ''' Call TryRemoveHexWhitespace first
    ''' </summary>
    ''' <param name="value"></param>
    <System.Runtime.CompilerServices.Extension()>
    Public Function TryHexToBytes(value As String, ByRef result As Byte()) As Boolean
        ' value is passed ByVal, so TryRemoveHexWhitespace strips only this local copy, and the
        ' caller's text stays as it was.
        If TryRemoveHexWhitespace(value) = False Then Return False

        ' For empty input, result is set here and then replaced by the ReDim with a zero-length
        ' array, so True comes back with an empty result.
        If value = "" Then result = New Byte() {}

        Dim arraySize As Integer = value.Length \ 2

        ' result is sized before parsing. When a pair fails, False comes back with result already
        ' allocated and filled up to the bad pair.
        ReDim result(arraySize - 1)

        For i As Integer = 0 To arraySize - 1
            ' HexNumber parses each two-character pair in either case: "0a" gives 10.
            If Byte.TryParse(value.Substring(i * 2, 2), System.Globalization.NumberStyles.HexNumber, Nothing, result(i)) = False Then Return False
        Next

        Return True
    End Function


    ''' <summary>
    ''' Call RemoveHexWhitespace first
    ''' </summary>
    ''' <param name="value"></param>
    <System.Runtime.CompilerServices.Extension()>
    Public Function HexToBytes(value As String) As Byte()
        ' Separators are stripped here too, and an odd length throws ArgumentException from
        ' RemoveHexWhitespace: "0A-FF" gives {10, 255}.
        Dim text = RemoveHexWhitespace(value)

        If text = "" Then
            Return New Byte() {}
        End If

        Dim arraySize As Integer = text.Length \ 2

        Dim result(arraySize - 1) As Byte

        For i As Integer = 0 To arraySize - 1
            ' Convert.ToByte in base 16 throws FormatException for a pair that is not hex.
            result(i) = Convert.ToByte(text.Substring(i * 2, 2), 16)
        Next

        Return result
    End Function

#End Region


#Region " Length "

    <Runtime.CompilerServices.Extension()>
    Public Function HexLength8(text As String) As String
        Dim lenAsByte As Byte

        ' Counts bytes, not characters. After stripping, "01-02-03" has 6 digits, so the length is
        ' 3 and the result is "03". Beyond 255 bytes the Byte parse fails and the method throws.
        If Byte.TryParse(RemoveHexWhitespace(text).Length \ 2, lenAsByte) = False Then Throw New System.Exception("Invalid Byte")

        Return lenAsByte.ToString("X").PadLeft(2, "0"c)
    End Function

    ''' <summary>
    ''' Uses characters in Text
    ''' </summary>
    ''' <param name="text"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()>
    Public Function HexLength16(text As String) As String
        Dim lenAsUInt16 As UInt16

        ' The same byte count written as four hex digits: 300 bytes gives "012C". More than 65,535
        ' bytes throws.
        If UInt16.TryParse(RemoveHexWhitespace(text).Length \ 2, lenAsUInt16) = False Then Throw New System.Exception("Invalid UInt16")

        Return lenAsUInt16.ToString("X").PadLeft(4, "0"c)
    End Function

    ''' <summary>
    ''' Uses characters, not bytes
    ''' </summary>
    ''' <param name="text"></param>
    ''' <returns>4-char Hexadecimal</returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()>
    Public Function Length16(text As String) As String
        Dim lenAsUInt16 As UInt16

        ' Counts the characters of the text exactly as given, with no stripping: "hello" gives
        ' "0005".
        If UInt16.TryParse(text.Length.ToString, lenAsUInt16) = False Then Throw New System.Exception("Invalid UInt16")

        Return lenAsUInt16.ToString("X").PadLeft(4, "0"c)
    End Function

#End Region

    <Runtime.CompilerServices.Extension()>
    Public Function PadLeftHex(text As String) As String
        ' Mod binds tighter than +, so the target length is Length + (Length Mod 2). "ABC" becomes
        ' "0ABC", and text of even length is unchanged.
        Return text.PadLeft(text.Length + text.Length Mod 2, "0"c)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetBytes(data As String, Optional encoding As System.Text.Encoding = Nothing) As Byte()
        If encoding Is Nothing Then encoding = System.Text.Encoding.UTF8
        ' UTF-8 unless another encoding is passed.
        Return encoding.GetBytes(data)
    End Function


    <System.Runtime.CompilerServices.Extension()>
    Public Function ToHexNullPadRight(text As String, totalBytes As Integer) As String
        If text Is Nothing Then text = ""

        ' Nothing counts as empty, and text longer than totalBytes throws.
        If text.Length > totalBytes Then Throw New System.Exception(F("'{0}' exceeds the max length. (Max Length: {1})", text, totalBytes))

        ' The text's hex is followed by zero bytes up to totalBytes: "AB" with 4 gives "<41-42
        ' 00-00>". Text exactly totalBytes long leaves the padding part empty.
        Return "<" & text.ToHex & " " & New Byte(totalBytes - text.Length - 1) {}.ToHex & ">"
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function HexToAscii(text As String) As String
        ' ToChrW drops zero bytes, so "41-00-42" gives "AB".
        Return ToChrW(HexToBytes(text))
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function IsHex(value As String) As Boolean
        If value Is Nothing Then Return False

        ' Separators are stripped first, so ToHex output such as "0A-FF" counts as hex.
        value = _RemoveHexWhitespace(value)

        If value.Trim = "" Then Return False
        ' The pattern needs at least one hex digit and nothing else, and the length must be even:
        ' "0AF" is False, and "0x1F" is False because of the x.
        Return Regex.IsMatch(value, "\A\b[0-9a-fA-F]+\b\Z") AndAlso
            (value.Length Mod 2 = 0)     'Must be a multiple of 2

    End Function

    ''' <summary>
    ''' Returns the UTF8 bytes of the text as a dash-separated HEXADECIMAL string.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function ToHex(text As String) As String
        ' "Hi" gives "48-69". A character outside ASCII gives its multi-byte UTF-8 sequence.
        Return ToHex(ToBytes_UTF8(text))
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToBytes_UTF8(text As String) As Byte()
        Return Encoding.UTF8.GetBytes(Nz(text, ""))
    End Function

    ''' <summary>
    ''' Each character as one byte, the reverse of ToChrW: device messages are single-byte text. A
    ''' character beyond one byte (a curly quote) becomes "?", as in any single-byte encoding.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToBytes(text As String) As Byte()
        Return Nz(text, "").Select(Function(c) If(AscW(c) > &HFF, CByte(AscW("?"c)), CByte(AscW(c)))).ToArray
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToBase64String(text As String) As String
        ' Encodes the UTF-8 bytes of the text, so Base64ToString with its default encoding
        ' reverses it.
        Return Convert.ToBase64String(ToBytes_UTF8(text))
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function Base64ToBytes(text As String) As Byte()
        ' Convert.FromBase64String throws FormatException for invalid text, including unpadded
        ' text whose length is not a multiple of 4; PadBase64 can pad such text first.
        Return Convert.FromBase64String(text)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function Base64ToString(text As String, Optional encoding As System.Text.Encoding = Nothing) As String
        If encoding Is Nothing Then encoding = System.Text.Encoding.UTF8
        Return encoding.GetString(Convert.FromBase64String(text))
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function TryBase64ToBytes(value As String, ByRef result As Byte()) As Boolean
        Try
            ' Any failure, Nothing input included, gives False and leaves result as it was.
            result = Base64ToBytes(value)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    <Runtime.CompilerServices.Extension()>
    Public Function TryBase64UrlDecode(value As String, ByRef result As Byte()) As Boolean
        Try
            ' UrlDecode turns "+" into a space and "%2B" into "+". Spaces are therefore turned
            ' back into "+" before Base64 decoding, so "ab+c" survives as "ab+c".
            value = HttpUtility.UrlDecode(value).Replace(" "c, "+"c)
            result = Base64ToBytes(value)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends trailing "=" padding until the length is a multiple of 4.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function PadBase64(text As String) As String
        ' Adds at most three "=": a 6-character string gets "==" and becomes 8 characters long.
        While text.Length Mod 4 <> 0
            text &= "="
        End While

        Return text
    End Function

#End Region


#Region " Array "

    ' String Array.
    <System.Runtime.CompilerServices.Extension()>
    Public Function SplitTrimAll(value As String, Optional delimiter As Char = ","c) As String()
        ' Empty entries are removed before trimming, so an entry holding only blanks survives as
        ' "": "a, ,b" gives "a", "", "b".
        Return TrimAll(value.Split({delimiter}, StringSplitOptions.RemoveEmptyEntries))
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function TrimAll(value As String()) As String()
        ' Returns a new array; the input array is not changed.
        Return Array.ConvertAll(Of String, String)(value, AddressOf Trim)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToArrayInt(value As String()) As Integer()
        Return Array.ConvertAll(value, Function(a0) NzInt(a0, 0))
    End Function

    'String List
    <System.Runtime.CompilerServices.Extension()>
    <DebuggerStepThrough>
    Public Function ToJoin(Of T)(value As IEnumerable(Of T), delimiter As String) As String
        ' Nothing gives "" instead of throwing. Each element passes through Nz before the join.
        If value Is Nothing Then Return ""

        Return Nz(String.Join(delimiter, value.ToList.ConvertAll(Of String)(Function(a0) Nz(a0, ""))), "")
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToJoinComma(Of T)(value As IEnumerable(Of T)) As String
        Return value.ToJoin(",")
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToJoin_(Of T)(value As IEnumerable(Of T)) As String
        Return value.ToJoin("_")
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function RemoveDuplicates(value As String, delimeter As String) As String
        ' VB Split, then TrimAll, then Distinct with the default case-sensitive comparer, which
        ' keeps the first occurrence in its place: "a, b,a" with "," gives "a,b".
        Return Split(value, delimeter).TrimAll.Distinct.ToArray.ToJoin(delimeter)
    End Function

#End Region


#Region " String - Remove "

    <System.Runtime.CompilerServices.Extension()>
    Public Function RemoveNonNumerics(text As String, Optional allowDecimal As Boolean = False) As String
        ' Static locals in a module function are created once and shared by all calls, so each
        ' regex is built and compiled only on first use.
        If allowDecimal = True Then
            Static oRegexDecimals As New Regex("[^\.0-9]", RegexOptions.Compiled)
            ' Keeps digits and dots: "$1,234.50" becomes "1234.50", and without allowDecimal the
            ' same text becomes "123450". Every dot is kept, not just the first.
            Return oRegexDecimals.Replace(text, "")
        Else
            Static oRegexNoDecimals As New Regex("\D", RegexOptions.Compiled)
            Return oRegexNoDecimals.Replace(text, "")
        End If
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function RemoveNonPrintableChars(text As String) As String
        ' The character class is rebuilt on every call. It holds codes 0 to 31, which include tab,
        ' CR and LF, plus code 129; code 127 is not in it.
        Dim ctrlChars As String = String.Empty
        For nAsc As Integer = 0 To 31
            ctrlChars &= ChrW(nAsc)
        Next
        ctrlChars &= ChrW(129)

        Dim myCtrlCharacters As String = "[" & ctrlChars & "]"

        ' IsMatch skips the Replace when nothing matches, and the text comes back as it was.
        If Regex.IsMatch(text, myCtrlCharacters) = True Then
            'Contains Control Characters
            text = Regex.Replace(text, myCtrlCharacters, "")
        End If

        Return text
    End Function

    ''' <summary>
    ''' Returns only letters and digits.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function RemoveNonAlphaNumerics(text As String) As String
        ' Char.IsLetterOrDigit is Unicode-aware, so accented letters such as "é" and digits from
        ' other scripts are kept.
        Return New String(text.Where(Function(a) Char.IsLetterOrDigit(a)).ToArray)
    End Function
    Public Function RemoveNonAlphaNumericsAllowSpaces(text As String) As String
        ' Like RemoveNonAlphaNumerics, but the ASCII space is kept; tabs and other whitespace are
        ' still removed.
        Return New String(text.Where(Function(x) Char.IsLetterOrDigit(x) OrElse x = " "c).ToArray)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function ConformFileName(text As String, Optional newValue As String = "", Optional valueIfEmpty As String = "") As String
        ' Every character other than A to Z, a to z, digits, underscore, apostrophe, "!", "-",
        ' "(", ")", "." and "*" becomes newValue: "a b/c.txt" with "_" gives "a_b_c.txt". A new
        ' Regex is built on every call.
        Dim result As String = New Regex("[^A-Za-z0-9_'!\-\(\)\.\*]").Replace(text, newValue)
        ' With the default empty newValue, input made only of rejected characters comes back as
        ' valueIfEmpty instead of "".
        If result.Length > 0 Then Return result

        Return valueIfEmpty
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function RemoveNonAlphaNumericsAllowSpacesPunctuation(text As String) As String
        ' Also keeps any character Char.IsPunctuation accepts, plus the ASCII space.
        Return New String(text.Where(Function(x) Char.IsLetterOrDigit(x) OrElse Char.IsPunctuation(x) OrElse x = " "c).ToArray)
    End Function

    ''' <summary>
    ''' Replaces CrLf. Use to ensure Html break chars dont get replaced when Lf replaces ControlChar.Lf, for instance.
    ''' </summary>
    ''' <param name="text"></param>
    ''' <param name="delimiter">Default is space.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function RemoveNewLineChars(text As String, Optional delimiter As String = " ") As String
        ' CrLf is replaced first so that a CR LF pair becomes one delimiter, not two: "a", CR, LF,
        ' "b" gives "a b".
        Return text.Replace(ControlChars.CrLf, delimiter).Replace(ControlChars.Cr, delimiter).Replace(ControlChars.Lf, delimiter)
    End Function

    ''' <summary>
    ''' When in an HTML Tag already, replaces "<" & ">" with their URL-encoded codes
    ''' </summary>
    ''' <param name="text"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ReplaceHtmlTagNotation(text As String) As String
        ' Only the angle brackets are percent-encoded; quotes and ampersands are left as they are.
        Return text.Replace("<", "%3C").Replace(">", "%3E")
    End Function


#End Region


#Region " String - Get "

    'Right
    <System.Runtime.CompilerServices.Extension()>
    Public Function xRight(ByVal value As String, ByVal length As Integer) As String
        ' Mid counts from 1. For "abcdef" and length 2, start = Max(1, 6 - 2 + 1) = 5, and Mid
        ' gives "ef". A length longer than the text gives the whole text.
        Return xMid(value, Math.Max(1, Len(value) - length + 1))
    End Function

    'Left 
    <System.Runtime.CompilerServices.Extension()>
    Public Function xLeft(value As String, length As Integer) As String
        ' Mid from position 1, so a length past the end gives the whole string.
        Return xMid(value, 1, length)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function xLeftBytes(value As String, maxBytes As Integer) As String
        Try
            Dim result As String

            ' Starts from maxBytes characters, because a character is at least one byte, then
            ' drops one character at a time until the UTF-8 size fits: "héllo" with 3 starts as
            ' "hél" (4 bytes) and ends as "hé" (3 bytes).
            result = xLeft(value, maxBytes)
            While GetBytes(result).Count > maxBytes
                result = result.Substring(0, result.Length - 1)
            End While

            Return result
        Catch Ex As Exception
            Throw Logger.LogException_LogOnly(Ex, "")
        End Try
    End Function

    'Mid
    <System.Runtime.CompilerServices.Extension()>
    Public Function xMid(value As String, start As Integer) As String
        ' Len(value) as the length always reaches the end from any start.
        Return xMid(value, start, Len(value))
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function xMid(value As String, start As Integer, length As Integer) As String
        Try
            ' Max(0, length) turns a negative length, which Mid rejects, into 0. A start below 1
            ' still makes Mid throw ArgumentException, which is logged and rethrown.
            Return Mid(value, start, Math.Max(0, length)) 'Length of 0 could be returned.
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        End Try
    End Function

    'Replace
    <DebuggerStepThrough()>
    <System.Runtime.CompilerServices.Extension()>
    Public Function xReplace(value As String, oldValue As String, newValue As String) As String
        ' In VB, Nothing equals "", so both give "" here, and Replace is never called on Nothing.
        If value = "" Then Return ""
        Return value.Replace(oldValue, newValue)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function xReplaceFirst(value As String, oldValue As String, newValue As String) As String
        If value = "" Then Return ""
        ' IndexOf(String) compares using the current culture. The first match is removed and
        ' newValue inserted at the same place: "a-b-c" with "-" and "+" gives "a+b-c".
        Dim index As Integer = value.IndexOf(oldValue)
        If index < 0 Then Return value
        Return value.Remove(index, oldValue.Length).Insert(index, newValue)
    End Function

    'Mid inverse.
    <System.Runtime.CompilerServices.Extension()>
    Public Function xMid(value As String, stringFrom As String, stringTo As String) As String
        Try
            ' When stringFrom does not occur, the whole value is returned unchanged.
            Dim startIndex As Integer = value.IndexOf(stringFrom)

            If startIndex < 0 Then Return value

            Dim newValue = value.Substring(startIndex)
            Dim endIndex As Integer = newValue.IndexOf(stringTo)

            ' With one-character markers the result keeps both markers: "x[abc]y" with "[" and "]"
            ' gives "[abc]". When stringTo is not found, endIndex is -1, so a one-character
            ' stringFrom gives a length of 0 and the result "".
            xMid = newValue.Substring(stringFrom.Length - 1, endIndex - stringFrom.Length + 2)

        Catch ex As Exception
            Throw Logger.LogException(ex, "")
        End Try
    End Function


#End Region


#Region " String Case "

    ''' <summary>
    ''' Makes the first letter of the word uppercase and all the subsequent characters lowercase. Does not split on spaces.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToCamelCase(value As String) As String
        ' A single character is just uppercased. Otherwise the first character is uppercased and
        ' the rest lowercased: "hELLO" gives "Hello", and "" gives "" through Mid.
        If value.Length = 1 Then Return value.ToUpper

        Return xMid(value, 1, 1).ToUpper & xMid(value, 2).ToLower
    End Function

    ''' <summary>
    ''' Makes the first letter of the words uppercase and all the subsequent characters lowercase.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToCamelCase(words As solvodexList) As String
        ' Each word is capitalised the same way, and the words are joined with no separator:
        ' "john" and "SMITH" give "JohnSmith".
        Dim sFullName As String = ""
        For Each word In words
            If word.Length = 1 Then
                sFullName &= word.ToUpper
            Else
                sFullName &= xMid(word, 1, 1).ToUpper & xMid(word, 2).ToLower
            End If
        Next
        Return sFullName
    End Function


#End Region


#Region " String - Html "

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToHtml(value As String, Optional wrapWithHtmlTags As Boolean = True) As String
        Try
            ' Nothing fails here and is caught below, so the method returns Nothing rather than
            ' throwing.
            If value Is Nothing Then Throw New Exception("String cannot be empty")

            'HttpUtility.UrlDecode() needed for SendEmail, for instance, where the body comes via a textbox (and is encoded)
            value = HttpUtility.UrlDecode(value)

            ' UrlDecode runs before HtmlEncode, so encoded markup such as "%3C" ends up escaped as
            ' "&lt;". A "+" in the text becomes a space. Only CR LF pairs become <br>, and a lone
            ' LF is left as it is.
            Dim s = Replace(WebUtility.HtmlEncode(value), ControlChars.CrLf, "<br>")

            ' Wraps the result in html and body elements with an inline font style; pass False to
            ' get only the encoded fragment.
            If wrapWithHtmlTags = True Then
                s = "<html><body style='font-size:11.0pt;font-family:Calibri,sans-serif;'>" & s & "</body></html>"
            End If

            Return s
        Catch Ex As Exception
            Logger.LogException(Ex, "")
        End Try

        ' Reached only after an exception. value is returned as it stands then, which is already
        ' URL-decoded if the failure came after decoding.
        Return value
    End Function


#End Region


#Region " String - Date "

    <System.Runtime.CompilerServices.Extension()>
    Public Function xIsDate(value As String) As Boolean
        ' Nothing and "" are rejected before parsing. Date.TryParse follows the current culture.
        If value = "" Then Return False

        Dim result As Date

        Return Date.TryParse(value, result)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function IsEmptyZeroFalse(value As String) As Boolean
        ' Under Option Compare Text, "false" and "FALSE" also match the checks below, and
        ' whitespace-only text counts as empty.
        If IsNullOrWhiteSpace(value) Then
            Return True
        ElseIf value = "0" Then
            Return True
        ElseIf value = "False" Then
            Return True
        End If
        Return False
    End Function

#End Region


#Region " Contains | Starts | Ends "

    <System.Runtime.CompilerServices.Extension()>
    <DebuggerStepThrough>
    Public Function Contains(ByVal source As String, ByVal value As String, comparisonType As StringComparison) As Boolean
        ' A Nothing source gives False, but a Nothing value still makes IndexOf throw
        ' ArgumentNullException.
        If source Is Nothing Then Return False
        Return source.IndexOf(value, comparisonType) >= 0
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function StartsWith(source As String, ParamArray list() As String) As Boolean
        ' Defaults to an ordinal comparison that ignores case. An empty list gives False, and an
        ' empty string in the list matches any source.
        Return StartsWith(source, StringComparison.OrdinalIgnoreCase, list)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function StartsWith(source As String, comparisonType As StringComparison, ParamArray list() As String) As Boolean
        ' source is not checked for Nothing, so a Nothing source throws as soon as the list has an
        ' entry.
        For Each value In list
            If source.StartsWith(value, comparisonType) = True Then Return True
        Next
        Return False
    End Function


    <System.Runtime.CompilerServices.Extension()>
    Public Function EndsWith(source As String, ParamArray list() As String) As Boolean
        ' Same rules as StartsWith, applied to the end of the text.
        Return EndsWith(source, StringComparison.OrdinalIgnoreCase, list)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function EndsWith(source As String, comparisonType As StringComparison, ParamArray list() As String) As Boolean
        For Each value In list
            If source.EndsWith(value, comparisonType) = True Then Return True
        Next
        Return False
    End Function

#End Region


#Region " xNonASCII "

    <System.Runtime.CompilerServices.Extension()>
    Public Function RemoveNonASCII(value As String) As String
        ' Nothing and empty input come back unchanged. Every character above U+007F is removed:
        ' "café" becomes "caf".
        If String.IsNullOrEmpty(value) Then Return value

        Static oRegex As New Regex("[^\u0000-\u007F]", RegexOptions.Compiled)

        Return oRegex.Replace(value, "")
    End Function


    <System.Runtime.CompilerServices.Extension()>
    Public Function ContainsNonASCII(value As String) As Boolean
        ' Has its own Static regex instance, separate from RemoveNonASCII. Nothing makes IsMatch
        ' throw ArgumentNullException.
        Static oRegex As New Regex("[^\u0000-\u007F]", RegexOptions.Compiled)

        Return oRegex.IsMatch(value)
    End Function


    <System.Runtime.CompilerServices.Extension()>
    Public Function ContainsNonNumeric(value As String) As Boolean
        ' True if any character is not a decimal digit: "12.5" and "-3" give True, and "" gives
        ' False.
        Return Regex.IsMatch(value, "\D")
    End Function

#End Region


#Region " xNullOrEmpty "

    <System.Runtime.CompilerServices.Extension()>
    <DebuggerStepThrough>
    Public Function IsNullOrEmpty(value As String) As Boolean
        Return String.IsNullOrEmpty(value)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    <DebuggerStepThrough>
    Public Function IsNotNullOrEmpty(value As String) As Boolean
        Return Not String.IsNullOrEmpty(value)
    End Function


    <System.Runtime.CompilerServices.Extension()>
    <DebuggerStepThrough>
    Public Function IsNullOrWhiteSpace(value As String) As Boolean
        ' Whitespace-only text counts as empty here, unlike IsNullOrEmpty.
        Return String.IsNullOrWhiteSpace(value)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    <DebuggerStepThrough>
    Public Function IsNotNullOrWhiteSpace(value As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(value)
    End Function


#End Region


#Region " Security "

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToHash_SHA256(text As String) As String
        ' The digest goes through ToHex, then the dashes are removed and the letters lowercased,
        ' giving 64 hex characters.
        Return System.Security.Cryptography.SHA256.Create.ComputeHash(Encoding.UTF8.GetBytes(text)).ToHex.Replace("-", "").ToLower
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToHash_SHA256(text As String, password As Byte()) As String
        ' HMAC-SHA256 over the UTF-8 text with password as the key, in the same 64-character
        ' lowercase hex form.
        Return New HMACSHA256(password).ComputeHash(Encoding.UTF8.GetBytes(text)).ToHex.Replace("-", "").ToLower
    End Function

#End Region


#Region " Compression "

    <System.Runtime.CompilerServices.Extension()>
    Public Function Compress(data As Byte()) As Byte()
        Try
            Logger.Log("Enter")

            ' The compressor's Using must end before ms.ToArray: disposing the GZipStream writes
            ' its last block and footer, and reading ms earlier would give truncated data.
            ' MemoryStream.ToArray still works after the GZipStream has closed ms.
            Using ms As New MemoryStream
                Using compressor As New GZipStream(ms, CompressionMode.Compress)
                    Using origStream As New MemoryStream(data)
                        origStream.CopyTo(compressor)
                    End Using
                End Using
                Return ms.ToArray
            End Using

        Catch Ex As Exception
            Throw Logger.LogException_LogOnly(Ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function Decompress(data As Byte()) As Byte()
        Try
            Logger.Log("Enter")

            Dim result As Byte() = New Byte() {}

            Using origStream As New MemoryStream(data)
                ' Input that is not GZip data throws InvalidDataException, which is logged and
                ' rethrown.
                Using decompressor As New GZipStream(origStream, CompressionMode.Decompress)
                    Using ms1 As New MemoryStream
                        decompressor.CopyTo(ms1)
                        result = ms1.ToArray
                    End Using
                End Using
            End Using

            Return result

        Catch Ex As Exception
            Throw Logger.LogException_LogOnly(Ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function

#End Region


#Region " BetweenString / Truncate "

    <System.Runtime.CompilerServices.Extension()>
    Public Function BetweenString(text As String, prefix As String, suffix As String) As String
        ' Text missing either marker gives "". The suffix is searched only after the end of the
        ' prefix: "id=[42];" with "[" and "]" gives "42". A suffix that appears only before the
        ' prefix also gives "".
        If text.Contains(prefix) = False OrElse text.Contains(suffix) = False Then Return ""

        Dim i, f As Integer
        i = text.IndexOf(prefix)
        If i = -1 Then Return ""
        f = text.IndexOf(suffix, i + prefix.Length)
        If f = -1 Then Return ""

        BetweenString = text.Substring(i + prefix.Length, f - i - prefix.Length)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function Truncate(text As String, maxLength As Integer, suffixIfTruncated As String) As String
        ' For Nothing text, text?.Length is Nothing, the comparison is not True, and no suffix is
        ' added. The result can be longer than maxLength by the suffix: "abcdef", 3 and "..." give
        ' "abc...".
        Return xLeft(text, maxLength) & (If(text?.Length > maxLength, suffixIfTruncated, ""))
    End Function

#End Region


#Region " XmlEscape "

    Private Function XMLEscapeChars() As solvodexDictionary
        Try

            ' Static, so the dictionary is built once and shared by every call. XmlEscape and
            ' XmlEscapeDecode both depend on its entry order, with "&" first.
            Static result As New solvodexDictionary From {
                {"&", "&amp;"},
                {">", "&gt;"},
                {"<", "&lt;"},
                {"'", "&apos;"},
                {"""", "&quot;"}
        }

            Return result

        Catch Ex As Exception
            Throw Logger.LogException_LogOnly(Ex, "")
        End Try
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function XmlEscapeDecode(value As String) As String
        Try
            ' Decoding runs in reverse entry order, so "&amp;" is decoded last and undoes only one
            ' level: "&amp;lt;" gives "&lt;", not "<".
            XMLEscapeChars.Reverse.ToList.ForEach(Sub(x) value = value.Replace(x.Value, x.Key))

            Return value
        Catch Ex As Exception
            Throw Logger.LogException_LogOnly(Ex, "")
        End Try
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function XmlEscape(value As String) As String
        Try
            ' Entries are applied in enumeration order with "&" first. If "&" came later, the "&"
            ' of "&gt;" would be escaped again into "&amp;gt;".
            XMLEscapeChars.ToList.ForEach(Sub(x) value = value.Replace(x.Key, x.Value))

            Return value
        Catch Ex As Exception
            Throw Logger.LogException_LogOnly(Ex, "")
        End Try
    End Function

#End Region


#Region " Enums "

    ''' <summary>
    ''' Converts an enum to a string without prefixing "Item". Used for SelectedValue Property of DropDownLists when converting Enum to DataTable.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToString_XSD(value As System.Enum) As String
        Dim v As String = value.ToString
        ' The prefix test ignores case. xMid from position 5 drops the four letters of "Item", so
        ' Item5 gives "5". Other names come back exactly as ToString gives them.
        If v.ToLower.StartsWith("item") = True Then
            Return ralroRex.solvodexExtensions.xMid(v, 5)
        Else
            Return v
        End If
    End Function

    ''' <summary>
    ''' Use for XSD style Enums, where ToString is prefixed by "Item", for instance
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToEnumItem(Of T)(name As String) As T
        Try
            ' Enum.Parse ignores case and also accepts numeric strings, so "3" parses even if no
            ' member has that value. An unknown name throws ArgumentException, which is logged and
            ' rethrown.
            Return DirectCast([Enum].Parse(GetType(T), name, True), T)

        Catch Ex As Exception
            Throw Logger.LogException(Ex, "")
        End Try
    End Function


    <System.Runtime.CompilerServices.Extension()>
    Public Function xEnumParse(type As Type, name As String) As Object
        ' Finds this module's generic xEnumParse by its single String parameter, closes it over
        ' type and invokes it, for callers that have only a Type. MakeGenericMethod rejects a type
        ' that breaks the Structure and IConvertible constraints, and exceptions from the call
        ' arrive wrapped in TargetInvocationException.
        Return GetType(solvodexExtensions).
            GetMethod("xEnumParse", New Type() {GetType(String)}).
            MakeGenericMethod({type}).
            Invoke(Nothing, {name})
    End Function


    <System.Runtime.CompilerServices.Extension()>
    Public Function xEnumParse(Of T As {Structure, IConvertible})(name As String) As T
        Try
            Dim e As T

            e = Nothing

            ' A case-insensitive TryParse comes first. Numeric strings also succeed here, even for
            ' values the enum does not define.
            If TryToEnumItem(name, e) = True Then Return e

            'Check for Default Return value
            Dim oAttribs() = GetType(T).GetCustomAttributes(GetType(xEnumValueIfNotFound), False)
            ' When parsing fails, an xEnumValueIfNotFound attribute on the enum type supplies the
            ' fallback value instead of an exception.
            If oAttribs.Count > 0 Then Return CType(CType(oAttribs.First, xEnumValueIfNotFound).Value, T)

            ' Without that attribute, name has already failed a case-insensitive parse, so
            ' ToEnumItem throws for it after logging.
            Return ralroRex.solvodexExtensions.ToEnumItem(Of T)(name)
        Catch Ex As Exception
            Throw Logger.LogException(Ex, "")
        End Try
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function TryToEnumItem(Of T As {Structure, IConvertible})(name As String, ByRef enumItem As T) As Boolean
        Try
            ' A bad name does not throw here: False is returned and enumItem is set to the default
            ' value.
            Return [Enum].TryParse(Of T)(name, True, enumItem)

        Catch Ex As Exception
            Throw Logger.LogException(Ex, "")
        End Try
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetAttribute(Of T As Attribute)(value As [Enum]) As T
        ' Looks up the enum field named by value.ToString, so it works only for values that are a
        ' single declared member; a combined flags value or an undefined number names no field,
        ' and the call then fails.
        Return CType(value.GetType().GetField(value.ToString()).GetCustomAttribute(GetType(T)), T)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function Description(value As System.Enum) As String
        Dim attributes As System.ComponentModel.DescriptionAttribute() = DirectCast(value.GetType().GetField(value.ToString()).GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute), False), System.ComponentModel.DescriptionAttribute())

        If attributes IsNot Nothing AndAlso attributes.Length > 0 Then Return attributes(0).Description

        ' Without a DescriptionAttribute, the member name is returned, so every declared value
        ' gives some text.
        Return value.ToString
    End Function


#End Region


#Region " DataTable "

    <System.Runtime.CompilerServices.Extension()>
    Public Function Count_Safe(data As DataView) As Integer
        If data Is Nothing Then Return 0

        Return data.Count
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToDictionary(source As DataView, keyColumnName As String, valueColumnName As String) As solvodexDictionary
        Dim result As New solvodexDictionary

        For Each dr As DataRowView In source
            result.Add(Nz(dr(keyColumnName), ""), Nz(dr(valueColumnName), ""))
        Next

        Return result
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToDictionary_IntDec(source As DataRow(), keyColumnName As String, valueColumnName As String) As Dictionary(Of Integer, Decimal)
        Dim Result As New Dictionary(Of Integer, Decimal)

        For Each row As DataRow In source
            ' Dictionary.Add throws ArgumentException if two rows give the same key after NzInt.
            Result.Add(NzInt(row(keyColumnName), 0), NzDec(row(valueColumnName), 0D))
        Next

        Return Result
    End Function


    <System.Runtime.CompilerServices.Extension()>
    Public Function ToXML(data As Data.DataTable, includeSchema As Boolean) As String
        ' WriteXml refuses a table with no name, so an unnamed table is renamed "Table", and the
        ' new name stays on the caller's table.
        If data.TableName = "" Then data.TableName = "Table"

        Dim stm As New MemoryStream
        data.WriteXml(stm, If(includeSchema = True, XmlWriteMode.WriteSchema, XmlWriteMode.IgnoreSchema))
        ' Rewinds the stream so the reader starts at the beginning of the XML just written.
        stm.Position = 0

        Return New StreamReader(stm).ReadToEnd
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function FromXML(data As DataTable, xml As String) As DataTable
        ' Reads into the table passed in and returns that same instance, so the rows read are
        ' added to whatever it already holds.
        data.ReadXml(New StringReader(xml))
        Return data
    End Function

    ''' <param name="keepNumericColumnTypes">Keeps number and integers. Otherwise, surround with quotes.</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToCsv(data As Data.DataTable,
                          Optional includeColumnHeaders As Boolean = True,
                          Optional keepNumericColumnTypes As Boolean = False,
                          Optional textQualifier As String = """") As String
        Try
            Logger.Log("Enter")

            Dim builder As New StringBuilder()

            'Send Column Header back
            If includeColumnHeaders = True Then
                ' Header names are joined as they are, without the qualifier or the escaping that
                ' data cells get.
                Dim columnNames = data.Columns.Cast(Of DataColumn)().Select(Function(column) column.ColumnName)
                builder.AppendLine(String.Join(",", columnNames))
            End If

            'Send Rows Back
            Dim numericColumns As New HashSet(Of Integer)
            If keepNumericColumnTypes = True Then
                'Get and Cache the Numeric Columns
                For Each col As DataColumn In data.Columns
                    ' Numeric column ordinals are collected once, so each cell check below is a
                    ' set lookup by index.
                    If IsNumericType(col.DataType) = True Then numericColumns.Add(col.Ordinal)
                Next
            End If

            Dim oCellParser = Function(field As String)
                                  ' Embedded qualifiers are doubled and the field is wrapped: a"b
                                  ' becomes "a""b". An empty qualifier leaves the text bare, with
                                  ' no escaping.
                                  If IsNotNullOrEmpty(textQualifier) Then field = field.Replace(textQualifier, textQualifier & textQualifier)
                                  Return String.Format("{0}{1}{2}", textQualifier, field, textQualifier)
                              End Function

            For Each row As DataRow In data.Rows
                ' Numeric columns are written with ToString only when keepNumericColumnTypes is
                ' set. Every other cell, DBNull included, is quoted, so a null cell becomes two
                ' qualifier characters.
                Dim fields As IEnumerable(Of String) = row.ItemArray.Select(Function(field, index) If(keepNumericColumnTypes = True AndAlso numericColumns.Contains(index), field.ToString, oCellParser(field.ToString)))
                ' Both the header and the rows end with AppendLine, so every line, the last one
                ' included, ends with Environment.NewLine.
                builder.AppendLine(String.Join(",", fields))
            Next

            Return builder.ToString

        Catch Ex As Exception
            Logger.LogException_LogOnly(Ex, "")
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Sub ToCsv(data As Data.DataTable, filePath As String,
                     Optional includeColumnHeaders As Boolean = True,
                     Optional keepNumericColumnTypes As Boolean = False,
                     Optional textQualifier As String = """")
        Try
            Logger.Log("Enter")

            ' The whole CSV is built in memory, then File.WriteAllText writes it as UTF-8 without
            ' a byte order mark, replacing any existing file.
            File.WriteAllText(filePath, data.ToCsv(includeColumnHeaders, keepNumericColumnTypes, textQualifier))

        Catch Ex As Exception
            Logger.LogException_LogOnly(Ex, "")
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Sub


    ''' <summary>
    ''' Converts the type of specified column. Then Ensure the index is set correctly.
    ''' </summary>
    ''' <param name="convertTo">For instance, GetType(System.DateTime)</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub ConvertType(dc As DataColumn, convertTo As Type)
        Try
            Logger.Log("Enter")

            ' The ordinal is read before the column is removed so that the replacement can be
            ' moved back into the same position.
            Dim index As Integer = dc.Ordinal
            With dc.Table
                Dim columnName As String = dc.ColumnName
                ' The copy goes into a temporary column with "_New" appended to the name. If the
                ' table already has such a column, Add throws DuplicateNameException.
                .Columns.Add(columnName & "_New", convertTo)

                For Each dr As DataRowView In New DataView(dc.Table) 'Must use this. the data in DC.table is now changing to the new colType. So rows is useless to access it.
                    ' The new column's type converts each value on assignment, for example the
                    ' text "12.50" into Decimal. A value that cannot be converted throws, and the
                    ' exception is logged and rethrown.
                    dr(columnName & "_New") = dr(columnName)
                Next

                ' The original must be removed before the rename, because two columns cannot share
                ' a name.
                .Columns.Remove(dc)
                .Columns(columnName & "_New").ColumnName = columnName
                ' SetOrdinal restores the old position; without it, the converted column would be
                ' last.
                .Columns(columnName).SetOrdinal(index)
            End With

        Catch Ex As Exception
            Throw Logger.LogException_LogOnly(Ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Sub


    <System.Runtime.CompilerServices.Extension()>
    Public Sub RemoveBlankColumns(ByVal data As DataTable)
        'Remove Blank Columns.
        Dim dcColumnsToRemove As New List(Of DataColumn)

        ' Blank columns are collected first and removed after the scan, because removing from
        ' Columns inside this For Each would break the enumeration.
        For Each dcColumn As DataColumn In data.Columns
            Dim bFieldHasData As Boolean = False
            For Each drRow As DataRow In data.Rows
                ' A column is blank when Nz(value, "") is "" in every row. With no rows at all,
                ' every column is removed.
                If Nz(drRow(dcColumn.ColumnName), "") <> "" Then
                    bFieldHasData = True
                    Exit For
                End If
            Next
            If bFieldHasData = False Then
                dcColumnsToRemove.Add(dcColumn)
            End If
        Next

        dcColumnsToRemove.ForEach(Sub(c) data.Columns.Remove(c))
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToTextTable(data As DataTable, addCommasForNumericColumns As Boolean) As String
        Dim decFormat As Func(Of Decimal, String) =
            Function(value As Decimal) As String
                ' Builds a format with as many "#" decimal places as the value's own scale.
                Dim result = "#,###"

                ' Element 3 of Decimal.GetBits holds the scale in bits 16 to 23, so byte 2 of its
                ' little-endian bytes is the scale: 1234.50D has scale 2, which gives "#,###.##"
                ' and the text "1,234.5".
                Dim oByte = BitConverter.GetBytes(Decimal.GetBits(value)(3))(2)
                If oByte > 0 Then result &= "." & New String("#"c, oByte)

                Return result
            End Function

        Const chrBorderJoin As String = "+"
        ' The border line starts with "+" and adds dashes plus "+" for each column, for example
        ' "+----+--+" for widths 4 and 2.
        Dim sTextTable As String = "+"

        ' Get Length of each column
        Dim oDict As New Dictionary(Of Integer, Integer)
        For Each colParam As DataColumn In data.Columns
            Dim colIndex As Integer = data.Columns(colParam.ColumnName).Ordinal
            ' The width starts at the caption length and grows to the longest cell text in the
            ' column.
            Dim maxLenCaption As Integer = colParam.Caption.Length

            'Loop thru the rows to find the max width
            For Each row As DataRow In data.Rows
                Dim iMaxLenValue As Integer = Nz(row(colIndex), "").Length
                ' With commas on, Int32 and Decimal cells are measured as formatted, so 1234567
                ' counts as "1,234,567".
                If addCommasForNumericColumns = True AndAlso [In](colParam.DataType, GetType(System.Int32), GetType(System.Decimal)) Then
                    Dim iNum As Decimal = NzDec(row(colIndex), 0D)
                    iMaxLenValue = Format(iNum, decFormat(iNum)).Length
                End If

                maxLenCaption = Math.Max(maxLenCaption, iMaxLenValue)
            Next

            oDict.Add(colIndex, maxLenCaption)

            sTextTable &= New String("-"c, maxLenCaption) & chrBorderJoin
        Next

        'BUILD THE COLUMN HEADERS
        Dim oBuilder As New StringBuilder

        oBuilder.AppendLine(sTextTable)

        For intColIndex As Integer = 0 To data.Columns.Count - 1
            ' Every cell is preceded by "|", and only the last column adds a closing "|", giving
            ' rows such as "|Name|Qty|".
            oBuilder.Append("|" & data.Columns(intColIndex).Caption.PadRight(oDict(intColIndex)) & If(intColIndex = data.Columns.Count - 1, "|", ""))
        Next

        oBuilder.AppendLine("")
        oBuilder.AppendLine(sTextTable)

        For intRowIndex = 0 To data.Rows.Count - 1
            For intColIndex As Integer = 0 To data.Columns.Count - 1
                Dim oValue As Object = data.Rows(intRowIndex)(intColIndex)
                Dim sValue As String = ""

                ' Int32 and Decimal cells are right-aligned with PadLeft whether or not commas are
                ' added, and other cells are left-aligned. With commas on, a zero formats as "",
                ' because "#" placeholders print nothing for zero.
                If [In](data.Columns(intColIndex).DataType, GetType(System.Int32), GetType(System.Decimal)) Then
                    If addCommasForNumericColumns = True Then
                        oValue = Format(oValue, decFormat(NzDec(oValue, 0D)))
                    End If
                    sValue = Nz(oValue, "").PadLeft(oDict(intColIndex))
                Else
                    sValue = Nz(oValue, "").PadRight(oDict(intColIndex))
                End If

                oBuilder.Append("|" & sValue & If(intColIndex = data.Columns.Count - 1, "|", ""))
            Next

            oBuilder.AppendLine()
        Next

        oBuilder.AppendLine(sTextTable)

        Return oBuilder.ToString
    End Function

#End Region

#Region " Dictionary "

    <System.Runtime.CompilerServices.Extension()>
    Public Function FromXML(data As solvodexDictionary, xml As String) As solvodexDictionary
        Try
            ' An empty xml string leaves data unchanged.
            If xml <> "" Then
                Dim oDoc As XElement = XElement.Parse(xml)

                ' Each direct child of the root becomes one entry, keyed by the element name, with
                ' its text as value, nested elements' text included. Repeated child names make
                ' ToDictionary throw ArgumentException.
                Dim oItems As Dictionary(Of String, String) = oDoc.Elements.ToDictionary(
                    Function(el) Nz(el.Name, ""),
                    Function(el) Nz(el.Value, ""))


                For Each item In oItems
                    ' Entries go into the caller's dictionary, which is also returned.
                    data.Add(item.Key, item.Value)
                Next
            End If

            Return data

        Catch Ex As Exception
            Throw Logger.LogException(Ex, "")
        End Try
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function FromXML(data As solvodexDictionary, xml As String, node As String) As solvodexDictionary
        Dim oXDocument As XDocument = XDocument.Parse(xml)
        ' When no element named node exists below the root, data is returned untouched.
        If oXDocument.Root.Descendants(node).Count = 0 Then Return data

        ' The first matching element's XML is passed on, so its children become the entries:
        ' "<r><cfg><a>1</a></cfg></r>" with "cfg" gives a = 1.
        Return data.FromXML(oXDocument.Root.Descendants(node)(0).ToString)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function XMLToDictionary(xml As String) As solvodexDictionary
        Dim result As New solvodexDictionary

        ' Same child-to-entry mapping as FromXML, into a new dictionary; repeated child names
        ' throw here too.
        Dim oItems As Dictionary(Of String, String) = XElement.Parse(xml).Elements.ToDictionary(
            Function(el) Nz(el.Name, ""),
            Function(el) Nz(el.Value, ""))

        result.Clear()

        For Each item In oItems
            result.Add(item.Key, item.Value)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Optionally, return each leaf element's first attribute as value (Example: id attribute)
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function XMLToDictionary_AllDescendants(value As String, getAttributeAsValue As Boolean) As solvodexDictionary
        Return ToDictionary_AllDescendants(XDocument.Parse(value), getAttributeAsValue)
    End Function

    ''' <summary>
    ''' Optionally, return each leaf element's first attribute as value (Example: id attribute)
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToDictionary_AllDescendants(value As XDocument, getAttributeAsValue As Boolean) As solvodexDictionary
        Dim oDict As New solvodexDictionary

        ' Only leaf elements, those without child elements, become entries, in document order.
        For Each p In value.Descendants.Where(Function(x) x.HasElements = False)
            'check if key has been added yet
            Dim count As Integer = 0
            Dim key As String = p.Name.LocalName

            While oDict.ContainsKey(key)
                ' Math.Max evaluates its arguments left to right, so count - 1 sees the
                ' incremented count and the first argument wins. The second "id" becomes "id_1"
                ' and the third "id_2", each tried until a key is free.
                key = p.Name.LocalName & "_" & Math.Max(Threading.Interlocked.Increment(count), count - 1)
            End While

            'Add
            If getAttributeAsValue = True Then
                ' With getAttributeAsValue, leaves without attributes are skipped entirely, and
                ' the first attribute's value is stored whatever its name.
                If p.HasAttributes = True Then oDict.Add(key, p.FirstAttribute.Value)
            Else
                oDict.Add(key, p.Value)
            End If
        Next

        Return oDict
    End Function

#End Region


#Region " Dictionary | NameValueCollection | Object ToURLEncoded"

#Disable Warning BC42301
    ''' <summary>
    ''' Converts a specified object to its String and UrlEncoded String representations. Removes trailing "&".
    ''' </summary>
    ''' <param name="data"></param>
    ''' <param name="listType"></param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToURLEncoded(data As System.Object, listType As solvodexDictionary.EnumListTypes) As String
        Return ToDictionary(data, listType).ToString(True)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToURLEncoded(data As IymwDictionary) As String
        Return ToDictionary(data).ToString(True)
    End Function
#Enable Warning BC42301

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToDictionary(data As System.Object, listType As solvodexDictionary.EnumListTypes) As solvodexDictionary
        Return New solvodexDictionary(data, listType)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToDictionary(data As IymwDictionary) As solvodexDictionary
        ' The list type is taken from data itself.
        Return New solvodexDictionary(data, data.ListType)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToDictionary(data As String) As solvodexDictionary
        Return New solvodexDictionary(data)
    End Function

    ''' <summary>
    ''' Caches the result of Attribute.IsDefined per member and attribute type.
    ''' </summary>
    ''' <example>
    ''' If CachedIsDefined(Reflection.MethodInfo.GetCurrentMethod, GetType(System.ObsoleteAttribute)) Then
    '''   Throw New Exception("Dont use this method.")
    ''' End If
    ''' </example>
    Public Function CachedIsDefined(memberInfo As MemberInfo, attributeType As Type) As Boolean
        ' A Static two-level cache shared by all calls and kept for the life of the process: one
        ' inner dictionary per member, one flag per attribute type.
        Static AttributeCache As New ConcurrentDictionary(Of MemberInfo, ConcurrentDictionary(Of Type, Boolean))

        Dim recall As ConcurrentDictionary(Of Type, Boolean) = AttributeCache.GetOrAdd(memberInfo, Function() New ConcurrentDictionary(Of Type, Boolean))
        Dim result As Boolean

        ' Two threads may both miss and both call IsDefined. They compute the same answer, and
        ' TryAdd keeps whichever arrives first.
        If recall.TryGetValue(attributeType, result) = True Then
            Return result
        Else
            result = System.Attribute.IsDefined(memberInfo, attributeType)
            recall.TryAdd(attributeType, result)
            Return result
        End If
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function IsEnumAsStringDefined(memberInfo As MemberInfo) As Boolean
        ' The attribute type comes from ralroRex.xEnumAsString.CachedType; the answer is cached
        ' per member by CachedIsDefined.
        Return CachedIsDefined(memberInfo, ralroRex.xEnumAsString.CachedType)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function IsEnumAsIntDefined(memberInfo As MemberInfo) As Boolean
        Return CachedIsDefined(memberInfo, ralroRex.xEnumAsInt.CachedType)
    End Function

    Public Function IsDescriptionDefined(memberInfo As MemberInfo) As Boolean
        ' The Type is looked up once and kept in a Static local.
        Static oAttributeType As Type = GetType(System.ComponentModel.DescriptionAttribute)
        Return CachedIsDefined(memberInfo, oAttributeType)
    End Function


    ''' <summary>
    ''' Adds non-empty Name Values.
    ''' <examples>
    ''' client = New Net.WebClient, or Session.Contents
    ''' </examples>
    ''' </summary>
    ''' <param name="data"></param>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToDictionary(data As NameValueCollection, Optional errorOnDuplicate As Boolean = False, Optional keyToLower As Boolean = False) As solvodexDictionary
        ' An empty collection gives Nothing, not an empty dictionary, so callers must check for
        ' Nothing.
        If data.Count = 0 Then Return Nothing

        Dim result As New solvodexDictionary

        For Each um As String In data.Keys
            ' Keys are lowered before the duplicate check, so "ID" and "id" collide: the first one
            ' wins, or an exception is thrown when errorOnDuplicate is set. The lookup with the
            ' lowered key works because NameValueCollection ignores case by default.
            If keyToLower = True Then um = um.ToLower
            If errorOnDuplicate = True AndAlso result.ContainsKey(um) = True Then Throw New Exception("Duplicate key - " & um & " - exists.")
            ' Empty keys are skipped. data(um) returns every value stored under the key, joined
            ' with commas.
            If IsNullOrEmpty(um) = False AndAlso result.ContainsKey(um) = False Then result.Add(um, data(um))
        Next

        Return result
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetDictKeyOfVal(value As String, dict As solvodexDictionary) As String
        If dict Is Nothing Then Return ""
        ' A value that is itself a key is returned as is. Otherwise the first key, in enumeration
        ' order, holding that value is returned, and "" when there is none.
        If dict.ContainsKey(value) = True Then Return value
        If dict.ContainsValue(value) = True Then
            For Each kvp In dict
                If kvp.Value = value Then Return kvp.Key
            Next
        End If
        Return ""
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function TryGetValue(Of T)(data As Dictionary(Of T, String), key As T) As String
        Dim result As String = ""

        ' On a miss TryGetValue sets result to Nothing, and Nz is applied before returning.
        data.TryGetValue(key, result)

        Return Nz(result, "")
    End Function

    ''' <summary>
    ''' Return "" If Key Not Found
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function TryGetValue(value As IymwDictionary, key As String) As String
        ' AdditionalParameters is searched first, and only a non-empty value there is used; an
        ' empty value falls through to reflection.
        If value.AdditionalParameters IsNot Nothing Then
            Dim val As String = value.AdditionalParameters.TryGetValue(key)
            If val <> "" Then Return val
        End If

        Select Case value.ListType
            Case solvodexDictionary.EnumListTypes.Fields
                ' GetField and GetProperty with just a name find public members and match the case
                ' exactly. An unknown name gives "".
                Dim oField = value.GetType.GetField(key)
                If oField Is Nothing Then Return ""
                Return Nz(oField.GetValue(value), "")
            Case solvodexDictionary.EnumListTypes.Properties
                Dim oProperty = value.GetType.GetProperty(key)
                If oProperty Is Nothing Then Return ""
                Return Nz(oProperty.GetValue(value, Nothing), "")
            Case Else
                ' Only the Fields and Properties list types are handled; any other type throws.
                Throw New Exception("Unsupported Type")
        End Select

    End Function

#End Region


#Region " ToClass / FromClass "


    <Runtime.CompilerServices.Extension()>
    Public Function ToClass(data As IymwDictionary, destination As IymwDictionary, Optional removeEmptyZeroFalseValues As Boolean = True) As Object
        ' Chains three solvodexDictionary steps: ToDictionary, then ToCopy with
        ' removeEmptyZeroFalseValues, then ToClass into destination.
        Return ToDictionary(data).ToCopy(removeEmptyZeroFalseValues).ToClass(destination)
    End Function

#End Region


#Region " ToDictionary "

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToDictionaryJSON(data As IymwDictionary_Core) As solvodexDictionary
        Try
            Logger.Log("Enter")

            'Verify all values are accounted for
            For Each fi In data.GetType.GetFields
                ' Every public field and property must carry DefaultValueAttribute or
                ' JsonIgnoreAttribute, or the method throws with the member's name. A new member
                ' without either attribute makes every call fail.
                If Attribute.IsDefined(fi, GetType(DefaultValueAttribute)) = False AndAlso Attribute.IsDefined(fi, GetType(JsonIgnoreAttribute)) = False Then Throw New Exception("Invalid Field: " & Nz(fi.Name, ""))
            Next
            For Each pi In data.GetType.GetProperties
                If Attribute.IsDefined(pi, GetType(DefaultValueAttribute)) = False AndAlso Attribute.IsDefined(pi, GetType(JsonIgnoreAttribute)) = False Then Throw New Exception("Invalid Property: " & Nz(pi.Name, ""))
            Next


            ' ToJSON(Object) leaves out nulls and default values, and under
            ' DefaultValueHandling.Ignore a member equal to its DefaultValue attribute is left out
            ' too. The JSON is then flattened into dotted keys.
            Dim result As solvodexDictionary = DeserializeAndFlatten(ToJSON(data), "")

            'Include AdditionalParameters In Dictionary too.
            For Each kvp In data.AdditionalParameters
                ' AdditionalParameters are added after the flattened members, with Add.
                result.Add(kvp.Key, kvp.Value)
            Next

            Return result

        Catch Ex As Exception
            Throw Logger.LogException_LogOnly(Ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function

#End Region


#Region " TrimAll "

    ''' <summary>
    ''' Id-Value Dictionary. 
    ''' </summary>
    ''' <param name="data">Contains all of the parameters</param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function TrimAll(data As solvodexDictionary) As solvodexDictionary
        ' Nothing input gives an empty dictionary. Keys and values are trimmed through ?., so a
        ' Nothing value stays Nothing.
        Dim result As New solvodexDictionary

        If data IsNot Nothing Then
            For Each kvp In data
                result.Add(kvp.Key?.Trim, kvp.Value?.Trim)
            Next
        End If

        Return result
    End Function

#End Region


#Region " AddrOrUpdateRange | RemoveRange "

    <System.Runtime.CompilerServices.Extension()>
    Public Sub AddOrUpdateRange(Of K, V)(data As Dictionary(Of K, V), additionalValues As IEnumerable(Of KeyValuePair(Of K, V)))
        Try
            Logger.Log("Enter")
            If data Is Nothing Then Throw New Exception("Data cannot be null")
            ' A Nothing additionalValues does nothing. The indexer adds missing keys and
            ' overwrites existing ones, so the last pair for a key wins.
            If additionalValues IsNot Nothing Then
                For Each kvp In additionalValues
                    data(kvp.Key) = kvp.Value
                Next
            End If

        Catch Ex As Exception
            Throw Logger.LogException_LogOnly(Ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Sub
    <System.Runtime.CompilerServices.Extension()>
    Public Sub RemoveRange(Of K, V)(data As IDictionary(Of K, V), dataToRemove As IDictionary(Of K, V), Optional matchValue As Boolean = True)
        For Each kvp In dataToRemove
            If data.ContainsKey(kvp.Key) = True Then
                ' With matchValue, a key is removed only when its current value Equals the given
                ' one; without it, every listed key is removed whatever its value. Keys not in
                ' data are ignored.
                If matchValue = True Then If data(kvp.Key).Equals(kvp.Value) = False Then Continue For
                data.Remove(kvp.Key)
            End If
        Next
    End Sub

#End Region


#Region " Collection"

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToDictionary(collection As IDictionary) As solvodexDictionary
        Dim result As New solvodexDictionary

        ' Works with any non-generic IDictionary, such as Hashtable. The indexer overwrites, so
        ' keys that become equal after Nz keep the last value.
        Dim enumerator As IDictionaryEnumerator = collection.GetEnumerator
        While enumerator.MoveNext = True
            Dim dictEntry As DictionaryEntry = enumerator.Current
            result(Nz(dictEntry.Key, "")) = Nz(dictEntry.Value, "")
        End While

        Return result
    End Function

#End Region


#Region " foreach MailMessage "

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetAllRecipients(message As System.Net.Mail.MailMessage) As List(Of String)
        Dim result As New List(Of String)

        Try
            Logger.Log("Enter")

            ' To addresses come first, then CC; Bcc addresses are not included.
            For Each addr As MailAddress In message.To
                result.Add(addr.Address)
            Next
            For Each addr As MailAddress In message.CC
                result.Add(addr.Address)
            Next

        Catch Ex As Exception
            ' Errors are logged only, and the addresses gathered so far are returned.
            Logger.LogException_LogOnly(Ex, "")
        Finally
            Logger.Log("Exit")
        End Try

        Return result
    End Function

#End Region


#Region " Tasks "

    ''' <summary>
    ''' Throws OperationCanceledException once the token has been cancelled.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub xThrowIfCancellationRequested(token As Threading.CancellationToken)
        ' Unlike token.ThrowIfCancellationRequested, this throws with the message "Operation
        ' Cancelled" and the token attached.
        If token.IsCancellationRequested Then Throw New OperationCanceledException("Operation Cancelled", token)
    End Sub

    ''' <summary>
    ''' The result of the first task to finish without fault or cancel, or Nothing when none does.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Async Function WhenAnySuccessfulAsync(Of T)(tasks As List(Of Task(Of T))) As Task(Of T)
        ' Works on a copy, so the caller's list is not changed.
        Dim pending As New List(Of Task(Of T))(tasks)
        While pending.Count > 0
            Dim finished = Await Task.WhenAny(pending).ConfigureAwait(False)
            ' Faulted and cancelled tasks are dropped, and the wait repeats on the rest. If the
            ' first task to finish faults and the next one succeeds, the first pass removes the
            ' faulted task and the second returns the other's result. Tasks still running at that
            ' point are left running.
            If finished.Status = TaskStatus.RanToCompletion Then Return finished.Result
            pending.Remove(finished)
        End While
        ' Reached when the list is empty or no task succeeded. Nothing here is the default of T,
        ' such as 0 for Integer.
        Return Nothing
    End Function

#End Region

#Region " ListExtensions "

    <System.Runtime.CompilerServices.Extension()>
    Public Function ContainsCaseInsensitive(source As List(Of String), item As String) As Boolean
        ' Ordinal comparison that ignores case; an empty list gives False.
        If source.Any(Function(a) a.Equals(item, StringComparison.OrdinalIgnoreCase)) Then Return True
        Return False
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Sub AddIfNotNothing(Of T)(source As List(Of T), item As T)
        ' For a value type T, IsNot Nothing is always True, so every item is added.
        If item IsNot Nothing Then source.Add(item)
    End Sub
    <System.Runtime.CompilerServices.Extension()>
    Public Function RemoveItem(Of T)(source As List(Of T), item As T) As List(Of T)
        ' Removes only the first equal item and returns the same list, so calls can be chained.
        If item IsNot Nothing Then source.Remove(item)
        Return source
    End Function


#End Region


#Region " Json "

    <System.Runtime.CompilerServices.Extension()>
    Public Function FormattedJson(value As String) As String
        Try
            ' Re-indents any valid JSON text. Invalid text throws JsonReaderException, which is
            ' logged and rethrown.
            Return JToken.Parse(value).ToString(Formatting.Indented)

        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        End Try
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToJSON_Formatted(value As Object) As String
        ' Null members and members at their default value are left out, so 0 and False do not
        ' appear in the output.
        Return ToJSON(value, NullValueHandling.Ignore, DefaultValueHandling.Ignore, "", Formatting.Indented, Nothing)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToJSON_Formatted(value As Object, defaultValueHandling As DefaultValueHandling) As String
        Return ToJSON(value, NullValueHandling.Ignore, defaultValueHandling, "", Formatting.Indented, Nothing)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToJSON(value As Object) As String
        Return ToJSON(value, NullValueHandling.Ignore, DefaultValueHandling.Ignore, "", Formatting.None, Nothing)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToJSON(value As Object, nullValueHandling As NullValueHandling, defaultValueHandling As DefaultValueHandling, Optional ignoreBlankProperties As Boolean = False) As String
        ' CustomContractResolver.CachedResolver supplies the resolver for ignoreBlankProperties.
        Return ToJSON(value, nullValueHandling, defaultValueHandling, "", Formatting.None, CustomContractResolver.CachedResolver(False, ignoreBlankProperties))
    End Function

    ''' <summary>
    ''' Use a unique record on each line
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToJSON_Redshift(value As Object) As String
        ' Compact output using the resolver from CustomContractResolver.LowercaseContractResolver.
        Return ToJSON(value, NullValueHandling.Ignore, DefaultValueHandling.Ignore, "", Formatting.None, CustomContractResolver.LowercaseContractResolver())
    End Function

    ''' <summary>
    ''' Use a unique record on each line
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToJSON_Redshift(Of T)(value As List(Of T)) As String
        ' One compact JSON object per line, joined with newline characters, with no trailing
        ' newline.
        Return value.ConvertAll(Of String)(Function(a0) ToJSON_Redshift(a0)).ToJoin(ControlChars.NewLine)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToJSONL(Of T)(value As List(Of T)) As String
        ' The same one-object-per-line layout, using the settings of ToJSON(Object).
        Return value.ConvertAll(Of String)(Function(a0) ToJSON(a0)).ToJoin(ControlChars.NewLine)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToJSON(Of T)(value As T, nullValueHandling As NullValueHandling,
                                 defaultValueHandling As DefaultValueHandling,
                                 dateFormatString As String,
                                 formatting As Formatting,
                                 contractResolver As Newtonsoft.Json.Serialization.IContractResolver) As String
        Try
            ' A Nothing contractResolver leaves Json.NET with its default resolver.
            Dim settings As New JsonSerializerSettings() With {
                .NullValueHandling = nullValueHandling,
                .DefaultValueHandling = defaultValueHandling,
                .ContractResolver = contractResolver
            }


            ' Without a format, Json.NET writes dates in its default ISO 8601 form.
            If IsNotNullOrEmpty(dateFormatString) Then settings.DateFormatString = dateFormatString

            Return JsonConvert.SerializeObject(value, formatting, settings)

        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        End Try
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToJSON(Of T)(value As T, contractResolver As Newtonsoft.Json.Serialization.IContractResolver) As String
        Return ToJSON(value, NullValueHandling.Ignore, DefaultValueHandling.Ignore, "", Formatting.None, contractResolver)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToJSON(Of T)(value As T, dateFormatString As String) As String
        Return ToJSON(value, NullValueHandling.Ignore, DefaultValueHandling.Ignore, dateFormatString, Formatting.None, Nothing)
    End Function


    ''' <summary>
    ''' Serialize JSON Object To String. Use to create custom date formats.
    ''' </summary>
    ''' <typeparam name="T">String or Custom Object</typeparam>
    ''' <param name="value">variable used to set json</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToJsonCustomSerializer(Of T)(value As T, serializer As JsonSerializerSettings) As String
        Try
            Return JsonConvert.SerializeObject(value, serializer)

        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        End Try
    End Function

    ''' <summary>
    ''' Deserialize JSON Object. Use to create custom date formats.
    ''' </summary>
    ''' <typeparam name="T">String or Custom Object</typeparam>
    ''' <param name="value">variable used to set json</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Function DeserializeJSON(Of T)(value As String, settings As JsonSerializerSettings) As T
        Try
            ' Failures are logged and rethrown with Throw, which keeps the original stack trace.
            Return JsonConvert.DeserializeObject(Of T)(value, settings)
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "")
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Deserialize JSON Object.
    ''' </summary>
    ''' <typeparam name="T">String or Custom Object</typeparam>
    ''' <param name="value">variable used to set json</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Function DeserializeJSON(Of T)(value As String) As T
        Try
            Return JsonConvert.DeserializeObject(Of T)(value)
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' To Fix ByteArrayContent Exception: "The stream was already consumed. It cannot be read again." when assigning Response Stream to ByteArrayContent, simply use StreamReader to return a JSON String first.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function DeserializeJSON(Of T)(value As WebResponse) As T
        Using sr = New IO.StreamReader(value.GetResponseStream)
            ' The whole body is read as text before deserializing, and disposing the reader also
            ' closes the response stream.
            Return sr.ReadToEnd.DeserializeJSON(Of T)
        End Using
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Sub PopulateJSON(Of T)(value As String, target As T)
        Try
            ' Fills target's existing members instead of creating a new object, so target should
            ' be a reference type for the caller to see the changes.
            JsonConvert.PopulateObject(value, target)

        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        End Try
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Function JsonToXDocument(value As String, rootElement As String) As XDocument
        ' rootElement wraps the converted JSON in a single root, which XML requires when the JSON
        ' has several top-level properties.
        Return JsonConvert.DeserializeXNode(value, rootElement)
    End Function

    ''' <summary>
    ''' Flattens the Json value.
    ''' </summary>
    ''' <param name="json"></param>
    ''' <param name="delimiter">Will be flattened to: "a_val_de"</param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function DeserializeJsonToDictionary(json As String, Optional delimiter As String = "_") As solvodexDictionary
        Try
            Logger.Log("Enter")

            ' The recursion starts with no prefix.
            Return DeserializeJsonToDictionary_Prefix("", json, delimiter)

        Catch Ex As Exception
            Throw Logger.LogException_LogOnly(Ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    ''' <summary>
    ''' Flattens the Json value.
    ''' </summary>
    ''' <param name="keyPrefix"></param>
    ''' <param name="json"></param>
    ''' <param name="delimiter">Will be flattened to: "a_val_de"</param>
    ''' <remarks></remarks>
    Private Function DeserializeJsonToDictionary_Prefix(keyPrefix As String, json As String, delimiter As String) As solvodexDictionary
        Try
            Dim result As New solvodexDictionary

            ' Deserializes one level only; nested objects arrive as JObject values.
            Dim deserialized As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(json)
            For Each kvp As KeyValuePair(Of String, Object) In deserialized

                If TypeOf kvp.Value Is JObject = True Then
                    ' A nested object is serialized back to text and recursed with its key
                    ' appended to the prefix using delimiter, so each key spells out its path. Its
                    ' entries are then copied into result.
                    DeserializeJsonToDictionary_Prefix(ToJoin(solvodexListExtensions.RemoveEmpty(New String() {keyPrefix, kvp.Key.Trim}.ToList), delimiter), ToJSON(DirectCast(kvp.Value, JObject)), delimiter).ToList.
                        ForEach(Sub(x) result.Add(x.Key, x.Value))
                Else
                    ' Any other value is stored under the joined key, with Nz and Trim applied to
                    ' the value.
                    result.Add(ToJoin(solvodexListExtensions.RemoveEmpty(New String() {keyPrefix, kvp.Key.Trim}.ToList), delimiter), Nz(kvp.Value, "").Trim)
                End If
            Next
            Return result

        Catch Ex As Exception
            Throw Logger.LogException_LogOnly(Ex, "")
        End Try
    End Function


    ''' <summary>
    ''' DeserializeObject and Flatten
    ''' </summary>
    ''' <param name="json"></param>
    ''' <param name="prefix"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function DeserializeAndFlatten(json As String, Optional prefix As String = "") As solvodexDictionary
        Try
            Logger.Log("Enter")

            Dim hash As New solvodexDictionary
            ' prefix starts every key, and is the key itself when the root is a plain value.
            FillDictionaryFromJToken(hash, JToken.Parse(json), prefix)
            Return hash

        Catch Ex As Exception
            Throw Logger.LogException_LogOnly(Ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function
    Private Sub FillDictionaryFromJToken(dict As Dictionary(Of String, String), token As JToken, prefix As String)
        Try
            ' Objects recurse into each property; any other token is treated as a JValue leaf.
            If token.Type = JTokenType.[Object] Then
                For Each prop As JProperty In token.Children(Of JProperty)()
                    ' The key is the property's path. For example, {"a":{"b":1},"c":"x"} yields keys
                    ' "a.b" and "c", so one name used at two depths gives two keys.
                    FillDictionaryFromJToken(dict, prop.Value, If(prefix = "", prop.Name, prefix & "." & prop.Name))
                Next
            Else
                ' dict is typed Dictionary(Of String, String), so Add throws on a repeated key.
                ' That happens when a dotted property name matches a nested path:
                ' {"a.b":1,"a":{"b":2}} gives "a.b" twice.
                dict.Add(prefix, Nz(DirectCast(token, JValue).Value, ""))
            End If

        Catch Ex As Exception
            Throw Logger.LogException_LogOnly(Ex, "")
        End Try
    End Sub


    <Runtime.CompilerServices.Extension()>
    Public Function JsonToDataView(value As String, Optional dateTimeColumns As String() = Nothing, Optional decimalColumns As String() = Nothing) As DataView
        Return New DataView(value.JsonToDataTable(dateTimeColumns:=dateTimeColumns, decimalColumns:=decimalColumns))
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function JsonFix(value As String, Optional arrayElementsName As String = "", Optional rootElementName As String = "") As String
        ' Back-to-back objects get commas between them and are wrapped as an array: {"a":1}{"a":2}
        ' becomes [{"a":1},{"a":2}].
        Dim result = value.Replace("}{", "},{")
        If result.Trim.StartsWith("[") = False Then result = "[" & result & "]"

        If arrayElementsName <> "" Then
            Dim elementsName As String = F("{{""{0}"":", arrayElementsName)
            If result.ToLower.StartsWith(elementsName.ToLower) = False Then
                ' With arrayElementsName "rows", the array is wrapped as {"rows":[...]}.
                result = elementsName & result & "}"
            End If

            If rootElementName <> "" Then
                ' rootElementName is applied only when arrayElementsName is set, giving
                ' {"root":{"rows":[...]}}.
                result = F("{{""{0}"":{1}}}", rootElementName, result)
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Creates a Schema based on the first json object
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function JsonToDataTable(value As String, Optional dateTimeColumns As String() = Nothing, Optional decimalColumns As String() = Nothing) As DataTable
        ' Nothing or "" gives Nothing, so callers must check before using the table.
        If value Is Nothing OrElse value = "" Then Return Nothing

        ' JsonFix turns the input into an array of objects, which Json.NET reads into a DataTable.
        Dim result As DataTable = DeserializeJSON(Of Data.DataTable)(JsonFix(value, "", ""))

        If dateTimeColumns IsNot Nothing Then
            For Each col In dateTimeColumns
                ' Listed columns are converted in place with ConvertType, and names not in the
                ' table are skipped.
                If result.Columns.Contains(col) = True Then result.Columns(col).ConvertType(GetType(DateTime))
            Next
        End If

        If decimalColumns IsNot Nothing Then
            For Each col In decimalColumns
                If result.Columns.Contains(col) = True Then result.Columns(col).ConvertType(GetType(Decimal))
            Next
        End If

        Return result
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function JsonToDataTable(Of T)(data As IList(Of T)) As DataTable
        'Shallow
        Dim props As PropertyDescriptorCollection = TypeDescriptor.GetProperties(GetType(T))
        ' Columns come from T's property descriptors with their declared types, one level deep: a
        ' nested object is stored whole in a column of its own type.
        Dim table As New DataTable
        For i As Integer = 0 To props.Count - 1
            Dim prop As PropertyDescriptor = props(i)
            table.Columns.Add(prop.Name, prop.PropertyType)
        Next
        ' One values array is reused for every row; Rows.Add copies the values into the new row,
        ' so rows never share it.
        Dim values(props.Count - 1) As Object
        For Each item As T In data
            For i As Integer = 0 To values.Length - 1
                values(i) = props(i).GetValue(item)
            Next
            table.Rows.Add(values)
        Next
        Return table
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function ConvertToDataTable(Of T)(data As IList(Of T)) As DataTable
        Dim props As PropertyDescriptorCollection = TypeDescriptor.GetProperties(GetType(T))
        Dim table As New DataTable
        For Each prop As PropertyDescriptor In props
            ' DataColumn does not accept Nullable types, so a Nullable(Of X) property becomes an X
            ' column.
            table.Columns.Add(prop.Name, If(Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType))
        Next
        For Each item As T In data
            Dim row As DataRow = table.NewRow()
            For Each prop As PropertyDescriptor In props
                ' Nothing is written as DBNull.Value, the value a DataRow uses for a missing
                ' entry.
                row(prop.Name) = If(prop.GetValue(item), DBNull.Value)
            Next
            table.Rows.Add(row)
        Next
        Return table
    End Function

#End Region

#Region " xAML "

    ''' <summary>
    ''' Dont forget to remove the Namespaces before serialization.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="specifyNamespaces"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToXML(value As Object, Optional specifyNamespaces As Boolean = False, Optional omitXmlDeclaration As Boolean = False) As String
        Try
            Logger.Log("Enter")

            Using sw As New StringWriter()
                Dim settings = New System.Xml.XmlWriterSettings()
                settings.OmitXmlDeclaration = omitXmlDeclaration
                Using writer As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(sw, settings)
                    ' XmlSerializer is built for the runtime type of value, so a derived object is
                    ' written as itself; value must not be Nothing.
                    Dim serializer = New XmlSerializer(value.[GetType]())
                    Dim namespaces = New XmlSerializerNamespaces()
                    ' An empty prefix mapped to an empty namespace stops the serializer from
                    ' writing its default xsi and xsd namespace declarations on the root.
                    If specifyNamespaces = True Then namespaces.Add("", "")
                    serializer.Serialize(writer, value, namespaces)
                    ' The text comes from the StringWriter, whose encoding is UTF-16, so a written
                    ' declaration states utf-16.
                    Return sw.ToString()
                End Using
            End Using

        Catch Ex As Exception
            Throw Logger.LogException_LogOnly(Ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function DeserializeXML(Of T)(value As String) As T
        Try
            Logger.Log("Enter")

            Using sw As New StringReader(value)
                Dim serializer = New XmlSerializer(GetType(T))
                ' The Object from Deserialize is converted to T on return. XML with a different
                ' root element throws InvalidOperationException, which is logged and rethrown.
                Return serializer.Deserialize(sw)
            End Using

        Catch Ex As Exception
            Throw Logger.LogException_LogOnly(Ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function

#End Region

#Region " xxml "

    <System.Runtime.CompilerServices.Extension()>
    Public Function DictionaryToXML(data As solvodexDictionary) As String
        Dim result As String = ""

        For Each kvp As KeyValuePair(Of String, String) In data
            ' Values are escaped with XmlEscape, but keys are used as element names unchanged and
            ' no root is added: a key "a" with value "x<y" gives "<a>x&lt;y</a>".
            result &= F("<{0}>{1}</{0}>", kvp.Key, XmlEscape(Nz(kvp.Value, "")))
        Next

        Return result
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToXML(data As solvodexDictionary, rootName As String) As String
        ' XElement escapes the values itself, and a key that is not a valid XML name throws
        ' XmlException.
        Return (New XElement(rootName, data.Select(Function(kvp) New XElement(kvp.Key, kvp.Value)))).ToString
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetFirstNodeName(xml As String) As String
        ' The first descendant in document order is the root element, so this returns the root's
        ' local name without its namespace.
        Return XDocument.Parse(xml).Descendants.FirstOrDefault.Name.LocalName
    End Function

#End Region


#Region " Helper "

    <System.Runtime.CompilerServices.Extension()>
    Public Function InnermostException(ex As Exception) As Exception
        InnermostException = ex
        ' Follows InnerException to the end of the chain; an exception without one is returned
        ' itself.
        While InnermostException.InnerException IsNot Nothing
            InnermostException = InnermostException.InnerException
        End While
    End Function

    ''' <summary>
    ''' If Aggregate Exception is topmost exception, returns non-aggregate exception
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function NonAggregateInnerException(ex As Exception) As Exception
        NonAggregateInnerException = ex
        ' Unwraps only while the type is exactly AggregateException, not a subclass: an
        ' AggregateException holding another AggregateException that holds an IOException gives
        ' the IOException. An AggregateException's InnerException is only its first inner
        ' exception.
        While NonAggregateInnerException.InnerException IsNot Nothing AndAlso
            NonAggregateInnerException.GetType Is GetType(AggregateException)
            NonAggregateInnerException = NonAggregateInnerException.InnerException
        End While
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function FirstInnerException(Of T As Exception)(ex As Exception) As T
        Dim oCurrentException As Exception = ex

        Do
            ' The type must match exactly: T of IOException does not match a
            ' FileNotFoundException. Nothing is returned when no exception in the chain matches.
            If oCurrentException.GetType Is GetType(T) Then Return DirectCast(oCurrentException, T)
            oCurrentException = oCurrentException.InnerException
        Loop Until oCurrentException Is Nothing

        Return Nothing
    End Function


    Public Function HttpStatusCode(ex As WebException) As Integer
        Dim httpResponse = TryCast(ex.Response, HttpWebResponse)

        ' 0 when the failure produced no HTTP response, as with a name lookup or connection
        ' failure.
        Return If(httpResponse Is Nothing, 0, CInt(httpResponse.StatusCode))
    End Function

    ''' <summary>
    ''' If Response = Nothing, returns ""
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function HttpStatusDescription(ex As WebException) As String
        Dim httpResponse = TryCast(ex.Response, HttpWebResponse)

        Return If(httpResponse Is Nothing, "", httpResponse?.StatusDescription)
    End Function


    ''' <summary>
    ''' If Response = Nothing, returns ""
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function ResponseMessage(ex As WebException) As String
        If ex.Response Is Nothing Then Return ""
        ' Reads the whole error response body, then disposes the reader and its stream.
        Using sr As New StreamReader(ex.Response.GetResponseStream)
            Return sr.ReadToEnd
        End Using
    End Function

#End Region


#Region " SecureString "

    <System.Runtime.CompilerServices.Extension()>
    Public Function Wipe(ByRef value As String) As String
        ' Assigns a string of "x" characters of the same length to the caller's variable and
        ' returns it.
        value = "".PadLeft(value.Length, "x"c)
        Return value
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Sub Wipe(ByRef source As solvodexDictionary)
        ' Keys are copied with ToList first, because assigning through the indexer while
        ' enumerating Keys would break the enumeration. Values are overwritten before Clear.
        For Each key In source.Keys.ToList
            source(key) = Wipe(source(key))
        Next

        source.Clear()
    End Sub
    <System.Runtime.CompilerServices.Extension()>
    Public Sub Wipe(ByRef source As NameValueCollection)
        For Each key In source.AllKeys
            ' Multiple values under one key are joined with commas and overwritten as one value of
            ' x characters, and then the collection is cleared.
            source.Set(key, Wipe(source.GetValues(key).ToJoinComma))
        Next

        source.Clear()
    End Sub

    ''' <summary>
    ''' Must be Disposed When Done. Use: Using oSS As New System.Security.SecureString, ...
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToSecureString(ByRef value As String) As System.Security.SecureString
        Dim result As New System.Security.SecureString
        ' The text is trimmed first, so leading and trailing spaces are not part of the secure
        ' string; MakeReadOnly blocks later changes.
        For Each c As Char In value.Trim
            result.AppendChar(c)
        Next
        result.MakeReadOnly()
        Return result
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToUnsecureString(ByRef value As System.Security.SecureString) As String
        If value Is Nothing Then Return ""

        Dim ptr As IntPtr = IntPtr.Zero
        Try
            ' The characters are copied into unmanaged memory and from there into a managed
            ' String. The Finally zeroes and frees the unmanaged copy.
            ptr = System.Runtime.InteropServices.Marshal.SecureStringToGlobalAllocUnicode(value)
            Return System.Runtime.InteropServices.Marshal.PtrToStringUni(ptr)
        Finally
            System.Runtime.InteropServices.Marshal.ZeroFreeGlobalAllocUnicode(ptr)
        End Try
    End Function

#End Region

#Region " xLogging "

#Region " HttpRequestBase "

    <Runtime.CompilerServices.Extension()>
    Public Sub Log(Request As HttpRequest, Message As String)
        Try
            ' Prefixes the client address from UserHostAddress_Forwarded and a tab. This overload
            ' logs through LogCaller, while the HttpRequestBase overload uses Log.
            Logger.LogCaller(Request.UserHostAddress_Forwarded & vbTab & Message)
        Catch ex As Exception
            ' A failure while logging is logged and swallowed, so it does not reach the caller.
            Logger.LogException_LogOnly(ex, "")
        End Try
    End Sub

    <Runtime.CompilerServices.Extension()>
    Public Sub Log(Request As HttpRequestBase, Message As String)
        Try
            Logger.Log(Request.UserHostAddress_Forwarded & vbTab & Message)
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "")
        End Try
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Function LogException(Request As HttpRequestBase, Ex As Exception) As Exception
        Try
            ' The address prefix is passed to Logger.LogException, whose return value is handed
            ' back. If that call fails, the original exception is returned instead.
            Return Logger.LogException(Request.UserHostAddress_Forwarded & vbTab, Ex, "")
        Catch ExHandle As Exception
            Logger.LogException_LogOnly(ExHandle, "")
            Return Ex
        End Try
    End Function


#End Region

#End Region


#Region " Http "


    ''' <summary>
    ''' Used for Post.
    ''' </summary>
    ''' <param name="Request"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetInputStream(Request As HttpRequest) As String
        Try
            ' Reads from the stream's current position to the end and trims the text; the reader
            ' is not disposed.
            Return New StreamReader(Request.InputStream).ReadToEnd.Trim
        Catch Ex As Exception
            Throw Logger.LogException_LogOnly(Ex, "")
        End Try
    End Function

    ''' <param name="Request"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetQueryString(Request As HttpRequest) As String
        Try
            ' Select Case on strings follows Option Compare Text, so the method name matches
            ' whatever its case.
            Select Case Request.RequestType
                Case "GET"
                    Return Request.QueryString.ToString.Trim
                Case "POST"
                    Dim result As String = ""
                    Try
                        ' Reading Form can throw. That error is swallowed, and the query string
                        ' and then the raw body are tried.
                        result = Request.Form.ToString.Trim
                    Catch ex As Exception
                    End Try
                    If result = "" Then result = Request.QueryString.ToString.Trim
                    If result = "" Then result = GetInputStream(Request)
                    Return result
                Case "OPTIONS"
                    ' OPTIONS requests get "", and any other method throws.
                    Return ""
                Case Else
                    Throw New Exception("Type not supported (GQS)")
            End Select
        Catch Ex As Exception
            Throw Logger.LogException_LogOnly(Ex, "")
        End Try
    End Function


#End Region


#Region " Operators "

    ''' <summary>
    ''' Does the same as VerifyObject
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="message"></param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ThrowIfNothing(Of T)(value As T, message As String) As T
        ' For a value type T, value is never Nothing and is simply returned; otherwise it is
        ' returned so calls can be chained.
        If value Is Nothing Then Throw New MissingRequiredValueException(message)
        Return value
    End Function


#Region " In | NotIn "

    ''' <summary>
    ''' Assuming source.Distinct.Count << list.Distinct.Count
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function [In](Of T)(source As IEnumerable(Of T), ParamArray list() As T) As Boolean
        ' True when any element of source appears in list, the same test as ContainsAny. A Nothing
        ' or empty source gives False.
        If source Is Nothing Then Return False

        For Each value In source
            If list.Contains(value) = True Then Return True
        Next

        Return False
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function ContainsAll(Of T)(source As IEnumerable(Of T), ParamArray list() As T) As Boolean
        ' True only when every element of source is in list. An empty source gives True, and
        ' Nothing gives False.
        If source Is Nothing Then Return False

        For Each value In source
            If list.Contains(value) = False Then Return False
        Next

        Return True
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function ContainsAny(Of T)(source As IEnumerable(Of T), ParamArray list() As T) As Boolean
        If source Is Nothing Then Return False

        For Each value In source
            If list.Contains(value) = True Then Return True
        Next

        Return False
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function ContainsAny(source As String, ParamArray list() As String) As Boolean
        ' Substring test with the ordinal String.Contains: "abc" with "x" and "bc" gives True.
        Return list.Any(Function(x) source.Contains(x))
    End Function


    <System.Runtime.CompilerServices.Extension()>
    Public Function [In](Of T)(source As T, ParamArray list() As T) As Boolean
        ' Nothing gives False. A String argument binds to the non-generic String overload below,
        ' which ignores case, because VB prefers the non-generic overload.
        If source Is Nothing Then Return False
        Return list.Contains(source)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function NotIn(Of T)(source As T, ParamArray list() As T) As Boolean
        ' A Nothing source makes In False and so makes NotIn True.
        Return Not [In](source, list)
    End Function


    ''' <summary>
    ''' Not thread-safe.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    <DebuggerStepThrough>
    Public Function [In](source As String, ParamArray list() As String) As Boolean
        If source Is Nothing Then Return False
        ' Ordinal comparison that ignores case: "ABC".In("abc") is True.
        Return list.Contains(source, StringComparer.OrdinalIgnoreCase)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    <DebuggerStepThrough>
    Public Function NotIn(source As String, ParamArray list() As String) As Boolean
        Return Not [In](source, list)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    <DebuggerStepThrough>
    Public Function [In](Of T)(source As T, list As HashSet(Of T)) As Boolean
        If source Is Nothing Then Return False
        ' Uses the set's own comparer.
        Return list.Contains(source)
    End Function
    <System.Runtime.CompilerServices.Extension()>
    <DebuggerStepThrough>
    Public Function NotIn(Of T)(source As T, list As HashSet(Of T)) As Boolean
        Return Not [In](source, list)
    End Function

#End Region


#Region " To Blocks "

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToBlocks(Of T)(source As List(Of T), blockLength As Integer) As List(Of T)()
        ' Items are grouped by index \ blockLength, so five items with length 2 give blocks of 2,
        ' 2 and 1. A length of 0 throws DivideByZeroException.
        Return source.
            Select(Function(x, i) New With {.Index = i, .Value = x}).
            GroupBy(Function(v) v.Index \ blockLength).
            Select(Function(x) (From v In x Select v.Value).ToList()).ToArray
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Iterator Function SplitList(Of T)(Data As List(Of T), Optional ListSize As Integer = 100) As IEnumerable(Of List(Of T))
        ' Lazy: each GetRange copy is made when the loop reaches it. 250 items with size 100 give
        ' lists of 100, 100 and 50.
        For i As Integer = 0 To Data.Count - 1 Step ListSize
            Yield Data.GetRange(i, Math.Min(ListSize, Data.Count - i))
        Next
    End Function


#End Region


#Region " IsInterface "

    <System.Runtime.CompilerServices.Extension()>
    Public Function IsInterface(Of T)(cls As Object) As Boolean
        Try
            ' True for any type T that cls can be assigned to, base classes included, not only
            ' interfaces.
            Return GetType(T).IsAssignableFrom(cls.GetType)
        Catch Ex As Exception
            Throw Logger.LogException_LogOnly(Ex, "")
        End Try
    End Function

#End Region


    <System.Runtime.CompilerServices.Extension()>
    Public Function TryParse(Of T)(ByVal argument As String, Optional defaultValue As T = Nothing) As T
        Try
            ' GetConverter always returns a converter. For a type with no conversion from String,
            ' the base converter throws and defaultValue is returned, as for any bad text: "12" as
            ' Integer gives 12, and "abc" gives defaultValue.
            Dim converter As TypeConverter = TypeDescriptor.GetConverter(GetType(T))
            If converter IsNot Nothing Then
                Return CType(converter.ConvertFromString(argument), T)
            End If

            Return defaultValue
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function


    <System.Runtime.CompilerServices.Extension()>
    Public Function Between(source As Integer, startNumber As Integer, endNumber As Integer) As Boolean
        ' Inclusive at both ends: 5.Between(1, 5) is True.
        Return source >= startNumber AndAlso source <= endNumber
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function Between(source As Long, startNumber As Long, endNumber As Long) As Boolean
        Return source >= startNumber AndAlso source <= endNumber
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function Between(source As String, startValue As String, endValue As String) As Boolean
        ' Under Option Compare Text these comparisons ignore case and follow text sort order: "b"
        ' is between "A" and "C".
        Return source >= startValue AndAlso source <= endValue
    End Function


    <System.Runtime.CompilerServices.Extension()>
    Public Function TransposeRowsAndColumns(Of T)(arr As T(,)) As T(,)
        ' Get the number of rows and columns in the array
        Dim rowsCount As Integer = arr.GetLength(0)
        Dim colsCount As Integer = arr.GetLength(1)

        ' Create a 2-dimensional array to hold the result (note the natural flip in rows and columns)
        Dim brr(colsCount - 1, rowsCount - 1) As T

        ' A square array is cloned and transposed in place by swapping each cell below the
        ' diagonal with its mirror; c < r visits each pair once.
        If rowsCount = colsCount Then
            'Slightly more efficient swap algoritm for square arrays

            brr = DirectCast(arr.Clone(), T(,))

            For r As Integer = 1 To rowsCount - 1
                For c As Integer = 0 To r - 1
                    Dim tmp As T = brr(r, c)
                    brr(r, c) = brr(c, r)
                    brr(c, r) = tmp
                Next
            Next
        Else
            ' Other shapes are copied cell by cell into the flipped array: a 2 by 3 array gives a
            ' 3 by 2 array with brr(c, r) = arr(r, c).
            For c As Integer = 0 To colsCount - 1
                For r As Integer = 0 To rowsCount - 1
                    'Populate the brr array
                    brr(c, r) = arr(r, c)
                Next
            Next
        End If

        Return brr
    End Function


    <System.Runtime.CompilerServices.Extension()>
    Public Function GetIndex(items() As String, index As Integer) As String
        Try
            Dim lastUB As Integer = items.GetUpperBound(0)

            ' An index past the upper bound throws with the index and the bound in the message; a
            ' negative index fails on the array access instead. Both are logged and rethrown.
            If lastUB < index Then Throw New Exception($"Index Not Found: {index}_UB{lastUB}")

            Return items(index)
        Catch Ex As Exception
            Throw Logger.LogException_LogOnly(Ex, "")
        End Try
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function TryGetIndex(items() As String, index As Integer) As String
        Try
            ' An index past the end gives "" instead of throwing.
            If items.GetUpperBound(0) < index Then Return ""
            Return items(index)
        Catch Ex As Exception
            Throw Logger.LogException_LogOnly(Ex, "")
        End Try
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetExcelColumnName(ByVal columnNumber As Integer) As String
        Dim dividend As Integer = columnNumber
        Dim columnName As [String] = [String].Empty

        While dividend > 0
            ' Letters count from 1 with no zero digit. For 28, (28 - 1) Mod 26 = 1 gives "B", then
            ' (28 - 1) / 26 rounds to 1, which gives "A", so the result is "AB". 26 gives "Z", and
            ' 0 or less gives "".
            Dim modulo As Integer = (dividend - 1) Mod 26
            columnName = [String].Concat(Convert.ToChar(65 + modulo).ToString(), columnName)
            dividend = CInt((dividend - modulo) / 26)
        End While

        Return columnName
    End Function

#End Region


#Region " BackgroundWorker "

    'System.ComponentModel.BackgroundWorker.CancellationPending
    <System.Runtime.CompilerServices.Extension()>
    Public Sub Verify(workerBee As BackgroundWorker)
        Try
            ' A Nothing worker is ignored. Pending cancellation throws Exception_Info, which the
            ' Catch logs and rethrows.
            If workerBee IsNot Nothing AndAlso workerBee.CancellationPending = True Then Throw New Exception_Info("Worker Cancelled")
        Catch Ex As Exception
            Throw Logger.LogException_LogOnly(Ex, "")
        End Try
    End Sub

#End Region


#Region " Color "

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToHexHTML(c As System.Drawing.Color) As String
        ' Two uppercase hex digits per channel with alpha dropped: red 255, green 128 and blue 0
        ' give "#FF8000".
        Return String.Format("#{0:X2}{1:X2}{2:X2}", c.R, c.G, c.B)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToRGB(c As System.Drawing.Color) As String
        Return String.Format("RGB({0}, {1}, {2})", c.R, c.G, c.B)
    End Function

#End Region


#Region " DateFormat "

#Region " Date Math "

    <System.Runtime.CompilerServices.Extension()>
    Public Function Minutes(val As Integer) As TimeSpan
        Return TimeSpan.FromMinutes(val)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function Days(val As Integer) As TimeSpan
        Return TimeSpan.FromDays(val)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function Before(val As TimeSpan, [date] As DateTime) As DateTime
        ' Reads as a phrase: 5.Minutes.Before(t) is t minus five minutes.
        Return [date].Subtract(val)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function Expired(val As DateTime, interval As TimeSpan) As Boolean
        ' True only when strictly more time than interval has passed since val, measured from
        ' ralroRex.xNow.xNow.Now().
        Return ralroRex.xNow.xNow.Now().Subtract(val).TotalSeconds > interval.TotalSeconds
    End Function

#End Region


#Region " IsDefault "

    ''' <summary>
    ''' True if value is Nothing, Date.MinValue or Date.MaxValue
    ''' </summary>
    ''' <param name="input"></param>
    ''' <returns></returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function IsEmpty(input As System.Object) As Boolean
        Return IsEmpty(NzDate(input, Date.MinValue))
    End Function

    ''' <summary>
    ''' True if value is Date.MinValue or Date.MaxValue
    ''' </summary>
    ''' <param name="input"></param>
    ''' <returns></returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function IsEmpty(input As Date) As Boolean
        ' Only the two exact extreme values count, compared with Date equality.
        Return [In](input, Date.MinValue, Date.MaxValue)
    End Function

#End Region


#Region " ISO8601 "

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToISO8601(dateTime As Date, Optional withSeparators As Boolean = True, Optional showTimezone As Boolean = True, Optional millisecondPrecision As Integer = 0) As String
        If millisecondPrecision < 0 Then Throw New Exception("Invalid: millisecondPrecision cannot be less than 0")
        If millisecondPrecision > 7 Then Throw New Exception("Invalid: millisecondPrecision cannot be greater than 7")

        ' Builds a custom format, "yyyy-MM-ddTHH:mm:ssK" by default, with "." and that many "f"
        ' characters when millisecondPrecision is above 0, such as ".fff" for 3. The "T" is not a
        ' format specifier and is copied as is.
        Dim result = String.Format("yyyy-MM-ddTHH:mm:ss{0}K", If(millisecondPrecision > 0, "." & New String("f"c, millisecondPrecision), ""))

        ' The separators are removed from the format string, not from the output, so the offset
        ' that "K" writes, such as "+02:00", keeps its colon.
        If withSeparators = False Then result = result.Replace("-", "").Replace(":", "")
        ' Without "K", no offset is written. With it, UTC values get "Z", local values their
        ' offset, and Unspecified values nothing.
        If showTimezone = False Then result = result.Replace("K", "")

        Return dateTime.ToString(result)
    End Function

#End Region


    <System.Runtime.CompilerServices.Extension()>
    Public Function IsWithinRange(input As Date, beginDate As Date, endDate As Date) As Boolean
        Try
            ' Exclusive at both ends: an input equal to beginDate or endDate gives False.
            If (Date.Compare(input, beginDate) > 0 AndAlso Date.Compare(input, endDate) < 0) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        End Try
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function FirstDayOfMonth(ByVal value As DateTime) As Date
        ' Keeps the hour, minute and second but drops the milliseconds, and the result's Kind is
        ' Unspecified.
        Return New DateTime(value.Year, value.Month, 1, value.Hour, value.Minute, value.Second)
    End Function

#End Region


#Region " Format "

    ''' <summary>
    ''' Formats money to a string. (ex. "$1,234.50")
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToCurrency(amount As Decimal) As String
        ' Uses the current culture's currency format, so the symbol, separators and decimal places
        ' follow that culture.
        Dim formattedCurrency As String = String.Format("{0:C}", amount)
        Return formattedCurrency
    End Function


#End Region


#Region " Non-String Interpolation "

    ''' <summary>
    ''' Returns a specified number of contiguous elements from the end of a sequence.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function TakeLast(Of T)(ByVal source As IEnumerable(Of T), ByVal count As Integer) As IEnumerable(Of T)
        ' Reverse buffers the whole sequence, so the source must be finite. A count larger than
        ' the length gives every element.
        Return source.Reverse.Take(count).Reverse
    End Function

#End Region


#Region " Dictionary KeyValuePair "

    ''' <summary>
    ''' Returns a collection containing all of the values in the dictionary.
    ''' </summary>
    Public Function Values(Of K, V)(list As IEnumerable(Of KeyValuePair(Of K, V))) As IEnumerable(Of V)
        ' ToList takes a snapshot, so later changes to the source do not show in the result.
        Return list.[Select](Function(kvp) kvp.Value).ToList
    End Function
    ''' <summary>
    ''' Returns a collection containing all of the keys in the dictionary.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function Keys(Of K, V)(list As IEnumerable(Of KeyValuePair(Of K, V))) As IEnumerable(Of K)
        Return list.[Select](Function(kvp) kvp.Key).ToList
    End Function

#End Region


#Region " ConcurrentDictionary "

    <System.Runtime.CompilerServices.Extension()>
    Public Function TryGetValue(data As ConcurrentDictionary(Of String, String), key As String) As String
        Dim result As String = ""

        ' A missing key gives "".
        data.TryGetValue(key, result)

        Return Nz(result, "")
    End Function

#End Region


#Region " xAttributes "

    <Runtime.CompilerServices.Extension()>
    Public Function GetDefaultValueAttribute(field As FieldInfo) As Object
        ' The first DefaultValueAttribute on the field supplies the value; with none, Nothing is
        ' returned.
        Dim value = CustomAttributeExtensions.GetCustomAttributes(Of DefaultValueAttribute)(field).FirstOrDefault

        If value Is Nothing Then Return Nothing
        Return value.Value
    End Function

#End Region


#Region " Type "

    ''' <summary>
    ''' Determines whether the specified type is a Nullable type.
    ''' </summary>
    Public Function IsNullable(ByVal type As Type) As Boolean
        ' True for a closed Nullable such as Integer?, and False for reference types such as
        ' String.
        Return type.IsGenericType AndAlso type.GetGenericTypeDefinition() Is GetType(System.Nullable(Of ))
    End Function


#End Region


#Region " Stream "

#Region " AsStream "

    <System.Runtime.CompilerServices.Extension>
    Public Function AsStream(input As String) As IO.Stream
        ' UTF-8 bytes by default, wrapped in a MemoryStream positioned at 0.
        Return New MemoryStream(input.GetBytes)
    End Function

#End Region


#Region " LoadStreamAsBytes "

    'Note: String Load Does Not Work If Stream Contains Binary
    <System.Runtime.CompilerServices.Extension()>
    Public Function LoadStreamAsBytes(input As IO.Stream) As Byte()
        ' A MemoryStream gives its entire contents through ToArray whatever its position, while
        ' any other stream is copied from its current position to the end.
        If TypeOf (input) Is MemoryStream Then
            Return TryCast(input, MemoryStream).ToArray()
        Else
            Using ms As New MemoryStream()
                input.CopyTo(ms)
                Return ms.ToArray()
            End Using
        End If
    End Function

#End Region


#Region " CopyStream "

    <System.Runtime.CompilerServices.Extension()>
    Public Function CopyStream(ByVal srcStream As System.IO.Stream) As System.IO.Stream
        If srcStream Is Nothing Then Return Nothing

        'convert Stream to ms. If you dont, you can only read Stream once.
        Dim ms As New IO.MemoryStream
        Try
            ' The source must be seekable. It is rewound before copying and again in the Finally,
            ' even on failure, so the caller can read it again. The copy is returned at position
            ' 0.
            srcStream.Position = 0
            srcStream.CopyTo(ms)
            ms.Position = 0
            Return ms
        Finally
            srcStream.Position = 0
        End Try
    End Function

#End Region

#End Region


#Region " AsyncTaskMethodBuilder "

    <System.Runtime.CompilerServices.Extension()>
    Public Async Function ExecuteWithRetryAsync(method As Func(Of System.Threading.Tasks.Task), attempts As Integer, sleepMilliseconds As Integer, throwException As Boolean) As Threading.Tasks.Task
        Try
            Logger.Log("Enter")

            ' attempts of 0 or less never calls method, and the task completes normally.
            For i = 1 To attempts
                Try
                    Logger.Log($"Attempt {i}...")
                    Await method().ConfigureAwait(False)
                    Exit Function
                Catch ex As Exception
                    Logger.LogException_LogOnly(ex, "")
                    If i < attempts Then
                        ' The pause uses Thread.Sleep, which blocks the current thread for the
                        ' whole interval.
                        System.Threading.Thread.Sleep(sleepMilliseconds)
                    ElseIf throwException = True Then
                        ' Only the last failure is rethrown, and only when throwException is set;
                        ' otherwise the task completes with no sign of the failure.
                        Throw
                    End If
                End Try
            Next

        Finally
            Logger.Log("Exit")
        End Try
    End Function

    ''' <summary>
    ''' Optionally throws the exception.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Async Function ExecuteWithRetryAsync(Of T)(method As Func(Of System.Threading.Tasks.Task(Of T)), attempts As Integer, sleepMilliseconds As Integer, throwException As Boolean) As Threading.Tasks.Task(Of T)
        Try
            Logger.Log("Enter")

            For i = 1 To attempts
                Try
                    Logger.Log($"Attempt {i}...")
                    ' The first successful result is returned at once.
                    Return Await method().ConfigureAwait(False)
                Catch ex As Exception
                    Logger.LogException_LogOnly(ex, "")
                    If i < attempts Then
                        System.Threading.Thread.Sleep(sleepMilliseconds)
                    ElseIf throwException = True Then
                        Throw
                    End If
                End Try
            Next

            ' Reached when every attempt failed and throwException is False, or when attempts is 0
            ' or less; the result is the default of T.
            Return Nothing
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    ''' <summary>
    ''' Returns the result of the first task that completes without faulting, or the default value if all fault.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Async Function WhenAnySuccessful(Of T)(tasks As List(Of Task(Of T))) As Task(Of T)
        Dim completedTask As Task(Of T)

        Do
            ' Unlike WhenAnySuccessfulAsync, this removes finished tasks from the caller's own
            ' list, and an empty list makes Task.WhenAny throw ArgumentException.
            completedTask = Await Task.WhenAny(tasks)
            tasks.Remove(completedTask)
        Loop While completedTask.IsFaulted AndAlso tasks.Count > 0

        ' The loop ends at the first task that did not fault, a cancelled one included, whose
        ' Result then throws. Nothing, the default of T, comes back only when the last task
        ' checked faulted.
        Return If(Not completedTask.IsFaulted, completedTask.Result, Nothing)
    End Function


#End Region


#Region " Operators "

#Region " IsCompatible "

    ''' <param name="featureVersion">The Version the feature is available</param>
    ''' <param name="version">The current version</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsCompatible(featureVersion As System.Version, version As String) As Boolean
        Try
            ' The text goes through New Version, which needs two to four numeric parts. Bad text
            ' throws, and the exception is logged and rethrown.
            Return IsCompatible(featureVersion, New System.Version(version))
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "")
            Throw
        End Try
    End Function

    ''' <param name="featureVersion">The Version the feature is available</param>
    ''' <param name="version">The current version</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsCompatible(featureVersion As System.Version, version As System.Version) As Boolean
        ' Compares part by part as numbers, so 1.10 is newer than 1.9. A missing part counts as
        ' lower than 0, so version "2.1" against feature 2.1.0 gives False.
        Return version.CompareTo(featureVersion) >= 0
    End Function

#End Region


    ''' <param name="A"></param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub ExecuteWithRetry(attempts As Integer, sleepMilliseconds As Integer, A As System.Action)
        ' Marked as an extension on attempts, so a call reads as 3.ExecuteWithRetry(500, action).
        ' A runs at least once even when attempts is 0 or less, because the count is checked only
        ' after a failure.
        Try
            Logger.Log("Enter")

            Dim currentAttempt = 0
            Do
                Try
                    currentAttempt += 1

                    A.Invoke()
                    Exit Do

                Catch ex As Exception
                    Logger.LogException_LogOnly(ex, "")

                    ' The last failure is rethrown, then logged again by the outer Catch and
                    ' thrown as whatever LogException_LogOnly returns.
                    If currentAttempt >= attempts Then Throw

                    ' Each retry is logged with the number of the attempt that failed.
                    Logger.Log("Retry: " & currentAttempt)
                    Threading.Thread.Sleep(sleepMilliseconds)
                End Try
            Loop

        Catch Ex As Exception
            Throw Logger.LogException_LogOnly(Ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Sub
    ''' <param name="A"></param>
    ''' <param name="fContinue">Returns False to stop retrying after an exception.</param>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ExecuteWithRetry(Of T)(A As Func(Of T), fContinue As Func(Of Exception, Boolean), attempts As Integer, sleepMilliseconds As Integer) As T
        Try
            Logger.Log("Enter")

            ' A count of 0 or less skips every attempt and reaches the "Error processing"
            ' exception below.
            For currentAttempt = 1 To attempts
                Try
                    Logger.Log($"Attempt {currentAttempt}...")
                    Return A.Invoke()
                Catch ex As Exception
                    Logger.LogException_LogOnly(ex, "")
                    ' fContinue is asked after each failure, and False rethrows at once without
                    ' using the remaining attempts.
                    If fContinue(ex) = False OrElse currentAttempt >= attempts Then Throw

                    Threading.Thread.Sleep(sleepMilliseconds)
                End Try
            Next

            Throw New Exception("Error processing")

        Catch Ex As Exception
            Throw Logger.LogException_LogOnly(Ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function
    <System.Runtime.CompilerServices.Extension()>
    Public Function ExecuteWithRetry_ReturnAttempts(A As Action, attempts As Integer, sleepMilliseconds As Integer) As Integer
        Try
            Logger.Log("Enter")

            For currentAttempt = 1 To attempts
                Try
                    Logger.Log($"Attempt {currentAttempt}...")
                    A.Invoke()
                    ' Reports the attempt that succeeded: two failures and then a success return
                    ' 3.
                    Return currentAttempt
                Catch ex As Exception
                    Logger.LogException_LogOnly(ex, "")

                    If currentAttempt >= attempts Then Throw

                    Threading.Thread.Sleep(sleepMilliseconds)
                End Try
            Next

            Throw New Exception("Error processing")

        Catch Ex As Exception
            Logger.LogException_LogOnly(Ex, "")
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    ''' <summary>
    ''' Tries A (or backup, if forceBackup) up to the given number of attempts. After the last attempt, or on an "access denied" error, tries backup once. A success after a retry or by backup sends an alert e-mail.
    ''' </summary>
    ''' <param name="A">First Action To Try Passing</param>
    ''' <param name="backup">Backup Action To Try Passing</param>
    ''' <param name="attempts">Number of times to try Action (not backup)</param>
    ''' <param name="sleepMilliseconds">Pause time between retries of Action (not backup)</param>
    ''' <param name="forceBackup">If True, Backup called instead of A</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub ExecuteWithRetryAndBackup(A As System.Action, backup As System.Action, attempts As Integer, sleepMilliseconds As Integer, forceBackup As Boolean, alertInfo As solvodexDictionary)
        Try
            Logger.Log("Enter")

            ' Trace for attempts 3: a plain failure on attempt 1 sleeps and retries; a failure
            ' whose message contains "access denied", in any case, on attempt 2 goes straight to
            ' backup; any failure on attempt 3 does too.
            For currentAttempt = 1 To attempts
                Try
                    Logger.Log($"Attempt {currentAttempt}...")
                    ' With forceBackup, backup stands in for A on every attempt, and after the
                    ' last failure it is called once more below.
                    If forceBackup = True Then
                        backup.Invoke()
                    Else
                        A.Invoke()
                    End If
                    ' A success after at least one retry sends an alert e-mail with alertInfo
                    ' rendered as HTML; a success on the first try sends none.
                    If currentAttempt <> 1 Then ralroRex.xEmail.xEmail.SendEmail("ops-alerts@mail.example", $"SUCCEEDED: {solvodexCore.MethodName_Caller} Retry Attempt #{currentAttempt}", alertInfo.ToHTML("<b>{0}: </b>{1}<br><br>"), "", "", "", "", "", True, "", "", "", "", "", 0, Nothing, "", System.Net.Mail.MailPriority.Normal)
                    Return
                Catch ex As Exception
                    Logger.LogException_LogOnly(ex, "")
                    'Continues to backup attempt.
                    If currentAttempt >= attempts OrElse ex.Message.ToLower().Contains("access denied") Then
                        Try
                            Logger.Log("Backup Attempt...")
                            ' The backup gets one try, without a pause. Its success also sends the
                            ' alert and returns; its failure logs "All Attempts Failed..." and is
                            ' rethrown.
                            backup.Invoke()
                            ralroRex.xEmail.xEmail.SendEmail("ops-alerts@mail.example", $"SUCCEEDED: {solvodexCore.MethodName_Caller} Backup Attempt #{currentAttempt}", alertInfo.ToHTML("<b>{0}: </b>{1}<br><br>"), "", "", "", "", "", True, "", "", "", "", "", 0, Nothing, "", System.Net.Mail.MailPriority.Normal)
                            Return
                        Catch exHandle As Exception
                            Logger.Log("All Attempts Failed...")
                            Throw
                        End Try
                    End If
                    Threading.Thread.Sleep(sleepMilliseconds)
                End Try
            Next

            ' Reached only when attempts is 0 or less, since inside the loop every failure either
            ' retries, returns through the backup or throws.
            Throw New Exception("Error processing")


        Catch Ex As Exception
            Throw Logger.LogException_LogOnly(Ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

#End Region


#Region " Timeout "

    ''' <typeparam name="T"></typeparam>
    ''' <param name="A">A</param>
    ''' <param name="TimeoutSeconds"></param>
    ''' <param name="ExMessage">Exception Message</param>
    ''' <remarks>
    ''' This method should be used to wrap synchronous calls
    ''' </remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ExecuteWithTimeout(Of T)(A As Func(Of T), TimeoutSeconds As Integer, ExMessage As String) As T
        ' A runs on a thread-pool thread while the caller blocks in Wait for up to TimeoutSeconds.
        Dim task As System.Threading.Tasks.Task(Of T) = Threading.Tasks.Task.Run(Of T)(Function() A())
        ' If A throws before the timeout, Wait rethrows its exception wrapped in
        ' AggregateException.
        If task.Wait(TimeSpan.FromSeconds(TimeoutSeconds)) Then Return task.Result
        ' On timeout, A keeps running in the background; only the caller stops waiting.
        Throw New System.Exception($"Timed out ({ExMessage})")
    End Function

#End Region


End Module
