' Chooses and checks a format-specific parser for a single-use token string. Create reads the
' version from the metadata segment after the last ";" and builds the matching subclass. It
' rejects the token unless that subclass's IsValidFormat accepts the metadata. Fields are only
' extracted when the caller then calls Parse on the returned parser. Shared helpers map data-type
' and environment codes, and the extension module tells subclasses how many type-specific fields
' follow the data type. Option Compare Text makes string Select Case comparisons in this file
' case-insensitive.
Option Compare Text

Namespace Ifields.SingleUseToken
Public MustInherit Class SingleUseTokenParser
    Public MustOverride Function Parse() As SingleUseToken
    Protected MustOverride Function IsValidFormat(tokenMetaData As String) As Boolean

    Protected Property Token As String

    ''' <summary>
    ''' Checks run in a fixed order: blank input, the "sut_" prefix, the version number, a known
    ''' version, and finally that version's regex. Each failure throws a FormatException that
    ''' includes the whole token.
    ''' </summary>
    Public Shared Function Create(token As String) As SingleUseTokenParser
        If token.IsNullOrWhiteSpace() Then
            Throw New FormatException(String.Format("Invalid SUT ({0})", token))
        End If
        'The Token consists of two parts - One have the extracted data, and the second part is the meta data.
        'The metadata lives in the last part of the token
        Dim tokenMetadata = token.Split(";").LastOrDefault
        'Does the metadata include a format version identify?
        If Not tokenMetadata.StartsWith("sut_") Then
            Throw New FormatException(String.Format("Invalid SUT ({0})", token))
        Else
            ' Example: "sut_02_..." gives "02", which parses to 2 and selects the version-2
            ' parser. "sut_05_..." passes this step, but GetConcreteSingleUseTokenParser then
            ' throws.
            Dim formatVersion = GetTokenFormatVersion(tokenMetadata)
            Dim parser = GetConcreteSingleUseTokenParser(token, formatVersion)
            If Not parser.IsValidFormat(tokenMetadata) Then
                Throw New FormatException(String.Format("Invalid SUT Format ({0})", token))
            End If
            Return parser
        End If
    End Function

    Private Shared Function GetTokenFormatVersion(tokenMetadata As String) As Integer
        Dim tokenMetaDataParts = tokenMetadata.Split("_")
        If tokenMetaDataParts.Length < 2 Then
            Throw New FormatException("SUT format version not found")
        Else
            Return ParseTokenFormatVersion(tokenMetaDataParts(1))
        End If
    End Function

    ''' <summary>
    ''' TryParse leaves 0 when it fails, so non-numeric text and "0" are both reported as a missing
    ''' version. A value such as "-1" is returned here and rejected later by the version Select
    ''' Case.
    ''' </summary>
    Private Shared Function ParseTokenFormatVersion(tokenFormatVersion As String) As Integer
        Dim version As Integer = 0
        Integer.TryParse(tokenFormatVersion, version)
        If version = 0 Then
            Throw New FormatException("SUT format version not found")
        Else
            Return version
        End If
    End Function
    ''' <summary>
    ''' Same check as the one-argument overload; expectedFormatVersion only feeds the error message.
    ''' </summary>
    Protected Shared Function ParseTokenFormatVersion(tokenFormatVersion As String, expectedFormatVersion As Integer) As Integer
        Dim version As Integer = 0
        Integer.TryParse(tokenFormatVersion, version)
        If version = 0 Then
            Throw New FormatException(String.Format("SUT format version not found. Expected '{0}'", expectedFormatVersion))
        Else
            Return version
        End If
    End Function

    Private Shared Function GetConcreteSingleUseTokenParser(token As String, formatVersion As Integer) As SingleUseTokenParser
        Select Case formatVersion
            Case 1
                Return New SingleUseTokenFormatVersion1Parser(token)
            Case 2
                Return New SingleUseTokenFormatVersion2Parser(token)
            Case Else
                Throw New FormatException(String.Format("Invalid SUT Format Version ({0})", formatVersion))
        End Select
    End Function

    Public Sub New(token As String)
        Me.Token = token
    End Sub

    ''' <summary>
    ''' Lower-casing before matching means "CC" and "cc" both give CreditCard; any other code throws
    ''' an ArgumentException.
    ''' </summary>
    Protected Function ParseTokenDataType(dataType As String) As TokenDataType
        Select Case dataType.ToLower
            Case "cc"
                Return TokenDataType.CreditCard
            Case "cvv"
                Return TokenDataType.Cvv
            Case "ach"
                Return TokenDataType.CheckingAccount
            Case Else
                Throw New ArgumentException(String.Format("Invalid token data type ({0})", dataType))
        End Select
    End Function
    ''' <summary>
    ''' Subclasses pass the already-parsed integer, so "01" to "03" in the token map to PRD, DEV and
    ''' TST in that order.
    ''' </summary>
    Protected Function ParseTokenDataEnvironment(dataEnvironmentCode As Integer) As EnumDataEnvironment
        Select Case dataEnvironmentCode
            Case 1
                Return EnumDataEnvironment.PRD
            Case 2
                Return EnumDataEnvironment.DEV
            Case 3
                Return EnumDataEnvironment.TST
            Case Else
                Throw New ArgumentException(String.Format("Invalid token data type ({0})", dataEnvironmentCode))
        End Select
    End Function
End Class

Module TokenDataTypeExtensions
    <System.Runtime.CompilerServices.Extension()>
    Public Function ExtraDataPartsCount(tokenDataType As TokenDataType) As Integer
        Select Case tokenDataType
            Case TokenDataType.CreditCard
                Return 2
            Case Else
                Return 0
        End Select
    End Function
End Module
End Namespace
