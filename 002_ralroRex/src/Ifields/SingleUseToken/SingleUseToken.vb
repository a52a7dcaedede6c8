Namespace Ifields.SingleUseToken
''' <summary>
''' A single-use token as its parser reads it: the masked data before the last ";" and the metadata
''' segments after it.
''' </summary>
Public Class SingleUseToken
    Public Property MaskedData As String
    Public Property FormatVersion As Integer
    Public Property ClientSideEncryptionKeyIndex As Integer
    Public Property TokenDataType As TokenDataType
    Public Property TokenDataTypeSpecificData As IEnumerable(Of String)
    Public Property DataEnvironment As EnumDataEnvironment
    Public Property CreatedDate As DateTime
    Public Property TimeToLive As Integer
    Public Property AwsRegion As String
    Public Property Guid As String
    Public Property Signature As String
End Class
End Namespace
