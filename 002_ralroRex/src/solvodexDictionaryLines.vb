' Collects text as lines of at most 40 characters, each keyed by the line count when it was added,
' and joins them with CRLF for output; a function set by Localization beforehand translates both
' text and label.
Option Compare Text

Public Class solvodexDictionaryLines
    Inherits solvodexDictionary

#Region "MyLocalization"
    Private MyLocalization_Language As xGateway.Receipt.EnumLanguage
    Private MyLocalization_Function As Func(Of String, xGateway.Receipt.EnumLanguage, String)
#End Region

#Region "NEW"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "MAIN"
    Public Sub Localization(ByVal localizationLanguage As xGateway.Receipt.EnumLanguage, ByVal localizationFunction As Func(Of String, xGateway.Receipt.EnumLanguage, String))
        Me.MyLocalization_Language = localizationLanguage
        Me.MyLocalization_Function = localizationFunction
    End Sub
    Public Sub AddLine(ByVal text As String, Optional ByVal label As String = "", Optional ByVal center As Boolean = False)
        ' Empty text adds nothing, even when a label is given.
        If text = "" Then Exit Sub
        If Me.MyLocalization_Function IsNot Nothing Then
            text = Me.MyLocalization_Function.Invoke(text, Me.MyLocalization_Language)
            label = Me.MyLocalization_Function.Invoke(label, Me.MyLocalization_Language)
        End If
        text = label & text.Trim()
        If text.Length > 40 Then
            ' Chunks are taken 40 characters apart starting at position 1, and each goes back
            ' through AddLine without a label, so a set localization function is applied to it
            ' again.
            For i As Integer = 0 To solvodexCore.NzInt(solvodexCore.NzDec_RoundUp(text.Length / 40, 0, 0D), 0) - 1
                Me.AddLine(text.xMid(i * 40 + 1, 40))
            Next
            Exit Sub
        End If
        ' Centering pads the left by half the free width, e.g. a 10-character line gets (40 - 10)
        ' \ 2 = 15 spaces.
        If center AndAlso text.Length < 40 Then text = "".PadLeft((40 - text.Length) \ 2) & text
        Me.Add(Count.ToString, text)
    End Sub
#End Region

#Region "OVERRIDES"
    Public Overrides Function ToString() As String
        Return Values.ToArray.ToJoin(vbCrLf)
    End Function
#End Region

End Class
