Option Compare Text
Option Infer Off : Option Strict Off : Option Explicit On
Imports ralroRex.xEMV.tlv
Imports ralroRex.xISO8583
Imports ralroRex.xKeys
Imports ralroRex.xUtil

Namespace xGateway
Partial Public Class Receipt
    Inherits xGatewayBaseReportResult

#Region "Public Properties"

    Public Property xID As String
    Public Property xResult As String
    Public Property xError As String
    Public Property xCommandString As String

    Public Property xHeader1 As String
    Public Property xHeader2 As String
    Public Property xHeader3 As String
    Public Property xHeader4 As String
    Public Property xHeader5 As String
    Public Property xHeader6 As String
    Public Property xHeader7 As String

    Public Property xMID As String
    Public Property xTID As String

    Public Property xEndorse1 As String
    Public Property xEndorse2 As String
    Public Property xEndorse3 As String
    Public Property xEndorse4 As String
    Public Property xEndorse5 As String
    Public Property xEndorse6 As String

    Public Property xFooter1 As String
    Public Property xFooter2 As String
    Public Property xFooter3 As String
    Public Property xFooter4 As String
    Public Property xFooter5 As String
    Public Property xFooter6 As String
    Public Property xFooter7 As String

    Public Property xTrace As String
    Public Property xRetrievalRefNum As String
    Public Property xServiceCode As String

    Public Property xAIDName As String
    Public Property xAID As String
    Public Property xTVR As String
    Public Property xIAD As String
    Public Property xTSI As String

    Public Property xAvsResult As String = ""
    Public Property xAvsResultCode As String = ""
    Public Property xCvvResult As String = ""
    Public Property xCvvResultCode As String = ""

    Public Property xDeviceAuthURL As String = ""
    Public Property xInternalID As String = ""

    Public Property xRemainingBalanceEBTFS As String = ""
    Public Property xRemainingBalanceEBTCB As String = ""
    Public Property xRemainingBalanceEBTW As String = ""

    Public Enum EnumLanguage
        en_US
        fr_CA
    End Enum

    <xEnumAsString()> Public Property xLanguage As EnumLanguage

    Public Property xCVM As String = ""

#End Region 'Public Properties	

#Region "Public ReadOnly Properties"

    ''' <summary>
    ''' Gets the Cardholder Verification Method (CVM) Used. This function attempts to return the CVM from
    ''' this object by returning xCVM, then xCVMResult, then EnumCVM.Unknown.
    ''' </summary>
    <xEnumAsString()> Public Property CVM As xEMV.EnumCVM
        Get
            ' Setting CVM writes only xCVMResult, so a non-empty xCVM still takes precedence when
            ' it is read back.
            If xCVM <> "" Then
                Return xCVM.ToEnumItem(Of xEMV.EnumCVM)
            ElseIf xCVMResult <> "" Then 'If CVM is not set, attempt CVMResult
                ' Spaces are removed so that multi-word result text can match an enum item name.
                Return xCVMResult.Replace(" ", "").ToEnumItem(Of xEMV.EnumCVM)
            End If

            ' Reached only when both xCVM and xCVMResult are empty.
            Return xEMV.EnumCVM.Unknown
        End Get
        Set(value As xEMV.EnumCVM)
            xCVMResult = value.ToString
        End Set
    End Property

    ''' <summary>
    ''' Checks TAG8A (Field 55) and determines how authorization was performed by the Card/ICC or the Issuer
    ''' </summary>
    Public Function xTag8A_GetMode() As String
        'Checking only the beginning of the field, since
        ' the ASCII here may be 00, 0C, 20, 20, 5A, 10
        If If(xTag8A, "").StartsWith("30") OrElse If(xTag8A, "").StartsWith("31") Then Return "Issuer" Else Return "Card"
    End Function

    Public Function xTag9F39_GetEntryMethod() As String
        ' A Nothing tag is treated as blank, so the fallback checks below also apply when the tag
        ' is missing.
        Dim xEntryMode As String = Nz(xTag9F39, "")
        If xEntryMode = "" Then 'If blank use other fields
            ' This must come before the plain swipe check. If the two were swapped, a swipe on a
            ' terminal with capability "04" would never be reported as a fallback.
            If xMagstripe <> "" AndAlso xTerminalEntryCapability = "04" Then Return If(solvodexParse.solvodexParse.IsEMVServiceCode(xMagstripe), "Fallback ", "") & "Swipe"
            If xMagstripe <> "" Then Return "Swipe" 'Assume Swipe (S1 = Locked in Service Code Mode, Track Read)
            ' A card number counts as keyed only when there is no magstripe data.
            If xCardNum <> "" Then Return "Keyed"
            Return "Unknown Entry Mode"
        End If

        ' Under Option Compare Text these code matches ignore case.
        Select Case xEntryMode
            Case "01" : Return "Keyed"
            ' A fallback is reported only when the magstripe carries an EMV service code. Code
            ' "80" is always reported as a fallback.
            Case "02", "90" : Return If(solvodexParse.solvodexParse.IsEMVServiceCode(xMagstripe), "Fallback ", "") & "Swipe" 'S2 = Magstripe without ServiceCode field, but also EMV SC format.
            Case "05" : Return "Chip Read"
            Case "07" : Return "EMV Contactless"
            Case "80" : Return "Fallback Swipe"
            Case "91" : Return "MSD Contactless"
            Case Else : Return "Unknown Entry Mode"
        End Select
    End Function

#End Region 'Public ReadOnly Properties

End Class
End Namespace
