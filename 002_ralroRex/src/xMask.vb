Option Compare Text

#Region "Imports"

Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.HttpUtility
Imports System.Xml

#End Region

Public Module xMask

#Region "xMask"

#Region "MaskNumeric & MaskCreditCard & MaskTrackData"

    ''' <summary>
    ''' Replaces all 0-9 digits in a numeric string with "x" (optionally leaving the last four characters unmasked)
    ''' </summary>
    Public Function MaskNumeric(ByVal text As String,
                                Optional ByVal allowLastFour As Boolean = False) As String
        If allowLastFour = False Then Return solvodexCore.Replace0to9(text, "x")
        ' With allowLastFour, inputs under 5 characters are returned completely unmasked.
        If text.Length < 5 Then Return text
        Return solvodexCore.Replace0to9(Left(text, text.Length - 4), "x") & Right(text, 4)
    End Function

    ''' <summary>
    ''' Replaces all 0-9's in the middle of a card number with "x", leaving the first 6 and the last 4 characters unmasked
    ''' </summary>
    Public Function MaskCreditCard(ByVal cardNumber As String) As String
        If cardNumber = "" Then Return ""
        ' Up to 6 characters are returned in clear.
        If cardNumber.Length <= 6 Then Return cardNumber
        ' Inputs of 7 to 10 characters keep the first 6 and mask everything after, with no last
        ' four shown.
        If cardNumber.Length <= 10 Then Return Left(cardNumber, 6) & solvodexCore.Replace0to9(Mid(cardNumber, 7), "x")
        ' For 16 characters, 6 are masked: "4242424242424242" becomes "424242xxxxxx4242".
        Return Left(cardNumber, 6) & solvodexCore.Replace0to9(Mid(cardNumber, 7, cardNumber.Length - 6 - 4), "x") & Right(cardNumber, 4)
    End Function

    ''' <summary>
    ''' Masks the numeric data of any track data except the expiration date and service code, and masks the card number when requested
    ''' </summary>
    Public Function MaskTrackData(ByVal trackData As String,
                                  ByVal maskCardNumber As Boolean) As String

        If trackData = "" Then Return ""

        ' A 4-character expiration has its halves swapped before searching the track, so "1225" is
        ' looked for as "2512" next to the service code.
        Dim expiration As String = ralroRex.solvodexParse.solvodexParse.ParseExpiration(trackData)
        If expiration <> "" AndAlso expiration.Length = 4 Then
            'To account for possibility of invalid expiration data sent
            'in Trackdata vs us completely masking with a numeric only expdate
            expiration = expiration.Substring(2, 2) & expiration.Substring(0, 2)
        End If

        Dim cardNumber As String = ralroRex.solvodexParse.solvodexParse.ParseCardNumber(trackData)
        Dim serviceCode As String = ralroRex.solvodexParse.solvodexParse.ParseServiceCode(trackData)

        ' The & binds tighter than =, so this tests whether expiration and service code together
        ' are empty. Only when the card number is also missing does it fall back to general
        ' masking.
        If expiration & serviceCode = "" AndAlso
        cardNumber = "" Then
            'Somehow we didn't find the components needed for us to handle
            'with any precision
            Return solvodexCore.MaskSensitiveData(trackData, False)
        End If

        'Temporarily mark the card number and expiration date so they don't
        'get unexpectedly masked
        If cardNumber <> "" Then trackData = trackData.Replace(cardNumber, New String("~"c, cardNumber.Length))
        ' Placeholders are non-digit characters, so the digit masking below leaves them alone. The
        ' card number is replaced first, so an expiration and service code pattern that also
        ' occurs inside the card number is already hidden. Replace swaps every occurrence, not
        ' only the first.
        If expiration & serviceCode <> "" Then trackData = trackData.Replace(expiration & serviceCode, New String("`"c, expiration.Length + serviceCode.Length))
        'Mask anything else in the remainder of the track data that might be numeric
        'Do not mask our service code placeholder `
        trackData = MaskNumeric(trackData, False)
        ' Card numbers shorter than 13 characters are restored below in clear text, even when
        ' masking is requested.
        If maskCardNumber AndAlso cardNumber.Length >= 13 Then cardNumber = MaskCreditCard(cardNumber)
        'Restore the card number but apply the masking requested
        If cardNumber <> "" Then trackData = trackData.Replace(New String("~"c, cardNumber.Length), cardNumber)
        'Restore exp date + servicecode commbo to its original values without masking
        If expiration & serviceCode <> "" Then trackData = trackData.Replace(New String("`"c, expiration.Length + serviceCode.Length), expiration & serviceCode)

        Return trackData

    End Function

#End Region

#Region "Mask DUKPT values"

    ''' <summary>
    ''' Masks a dukpt or dukpt crypto using the following rules:
    ''' Inputs that are not valid DUKPT values are returned as they are
    ''' Valid inputs will have the first 17 digits masked using MaskNumeric and any digits after that will be left as clear text
    ''' </summary>
    ''' <param name="dukpt">The dukpt or dukpt crypto value to mask</param>
    ''' <returns>Masked dukpt or dukpt crypto value</returns>
    Public Function MaskDUPKT(ByVal dukpt As String) As String

        Try
            Logger.Log("Enter")

            If dukpt = "" Then Return ""

            'Only values that are DUKPT values by our standards are masked
            If solvodexValidate.CreditCard.DUKPT(dukpt, True) = False Then Return dukpt

            'The first 16 digits are the PAN masked plus the 17th which is part of the DUKPT key
            'serial number and can pretend to be part of the PAN for encryption purposes.
            'Any digits after the first 17 are not masked.
            Dim end4pairs As String = Mid(dukpt, 18)
            ' Only digits in the first 17 characters become "x", and letters stay. For a
            ' 20-character value, characters 18 to 20 stay clear.
            Return MaskNumeric(Mid(dukpt, 1, 17)) & end4pairs

        Catch ex As Exception
            Logger.LogException(ex, "")
            ' On any exception the input is returned unmasked.
            Return dukpt
        Finally
            Logger.Log("Exit")
        End Try

    End Function

#End Region

#Region "Mask TLV"

    ''' <summary>
    ''' Parses the provided TLV string, masks sensitive fields and returns a TLV string.
    ''' </summary>
    ''' <param name="tlvString">Hex encoded TLV string</param>
    ''' <remarks>This method does not return "lengths" of the existing tags in the original TLV String.</remarks>
    Public Function MaskTLVString(ByVal tlvString As String,
                                  Optional ByVal sensitiveDataOnly As Boolean = False,
                                  Optional ByVal responseData As Boolean = False) As String

        ' Tags get the "xTag" prefix so they match keys such as "xtag5a" in MaskDataMethods.
        Dim ParsedTLV As solvodexDictionary = ralroRex.solvodexParse.EMV.ParseTags(tlvString.HexToBytes_MaskedValue, 0, "xTag")
        Dim KvpResult As solvodexDictionary = MaskData(ParsedTLV, sensitiveDataOnly, responseData)
        Dim responseString As String = ""

        For Each kvp As KeyValuePair(Of String, String) In KvpResult
            If kvp.Key = "EndByte" Then Continue For

            ' The prefix is stripped and each tag is rebuilt as tag, length and value. The length
            ' is computed from the masked value, not taken from the input.
            responseString &= kvp.Key.Replace("xTag", "") & kvp.Value.HexLength8 & kvp.Value

        Next

        Return responseString

    End Function

#End Region

#Region "Mask String"

    ''' <summary>
    ''' Masks all characters in a string with 'x' until the last specified number of characters
    '''   (i.e. Right 4 of 4242424242424242 = xxxxxxxxxxxx4242)
    ''' </summary>
    ''' <param name="text">The text to mast</param>
    ''' <param name="charachtersToShowRight">The number of rightmost characters to leave unmasked</param>
    Public Function MaskString(ByVal text As String,
                               Optional ByVal charachtersToShowRight As Integer = 0
                               ) As String
        If text = "" Then Return ""
        If text.Length > charachtersToShowRight Then
            ' \w matches letters, digits and underscore, so punctuation and spaces survive. With 0
            ' characters to show, Right returns "" and the whole text is masked.
            Return Regex.Replace(Mid(text, 1, text.Length - charachtersToShowRight), "\w", "x") & Right(text, charachtersToShowRight)
        Else
            ' When the text is no longer than the count to show, it comes back unmasked.
            Return Right(text, charachtersToShowRight)
        End If
    End Function

    ''' <summary>
    ''' Masks a specified string in the center of a string with 'x' after the left 
    ''' and before the right allowed characters provided by the caller yielding something like this:
    ''' Left 2, Right 4 of "4242424242424242" = 42xxxxxxxxxx4242
    ''' </summary>
    ''' <param name="text">The string to mask</param>
    ''' <param name="leftAllowChars">The number of leftmost characters to leave unmasked</param>
    ''' <param name="rightAllowChars">The number of rightmost characters to leave unmasked</param>
    ''' <returns>The masked string</returns>
    Public Function MaskString(ByVal text As String,
                               ByVal leftAllowChars As Integer,
                               ByVal rightAllowChars As Integer
                               ) As String
        If text = "" Then Return text
        If leftAllowChars = 0 AndAlso rightAllowChars = 0 Then
            Return MaskString(text, 0)
        ElseIf leftAllowChars + rightAllowChars >= text.Length Then
            Return text
        Else
            Dim xLeft As String = text.xLeft(leftAllowChars)
            ' For "4242424242424242" with left 2 and right 4, the middle starts at position 3 and
            ' is 10 characters long.
            Dim xMid As String = MaskString(text.xMid(leftAllowChars + 1, text.Length - leftAllowChars - rightAllowChars), 0)
            Dim xRight As String = text.xRight(rightAllowChars)
            Return xLeft & xMid & xRight
        End If
    End Function

#End Region

#Region "Mask Logging"


    ''' <summary>
    ''' Each pair becomes &lt;key&gt;value&lt;/key&gt;, concatenated without a root element.
    ''' </summary>
    Private Function DictToXML(ByVal data As solvodexDictionary) As String
        Dim response As String = ""
        For Each kvp As KeyValuePair(Of String, String) In data
            response &= F("<{0}>{1}</{0}>", kvp.Key, System.Security.SecurityElement.Escape(kvp.Value))
        Next

        Return response
    End Function

    Friend Function MaskDynamic(ByVal value As String) As String
        If value = "" Then Return ""

        ' Only the length survives: "abc" becomes "###".
        Return New String("#"c, value.Length)

    End Function

    ''' <summary>
    ''' Tries to mask the dictionary and returns False if masking failed.
    ''' </summary>
    Public Function TryMaskData(ByVal data As solvodexDictionary,
                                ByRef maskedData As solvodexDictionary,
                                Optional ByVal sensitiveDataOnly As Boolean = False,
                                Optional ByVal responseData As Boolean = False
                                ) As Boolean

        Try

            maskedData = MaskData(data, sensitiveDataOnly, responseData)
            Return True

        Catch ex As Exception
            ' On failure maskedData is not assigned. data may already be partly modified, because
            ' MaskData changes it in place.
            Logger.LogException_LogOnly(ex, "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Tries to mask any recognizable sensitive/informational field in the dictionary.
    ''' </summary>
    Public Function MaskData(ByVal data As solvodexDictionary,
                             Optional ByVal sensitiveDataOnly As Boolean = False,
                             Optional ByVal responseData As Boolean = False
                             ) As solvodexDictionary

        ' The loop runs over a copy of the keys because values are reassigned inside it.
        For Each key As String In data.Keys.ToList
            ' Values are trimmed and masked in the caller's dictionary itself, and that same
            ' instance is returned.
            data(key) = data(key)?.Trim
            Dim value As String = Nz(data(key), "")

            If value.IsNullOrEmpty = False Then

                Dim maskMethod As MaskDataMethod = Nothing
                Dim isMaskableKey As Boolean = MaskDataMethods.TryGetValue(key, maskMethod)

                If isMaskableKey Then
                    Try
                        data(key) = maskMethod.Invoke(value, sensitiveDataOnly, responseData)
                    Catch ex As Exception
                        Logger.LogException_LogOnly(ex, "")
                        ' If a mask method throws, every digit in the value is masked instead.
                        data(key) = MaskNumeric(value)
                    End Try

                End If
            End If

        Next

        Return data

    End Function

    ''' <summary>
    ''' Static locals are built once on the first call and reused afterwards. Key lookup ignores
    ''' case.
    ''' </summary>
    Private Function MaskDataMethods() As Dictionary(Of String, MaskDataMethod)

        ' The track is masked as ASCII, and each "x" becomes "0" before re-encoding, so masked
        ' positions come back as hex 30. The card number is masked only when sensitiveDataOnly is
        ' False.
        Static hexTrackDataMethod As MaskDataMethod = Function(value As String, sensitiveDataOnly As Boolean, responseData As Boolean) MaskTrackData(value.HexToAscii, Not sensitiveDataOnly).Replace("x", "0").ToHex.RemoveHexWhitespace
        Static dukptMethod As MaskDataMethod = Function(value As String, sensitiveDataOnly As Boolean, responseData As Boolean) MaskDUPKT(value)
        Static numericMethod As MaskDataMethod = Function(value As String, sensitiveDataOnly As Boolean, responseData As Boolean) MaskNumeric(value)
        Static tlvMethod As MaskDataMethod = Function(value As String, sensitiveDataOnly As Boolean, responseData As Boolean) MaskTLVString(value, sensitiveDataOnly, responseData)
        ' responseData is not passed on, so error and name fields inside nested data are returned
        ' unchanged.
        Static nestedDataMethod As MaskDataMethod = Function(value As String, sensitiveDataOnly As Boolean, responseData As Boolean) MaskData(value.ToDictionary, sensitiveDataOnly).ToString

        Static methods As Dictionary(Of String, MaskDataMethod) = New Dictionary(Of String, MaskDataMethod)(StringComparer.OrdinalIgnoreCase) _
    From {{"xcheckimagefront", MaskCheckImage()}, {"xcheckimagerear", MaskCheckImage()}, {"umcheckimagefront", MaskCheckImage()}, {"umcheckimagerear", MaskCheckImage()},
     {"xkey", MaskKey()}, {"umkey", MaskKey()}, {"x_merchant", MaskKey()}, {"x_login", MaskKey()}, {"x_tran_key", MaskKey()}, {"password", MaskKey()}, {"un", MaskKey()}, {"key", MaskKey()}, {"s.uid_uid", MaskKey()}, {"xsecondarykeys", MaskKey()},
     {"xcardnum", MaskCard()}, {"umcard", MaskCard()}, {"account", MaskCard()}, {"ccnum", MaskCard()}, {"cardnum", MaskCard()}, {"cardnumber", MaskCard()}, {"x_card_num", MaskCard()}, {"x_cc_number", MaskCard()}, {"panes[payment][details][cc_number]", MaskCard()}, {"cc", MaskCard()}, {"ummagstripe", MaskCard()}, {"xmagstripe", MaskCard()}, {"trackdata", MaskCard()}, {"umfullmagstripe", MaskCard()}, {"xfullmagstripe", MaskCard()}, {"track", MaskCard()}, {"x_track1", MaskCard()}, {"x_track2", MaskCard()}, {"track2", MaskCard()}, {"xaccount", MaskCard()}, {"accountnumber", MaskCard()}, {"magdata", MaskCard()}, {"xtag5a", MaskCard()}, {"xtag57", MaskCard()}, {"xtagdfef4d", hexTrackDataMethod},
     {"dukpt", dukptMethod}, {"umdukpt", dukptMethod}, {"xdukpt", dukptMethod}, {"xtag9fa005", dukptMethod}, {"xtag99", dukptMethod},
     {"pin", numericMethod}, {"xcvv", numericMethod}, {"umcvv2", numericMethod}, {"cv", numericMethod}, {"cvv2", numericMethod}, {"x_card_code", numericMethod}, {"x_security_code", numericMethod}, {"panes[payment][details][cc_cvv]", numericMethod}, {"xtag9f20", numericMethod}, {"cvnum", numericMethod}, {"ssl_cvv2cvc2", numericMethod},
     {"xemvdata", tlvMethod}, {"emvdata", tlvMethod}, {"xtage1", tlvMethod}, {"xtagffee01", tlvMethod}, {"xtagff8105", tlvMethod}, {"xtagff8106", tlvMethod},
     {"Request_Incoming", nestedDataMethod}, {"Request_Engine", nestedDataMethod}, {"Response_Engine", nestedDataMethod}, {"Response_Outgoing", nestedDataMethod}, {"Details", nestedDataMethod}, {"RequestIncomingTemp", nestedDataMethod},
     {"extdata", MaskExtData()},
     {"xerror", MaskErrorMessage()}, {"xname", MaskErrorMessage()}, {"umerror", MaskErrorMessage()}, {"umname", MaskErrorMessage()}, {"x_error_message", MaskErrorMessage()}, {"errormsg", MaskErrorMessage()}, {"error", MaskErrorMessage()}
}

        Return methods

    End Function

    Private Function MaskCheckImage() As MaskDataMethod
        Return Function(value As String, sensitiveDataOnly As Boolean, responseData As Boolean) As String
                   If sensitiveDataOnly Then Return value
                   ' A value that already contains "Length" counts as masked, so masking it again
                   ' leaves it unchanged.
                   If (value.Contains("Length", StringComparison.OrdinalIgnoreCase)) Then Return value
                   ' A 5000-character image becomes "Length=5000".
                   Return F("Length={0}", value.Length)
               End Function
    End Function

    Private Function MaskKey() As MaskDataMethod

        Static regexNumericDataOnly As Regex = New Regex("[0-9]", RegexOptions.Compiled)

        Return Function(value As String, sensitiveDataOnly As Boolean, responseData As Boolean) As String
                   If sensitiveDataOnly Then Return value
                   ' Any single digit in a value longer than 15 characters triggers digit-only
                   ' masking, which leaves letters visible.
                   If value.Length > 15 AndAlso regexNumericDataOnly.IsMatch(value) Then Return MaskNumeric(value)
                   ' "abcdefghij" becomes "abcdefxxxx".
                   If value.Length > 6 Then Return value.xLeft(6) & MaskString(value.xRight(value.Length - 6), 0)
                   Return MaskString(value, 0)
               End Function

    End Function

    Private Function MaskCard() As MaskDataMethod
        Return Function(value As String, sensitiveDataOnly As Boolean, responseData As Boolean) As String
                   ' Track data is detected before sensitiveDataOnly is checked, so its remainder
                   ' is always masked. The flag decides only whether the card number is masked.
                   If solvodexParse.solvodexParse.IsMagstripe(value) Then
                       Try
                           Return MaskTrackData(value, Not sensitiveDataOnly)
                       Catch ex As Exception
                           Logger.LogException_LogOnly(ex, "")
                           Return MaskSensitiveData(value, False)
                       End Try
                   End If
                   If sensitiveDataOnly Then Return value
                   ' Values of 15 or more characters keep the first 6 and last 4. Shorter ones
                   ' keep only the last 4, or stay fully clear under 5 characters.
                   If value.Length >= 15 Then
                       Return MaskCreditCard(value)
                   Else
                       Return MaskNumeric(value, True)
                   End If
               End Function
    End Function

    Private Function MaskExtData() As MaskDataMethod
        Return Function(value As String, sensitiveDataOnly As Boolean, responseData As Boolean) As String
                   Dim decode As Boolean

                   ' Decoding happens only when encoded angle brackets are present. The result is
                   ' encoded again at the end, so the caller gets back the same form.
                   If value.Contains("%3C", StringComparison.OrdinalIgnoreCase) OrElse value.Contains("%3E", StringComparison.OrdinalIgnoreCase) Then
                       value = UrlDecode(value)
                       decode = True
                   End If

                   ' The value is wrapped in a root element because it can hold several top-level
                   ' elements. DictToXML writes them back without that wrapper.
                   Dim parsedData As solvodexDictionary = $"<XML>{value}</XML>".XMLToDictionary
                   ' responseData is not passed on here either, so error fields inside extdata are
                   ' left as they are.
                   Dim maskedData As String = DictToXML(MaskData(parsedData, sensitiveDataOnly))

                   If decode Then maskedData = UrlEncode(maskedData)

                   Return maskedData
               End Function
    End Function

    Private Function MaskErrorMessage() As MaskDataMethod
        Return Function(value As String, sensitiveDataOnly As Boolean, responseData As Boolean) As String
                   ' Error and name text is masked only for response data.
                   If Not responseData Then Return value
                   Return MaskSensitiveData(value, False)
               End Function
    End Function

    ''' <summary>
    ''' Parses the XML and masks all sensitive fields that are passed into the "sensitiveFields" argument.
    ''' </summary>
    Public Function MaskXML(ByVal sensitiveFields As Dictionary(Of String, MaskType),
                            ByVal xml As String
                            ) As String
        ' dynamicFields is never read when the masking type is Sensitive.
        Return MaskXML(sensitiveFields, Nothing, xml, EnumMaskingType.Sensitive)
    End Function

    Public Function MaskXML(dynamicFields As String(), ByVal xml As String) As String
        Return MaskXML(Nothing, dynamicFields, xml, EnumMaskingType.Dynamic)
    End Function

    Public Function MaskXML(ByVal iXml As IXMLMask, ByVal xml As String, ByVal maskingType As EnumMaskingType) As String
        Return MaskXML(iXml.SensitiveFields, iXml.DynamicFields, xml, maskingType)
    End Function

    Private Function MaskXML(
                            ByVal sensitiveFields As Dictionary(Of String, MaskType),
                            ByVal dynamicFields As String(),
                            ByVal xml As String,
                            ByVal maskingType As EnumMaskingType
                            ) As String
        Dim sbOutput As New StringBuilder

        Using reader As XmlReader = XmlReader.Create(New StringReader(xml))
            Dim xws As New XmlWriterSettings()
            xws.Indent = True
            Using writer As XmlWriter = XmlWriter.Create(sbOutput, xws)

                ' maskType carries from an element start to the next text node.
                Dim maskType As MaskType = MaskType.None

                While reader.Read()
                    Select Case reader.NodeType
                        Case XmlNodeType.Element
                            writer.WriteStartElement(reader.Prefix, reader.LocalName, reader.NamespaceURI)
                            writer.WriteAttributes(reader, True)
                            If maskingType = EnumMaskingType.Dynamic Then
                                If dynamicFields.Contains(reader.Name) Then
                                    maskType = MaskType.Dynamic
                                End If
                            ElseIf maskingType = EnumMaskingType.Sensitive Then
                                If sensitiveFields.ContainsKey(reader.Name) Then
                                    maskType = sensitiveFields(reader.Name)
                                End If
                            Else
                                maskType = MaskType.None
                            End If
                            If reader.IsEmptyElement Then writer.WriteEndElement()
                        Case XmlNodeType.Text, XmlNodeType.CDATA
                            Dim sanitized As String = reader.Value
                            Select Case maskType
                                Case MaskType.CreditCard
                                    sanitized = MaskCreditCard(sanitized)
                                Case MaskType.EMV_TLV
                                    sanitized = MaskTLVString(sanitized)
                                Case MaskType.Numeric
                                    sanitized = MaskNumeric(sanitized)
                                Case MaskType.TrackData
                                    'The serializer has a lot of issues with serializing '%' in XML which require these lines.
                                    Dim isEncoded As Boolean = False
                                    ' A "%" is put in front so the track parser sees a track 1
                                    ' start sentinel. It is taken off again after masking.
                                    If (sanitized.StartsWith("B")) Then
                                        sanitized = "%" & sanitized
                                        isEncoded = True
                                    End If
                                    sanitized = MaskTrackData(sanitized, True)
                                    If (isEncoded) Then
                                        sanitized = sanitized.Replace("%B", "B")
                                    End If
                                Case MaskType.Dynamic
                                    sanitized = MaskDynamic(sanitized)
                                Case MaskType.None
                                Case Else
                                    ' Any MaskType without its own case is replaced entirely.
                                    sanitized = "[SENSITIVE DATA REMOVED]"
                            End Select
                            ' Resetting here makes one mask setting apply to a single text value
                            ' only.
                            maskType = MaskType.None
                            writer.WriteString(sanitized)
                        Case XmlNodeType.XmlDeclaration, XmlNodeType.ProcessingInstruction
                            writer.WriteProcessingInstruction(reader.Name, reader.Value)
                        Case XmlNodeType.Comment
                            writer.WriteComment(reader.Value)
                        Case XmlNodeType.EndElement
                            ' Explicit end tags are written even for elements that were empty.
                            writer.WriteFullEndElement()
                    End Select
                End While

            End Using
        End Using

        Return sbOutput.ToString

    End Function

    Public Enum EnumMaskingType
        Dynamic
        Sensitive
    End Enum

    Public Interface IXMLMask
        ReadOnly Property SensitiveFields As Dictionary(Of String, MaskType)
        ReadOnly Property DynamicFields As String()
    End Interface

    Private Delegate Function MaskDataMethod(ByVal value As String, ByVal sensitiveDataOnly As Boolean, ByVal responseData As Boolean) As String

    Public Enum MaskType
        None
        CreditCard
        TrackData
        Numeric
        EMV_TLV
        Dynamic
    End Enum

#End Region

#End Region

End Module
