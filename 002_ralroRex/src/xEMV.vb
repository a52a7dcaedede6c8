Option Compare Text
Imports System.Reflection
Imports System.Text
''' <summary>
''' EMV Classes and Values
''' </summary>
Public Module xEMV

    ''' <summary>
    ''' Result type of xTag9F34ToCVM; Unknown is also what it returns for empty, unparsable or
    ''' unlisted method codes.
    ''' </summary>
    Public Enum EnumCVM
        Unknown
        Signature
        VerifiedByPin
        NoSignatureRequired
        VerifiedByPinAndSignature
        PinVerificationFailed
        NotPerformed
    End Enum
    ''' <summary>
    ''' Result of xTag9F33ToPinCapability; Unspecified means the value was empty or unreadable, not
    ''' that the terminal lacks PIN support, which is NotPinCapable.
    ''' </summary>
    Public Enum EnumPinCapability
        Unspecified
        PinCapable
        NotPinCapable
    End Enum
    Public Enum EnumHostDecision
        HostAuthorized
        HostDeclined
        FailedToConnect
        StandinProcessing
        ''' <summary>Nothing for the card to decide: there is no EMV transaction pending.</summary>
        NoEmvPending
    End Enum
    ''' <summary>
    ''' Returned by GetCryptogram; members keep the default values 0, 1 and 2, so AAC is also what
    ''' an unset variable of this type holds.
    ''' </summary>
    Public Enum EnumCryptogram
        AAC
        TC
        ARQC
    End Enum
    ''' <summary>
    ''' Member values equal the numeric form of the two-character codes that xTag9F39ToEntryMethod
    ''' accepts, e.g. "07" gives Contactless_EMV = 7 and "91" gives Contactless_MSD = 91; the
    ''' exception is "02", which also maps to Swipe = 90.
    ''' </summary>
    Public Enum EnumEntryMethod
        Unknown = 0
        Keyed = 1
        EMV = 5
        Contactless_EMV = 7
        Fallback_Swipe = 80
        Swipe = 90
        Contactless_MSD = 91
    End Enum

    ''' <summary>
    ''' Display names passed as GroupName and RecommendedName by the AID function; AmexCredit is the
    ''' same string as Amex.
    ''' </summary>
    Public Const Amex As String = "Amex"
    Public Const AmexCredit As String = Amex
    Public Const Discover As String = "Discover"
    Public Const DiscoverZIP As String = "DiscoverZIP"
    Public Const DiscoverDPAS As String = "DiscoverDPAS"
    Public Const DNASharedDebit As String = "SharedDebit"
    Public Const Interac As String = "Interac"
    Public Const JCB As String = "JCB"
    Public Const MasterCard As String = "MasterCard"
    Public Const MasterCardCredit As String = "MC Credit"
    Public Const MasterCardDebit As String = "MasterCardDebit"
    Public Const MasterCardInternationalMaestro As String = "Maestro"
    Public Const MasterCardUSMaestro As String = "Debit MasterCard"
    Public Const Visa As String = "Visa"
    Public Const VisaUSCommonDebit As String = "Visa US Debit"
    Public Const DiscoverUSCommonDebit As String = "Discover Debit"
    Public Const VisaCredit As String = "Visa Credit"
    Public Const VisaElectron As String = "Visa Electron"
    Public Const VisaInterlink As String = "Interlink"
    Public Const UnionPayCredit As String = "UnionPay Credit"
    Public Const UnionPayQuasiCredit As String = "UP QuasiCredit"
    Public Const UnionPayDebit As String = "UnionPay Debit"
    Public Const UnionPayUSCommonDebit As String = "UP US Debit"

    ''' <summary>
    ''' Ten-character registered identifiers; each AID_ constant below puts one of these in front of
    ''' a PIX, and the AID function matches card AIDs against those results.
    ''' </summary>
    Public Const RID_Amex As String = "A000000025"
    Public Const RID_DiscoverZIP As String = "A000000324"
    Public Const RID_Discover As String = "A000000152"
    Public Const RID_DNASharedDebit As String = "A000000620"
    Public Const RID_VisaUSCommonDebit As String = "A000000098"
    Public Const RID_JCB As String = "A000000065"
    Public Const RID_MC As String = "A000000004"
    Public Const RID_Visa As String = "A000000003"
    Public Const RID_Interac As String = "A000000277"
    Public Const RID_UnionPay As String = "A000000333"

    ''' <summary>
    ''' Several brands share the PIX "1010" (DiscoverZIP, JCB, MasterCard credit, Visa, Interac), so
    ''' only the RID tells those AIDs apart; Discover DPAS and Visa Interlink likewise share "3010"
    ''' under different RIDs.
    ''' </summary>
    Public Const PIX_Amex As String = "01"
    Public Const PIX_DiscoverZIP As String = "1010"
    Public Const PIX_DiscoverDPAS As String = "3010"

    Public Const PIX_DiscoverUSCommonDebit As String = "4010"
    Public Const PIX_JCB As String = "1010"
    Public Const PIX_MCCredit As String = "1010"
    Public Const PIX_MCMaestroUS As String = "2203"
    Public Const PIX_MCMaestroInt As String = "3060"
    Public Const PIX_VisaUSCommonDebit As String = "0840"
    Public Const PIX_VisaCreditDebitInt As String = "1010"
    Public Const PIX_VisaElectron As String = "2010"
    Public Const PIX_VisaInterlink As String = "3010"
    Public Const PIX_Interac As String = "1010"
    Public Const PIX_UnionPay As String = "0101"
    Public Const PIX_DNASharedDebit As String = "0620"


#Region "END"

    ''' <summary>
    ''' Appended after RID_UnionPay &amp; PIX_UnionPay to give four distinct UnionPay AIDs, e.g.
    ''' "A000000333" &amp; "0101" &amp; "02" = "A000000333010102"; xTag9F39ToEntryMethod also reuses
    ''' EXT_UnionPayCredit as its "02" case.
    ''' </summary>
    Public Const EXT_UnionPayCredit As String = "02"
    Public Const EXT_UnionPayQuasiCredit As String = "03"
    Public Const EXT_UnionPayDebit As String = "01"
    Public Const EXT_UnionPayUSCommonDebit As String = "08"
    ''' <summary>
    ''' One card application: identifiers, brand naming, credit and debit flags and optional
    ''' contactless fields, on top of every certification parameter inherited from clsCertParams.
    ''' The AID function hands out shared, cached instances of this class.
    ''' </summary>
    Public Class clsAID
        Inherits clsCertParams
        ''' <summary>
        ''' Fills this instance from value's dictionary form through ToDictionary and ToClass(Me),
        ''' then returns Me so the call can be chained after AID(...). It changes the object in
        ''' place, so when that object came from the AID function the change is seen by every later
        ''' caller for the same AID.
        ''' </summary>
        Public Function AddParams(value As clsCertParams) As clsAID
            With value.ToDictionary
                .ToClass(Me)
            End With
            Return Me
        End Function

        ''' <summary>
        ''' Full identifier, set by the parameterised constructor to RID &amp; PIX; the
        ''' parameterless constructor leaves it Nothing.
        ''' </summary>
        Public AID As String
        Public RID As String
        Public PIX As String
        Public SupportsCredit As Boolean
        Public SupportsDebit As Boolean
        Public IsCommonDebitAID As Boolean
        Public GroupName As String
        Public RecommendedName As String
        Public Kernel As String
        ''' <summary>
        ''' Neither constructor sets these contactless strings, so they stay Nothing unless assigned
        ''' afterwards.
        ''' </summary>
        Public DRL As String
        Public DRLCtlsTRNLimit As String
        Public DRLCtlsCVMLimit As String
        Public DRLCtlsFloorLimit As String
        Public Features As String
        Public CVMAboveLimit As String
        Public CVMBelowLimit As String

        Public Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' Derives AID from rid &amp; pix, so callers pass any UnionPay extension inside pix;
        ''' kernel defaults to an empty string. The inherited parameterless constructor runs first,
        ''' so every certificate field starts at its default.
        ''' </summary>
        Public Sub New(rid As String, pix As String, groupName As String, recommendedName As String, supportsCredit As Boolean, supportsDebit As Boolean, isCommonDebitAid As Boolean, Optional kernel As String = "")

            Me.RID = rid
            Me.PIX = pix
            Me.AID = rid & pix
            Me.GroupName = groupName
            Me.RecommendedName = recommendedName
            Me.SupportsCredit = supportsCredit
            Me.SupportsDebit = supportsDebit
            Me.IsCommonDebitAID = isCommonDebitAid
            Me.Kernel = kernel
        End Sub
    End Class

#End Region

    ''' <summary>
    ''' Each is a compile-time concatenation, e.g. AID_VisaCreditDebitInternational = "A000000003"
    ''' &amp; "1010" = "A0000000031010". None of the values shown is a prefix of another, which
    ''' keeps the prefix tests in the AID function unambiguous.
    ''' </summary>
    Public Const AID_Amex As String = RID_Amex & PIX_Amex
    Public Const AID_DiscoverZIP As String = RID_DiscoverZIP & PIX_DiscoverZIP
    Public Const AID_DiscoverDPAS As String = RID_Discover & PIX_DiscoverDPAS
    Public Const AID_DiscoverUSCommonDebit As String = RID_Discover & PIX_DiscoverUSCommonDebit
    Public Const AID_JCB As String = RID_JCB & PIX_JCB
    Public Const AID_MasterCardCredit As String = RID_MC & PIX_MCCredit
    Public Const AID_MasterCardInternationalMaestro As String = RID_MC & PIX_MCMaestroInt
    Public Const AID_MasterCardUSMaestro As String = RID_MC & PIX_MCMaestroUS
    Public Const AID_VisaUSCommonDebit As String = RID_VisaUSCommonDebit & PIX_VisaUSCommonDebit
    Public Const AID_VisaCreditDebitInternational As String = RID_Visa & PIX_VisaCreditDebitInt
    Public Const AID_VisaElectron As String = RID_Visa & PIX_VisaElectron
    Public Const AID_VisaInterlink As String = RID_Visa & PIX_VisaInterlink
    Public Const AID_Interac As String = RID_Interac & PIX_Interac
    Public Const AID_UnionPayCredit As String = RID_UnionPay & PIX_UnionPay & EXT_UnionPayCredit
    Public Const AID_UnionPayQuasiCredit As String = RID_UnionPay & PIX_UnionPay & EXT_UnionPayQuasiCredit
    Public Const AID_UnionPayDebit As String = RID_UnionPay & PIX_UnionPay & EXT_UnionPayDebit
    Public Const AID_UnionPayUSCommonDebit As String = RID_UnionPay & PIX_UnionPay & EXT_UnionPayUSCommonDebit
    Public Const AID_DNASharedDebit As String = RID_DNASharedDebit & PIX_DNASharedDebit

    ''' <summary>
    ''' Primary and secondary values per brand as four-character strings; Amex, UnionPay and DNA
    ''' shared debit have an empty secondary.
    ''' </summary>
    Public Const AVN_Amex_Pri As String = "0001"
    Public Const AVN_Amex_Sec As String = ""

    Public Const AVN_Disc_Pri As String = "0001"
    Public Const AVN_Disc_Sec As String = "0001"

    Public Const AVN_JCB_Pri As String = "0200"
    Public Const AVN_JCB_Sec As String = "0120"

    Public Const AVN_MC_Pri As String = "0002"
    Public Const AVN_MC_Sec As String = "0002"

    Public Const AVN_Visa_Pri As String = "0096"
    Public Const AVN_Visa_Sec As String = "008C"

    Public Const AVN_Interac_Pri As String = "0001"
    Public Const AVN_Interac_Sec As String = "0001"

    Public Const AVN_UnionPay_Pri As String = "0020"
    Public Const AVN_UnionPay_Sec As String = ""

    Public Const AVN_DNASharedDebit_Pri As String = "0001"
    Public Const AVN_DNASharedDebit_Sec As String = ""
    ''' <summary>
    ''' Kept as strings of five or six characters so that leading zeros survive.
    ''' </summary>
    Public Const AcquirerID_Visa As String = "412700"
    Public Const AcquirerID_MC As String = "12097"
    Public Const AcquirerID_Disc As String = "610046"
    Public Const AcquirerID_Amex As String = "00000"

    ''' <summary>
    ''' Defines the type of transaction
    ''' </summary>
    ''' <remarks>Each payment application should set this value as appropriate for the application, otherwise terminal should set this value according to its implementation choice.</remarks>
    Public Const TransactionScheme_Visa As Integer = 192
    ''' <summary>
    ''' Visa, Discover and JCB share 192, while Interac, UnionPay and DNA shared debit share 128;
    ''' these go into clsCertParams.TransactionScheme through its constructors.
    ''' </summary>
    Public Const TransactionScheme_MC As Integer = 209
    Public Const TransactionSceme_Maestro As Integer = 80
    Public Const TransactionScheme_Disc As Integer = 192
    Public Const TransactionScheme_Amex As Integer = 194
    Public Const TransactionScheme_Interac As Integer = 128
    Public Const TransactionScheme_UnionPay As Integer = 128

    ''' <remarks>Used to identify which Enhanced Contactless Reader Capabilities Data Elements to include with the TLV Data.</remarks>
    Public Const TransactionScheme_DNASharedDebit As Integer = 128

    Public Const TransactionScheme_JCB As Integer = 192

#Region "AID"

    ''' <remarks>VSDC Applications Flow</remarks>
    Public Const ApplicationFlow_MC As Integer = 1
    ''' <summary>
    ''' Discover and JCB share flow 13; these integers reach clsCertParams.ApplicationFlow through
    ''' its constructors.
    ''' </summary>
    Public Const ApplicationFlow_Amex As Integer = 2
    Public Const ApplicationFlow_Visa As Integer = 6
    Public Const ApplicationFlow_Disc As Integer = 13
    Public Const ApplicationFlow_JCB As Integer = 13

    Public Const ApplicationFlow_Interac As Integer = 21
    Public Const ApplicationFlow_UnionPay As Integer = 22
    Public Const ApplicationFlow_DNASharedDebit As Integer = 23

    ''' <summary>
    ''' Eight-character hex strings; brands without a specific value carry explicit zeros rather
    ''' than an empty string.
    ''' </summary>
    Public Const TTQ_Visa As String = "36000000"
    Public Const TTQ_Interlink As String = "34000000"    'aka Visa Debit 
    Public Const TTQ_Visa_Ingenico As String = "B6004000"
    Public Const TTQ_MC As String = "00000000"
    Public Const TTQ_Disc As String = "B6A04000"
    Public Const TTQ_Amex As String = "00000000"
    Public Const TTQ_Interac As String = "00000000"
    Public Const TTQ_UnionPay As String = "00000000"
    Public Const TTQ_DNASharedDebit As String = "00000000"  'Not Defined for this scheme.
    ''' <summary>
    ''' First byte of the terminal-capability strings built below; TermCap_NonKeyed_NoPin uses
    ''' SwipeChip, and every other TermCap uses KeySwipeChip.
    ''' </summary>
    Public Const KeySwipeChip As String = "E0"
    Public Const SwipeChip As String = "60"

    ''' <summary>
    ''' Second byte of those strings, one hex byte each. xTag9F33ToPinCapability tests this same
    ''' byte position, so F8, B8, A8, E8, 48, 40, 68 and 60 read back as PinCapable, while 08 and 28
    ''' read back as NotPinCapable.
    ''' </summary>
    Public Const CVM_All As String = "F8"
    Public Const CVM_NoOnlinePin As String = "B8"
    Public Const CVM_NoEncipheredPinOnline As String = "A8"
    Public Const CVM_NoEncipheredPinOffline As String = "E8"
    Public Const CVM_OnlinePinNoCVM As String = "48"
    Public Const CVM_OnlinePin As String = "40"
    Public Const CVM_NoCVM As String = "08"
    Public Const CVM_NoOfflinePin As String = "68"       '0110 1000
    Public Const CVM_SigNoCVM As String = "28"
    Public Const CVM_OnlinePinSignature As String = "60"
    ''' <summary>
    ''' Third byte; the _CDA terminal capabilities use SecCap_CDA in place of SecCap.
    ''' </summary>
    Public Const SecCap As String = "C8"
    Public Const SecCap_CDA As String = "08"

    ''' <summary>
    ''' Each is first byte &amp; CVM byte &amp; security byte, e.g. TermCap_AllCVMs = "E0" &amp;
    ''' "F8" &amp; "C8" = "E0F8C8", six hex characters (three bytes).
    ''' </summary>
    Public Const TermCap_AllCVMs As String = KeySwipeChip & CVM_All & SecCap
    Public Const TermCap_NoOnlinePin As String = KeySwipeChip & CVM_NoOnlinePin & SecCap
    Public Const TermCap_NoEncipheredPinOnline As String = KeySwipeChip & CVM_NoEncipheredPinOnline & SecCap
    Public Const TermCap_NoEncipheredPinOffline As String = KeySwipeChip & CVM_NoEncipheredPinOffline & SecCap
    Public Const TermCap_OnlineAndNoCVM As String = KeySwipeChip & CVM_OnlinePinNoCVM & SecCap
    Public Const TermCap_Online As String = KeySwipeChip & CVM_OnlinePin & SecCap
    Public Const TermCap_NoCVM As String = KeySwipeChip & CVM_NoCVM & SecCap
    Public Const TermCap_NoOfflinePin As String = KeySwipeChip & CVM_NoOfflinePin & SecCap
    Public Const TermCap_NonKeyed_NoPin As String = SwipeChip & CVM_SigNoCVM & SecCap                    '6028C8
    Public Const TermCap_NoPin As String = KeySwipeChip & CVM_SigNoCVM & SecCap                         'E028C8

    Public Const TermCap_NoOnline_CDA As String = KeySwipeChip & CVM_NoOnlinePin & SecCap_CDA            'E0B808
    Public Const TermCap_NoPin_CDA As String = KeySwipeChip & CVM_SigNoCVM & SecCap_CDA                 'E02808
    Public Const TermCap_Online_CDA As String = KeySwipeChip & CVM_OnlinePin & SecCap_CDA

    Public Const TermCap_NoCVM_CDA As String = KeySwipeChip & CVM_NoCVM & SecCap_CDA                    'E00808
    Public Const TermCap_OnlineAndSignature_CDA As String = KeySwipeChip & CVM_OnlinePinSignature & SecCap_CDA    'E06008

    Public Const AdditionalTerminalCapabilities As String = "7100D0B001"
    Public Const TermType As String = "22"


    'TAC

    Public Const TACDefault_Amex As String = "C800000000"
    Public Const TACDenial_Amex As String = "0000000000"
    Public Const TACOnline_Amex As String = "C800000000"

    Public Const TACDefault_Disc As String = "DC00002000"
    Public Const TACDenial_Disc As String = "0010000000"
    Public Const TACOnline_Disc As String = "FCE09CF800"


    ''' <summary>
    ''' MasterCard has separate credit and debit default and online codes, but a single TACDenial_MC
    ''' serves both.
    ''' </summary>
    Public Const TACDefault_MCCredit As String = "FC50B8A000"
    Public Const TACDenial_MC As String = "0000000000"

    Public Const TACOnline_MCCredit As String = "FC50808800"
    Public Const TACDefault_MCDebit As String = "FC50BCA000"
    Public Const TACOnline_MCDebit As String = "FC50BCF800"

    Public Const TACDefault_Visa As String = "DC4000A800"
    Public Const TACDenial_Visa As String = "0010000000"
    Public Const TACOnline_Visa As String = "D84004F800"

    Public Const TACDefault_Interac As String = "0000000000"
    Public Const TACDenial_Interac As String = "0000000000"
    Public Const TACOnline_Interac As String = "0000000000"

    ''' <summary>
    ''' Defined as TACOnline_Visa, which holds the same value as TACOnline_UnionPay below, so all
    ''' three strings are equal.
    ''' </summary>
    Public Const TACDefault_UnionPay As String = TACOnline_Visa
    Public Const TACDenial_UnionPay As String = "0010000000"
    Public Const TACOnline_UnionPay As String = "D84004F800"

    Public Const TACDefault_DNASharedDebit As String = "FC50ACA000"
    Public Const TACDenial_DNASharedDebit As String = "0000000000"
    Public Const TACOnline_DNASharedDebit As String = "FC50BCF800"

    ''' <summary>
    ''' Sixteen-character (eight-byte) strings; the _V set differs from the plain set only in
    ''' TerminalRiskManagement_MCGlobalMaestro_V.
    ''' </summary>
    Public Const TerminalRiskManagement_MCCredit As String = "6C7A000000000000"
    Public Const TerminalRiskManagement_MCGlobalMaestro As String = "4C7A800000000000"   '-MC Debit
    Public Const TerminalRiskManagement_MCUSMaestro As String = "487A800000000000"        'MC, MC Signature

    Public Const TerminalRiskManagement_MCCredit_V As String = "6C7A000000000000"
    Public Const TerminalRiskManagement_MCGlobalMaestro_V As String = "447A800000000000"   'MC Debit
    Public Const TerminalRiskManagement_MCUSMaestro_V As String = "487A800000000000"        'MC, MC Signature

    ''' <summary>
    ''' Contactless amounts as twelve-digit zero-padded strings; when contactless support is off,
    ''' clsCertParams replaces the limits it stores with zeros of the same length.
    ''' </summary>
    Public Const ContactlessFloorLimit As String = "000000000000"
    Public Const ContactlessTRNLimit As String = "000000010000"
    Public Const ContactlessTRNLimit_Live As String = "000010000000"
    Public Const ContactlessTRNLimit_Ingenico As String = "000999999900" 'No excessive time  in PinPad 1000

    Public Const CtlsTRNLimit_OnDeviceCVM As String = "000000100000"
    Public Const CtlsTRNLimit_NoOnDeviceCVM As String = "000000050000"
    Public Const CtlsTRNLimit_Amex As String = "000000001500"

    Public Const CtlsTRNLimit_DiscoverTest As String = "000000050000"
    Public Const CtlsCVMLimit_Debit As String = "000000000000"

    Public Const CtlsCVMLimit_Credit_Visa As String = "000000002500"
    Public Const CtlsCVMLimit_Credit_MC As String = "000000005000"
    Public Const CtlsCVMLimit_CommonDebit_MC As String = CtlsCVMLimit_Credit_MC
    Public Const CtlsCVMLimit_Credit_Amex As String = "000000001000"
    Public Const CtlsCVMLimit_Credit_Disc As String = "000000005000"
    Public Const CtlsCVMLimit_Credit_JCB As String = "000000000000"
    Public Const CtlsCVMLimit_Credit_UnionPay As String = "000000005000"

    ''' <summary>
    ''' The contactless Visa default and denial codes reuse the contact ones, while the online code
    ''' has its own value.
    ''' </summary>
    Public Const CtlsTACDefault_Visa As String = TACDefault_Visa
    Public Const CtlsTACDenial_Visa As String = TACDenial_Visa
    Public Const CtlsTACOnline_Visa As String = "DC4004F800"

    Public Const CtlsTACDefault_Visa_CommonDebit As String = "FFFFFFFFFF"
    Public Const CtlsTACDenial_Visa_CommonDebit As String = "0000000000"
    Public Const CtlsTACOnline_Visa_CommonDebit As String = "FFFFFFFFFF"

    ''' <summary>
    ''' Refers to CtlsTACOnline_MCCredit, which is declared just below; VB resolves constants
    ''' regardless of declaration order, so this compiles as long as no constant refers back to
    ''' itself.
    ''' </summary>
    Public Const CtlsTACDefault_MCCredit As String = CtlsTACOnline_MCCredit
    Public Const CtlsTACDenial_MC As String = "0000000000"

    Public Const CtlsTACOnline_MCCredit As String = "FC509C8800"

    Public Const CtlsTACDefault_MCDebit As String = CtlsTACOnline_MCDebit
    Public Const CtlsTACDenial_MCDebit As String = "0000800000"
    Public Const CtlsTACOnline_MCDebit As String = "FC501C8800"

    Public Const CtlsTACDefault_MC_Default As String = "FE50BCA000"
    Public Const CtlsTACDenial_MC_Default As String = "0000000000"
    Public Const CtlsTACOnline_MC_Default As String = "FE50BCF800"

    ''' <summary>
    ''' Empty rather than zero-filled; clsCertParams generates zeros at the input's length, so an
    ''' empty value stays empty even when contactless is off.
    ''' </summary>
    Public Const CtlsTACDefault_Disc As String = ""
    Public Const CtlsTACDenial_Disc As String = ""
    Public Const CtlsTACOnline_Disc As String = ""

    'Common Debit AIDs for Diners/Discover

    Public Const CtlsTACDefault_Disc_CommonDebit As String = "FFFFFFFFFF"
    Public Const CtlsTACDenial_Disc_CommonDebit As String = "0010000000"
    Public Const CtlsTACOnline_Disc_CommonDebit As String = "FFFFFFFFFF"

    Public Const CtlsTACDefault_JCB As String = "FC6024A800"
    Public Const CtlsTACDenial_JCB As String = "0010000000"
    Public Const CtlsTACOnline_JCB As String = "FC6024F800"

    Public Const CtlsTACDefault_UnionPay As String = "D84004A800"
    Public Const CtlsTACDenial_UnionPay As String = "0000580000"
    Public Const CtlsTACOnline_UnionPay As String = "D84004F800"

    Public Const CtlsTACDefault_Interac As String = "0000008000"
    Public Const CtlsTACDenial_Interac As String = "0000100000"
    Public Const CtlsTACOnline_Interac As String = CtlsTACDefault_Interac

    Public Const CtlsTACDefault_DNA As String = "FC50ACA000"
    Public Const CtlsTACDenial_DNA As String = "0000000000"
    Public Const CtlsTACOnline_DNA As String = "FC50BCF800"

    Public Const CtlsTACDefault_Amex As String = "DC50840000"
    Public Const CtlsTACDenial_Amex As String = "0000000000"
    Public Const CtlsTACOnline_Amex As String = "C400000000"

    'Transaction Certificate (TC) Hash Value (Tag '98') Transaction Certificate Data Object List (TDOL)
    Public Const TDOL_Default As String = "9F0206 5F2A02 9A03 9C01 9505 9F3704"
    ''' <summary>
    ''' TDOL_Default above separates its tag-and-length pairs with spaces, while this one and
    ''' DDOL_Default have none; TDOL_JCB reuses this value and TDOL_Amex is empty.
    ''' </summary>
    Public Const TDOL_Visa As String = "9F0206" 'Amount, Authorised (Numeric)
    Public Const TDOL_JCB As String = TDOL_Visa
    Public Const TDOL_Amex As String = ""

    Public Const DDOL_Default As String = "9F3704"

    Public Const MdfyCndList_Default As Boolean = False     '2.5.2.	Modify The Candidate List if a 9F06 Tag is present and the PIX of the AID 
    Public Const MdfyCndList_VisaDebit As Boolean = True    '2.5.2.	Modify The Candidate List if a 9F06 Tag is present and the PIX of the AID 

    ''' <summary>
    ''' Kernel values that the AID function attaches to the MasterCard credit entry and to both
    ''' Maestro entries; every other cached clsAID gets an empty Kernel.
    ''' </summary>
    Public Const MasterCardCredit_Kernel As String = "20"
    Public Const Maestro_Kernel As String = "A0"

#End Region

    ''' <summary>
    ''' Returns tagName, then a length field, then tagValue unchanged; the length is always derived
    ''' from tagValue read as hex text. lengthCharacters picks the width: 2 and 4 use the HexLength8
    ''' and HexLength16 extensions, and any other width goes through the Else branch. Unlike ToTlv,
    ''' it keeps tagName exactly as given, with no "xTag" stripping.
    ''' </summary>
    Public Function BuildTag(tagName As String, tagValue As String, Optional lengthCharacters As Integer = 2) As String

        Dim xLength As String = ""
        Select Case lengthCharacters
            Case 2 : xLength = tagValue.HexLength8
            Case 4 : xLength = tagValue.HexLength16
            ' Length / 2 is floating-point division, so an odd-length tagValue gives a fractional
            ' count; for "000000001000" the count is 6, which is padded on the left with '0' up to
            ' lengthCharacters.
            Case Else : xLength = Nz(tagValue.Length / 2, "").PadLeft(lengthCharacters, "0"c)
        End Select

        BuildTag = tagName & xLength & tagValue

    End Function

    ''' <summary>
    ''' Maps the cryptogram information value, given as two hex characters, to a cryptogram kind by
    ''' exact match only: "00" and "08" give AAC, "80", "82" and "90" give ARQC, "40" and "50" give
    ''' TC, and any other value throws. The exception is passed to LogException_LogOnly and its
    ''' return value is rethrown. The Finally block logs the result and an exit marker on both
    ''' paths.
    ''' </summary>
    Public Function GetCryptogram(xTag9F27 As String) As EnumCryptogram
        Try
            Logger.Log("Enter")
            'http://www.ctfe.com.au/Chip%20Specifications/EMV_Integrated_Circuit_Card_Specifications/EMV4.3_Book3_Application_Specification.pdf
            'Page/ 148 - 11.3 Terminal Behavior Analysis Field      
            Select Case xTag9F27
                Case "00", "08" : GetCryptogram = EnumCryptogram.AAC                    'condition check failed, card declined the transaction
                Case "80", "90" : GetCryptogram = EnumCryptogram.ARQC                   'EMV authorization is desired. -> Go Online
                Case "82" : GetCryptogram = EnumCryptogram.ARQC     'MC
                Case "40", "50" : GetCryptogram = EnumCryptogram.TC                     'no online authorization till the EMV completion, decide on EMV data, optional online
                Case Else
                    ' Also reached for Nothing, which VB compares equal to "" and which therefore
                    ' matches no case; the message shows the raw value between quotes.
                    Throw New Exception(F("Unsupported CID (Tag 9F27): '{0}'", xTag9F27))
            End Select
        Catch ex As Exception : Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log(GetCryptogram.ToString)
            Logger.Log("Exit")
        End Try
    End Function

    ''' <summary>
    ''' Turns a two-character entry-mode code into EnumEntryMethod by exact string match; empty,
    ''' Nothing or unlisted codes fall through to Unknown instead of throwing.
    ''' </summary>
    Public Function xTag9F39ToEntryMethod(xTag9F39 As String) As EnumEntryMethod
        Select Case xTag9F39
            Case "01" : xTag9F39ToEntryMethod = EnumEntryMethod.Keyed
            ' EXT_UnionPayCredit holds "02", so this case matches "02" and "90"; changing that
            ' constant would also change this entry-mode mapping.
            Case EXT_UnionPayCredit, "90" : xTag9F39ToEntryMethod = EnumEntryMethod.Swipe
            Case "05" : xTag9F39ToEntryMethod = EnumEntryMethod.EMV
            Case "07" : xTag9F39ToEntryMethod = EnumEntryMethod.Contactless_EMV
            Case "91" : xTag9F39ToEntryMethod = EnumEntryMethod.Contactless_MSD
            Case "80" : xTag9F39ToEntryMethod = EnumEntryMethod.Fallback_Swipe
            Case Else : xTag9F39ToEntryMethod = EnumEntryMethod.Unknown
        End Select
    End Function

    ''' <summary>
    ''' <seealso cref="https://www.eftlab.co.za/index.php/site-map/knowledge-base/118-emv-nfc-tags"/>
    ''' <seealso cref="https://www.eftlab.co.za/knowledge-base/article/firmware-101-emv-terminal-configuration/"/>
    ''' </summary>
    ''' <param name="xTag9F33"></param>
    ''' <returns></returns>
    Public Function xTag9F33ToPinCapability(xTag9F33 As String) As EnumPinCapability
        Try
            ' Nothing and "" both equal "" here, so either one returns Unspecified before any
            ' parsing.
            If xTag9F33 = "" Then Return EnumPinCapability.Unspecified

            ' Only the second byte (index 1) is tested, and any one of the bits &H80, &H40 or &H10
            ' is enough. "E0F8C8" has F8 there and is PinCapable; "E028C8" has 28 = 0010 1000,
            ' sets none of them and falls through to NotPinCapable. A value shorter than two bytes
            ' raises an exception that the Catch turns into Unspecified.
            If (xTag9F33.HexToBytes()(1) And &H80) = &H80 Then Return EnumPinCapability.PinCapable
            If (xTag9F33.HexToBytes()(1) And &H40) = &H40 Then Return EnumPinCapability.PinCapable
            If (xTag9F33.HexToBytes()(1) And &H10) = &H10 Then Return EnumPinCapability.PinCapable

            Return EnumPinCapability.NotPinCapable
        Catch ex As Exception
            ' Errors are logged, not rethrown, so a caller sees Unspecified for an unreadable
            ' value just as for an empty one.
            Logger.LogException_LogOnly(ex, "")
            Return EnumPinCapability.Unspecified
        End Try

    End Function

    ''' <summary>
    ''' Reads only the first byte of the CVM result value and ignores the rest; Nothing or "" gives
    ''' Unknown, as does any byte whose masked code is not listed.
    ''' </summary>
    Public Function xTag9F34ToCVM(xTag9F34 As String) As EnumCVM
        Try
            If xTag9F34 = "" Then Return EnumCVM.Unknown
            ' The mask keeps the low six bits, so the top two bits never change the outcome: &H1E
            ' and &H5E both become 30 (Signature), &H42 becomes 2 (VerifiedByPin), and &H3F stays
            ' 63 (NotPerformed).
            Select Case xTag9F34.HexToBytes()(0) And &H3F         '0011 1111
                Case 0 : Return EnumCVM.PinVerificationFailed
                Case 1 : Return EnumCVM.VerifiedByPin   'Plaintext PIN verification performed by ICC
                Case 2 : Return EnumCVM.VerifiedByPin   'Enciphered PIN verified online
                Case 3 : Return EnumCVM.VerifiedByPinAndSignature 'Plaintext PIN verification performed by ICC and signature (paper)
                Case 4 : Return EnumCVM.VerifiedByPin   'Enciphered PIN verification performed by ICC
                Case 5 : Return EnumCVM.VerifiedByPinAndSignature 'Enciphered PIN verification performed by ICC and signature (paper)
                Case 30 : Return EnumCVM.Signature
                Case 31 : Return EnumCVM.NoSignatureRequired
                Case 63 : Return EnumCVM.NotPerformed
                Case Else : Return EnumCVM.Unknown
            End Select
        Catch ex As Exception
            ' An exception from HexToBytes ends here and, like an empty value, returns Unknown.
            Logger.LogException_LogOnly(ex, "")
            Return EnumCVM.Unknown
        End Try
    End Function


#Region "TLV RawData BER"

    ''' <summary>
    ''' Reports whether any public property or field of value has a name starting with "xTag" (in
    ''' any letter case, through ToLower) and a value that, passed through Nz with "" as fallback,
    ''' is not empty. Properties are checked before fields, and the first hit returns True at once;
    ''' a Nothing argument fails at GetType.
    ''' </summary>
    Public Function ContainsTags(value As Object) As Boolean

        For Each pi As PropertyInfo In value.GetType.GetProperties
            If pi.Name.ToLower.StartsWith("xtag") _
               AndAlso Nz(pi.GetValue(value, Nothing), "") <> "" Then Return True
        Next

        For Each pi As FieldInfo In value.GetType.GetFields
            If pi.Name.ToLower.StartsWith("xtag") _
               AndAlso Nz(pi.GetValue(value), "") <> "" Then Return True
        Next

        Return False

    End Function

    ''' <summary>
    ''' Decides from the first tag byte alone whether the &amp;H20 bit is present, as reported by
    ''' ContainsBits; BER-TLV uses that bit to mark a constructed tag. E1 = 1110 0001 and FF carry
    ''' it, while 9F = 1001 1111 and 5F = 0101 1111 do not. The "xTag" prefix is removed by a
    ''' case-sensitive Replace first. An empty name yields no bytes, so FirstOrDefault supplies 0.
    ''' The mask is a Static local, created once and shared by every call.
    ''' </summary>
    Public Function IsConstructedTag(tagName As String) As Boolean
        Static mask As Byte = &H20
        Return HexToBytes(tagName.Replace("xTag", "")).FirstOrDefault.ContainsBits(mask)
    End Function

    ''' <summary>
    '''     Creates a BER-TLV formatted string (a single RawData element) from a dictionary of TLV objects.
    ''' </summary>
    ''' <param name="tags">TLV objects dictionary. The key contains the tag name and the value the tag value.</param>
    ''' <returns>BER-TLV formatted string.</returns>
    <Runtime.CompilerServices.Extension()>
    Public Function ToTlv(tags As solvodexDictionary) As String
        ' Writes each entry as tag, length and value in the dictionary's iteration order, e.g. key
        ' "xTag9F02" with value "000000001000" becomes "9F02" & "06" & "000000001000". Values must
        ' already be hex text, since nothing is converted.
        Dim sb As New System.Text.StringBuilder
        For Each tlvTag In tags
            ' A trailing byte that ParseTags returns as EndByte is no tag and is not written.
            If tlvTag.Key = "EndByte" Then Continue For
            ' Build and append the full TLV element for this tag to the result
            sb.Append(SanitizeTlvTag(tlvTag.Key))
            ' Integer division: a value with an odd number of hex characters is written with the
            ' lower byte count, and a Nothing value fails on Length.
            sb.Append(GetBerTlvLength(tlvTag.Value.Length \ 2))
            sb.Append(tlvTag.Value)
        Next
        ToTlv = sb.ToString()
    End Function

    ''' <summary>
    '''     Sanitizes a tag name string into a plain BER-TLV tag name.
    ''' </summary>
    ''' <param name="tag">Tag name string to sanitize.</param>
    ''' <returns>Sanitized tag name.</returns>
    Private Function SanitizeTlvTag(tag As String) As String

        ' Replace is ordinal and case-sensitive, so "xtag9F02" keeps its prefix; every "xTag"
        ' occurrence is removed, not only a leading one.
        tag = tag.Replace("xTag", "")
        ' Everything from the first underscore on is dropped, so differently named keys such as
        ' "xTag9F06_2" and "xTag9F06" both produce "9F06".
        If tag.Contains("_") Then
            Return tag.Substring(0, tag.IndexOf("_"))
        End If
        Return tag
    End Function

    ''' <summary>
    '''     Composes a BER-TLV length part (RawData element) from an integer value.
    ''' </summary>
    ''' <param name="length">Integer value to convert.</param>
    ''' <returns>Hex string with the BER-TLV length part (RawData element).</returns>
    Private Function GetBerTlvLength(length As Integer) As String
        ' X2 gives at least two upper-case hex digits and more as needed, e.g. 0 gives "00" and
        ' 300 gives "12C".
        Dim temp As String = length.ToString("X2")
        ' Pads to whole bytes, so "12C" becomes "012C".
        If temp.Length Mod 2 <> 0 Then temp = "0" & temp

        ' Up to 127 the short form is the bare byte, e.g. 6 gives "06" and 127 gives "7F". Above
        ' 127, a byte of &H80 plus the byte count is put in front: 128 gives "80" and then "8180",
        ' and 300 gives "012C" and then "82012C".
        If length > 127 Then
            ' For values > 127 an extended length is necessary --> octets = bits / 8
            Dim octets As Integer = temp.Length \ 2
            temp = CInt(&H80 Or octets).ToString("X2") & temp
        End If

        Return temp
    End Function

#End Region

    ''' <summary>
    ''' Resolves a card AID string to a brand record by testing, in the listed order, whether it
    ''' starts with each known AID constant, so trailing characters after a known AID still match.
    ''' StartsWith is a .NET call and stays case-sensitive even under Option Compare Text; a Nothing
    ''' argument fails on the first test. Unmatched input throws rather than returning Nothing.
    ''' </summary>
    Public Function AID(AIDString As String) As clsAID
        ' Static locals in a module function are initialised once and then reused, so every call
        ' for the same brand returns the same object. A caller that changes it, for example
        ' through AddParams, changes it for all later callers. Arguments are RID, PIX, group name,
        ' recommended name, credit, debit, common-debit and an optional kernel.
        Static aidAmex As New clsAID(RID_Amex, PIX_Amex, Amex, Amex, True, False, False)
        Static aidDiscoverZip As New clsAID(RID_DiscoverZIP, PIX_DiscoverZIP, Discover, Discover, True, False, False)
        Static aidDiscoverDpas As New clsAID(RID_Discover, PIX_DiscoverDPAS, Discover, Discover, True, False, False)
        Static aidDiscoverCommonDebit As New clsAID(RID_Discover, PIX_DiscoverUSCommonDebit, Discover, DiscoverUSCommonDebit, False, True, True)
        Static aidJcb As New clsAID(RID_JCB, PIX_JCB, JCB, JCB, True, False, False)
        Static aidMasterCardCredit As New clsAID(RID_MC, PIX_MCCredit, MasterCard, MasterCard, True, False, False, MasterCardCredit_Kernel)
        Static aidMaestroInternational As New clsAID(RID_MC, PIX_MCMaestroInt, MasterCardInternationalMaestro, MasterCardInternationalMaestro, False, True, False, Maestro_Kernel)
        Static aidMaestroUS As New clsAID(RID_MC, PIX_MCMaestroUS, MasterCard, MasterCardUSMaestro, False, True, True, Maestro_Kernel)
        Static aidVisaCommonDebit As New clsAID(RID_VisaUSCommonDebit, PIX_VisaUSCommonDebit, Visa, VisaUSCommonDebit, False, True, True)
        Static aidVisa As New clsAID(RID_Visa, PIX_VisaCreditDebitInt, Visa, Visa, True, True, False)
        Static aidVisaElectron As New clsAID(RID_Visa, PIX_VisaElectron, Visa, VisaElectron, True, True, False)
        Static aidVisaInterlink As New clsAID(RID_Visa, PIX_VisaInterlink, Visa, VisaInterlink, False, True, False)
        Static aidInterac As New clsAID(RID_Interac, PIX_Interac, Interac, Interac, False, True, False)
        Static aidUnionPayCredit As New clsAID(RID_UnionPay, PIX_UnionPay & EXT_UnionPayCredit, UnionPayCredit, UnionPayCredit, True, False, False)
        Static aidUnionPayQuasiCredit As New clsAID(RID_UnionPay, PIX_UnionPay & EXT_UnionPayQuasiCredit, UnionPayQuasiCredit, UnionPayQuasiCredit, True, False, False)
        Static aidUnionPayDebit As New clsAID(RID_UnionPay, PIX_UnionPay & EXT_UnionPayDebit, UnionPayDebit, UnionPayDebit, False, True, False)
        Static aidUnionPayCommonDebit As New clsAID(RID_UnionPay, PIX_UnionPay & EXT_UnionPayUSCommonDebit, UnionPayUSCommonDebit, UnionPayUSCommonDebit, False, True, True)
        Static aidDnaSharedDebit As New clsAID(RID_DNASharedDebit, PIX_DNASharedDebit, DNASharedDebit, DNASharedDebit, False, True, True)

        ' Select Case True takes the first true case. With the current constants no AID is a
        ' prefix of another, but a shorter AID added above a longer one that begins with it would
        ' capture the longer one's matches.
        Select Case True
            Case AIDString.StartsWith(AID_Amex) : AID = aidAmex
            Case AIDString.StartsWith(AID_DiscoverZIP) : AID = aidDiscoverZip
            Case AIDString.StartsWith(AID_DiscoverDPAS) : AID = aidDiscoverDpas
            Case AIDString.StartsWith(AID_DiscoverUSCommonDebit) : AID = aidDiscoverCommonDebit
            Case AIDString.StartsWith(AID_JCB) : AID = aidJcb
            Case AIDString.StartsWith(AID_MasterCardCredit) : AID = aidMasterCardCredit
            Case AIDString.StartsWith(AID_MasterCardInternationalMaestro) : AID = aidMaestroInternational
            Case AIDString.StartsWith(AID_MasterCardUSMaestro) : AID = aidMaestroUS
            Case AIDString.StartsWith(AID_VisaUSCommonDebit) : AID = aidVisaCommonDebit
            Case AIDString.StartsWith(AID_VisaCreditDebitInternational) : AID = aidVisa
            Case AIDString.StartsWith(AID_VisaElectron) : AID = aidVisaElectron
            Case AIDString.StartsWith(AID_VisaInterlink) : AID = aidVisaInterlink
            Case AIDString.StartsWith(AID_Interac) : AID = aidInterac
            Case AIDString.StartsWith(AID_UnionPayCredit) : AID = aidUnionPayCredit
            Case AIDString.StartsWith(AID_UnionPayQuasiCredit) : AID = aidUnionPayQuasiCredit
            Case AIDString.StartsWith(AID_UnionPayDebit) : AID = aidUnionPayDebit
            Case AIDString.StartsWith(AID_UnionPayUSCommonDebit) : AID = aidUnionPayCommonDebit
            Case AIDString.StartsWith(AID_DNASharedDebit) : AID = aidDnaSharedDebit
            Case Else
                Throw New Exception(String.Format("Unsupported AID ({0})", AIDString))
        End Select
    End Function

    ''' <summary>
    ''' Chooses one of three tag values that may each hold an AID and resolves it through AID.
    ''' Returns Nothing only when all three are Nothing or empty; otherwise an unrecognised choice
    ''' throws inside AID.
    ''' </summary>
    Public Function GetAID_IfNotEmpty(Tag4F As String, Tag9F06 As String, Tag84 As String) As clsAID
        If {Tag4F, Tag9F06, Tag84}.All(AddressOf IsNullOrEmpty) Then
            Return Nothing
        Else
            ' The longest value wins. OrderByDescending is stable, so on equal lengths Tag4F beats
            ' Tag9F06, which beats Tag84, and Nothing (a null length) sorts last. Example: Tag4F
            ' "A0000000031010", Tag9F06 "" and Tag84 "A000000003101001" pick Tag84, which still
            ' matches Visa by prefix.
            Return AID(Nz({Tag4F, Tag9F06, Tag84}.OrderByDescending(Function(s) s?.Length).First, ""))
        End If
    End Function

    ' Return a regular BER-TLV length --> http://www.itu.int/rec/T-REC-X.690-200811-I/en

#Region ":)"

    ''' <summary>
    ''' Holder for one public key: RID, key index, modulus, exponent and checksum as strings,
    ''' exposed to the dictionary helpers through IymwDictionary with ListType Fields.
    ''' </summary>
    Public Class clsCAPK
        Implements IymwDictionary

        Public RID As String
        Public PKIndex As String
        Public Modulus As String
        Public Exponent As String
        Public Checksum As String
        Public Property AdditionalParameters As solvodexDictionary = Nothing Implements IymwDictionary.AdditionalParameters
        Public Property ListType As solvodexDictionary.EnumListTypes = solvodexDictionary.EnumListTypes.Fields Implements IymwDictionary.ListType
        Sub New()

        End Sub
        ''' <summary>
        ''' The positional order is rid, pkIndex, checksum, exponent, modulus, which differs from
        ''' the field order, so positional callers must pass checksum before exponent and modulus.
        ''' </summary>
        Sub New(rid As String, pkIndex As String, checksum As String, exponent As String, modulus As String)
            Me.RID = rid
            Me.PKIndex = pkIndex
            Me.Modulus = modulus
            Me.Exponent = exponent
            Me.Checksum = checksum
        End Sub

    End Class

    ''' <summary>
    ''' Root of the certificate-parameter chain, holding terminal-wide settings in public fields,
    ''' plus the IymwDictionary members that the derived constructors rely on when they copy an
    ''' instance through ToDictionary and ToClass.
    ''' </summary>
    Public Class clsCertParams_Base
        Implements IymwDictionary

        Public Property ListType As solvodexDictionary.EnumListTypes = solvodexDictionary.EnumListTypes.Fields Implements IymwDictionary.ListType
        Public Property AdditionalParameters As solvodexDictionary = Nothing Implements IymwDictionary.AdditionalParameters

        Public AddtlTermCap As String
        Public CurrCode As String
        Public DefaultDDOL As String
        Public TargetRSPercent As Int16
        Public RSThreshold As Integer
        Public MaxTargetRSPercent As Int16
        Public AllowFallback As Boolean
        Public AllowPartialMatch As Boolean
        Public FloorLimit As Integer
        Public TerminalRiskManagement As String
        Public AllowPinByPass As Boolean

        Sub New()
        End Sub
        ''' <summary>
        ''' Assigns each argument to its field: currentCode goes to CurrCode and
        ''' additionallTerminalCapabilities to AddtlTermCap. AllowPinByPass has no parameter and
        ''' stays False.
        ''' </summary>
        Sub New(additionallTerminalCapabilities As String,
                currentCode As String,
                defaultDdol As String,
                targetRsPercent As Int16,
                rsThreshold As Integer,
                maxTargetRsPercent As Int16,
                terminalRiskManagement As String,
                allowFallback As Boolean,
                allowPartialMatch As Boolean,
                floorLimit As Integer)

            Me.CurrCode = currentCode
            Me.DefaultDDOL = defaultDdol
            Me.AddtlTermCap = additionallTerminalCapabilities
            Me.TargetRSPercent = targetRsPercent
            Me.RSThreshold = rsThreshold
            Me.MaxTargetRSPercent = maxTargetRsPercent
            Me.TerminalRiskManagement = terminalRiskManagement
            Me.AllowFallback = allowFallback
            Me.AllowPartialMatch = allowPartialMatch
            Me.FloorLimit = floorLimit
        End Sub


    End Class

    ''' <summary>
    ''' Adds per-brand values to the base settings: acquirer, candidate-list flag, default TDOL,
    ''' TTQ, primary and secondary AVN, and the three contact action codes.
    ''' </summary>
    Public Class clsCertParams_CardBrand
        Inherits clsCertParams_Base

        ''' <summary>
        ''' In this declaration the trailing As String types DefaultTDOL, TTQ, AVN_Primary and
        ''' AVN_Secondary together; only ModifyCandidateList is Boolean.
        ''' </summary>
        Public AcquirerID As String, ModifyCandidateList As Boolean, DefaultTDOL, TTQ, AVN_Primary, AVN_Secondary As String
        Public TACDefault, TACDenial, TACOnline As String

        Sub New()
            MyBase.New()
        End Sub

        Sub New(certParamsBase As clsCertParams_Base,
                acquirerID As String,
                modifyCandidateList As Boolean,
                defaultTdol As String,
                ttq As String,
                avnPrimary As String,
                avnSecondary As String,
                tacDefault As String,
                tacDenial As String,
                tacOnline As String)
            MyBase.New()
            ' Copies the base instance's members onto Me first and only then assigns the brand
            ' arguments, so those arguments take precedence; a Nothing base leaves the base fields
            ' at their defaults.
            If certParamsBase IsNot Nothing Then certParamsBase.ToDictionary.ToClass(Of clsCertParams_CardBrand)(Me)
            Me.AcquirerID = acquirerID
            Me.ModifyCandidateList = modifyCandidateList
            Me.DefaultTDOL = defaultTdol
            Me.TTQ = ttq
            Me.AVN_Primary = avnPrimary
            Me.AVN_Secondary = avnSecondary
            Me.TACDefault = tacDefault
            Me.TACDenial = tacDenial
            Me.TACOnline = tacOnline
        End Sub

    End Class


    '''<remarks>Contactless reads must support 07 Contactless EMV/MCHIP and 91 Contactless Magnetic Stripe</remarks>
    Public Class clsCertParams
        Inherits clsCertParams_CardBrand

        ''' <summary>
        ''' Full per-application configuration, adding contact support, scheme and flow numbers and
        ''' the contactless limits and action codes to the brand values; clsAID inherits from it.
        ''' </summary>
        Public SupportsEMVContact As Boolean
        Public SupportsEMVContactless As Boolean
        Public TermCap As String
        Public ApplicationFlow As Integer
        Public TransactionScheme As Integer
        Public AllowSelection As Boolean

        ''' <summary>
        ''' Contactless amounts and action codes as strings; when contactless support is off, the
        ''' constructor zero-fills the limits and action codes but keeps CtlsTermCap and
        ''' CtlsNoCVMReqCVMCap as passed.
        ''' </summary>
        Public CtlsFloorLimit As String
        Public CtlsTRNLimit As String
        Public CtlsCVMLimit As String
        Public CtlsTACDefault As String
        Public CtlsTACDenial As String
        Public CtlsTACOnline As String
        Public CtlsTermCap As String
        Public CtlsNoCVMReqCVMCap As String

        Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' Single constructor behind the three public overloads, which differ only in what they
        ''' pass for allowSelection, scheme, flow and the contactless values.
        ''' </summary>
        Private Sub New(certParamsCardBrand As clsCertParams_CardBrand,
                terminalCapabilities As String,
                supportsEmvContact As Boolean,
                allowSelection As Boolean,
                transactionScheme As Integer,
                applicationFlow As Integer,
                supportsEmvContactless As Boolean,
                ctlsFloorLimit As String,
                ctlsTransactionLimit As String,
                ctlsCvmLimit As String,
                ctlsTacDefault As String,
                ctlsTacDenial As String,
                ctlsTacOnline As String,
                ctlsTerminalCapabilities As String,
                Optional ctlsNoCvmReqCvmCap As String = "")

            MyBase.New()
            ' Same copy-then-override order as clsCertParams_CardBrand: the brand and base values
            ' arrive first, and the arguments below replace them.
            If certParamsCardBrand IsNot Nothing Then certParamsCardBrand.ToDictionary.ToClass(Of clsCertParams)(Me)
            Me.TermCap = terminalCapabilities
            Me.SupportsEMVContact = supportsEmvContact
            Me.AllowSelection = allowSelection
            Me.TransactionScheme = transactionScheme
            Me.ApplicationFlow = applicationFlow

            Me.SupportsEMVContactless = supportsEmvContactless
            Me.CtlsFloorLimit = ctlsFloorLimit
            Me.CtlsTRNLimit = ctlsTransactionLimit
            Me.CtlsCVMLimit = ctlsCvmLimit
            Me.CtlsTACDefault = ctlsTacDefault
            Me.CtlsTACDenial = ctlsTacDenial
            Me.CtlsTACOnline = ctlsTacOnline
            Me.CtlsTermCap = ctlsTerminalCapabilities
            Me.CtlsNoCVMReqCVMCap = ctlsNoCvmReqCvmCap

            ' Each zero-filled value keeps its original length, e.g. "000000002500" becomes
            ' "000000000000" and "D84004A800" becomes "0000000000"; an empty string stays empty.
            If supportsEmvContactless = False Then
                Me.CtlsTACDefault = New String("0"c, ctlsTacDefault.Length)
                Me.CtlsTACDenial = New String("0"c, ctlsTacDenial.Length)
                Me.CtlsTACOnline = New String("0"c, ctlsTacOnline.Length)
                Me.CtlsFloorLimit = New String("0"c, ctlsFloorLimit.Length)
                Me.CtlsTRNLimit = New String("0"c, Me.CtlsTRNLimit.Length)
                Me.CtlsCVMLimit = New String("0"c, ctlsCvmLimit.Length)

            End If
        End Sub
        ''' <summary>
        ''' Contact-only configuration with AllowSelection chosen by the caller; scheme and flow are
        ''' 0, contactless is off and every contactless string is empty.
        ''' </summary>
        Public Sub New(certParamsCardBrand As clsCertParams_CardBrand,
                terminalCapabilities As String,
                supportsEmvContact As Boolean,
                allowSelection As Boolean)
            MyClass.New(certParamsCardBrand, terminalCapabilities, supportsEmvContact, allowSelection, 0, 0, False, "", "", "", "", "", "", "", "")
        End Sub
        ''' <summary>
        ''' Contact-only configuration with scheme and flow; AllowSelection is False and the
        ''' contactless values are empty.
        ''' </summary>
        Public Sub New(certParamsCardBrand As clsCertParams_CardBrand,
                terminalCapabilities As String,
                supportsEmvContact As Boolean,
                transactionScheme As Integer,
                applicationFlow As Integer)
            MyClass.New(certParamsCardBrand, terminalCapabilities, supportsEmvContact, False, transactionScheme, applicationFlow, False, "", "", "", "", "", "", "", "")

        End Sub
        ''' <summary>
        ''' The only public overload that turns contactless on; it passes the limits and codes
        ''' through unchanged and sets AllowSelection to False.
        ''' </summary>
        Public Sub New(certParamsCardBrand As clsCertParams_CardBrand,
                terminalCapabilities As String,
                supportsEmvContact As Boolean,
                transactionScheme As Integer,
                applicationFlow As Integer,
                ctlsFloorLimit As String,
                ctlsTransactionLimit As String,
                ctlsCvmLimit As String,
                ctlsTacDefault As String,
                ctlsTacDenial As String,
                ctlsTacOnline As String,
                ctlsTerminalCapabilities As String,
                Optional ctlsNoCvmReqCvmCap As String = "")
            MyClass.New(certParamsCardBrand, terminalCapabilities, supportsEmvContact, False, transactionScheme, applicationFlow, True, ctlsFloorLimit, ctlsTransactionLimit, ctlsCvmLimit, ctlsTacDefault, ctlsTacDenial, ctlsTacOnline, ctlsTerminalCapabilities, ctlsNoCvmReqCvmCap)
        End Sub
    End Class

    ''' <summary>
    ''' Tag names as hex strings without the "xTag" prefix, the same form that SanitizeTlvTag
    ''' produces. Each array is a public field rather than a constant, so any caller can change its
    ''' contents at run time.
    ''' </summary>
    Public RequiredTags_FD_Auth() As String =
    {
        "82", "95", "9A", "9C", "5F24", "5F2A", "5F34", "9F02", "9F03", "9F09", "9F1A", "9F1E", "9F26", "9F27", "9F33", "9F34", "9F35", "9F36", "9F37", "9F39", "9F41", "9F53", "84", "9F10", "9F66", "9F6E", "9F06", "9F07"
    }

    Public RequiredTags_FD_Settlement() As String =
    {
        "4F", "50", "9F12", "9F40", "9F07", "9F0D", "9F0E", "9F0F", "9F11", "5A", "9F21", "9B"
    }

    Public RequiredTags_Omaha() As String =
    {
        "4F", "82", "84", "95", "9A", "9C", "5F24", "5F2A", "5F30", "5F34",
        "9F02", "9F03", "9F06", "9F07", "9F09", "9F10", "9F1A", "9F1E", "9F26", "9F27", "9F33", "9F34",
        "9F35", "9F36", "9F37", "9F39",
        "9F41", "9F53", "9F6E"
    }

    Public RequiredTags_TSYS_Auth() As String =
    {
        "DF79", "DF78", "9F40", "9F02", "9F03", "9F26", "4F", "9F06", "82",
        "9F36", "9F34", "9F27", "9F39", "9F33", "9F1A", "9F35", "95", "5F2A", "9A", "9B",
        "9F21", "9C", "9F37", "5F2D", "5F34", "84", "9F10"
    }

    Public RequiredTags_TSYS_Settlement() As String =
    {
        "9C", "9A", "95", "5F2A", "9F36", "82", "9F26",
        "9F37", "9F10", "9F27", "9F33", "5F34", "91", "9F34", "72"
    }

    ''' <summary>
    ''' The following tags are all provided via Constructed TLV Serial Interface.
    ''' </summary>
    Public ConstructedTags_IDTech() As String =
    {
        "E1",       'Constructed TLV format payload
        "FFEE01",   'Serial Number of EMV Kernel
        "FF8105",   'kernerl   EMV level 1 kernel version
        "FF8106"    'platform  OS revision version
    }

#End Region

End Module
