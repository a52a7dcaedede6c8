''' <summary>
''' The control characters the device protocols frame their messages with.
''' </summary>
Public Module solvodexConstants
    Public Const STX As String = ChrW(&H2)
    Public Const ETX As String = ChrW(&H3)
    ''' <summary>The field separator as text and as a Char.</summary>
    Public Const FS As String = ChrW(&H1C)
    Public Const FS_c As Char = ChrW(&H1C)
    Public Const CharFS As Char = ChrW(&H1C)
    ''' <summary>The record separator.</summary>
    Public Const RS_c As Char = ChrW(&H1E)
End Module

''' <summary>
''' Control characters, qualified (xControlCodes.FS).
''' </summary>
Public NotInheritable Class xControlCodes
    Public Const FS As Char = ChrW(&H1C)
End Class

''' <summary>
''' Control bytes, qualified (HexConstant.ACK), as a device sends them.
''' </summary>
Public NotInheritable Class HexConstant
    Public Const EOT As Byte = &H4
    Public Const ACK As Byte = &H6
    Public Const NAK As Byte = &H15
End Class
