' Builds the ordered list of device commands that load EMV configuration into an XPI terminal. The
' configuration covers the contact tables and CA public keys, plus the contactless and
' Mastercard-group tables on contactless devices, all taken from the AIDs and CAPKs in the
' settings given to the constructor. EMV_Initialize_FD calls the helpers in a fixed order, and
' each helper turns the AID set into one command per record. Record numbers come from three cached
' maps built on first use from the AID dictionary's enumeration order, so the table sizes sent by
' D16 agree with the indices used by later updates. On XPI_Vx_Ctls the MVT and EST tables begin
' with a placeholder record at index 0, and every real record moves up by one.
Imports ralroRex

Namespace PaymentEngine
    Friend Class Device_XPI_Initialize

        ''' <summary>
        ''' Set once by the constructor; every record map and command builder reads AIDs, CAPKs and
        ''' merchant flags from here.
        ''' </summary>
        Private MyInternal As modPaymentEngine.InternalSettings
        ''' <summary>
        ''' Placeholder AID record shared by all instances, written at index 0 of the MVT and EST
        ''' only for XPI_Vx_Ctls devices.
        ''' </summary>
        Private Shared MyNullRecord As xEMV.clsAID = New xEMV.clsAID With {
            .AID = "000000000000",
            .RID = "000",
            .FloorLimit = 1000,
            .RSThreshold = 500,
            .TargetRSPercent = 10,
            .MaxTargetRSPercent = 30,
            .TACDefault = "DC4000A800",
            .TACDenial = "0010000000",
            .TACOnline = "DC4004F800",
            .DefaultTDOL = "9F1A0295059A039C01",
            .DefaultDDOL = "9F3704",
            .AllowFallback = True,
            .CurrCode = "0840",
            .TermCap = "E0F8C8",
            .AddtlTermCap = "F000F0A001",
            .ModifyCandidateList = True,
            .RecommendedName = "",
            .GroupName = ""
        }

        ''' <summary>
        ''' Maps each contact-capable AID key to a zero-based MVT record number; EST and AID-in-EST
        ''' commands reuse the same numbers, shifted by one on XPI_Vx_Ctls.
        ''' </summary>
        Friend ReadOnly Property MVTRecordNumber As Dictionary(Of String, Integer)
            'dynamic maybe adjust if add new tms stuff
            Get
                ' The Static map is filled on the first access that finds it empty and reused
                ' afterward, so AIDs added to the settings later get no number; if no AID supports
                ' contact, it stays empty and is rescanned on every access.
                Static K As New Dictionary(Of String, Integer)

                If K.Count = 0 Then
                    'tms header
                    Dim i As Integer 'start at 0

                    ' Numbers follow enumeration order, e.g. contact AIDs A, B, C give A→0, B→1,
                    ' C→2.
                    For Each kvp In MyInternal.AID.Where(Function(x) x.Value.SupportsEMVContact)
                        K.Add(kvp.Key, i)
                        i += 1
                    Next
                End If

                Return K
            End Get
        End Property

        ''' <summary>
        ''' Numbers each distinct GroupName among contactless AIDs, e.g. AIDs in groups Visa, Visa,
        ''' Amex give Visa→0, Amex→1; D17 and D19 use these numbers to link AIDs to their group's
        ''' EMVT record.
        ''' </summary>
        Friend ReadOnly Property EMVTRecordNumber As Dictionary(Of String, Integer)
            Get
                Static K As New Dictionary(Of String, Integer)

                If K.Count = 0 Then
                    Dim groups As New List(Of String)
                    Dim i As Integer 'start at 0

                    For Each kvp In MyInternal.AID.Where(Function(x) x.Value.SupportsEMVContactless)
                        ' groups mirrors K's keys; without this check a second AID of the same
                        ' group would make K.Add throw on the duplicate key.
                        If Not groups.Contains(kvp.Value.GroupName) Then 'just make sure we only add applicable once
                            K.Add(kvp.Value.GroupName, i)
                            i += 1
                            groups.Add(kvp.Value.GroupName)
                        End If
                    Next
                End If

                Return K
            End Get
        End Property

        ''' <summary>
        ''' Same scheme as MVTRecordNumber but over contactless AIDs, giving each its EEST record
        ''' number; an AID supporting both interfaces can have different MVT and EEST numbers.
        ''' </summary>
        Friend ReadOnly Property EESTRecordNumber As Dictionary(Of String, Integer)
            'dynamic maybe adjust if add new tms stuff
            Get
                Static K As New Dictionary(Of String, Integer)

                If K.Count = 0 Then
                    'tms header
                    Dim i As Integer 'start at 0

                    For Each kvp In MyInternal.AID.Where(Function(x) x.Value.SupportsEMVContactless)
                        K.Add(kvp.Key, i)
                        i += 1
                    Next
                End If

                Return K
            End Get
        End Property

        <Conditional("DEBUG")>
        Friend Sub LogDebug(commands As solvodexList, type As XPI_D.EnumXpi, isActiveLoad As Boolean)
        End Sub

        Sub New(Internal As modPaymentEngine.InternalSettings)
            MyInternal = Internal
        End Sub

        Friend Enum EMVT_ID
            VisaCredit = 0
            AmexCredit = 1
            Discover = 2
            MCCredit = 3
        End Enum

        Private Enum EMVTable
            EST = 1
            MVT = 2
            EEST = 3
            EMVT = 4
            MCAT = 5
        End Enum


        ''' <summary>
        ''' Builds only the MVT updates, without the Vx placeholder or offset that D14s_UpdateMVT
        ''' applies, and looks up the record number with the record's AID field instead of the
        ''' dictionary key.
        ''' </summary>
        Friend Function EMV_Initialize_FD_D14(CVM_Mask As String) As solvodexList
            Try
                Dim cmds As New solvodexList

                For Each e In MyInternal.AID
                    If e.Value.SupportsEMVContact Then
                        ' The three listed AID keys get the merchant industry code as the extra
                        ' CVM value; every other AID gets an empty string.
                        Dim newInCVM As String = If(e.Key.In("A0000000041010", "A0000000043060", "A0000000042203"), MyInternal.Merchant_IndustryCode, "")
                        cmds.Add(XPI_D.D14_UpdateMVT(MVTRecordNumber(e.Value.AID), e.Value, MyInternal, CVM_Mask, newInCVM))
                    End If
                Next

                Return cmds
            Catch ex As Exception
                ' The exception returned by Logger.LogException_LogOnly is what propagates to the
                ' caller.
                Throw Logger.LogException_LogOnly(ex, "EMV_Initialize_FD_D14")
            End Try
        End Function

        ''' <summary>
        ''' The list order is the run order: clear CAPKs, size the tables, fill MVT, EST and
        ''' AID-in-EST, load CAPKs, then for contactless devices fill the contactless tables and
        ''' initialize the reader and kernel, and finally set the optional flags.
        ''' </summary>
        Friend Function EMV_Initialize_FD(DeviceType As XPI_D.EnumXpi) As solvodexList
            Try
                Logger.Log("Enter", "EMV_Initialize_FD")
                Dim cmds As New solvodexList

                cmds.Add(XPI_D.D12_ClearCAPKFile())

                ' Sizing the tables reads the record maps, so the maps are built here before any
                ' update command uses them.
                cmds.AddRange(D16s_CreateEMVTables(DeviceType))

                cmds.AddRange(D14s_UpdateMVT(MyInternal.PE_CVM, DeviceType))
                cmds.AddRange(D15s_UpdateEST(DeviceType))
                cmds.AddRange(D13s_UpdateAIDInEST(DeviceType))

                cmds.AddRange(D11s_CreateCAPKFile())

                ' The Mx900 and Vx contactless branches send the same table commands and differ
                ' only in the flag command; every other device type gets only the contact tables
                ' and the generic D25 flags.
                If DeviceType = XPI_D.EnumXpi.XPI_Mx900_Ctls Then
                    cmds.AddRange(D19s_UpdateEMVT())
                    cmds.AddRange(D17s_UpdateEEST())
                    cmds.AddRange(D21s_UpdateMCAT(DeviceType))
                    cmds.Add(XPI_D.D22_UpdateMCCT("", 0, 300, 0, 0))
                    cmds.AddRange(D23s_UpdateMCRT(DeviceType))

                    cmds.Add(XPI_D.D18_InitContactlessReaderAndEMVKernel)

                    cmds.Add(XPI_D.D25_SetOptionalEMVFlags_New(True, 0, True, True, 2, True, 3, 2, GetUsDebitEmvFlag))

                ElseIf DeviceType = XPI_D.EnumXpi.XPI_Vx_Ctls Then
                    cmds.AddRange(D19s_UpdateEMVT())
                    cmds.AddRange(D17s_UpdateEEST())
                    cmds.AddRange(D21s_UpdateMCAT(DeviceType))
                    cmds.Add(XPI_D.D22_UpdateMCCT("", 0, 300, 0, 0))
                    cmds.AddRange(D23s_UpdateMCRT(DeviceType))

                    cmds.Add(XPI_D.D18_InitContactlessReaderAndEMVKernel)

                    'D25_SetOptionalEMVFlags mimic the actual command  Actual cmd 00FFFFFF or 01FFFFFF if Enable Kiosk or 02FFFFFF if Kiosk Partial Approval Enable... maybe more options based on other Vx actual operations

                    cmds.Add(XPI_D.D25_SetOptionalEMVFlags_CXPI(True, True, True, True, 2, True, 2, 2, 2))
                Else
                    ' The last argument is 1 when the merchant supports the common debit AID and 0
                    ' otherwise; unlike GetUsDebitEmvFlag, Debug_CM plays no part here.
                    cmds.Add(XPI_D.D25_SetOptionalEMVFlags(True, 2, True, True, 1, False, CByte(If(MyInternal.Merchant_SupportsCommonDebitAID, 1, 0))))
                End If

                Return cmds
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "EMV_Initialize_FD")
            Finally
                ' Runs on both success and failure, so every Enter log line has a matching Exit.
                Logger.Log("Exit", "EMV_Initialize_FD")
            End Try
        End Function

        ''' <summary>
        ''' Returns 1 when either Debug_CM or Merchant_SupportsCommonDebitAID is set, 0 otherwise.
        ''' </summary>
        Private Function GetUsDebitEmvFlag() As Byte
            If MyInternal.Debug_CM Then
                Return 1
            ElseIf MyInternal.Merchant_SupportsCommonDebitAID Then
                Return 1
            Else
                Return 0
            End If
        End Function

        Private Function D11s_CreateCAPKFile() As solvodexList
            Dim coms As New solvodexList

            For Each CAPK In MyInternal.CAPK
                ' Only CAPKs whose RID appears on at least one configured AID are loaded; the RID
                ' list is reselected for each CAPK.
                If MyInternal.AID.Values.Select(Function(X) X.RID).Contains(CAPK.RID) Then
                    coms.Add(XPI_D.D11_CreateCAPKFile(CAPK))
                End If
            Next

            Return coms
        End Function


        ' Each AID goes into the EST record D15s_UpdateEST gave its RID (after the placeholder on
        ' XPI_Vx_Ctls).
        Private Function D13s_UpdateAIDInEST(DeviceType As XPI_D.EnumXpi) As solvodexList
            Dim cmds As New solvodexList

            For Each E In MyInternal.AID.Where(Function(KVP) KVP.Value.SupportsEMVContact)
                ' Uses this AID's MVT/EST record number, plus one on XPI_Vx_Ctls to step past the
                ' placeholder.
                cmds.Add(XPI_D.D13_UpdateAIDInEST(E.Value, MVTRecordNumber(E.Key) + If(DeviceType = XPI_D.EnumXpi.XPI_Vx_Ctls, 1, 0), 1, DeviceType))
            Next

            Return cmds
        End Function

        ''' <summary>
        ''' offset stays 0 except on XPI_Vx_Ctls, where record 0 holds the placeholder; contact AIDs
        ''' A, B become records A→1, B→2 there and A→0, B→1 elsewhere.
        ''' </summary>
        Friend Function D14s_UpdateMVT(CVM_Mask As String, DeviceType As XPI_D.EnumXpi) As solvodexList
            Dim cmds As New solvodexList
            Dim offset As Integer

            If DeviceType = XPI_D.EnumXpi.XPI_Vx_Ctls Then
                cmds.Add(XPI_D.D14_UpdateMVT(0, MyNullRecord, MyInternal, CVM_Mask, ""))
                offset = 1
            End If

            For Each e In MyInternal.AID.Where(Function(KVP) KVP.Value.SupportsEMVContact)
                Dim newInCVM As String = If(e.Key.In("A0000000041010", "A0000000043060", "A0000000042203"), MyInternal.Merchant_IndustryCode, "")

                cmds.Add(XPI_D.D14_UpdateMVT(MVTRecordNumber(e.Key) + offset, e.Value, MyInternal, CVM_Mask, newInCVM))
            Next
            Return cmds
        End Function

        Private Function D15s_UpdateEST(DeviceType As XPI_D.EnumXpi) As solvodexList
            Dim cmds As New solvodexList

            If DeviceType = XPI_D.EnumXpi.XPI_Vx_Ctls Then 'D15_UpdateEST need a 0 index call, its just how it is
                cmds.Add(XPI_D.D15_UpdateEST(0, MyNullRecord))

                'continue with the rest
                For Each E In MyInternal.AID.Where(Function(KVP) KVP.Value.SupportsEMVContact)
                    cmds.Add(XPI_D.D15_UpdateEST(MVTRecordNumber(E.Key) + 1, E.Value))
                Next
            Else
                For Each E In MyInternal.AID.Where(Function(KVP) KVP.Value.SupportsEMVContact)
                    cmds.Add(XPI_D.D15_UpdateEST(MVTRecordNumber(E.Key), E.Value))
                Next
            End If

            Return cmds
        End Function

        ''' <summary>
        ''' Tables 1 and 2 each hold one record per contact AID plus the placeholder on XPI_Vx_Ctls,
        ''' e.g. 3 contact AIDs give size 4 on Vx and 3 elsewhere.
        ''' </summary>
        Private Function D16s_CreateEMVTables(DeviceType As XPI_D.EnumXpi) As solvodexList
            Dim cmds As New solvodexList

            cmds.Add(XPI_D.D16_CreateEMVTables(1, MVTRecordNumber.Count + If(DeviceType = XPI_D.EnumXpi.XPI_Vx_Ctls, 1, 0)))   'MVT
            cmds.Add(XPI_D.D16_CreateEMVTables(2, MVTRecordNumber.Count + If(DeviceType = XPI_D.EnumXpi.XPI_Vx_Ctls, 1, 0)))   'EST

            ' Table 5 is sized by counting contactless AIDs whose lowercased group name is
            ' mastercard, maestro or usmaestro; D21s_UpdateMCAT uses the same filter, so its index
            ' runs from 0 to that count minus one.
            If DeviceType = XPI_D.EnumXpi.XPI_Mx900_Ctls OrElse DeviceType = XPI_D.EnumXpi.XPI_Vx_Ctls Then
                cmds.Add(XPI_D.D16_CreateEMVTables(3, EESTRecordNumber.Count))                  'EEST
                cmds.Add(XPI_D.D16_CreateEMVTables(4, EMVTRecordNumber.Count))                  'EMVT

                'they allow EMVT here test cards/debug cards...
                cmds.Add(
                    XPI_D.D16_CreateEMVTables(5, MyInternal.AID.Values.Where(Function(x) x.SupportsEMVContactless AndAlso x.GroupName.ToLower.In("mastercard", "maestro", "usmaestro")).Count)
                )                                                                               'MCAT *** SPECIAL CASE MC and MAESTRO ONLY

                '6 is CUIT
            End If


            Return cmds
        End Function


        ''' <summary>
        ''' Each contactless AID gets its EEST record, linked to its group's EMVT record; the
        ''' ContainsKey check skips AIDs missing from a map cached before they were added.
        ''' </summary>
        Private Function D17s_UpdateEEST() As solvodexList
            Dim cmds As New solvodexList
            'get our CTLS cards FlowKeys (MAESTRO/AMEX/VISA/DISCOVER)
            For Each E In MyInternal.AID.Where(Function(x) x.Value.SupportsEMVContactless)
                If EESTRecordNumber.ContainsKey(E.Key) Then
                    cmds.Add(XPI_D.D17_UpdateEEST(E.Value, EESTRecordNumber(E.Key), EMVTRecordNumber(E.Value.GroupName), 1, 1))
                End If
            Next
            Return cmds
        End Function

        ''' <summary>
        ''' Writes one EMVT record per group, built from the first contactless AID of that group in
        ''' enumeration order, which also supplies the EEST record number passed with it.
        ''' </summary>
        Private Function D19s_UpdateEMVT() As solvodexList
            Dim cmds As New solvodexList
            Dim processedGroups As New List(Of String)
            For Each aidEntry In MyInternal.AID.Where(Function(x) x.Value.SupportsEMVContactless)
                If EESTRecordNumber.ContainsKey(aidEntry.Key) Then
                    If Not processedGroups.Contains(aidEntry.Value.GroupName) Then
                        cmds.Add(XPI_D.D19_UpdateEMVT(EMVTRecordNumber(aidEntry.Value.GroupName), aidEntry.Value, EESTRecordNumber(aidEntry.Key)))
                        processedGroups.Add(aidEntry.Value.GroupName)
                    End If
                End If
            Next
            Return cmds
        End Function

        ''' <summary>
        ''' MCAT records are numbered from 0 by index, separately from the EEST record number passed
        ''' alongside; DeviceType is not read here.
        ''' </summary>
        Private Function D21s_UpdateMCAT(DeviceType As XPI_D.EnumXpi) As solvodexList
            Dim cmds As New solvodexList
            Dim index As Integer
            'get our CTLS cards FlowKeys (MASTERCARD/MAESTRO)
            For Each E In MyInternal.AID.Values.Where(Function(x) x.SupportsEMVContactless)
                If E.GroupName.ToLower.In("mastercard", "maestro", "usmaestro") Then
                    ' floorLimit and noCVMReq are cut from Nz(CtlsTermCap, TermCap), while
                    ' transLimitFlag always reads CtlsTermCap.
                    Dim floorLimit As String = Nz(E.CtlsTermCap, E.TermCap).xLeft(2)
                    Dim noCVMReq As String = Nz(E.CtlsTermCap, E.TermCap).xMid(3, 2)
                    Dim transLimitFlag As String = E.CtlsTermCap.xMid(5, 2)

                    'NOTE: this is only for contactless
                    Dim tlv9F66 As String = Nz(E.CtlsNoCVMReqCVMCap, E.CtlsTermCap.xMid(3, 2))

                    ' noCVMReq, tlv9F66 and the NzInt transaction limit are each passed twice, in
                    ' two argument positions, with the fixed "9F6A04" and the AID's kernel.
                    cmds.Add(XPI_D.D21_UpdateMCAT(index, EESTRecordNumber(E.AID), floorLimit, transLimitFlag, noCVMReq, tlv9F66, noCVMReq, tlv9F66, "9F6A04", NzInt(E.CtlsTRNLimit, 0), NzInt(E.CtlsTRNLimit, 0), E.Kernel))
                    index += 1

                End If
            Next


            Return cmds
        End Function

        ''' <summary>
        ''' Writes nothing unless XPI_D.IsContactless accepts the device; otherwise it uses the same
        ''' filter, order and zero-based index as D21s_UpdateMCAT, so MCRT record n belongs to the
        ''' same AID as MCAT record n.
        ''' </summary>
        Private Function D23s_UpdateMCRT(DeviceType As XPI_D.EnumXpi) As solvodexList
            Dim cmds As New solvodexList
            Dim index As Integer
            'get our CTLS cards FlowKeys (MASTERCARD/MAESTRO)
            If XPI_D.IsContactless(DeviceType) Then
                For Each E In MyInternal.AID.Values.Where(Function(x) x.SupportsEMVContactless)
                    If E.GroupName.ToLower.In("mastercard", "maestro", "usmaestro") Then
                        Dim noCVMReq As String = Nz(E.CtlsTermCap, E.TermCap).xMid(3, 2)
                        Dim tlv9F66 As String = Nz(E.CtlsNoCVMReqCVMCap, E.CtlsTermCap.xMid(3, 2))
                        ' Passes the last two characters of CtlsTermCap, CtlsTRNLimit twice, and a
                        ' fixed "20".
                        cmds.Add(XPI_D.D23_UpdateMCRT(E, index, E.CtlsTermCap.xRight(2), noCVMReq, tlv9F66, E.CtlsTRNLimit, E.CtlsTRNLimit, "20"))

                        index += 1
                    End If
                Next
            End If

            Return cmds
        End Function

    End Class
End Namespace
