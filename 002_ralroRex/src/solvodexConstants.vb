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
''' The bits of a byte, from the high bit (_10000000) down: value.ContainsBits(Bits._00100000).
''' </summary>
Public Enum Bits As Byte
    _10000000 = &H80
    _01000000 = &H40
    _00100000 = &H20
    _00010000 = &H10
    _00001000 = &H8
    _00000100 = &H4
    _00000010 = &H2
    _00000001 = &H1
End Enum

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
