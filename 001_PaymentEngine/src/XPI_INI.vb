' Builds INI-style EMV terminal configuration text: a contact AID file, a contactless AID file and
' a CAPK file. RenameGroupName first sets each AID's scheme group from its AID prefix. The AIDs
' are then grouped by GroupName into a lookup. A StringBuilder joins a Terminal section, a
' SupportedSchemes list and one or more sections per group. The contactless path sorts the AIDs
' into a fixed scheme order before grouping, while the contact path keeps first-appearance order.
' Option Compare Text makes every = and <> string comparison here case-insensitive, so a currency
' of "CAD" matches "Cad".
Option Compare Text

Imports ralroRex

Namespace PaymentEngine
Partial Public Module XPI_INI
    ''' <summary>
    ''' The Terminal section is written only when the merchant currency is non-empty and not "840".
    ''' GetTerminalSection picks 0124 only for "Cad", so a currency such as "978" still yields 0840.
    ''' </summary>
    Public Function GetContactAidFile(aids As IEnumerable(Of xEMV.clsAID), settings As PaymentEngineSettings) As String
        Try
            Logger.Log("Enter", "GetContactAidFile")
            Dim merchantCurrency = settings.Internal.Merchant_Currency.Trim

            ' RenameGroupName changes the caller's AID objects in place. An unrecognised AID
            ' throws NotSupportedException, which is logged below and rethrown.
            Dim renamedAids = RenameGroupName(aids)
            ' ToLookup keeps keys in order of first appearance. Scheme numbers and section order
            ' therefore follow the order of the input AIDs.
            Dim lookup = renamedAids.ToLookup(Function(x) x.GroupName)

            Dim builder As New System.Text.StringBuilder(If(Not merchantCurrency = "840" AndAlso Not merchantCurrency.IsNullOrEmpty, GetTerminalSection(merchantCurrency), ""))
            builder.Append(GetSupportedSchemesSection(lookup.Select(Function(x) x.Key), False))
            For Each aidGroup In lookup
                builder.Append(GetAidSection(aidGroup, False, settings))
            Next

            Return builder.ToString()

        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "GetContactAidFile")
            ' A bare Throw keeps the original stack trace. The Finally block logs "Exit" on both
            ' the success and failure paths.
            Throw
        Finally
            Logger.Log("Exit", "GetContactAidFile")
        End Try
    End Function

    Public Function GetContactLessAidFile(aids As IEnumerable(Of xEMV.clsAID), settings As PaymentEngineSettings) As String
        Try
            ' Sorting before grouping makes the lookup keys follow SortAidGroup's fixed list.
            ' Groups absent from that list, such as DNA, are dropped, so they get no contactless
            ' sections at all.
            Dim sortedAids = SortAidGroup(RenameGroupName(aids))
            Dim lookup = sortedAids.ToLookup(Function(x) x.GroupName)

            Dim builder As New System.Text.StringBuilder(GetTerminalSection(settings.Internal.Merchant_Currency.Trim))
            builder.Append(GetSupportedSchemesSection(lookup.Select(Function(x) x.Key), True))
            ' Each scheme gets three sections in sequence: Config, AID (with TTQ and Mastercard
            ' values), then DRL. The DRL part always adds a blank line, even when no AID in the
            ' group has DRL data.
            For Each aidGroup In lookup
                builder.Append(GetCtlsConfigSection(aidGroup, True, settings))
                builder.Append(GetAidSectionV2(aidGroup, True, settings))
                builder.Append(GetDrlSection(aidGroup))
            Next

            Return builder.ToString()

        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "GetContactLessAidFile")
            Throw
        Finally
            Logger.Log("Exit", "GetContactLessAidFile")
        End Try
    End Function

    Private Function SortAidGroup(aids As IEnumerable(Of xEMV.clsAID)) As IEnumerable(Of xEMV.clsAID)
        ' The Static list is built once and shared across calls. Its order alone decides the
        ' output order of schemes.
        Static order As List(Of String) = New List(Of String) From
            {
                "Visa",
                "VisaDebit",
                "Mastercard",
                "Maestro",
                "MaestroUS",
                "Amex",
                "Discover",
                "DiscoverDebit",
                "Interac",
                "UnionPay",
                "UnionPayDebit",
                "JCB"
        }

        Dim tmp As New List(Of xEMV.clsAID)

        ' Example: AIDs grouped Amex, Visa, Amex come out as Visa, Amex, Amex. The Contains check
        ' uses default string equality, which is case-sensitive, while the Where filter follows
        ' Option Compare Text.
        For Each groupName In order
            Dim group = groupName
            If (aids.Select(Function(aid) aid.GroupName).Contains(group)) Then
                ' AddRange runs the query at once, so the lambda sees the current group name. The
                ' aids sequence is walked twice per scheme name, so a lazy source is re-evaluated
                ' each time.
                tmp.AddRange(aids.Where(Function(aid) aid.GroupName = group))
            End If
        Next

        Return tmp.AsEnumerable
    End Function

    ''' <summary>
    ''' Cases are tested top to bottom, and the first StartsWith that is true sets the group.
    ''' StartsWith is case-sensitive, so "A0000000031010…" becomes Visa, but the same AID in
    ''' lowercase hex reaches Case Else. The same sequence is returned, so the renames persist only
    ''' if enumerating it again yields the same objects.
    ''' </summary>
    Public Function RenameGroupName(aids As IEnumerable(Of xEMV.clsAID)) As IEnumerable(Of xEMV.clsAID)
        For Each aid As xEMV.clsAID In aids
            Select Case True
                Case aid.AID.StartsWith("A00000002501")
                    aid.GroupName = "Amex"

                Case aid.AID.StartsWith("A0000003241010")
                    aid.GroupName = "Discover"

                Case aid.AID.StartsWith("A0000001523010")
                    aid.GroupName = "Discover"

                Case aid.AID.StartsWith("A0000001524010")
                    aid.GroupName = "DiscoverDebit"

                Case aid.AID.StartsWith("A0000000651010")
                    aid.GroupName = "JCB"

                Case aid.AID.StartsWith("A0000000041010")
                    aid.GroupName = "Mastercard"

                Case aid.AID.StartsWith("A0000000043060")
                    aid.GroupName = "Maestro"

                Case aid.AID.StartsWith("A0000000042203")
                    aid.GroupName = "MaestroUS"
                    ' MaestroUS and DNA also set RecommendedName, which GetDrlSection uses as the
                    ' DRL section header.
                    aid.RecommendedName = "US Maestro"

                Case aid.AID.StartsWith("A0000000980840")
                    aid.GroupName = "VisaDebit"

                Case aid.AID.StartsWith("A0000000031010")
                    aid.GroupName = "Visa"

                Case aid.AID.StartsWith("A0000000032010")
                    aid.GroupName = "Visa"

                Case aid.AID.StartsWith("A0000000033010")
                    aid.GroupName = "VisaDebit"

                Case aid.AID.StartsWith("A0000002771010")
                    aid.GroupName = "Interac"

                Case aid.AID.StartsWith("A000000333010102")
                    aid.GroupName = "UnionPay"

                Case aid.AID.StartsWith("A000000333010103")
                    aid.GroupName = "UnionPay"

                Case aid.AID.StartsWith("A000000333010101")
                    aid.GroupName = "UnionPayDebit"

                Case aid.AID.StartsWith("A000000333010108")
                    aid.GroupName = "UnionPayDebit"

                Case aid.AID.StartsWith("A0000006200620")
                    aid.GroupName = "DNA"
                    aid.RecommendedName = "DNA"

                Case Else
                    ' One unrecognised AID aborts the whole file build.
                    Throw New NotSupportedException($"Unsupported AID ({aid.AID})")
            End Select
        Next

        Return aids
    End Function

    ''' <summary>
    ''' Numbering uses the position in the full key list. Skipping DNA in the contactless case
    ''' leaves a gap: keys A, DNA, B give Scheme1=A and Scheme3=B. Contactless names also have
    ''' spaces removed.
    ''' </summary>
    Private Function GetSupportedSchemesSection(aidSchemes As IEnumerable(Of String), isContactless As Boolean) As String

        Dim builder As New System.Text.StringBuilder()
        builder.AppendLine("[SupportedSchemes]")
        For i = 1 To aidSchemes.Count()
            If Not isContactless Then
                builder.AppendLine($"Scheme{i}={aidSchemes.ElementAtOrDefault(i - 1)}")
            ElseIf aidSchemes.ElementAtOrDefault(i - 1) <> "DNA" Then
                builder.AppendLine($"Scheme{i}={aidSchemes.ElementAtOrDefault(i - 1).Replace(" ", "")}")
            End If
        Next

        builder.AppendLine()
        Return builder.ToString()
    End Function
    ''' <summary>
    ''' Only "Cad" (in any case) maps to 124; anything else, including "840", gives 840. PadLeft
    ''' makes four digits ("124" → "0124"), and the same code fills both CountryCode and
    ''' CurrencyCode.
    ''' </summary>
    Private Function GetTerminalSection(currency As String) As String
        Dim countrycode = ""
        If currency = "Cad" Then
            countrycode = "124".PadLeft(4, "0"c)
        Else
            countrycode = "840".PadLeft(4, "0"c)
        End If

        Dim builder As New System.Text.StringBuilder()
        builder.AppendLine("[Terminal]")
        builder.AppendLine("TerminalType=22")
        builder.AppendLine($"CountryCode={countrycode}")
        builder.AppendLine($"CurrencyCode={countrycode}")
        builder.AppendLine()
        Return builder.ToString()

    End Function

    ''' <summary>
    ''' JCB gets no AppVersionNumbers line, and Interac gets only its secondary AVN. Every other
    ''' scheme gets primary then secondary joined, e.g. "0002" and "0003" → "00020003". The CType
    ''' cast throws InvalidCastException unless the AID object is a clsCertParams_CardBrand.
    ''' </summary>
    Private Sub AddTermAVN(aidSection As System.Text.StringBuilder, i As Integer, aid As xEMV.clsAID)
        If aid.GroupName.ToUpper <> "JCB" Then
            If aid.GroupName.Equals("interac", StringComparison.OrdinalIgnoreCase) Then
                aidSection.AppendLine($"AppVersionNumbers{i}={CType(aid, xEMV.clsCertParams_CardBrand).AVN_Secondary}")
            Else
                aidSection.AppendLine($"AppVersionNumbers{i}={CType(aid, xEMV.clsCertParams_CardBrand).AVN_Primary}{CType(aid, xEMV.clsCertParams_CardBrand).AVN_Secondary}")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Only the Discover, Visa and UnionPay families get a TTQ line. Mastercard, Maestro, Amex,
    ''' Interac and JCB AIDs get none.
    ''' </summary>
    Private Sub AddTtq(aidSection As System.Text.StringBuilder, i As Integer, aid As xEMV.clsAID)
        Select Case True
            Case aid.GroupName.In("Discover", "DiscoverDebit", "VISA", "VISADebit", "UnionPay", "UnionPayDebit")
                aidSection.AppendLine($"TTQ{i}={CType(aid, xEMV.clsCertParams_CardBrand).TTQ}")
        End Select
    End Sub
    Private Sub AddMasterConfiguration(aidSection As System.Text.StringBuilder, i As Integer, aid As xEMV.clsAID)
        ' The i = 1 test means only the first AID of a Mastercard-family group gets these lines.
        If aid.GroupName.In("Mastercard", "Maestro", "MaestroUS") AndAlso i = 1 Then
            aidSection.AppendLine($"CHPVerNum{i}={CType(aid, xEMV.clsCertParams_CardBrand).AVN_Primary}")
            ' CtlsTermCap is read as hex: characters 0–1 (first byte) give the card input
            ' capability and characters 4–5 (third byte) the security capability. It must be at
            ' least six characters long, or Substring throws.
            aidSection.AppendLine($"CardInputCap{i}={CType(aid, xEMV.clsCertParams).CtlsTermCap.Substring(0, 2)}")
            aidSection.AppendLine($"SecurityCapability{i}={CType(aid, xEMV.clsCertParams).CtlsTermCap.Substring(4, 2)}")
            aidSection.AppendLine($"ChipCVMAboveLimit{i}={aid.CVMAboveLimit}")
            aidSection.AppendLine($"ChipCVMBelowLimit{i}={aid.CVMBelowLimit}")
            ' Both the no-on-device-CVM and on-device-CVM limits take the same CtlsTRNLimit value.
            aidSection.AppendLine($"TransLimitNoOnDeviceCVM{i}={CType(aid, xEMV.clsCertParams).CtlsTRNLimit}")
            aidSection.AppendLine($"TransLimitOnDeviceCVM{i}={CType(aid, xEMV.clsCertParams).CtlsTRNLimit}")
            aidSection.AppendLine($"KernelConfig{i}={aid.Kernel}")
        End If
    End Sub

    ''' <summary>
    ''' The five comma lists are read in parallel by position. Each of the other four needs at least
    ''' as many entries as DRL or indexing throws, and extra entries are ignored. Every AID with DRL
    ''' data in the group goes into one section headed with the first AID's RecommendedName, and
    ''' record numbers run on across those AIDs.
    ''' </summary>
    Private Function GetDrlSection(aidGroup As IEnumerable(Of xEMV.clsAID)) As String
        Dim builder As New System.Text.StringBuilder
        Dim recordNo = 0
        For i = 1 To aidGroup.Count
            Dim aid = aidGroup.ElementAt(i - 1)

            If Not aid.DRL.IsNullOrEmpty Then
                If recordNo = 0 Then builder.AppendLine($"[{aidGroup(0).RecommendedName}.DRL]")
                Dim drlIndex = aid.DRL.Split(","c)
                Dim ctlsCVMLimit = aid.DRLCtlsCVMLimit.Split(","c)
                Dim ctlsFloorLimit = aid.DRLCtlsFloorLimit.Split(","c)
                Dim ctlsTRNLimit = aid.DRLCtlsTRNLimit.Split(","c)
                Dim ctlsFeatures = aid.Features.Split(","c)
                For drlRecord = 1 To drlIndex.Count
                    ' recordNo carries the record count on across AIDs. With DRL "1,2" on the
                    ' first AID and "3" on the second, the keys are Index1, Index2, Index3, and
                    ' likewise for each of the other four values.
                    builder.AppendLine($"Index{recordNo + drlRecord}={drlIndex(drlRecord - 1)}")
                    builder.AppendLine($"FloorLimit{recordNo + drlRecord}={ctlsFloorLimit(drlRecord - 1)}")
                    builder.AppendLine($"TxnLimit{recordNo + drlRecord}={ctlsTRNLimit(drlRecord - 1)}")
                    builder.AppendLine($"CVMLimit{recordNo + drlRecord}={ctlsCVMLimit(drlRecord - 1)}")
                    builder.AppendLine($"Features{recordNo + drlRecord}={ctlsFeatures(drlRecord - 1)}")
                Next
                recordNo += drlIndex.Count
            End If
        Next
        builder.AppendLine()
        Return builder.ToString
    End Function


    ''' <summary>
    ''' One section per scheme, named after the group, holding each of its AIDs under its number
    ''' (AID1, AID2 …) with version numbers, capabilities, action codes, data object lists and the
    ''' risk values. A contactless file takes the contactless capabilities and action codes.
    ''' </summary>
    Private Function GetAidSection(aidGroup As IGrouping(Of String, xEMV.clsAID), isContactless As Boolean, settings As PaymentEngineSettings) As String
        Return AidSection(aidGroup, isContactless, settings, False)
    End Function

    ''' <summary>
    ''' The AID section with each AID's TTQ and Mastercard configuration as well.
    ''' </summary>
    Private Function GetAidSectionV2(aidGroup As IGrouping(Of String, xEMV.clsAID), isContactless As Boolean, settings As PaymentEngineSettings) As String
        Return AidSection(aidGroup, isContactless, settings, True)
    End Function

    Private Function AidSection(aidGroup As IGrouping(Of String, xEMV.clsAID), isContactless As Boolean, settings As PaymentEngineSettings, withSchemeValues As Boolean) As String
        Dim builder As New System.Text.StringBuilder()
        builder.AppendLine($"[{aidGroup.Key}]")
        ' AID numbering restarts at 1 in every group's section.
        For i = 1 To aidGroup.Count
            Dim aid = aidGroup.ElementAt(i - 1)
            builder.AppendLine($"AID{i}={aid.AID}")
            AddTermAVN(builder, i, aid)
            builder.AppendLine($"PartialSelection{i}={If(aid.AllowPartialMatch, 1, 0)}")
            ' Contact capabilities pass through CVM_MaskValue with the PE_CVM setting, while
            ' contactless ones are written unchanged.
            builder.AppendLine($"TermCapabilities{i}={If(isContactless, aid.CtlsTermCap, CVM_MaskValue(aid.TermCap, settings.Internal.PE_CVM))}")
            builder.AppendLine($"AddTermCapabilities{i}={aid.AddtlTermCap}")
            builder.AppendLine($"TACDefault{i}={If(isContactless, aid.CtlsTACDefault, aid.TACDefault)}")
            builder.AppendLine($"TACDenial{i}={If(isContactless, aid.CtlsTACDenial, aid.TACDenial)}")
            builder.AppendLine($"TACOnline{i}={If(isContactless, aid.CtlsTACOnline, aid.TACOnline)}")
            builder.AppendLine($"DefaultTDOL{i}={aid.DefaultTDOL}")
            builder.AppendLine($"DefaultDDOL{i}={aid.DefaultDDOL}")
            builder.AppendLine($"FloorLimit{i}={aid.FloorLimit}")
            builder.AppendLine($"Threshold{i}={aid.RSThreshold}")
            builder.AppendLine($"TargetPercent{i}={aid.TargetRSPercent}")
            builder.AppendLine($"MaxTargetPercent{i}={aid.MaxTargetRSPercent}")
            If withSchemeValues Then
                AddTtq(builder, i, aid)
                AddMasterConfiguration(builder, i, aid)
            End If
        Next
        builder.AppendLine()
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' The scheme's contactless limits, from its first AID: floor, transaction and CVM limit.
    ''' </summary>
    Private Function GetCtlsConfigSection(aidGroup As IGrouping(Of String, xEMV.clsAID), isContactless As Boolean, settings As PaymentEngineSettings) As String
        ' First would throw on an empty group, but lookup groups always hold at least one AID.
        Dim aid = aidGroup.First
        Dim builder As New System.Text.StringBuilder()
        builder.AppendLine($"[{aidGroup.Key}.Config]")
        builder.AppendLine($"FloorLimit={aid.CtlsFloorLimit}")
        builder.AppendLine($"TxnLimit={aid.CtlsTRNLimit}")
        builder.AppendLine($"CVMLimit={aid.CtlsCVMLimit}")
        builder.AppendLine()
        Return builder.ToString()
    End Function

#Region "CAPK"

    ''' <summary>
    ''' The CAPK list and the per-key sections enumerate capks in the same order, so CAPK{i} lines
    ''' up with the i-th pair of Data and Modulus sections.
    ''' </summary>
    Public Function GenerateCapkFile(capks As IEnumerable(Of xEMV.clsCAPK)) As String

        Dim builder As New System.Text.StringBuilder(GetCaPublicKeysSection(capks))
        For Each capk In capks
            builder.Append(GetCapkDataSection(capk))
            builder.Append(GetCapkModulusSection(capk))
        Next

        Return builder.ToString()
    End Function

    Private Function GetCaPublicKeysSection(capks As IEnumerable(Of xEMV.clsCAPK)) As String
        Dim builder As New System.Text.StringBuilder()
        ' The vbCrLf plus AppendLine leaves an empty line after the header.
        builder.AppendLine("[CAPUBLICKEYS]" + vbCrLf)
        Dim i = 1
        For Each capk In capks
            ' The list entry puts a dot between RID and index, but the section headers do not. For
            ' example, RID "A000000003" with index "92" gives CAPK1=A000000003.92 and
            ' [A00000000392.Data].
            builder.AppendLine($"CAPK{i}={capk.RID}.{capk.PKIndex}")
            i += 1
        Next
        builder.AppendLine()
        Return builder.ToString()
    End Function

    Private Function GetCapkDataSection(capk As xEMV.clsCAPK) As String
        Dim builder As New System.Text.StringBuilder()
        builder.AppendLine($"[{capk.RID}{capk.PKIndex}.Data]")
        ' Length / 8 * 4 equals half the hex length, which is the key size in bytes: 256
        ' characters gives 128. The "/" operator is floating division, so an odd length such as
        ' 125 prints 62.5.
        builder.AppendLine($"ModulusLen={capk.Modulus.Length / 8 * 4}")
        builder.AppendLine($"Exponent={capk.Exponent}")
        builder.AppendLine($"Hash={capk.Checksum}")
        builder.AppendLine("RevokeEntries=")
        builder.AppendLine("RevokeEntriesNum=")
        builder.AppendLine()
        Return builder.ToString()
    End Function

    Private Function GetCapkModulusSection(capk As xEMV.clsCAPK) As String
        Dim builder As New System.Text.StringBuilder()
        builder.AppendLine($"[{capk.RID}{capk.PKIndex}.Modulus]")
        For i = 0 To 7
            ' Each of the eight lines takes Length \ 8 characters using integer division. With 256
            ' characters that is 32 per line; with 250 it is 31, and the last 2 characters are not
            ' written.
            builder.AppendLine($"Mod{i + 1}={capk.Modulus.Substring(i * (capk.Modulus.Length \ 8), capk.Modulus.Length \ 8)}")
        Next
        builder.AppendLine()
        Return builder.ToString()
    End Function

#End Region

End Module
End Namespace
