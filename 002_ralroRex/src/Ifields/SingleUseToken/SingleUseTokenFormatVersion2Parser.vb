' Turns a version-2 single-use token string into a SingleUseToken object. The layout is the same
' as version 1, except that a numeric client-side encryption key index comes right after the
' version. That extra field pushes every later field one position to the right. The base class
' factory runs IsValidFormat on the metadata before returning this parser, so Parse reads fields
' by fixed index.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace Ifields.SingleUseToken
Public Class SingleUseTokenFormatVersion2Parser
    Inherits SingleUseTokenParser

    Friend Sub New(token As String)
        MyBase.New(token)
    End Sub
    ''' <summary>
    ''' Example: in "sut_02_7_cc_p_q_01_..." the key index is 7, and "cc" brings 2 extra parts, with
    ''' p and q at indices 4 and 5. The environment code then lands at 4 + 2 = 6. For "ach" there
    ''' are no extra parts, so it would be at index 4.
    ''' </summary>
    Public Overrides Function Parse() As SingleUseToken
        Dim maskedTokenParts = Me.Token.Split(";")
        Dim unmaskedPart = maskedTokenParts.Last
        Dim metaDataParts = unmaskedPart.Split("_")

        Dim suToken As New SingleUseToken
        suToken.MaskedData = String.Join(";", maskedTokenParts.Take(maskedTokenParts.Length - 1))
        suToken.FormatVersion = SingleUseTokenParser.ParseTokenFormatVersion(metaDataParts(1), 2)
        ' The regex only requires "[0-9]*" here, so an empty segment such as "sut_02__cc..."
        ' passes validation. It then fails TryParse at this step and throws a FormatException.
        suToken.ClientSideEncryptionKeyIndex = ParseClientSideEncryptionKeyIndex(metaDataParts(2))
        suToken.TokenDataType = ParseTokenDataType(metaDataParts(3))

        Dim extraParts = suToken.TokenDataType.ExtraDataPartsCount()
        suToken.TokenDataTypeSpecificData = metaDataParts.Skip(4).Take(extraParts)

        'Next 4 are Common Fields.
        suToken.DataEnvironment = ParseDataEnvironment(metaDataParts(4 + extraParts))
        suToken.CreatedDate = ParseCreatedDate(metaDataParts(5 + extraParts))
        suToken.TimeToLive = ParseTtl(metaDataParts(6 + extraParts))
        suToken.AwsRegion = metaDataParts(7 + extraParts).Rot(13)
        suToken.Guid = metaDataParts(8 + extraParts)
        suToken.Signature = metaDataParts(9 + extraParts)

        Return suToken
    End Function

    Private Function ParseClientSideEncryptionKeyIndex(cseKeyIndex As String) As Integer
        Dim index As Integer = 0
        If Not Integer.TryParse(cseKeyIndex, index) Then
            Throw New FormatException(String.Format("Invalid token client side encryption key index ({0})", cseKeyIndex))
        End If
        Return index
    End Function
    Private Function ParseDataEnvironment(dataEnvironmentCode As String) As EnumDataEnvironment
        Dim environmentCode As Integer = 0
        If Not Integer.TryParse(dataEnvironmentCode, environmentCode) Then
            Throw New FormatException(String.Format("Invalid data environment code ({0})", dataEnvironmentCode))
        End If
        Return MyBase.ParseTokenDataEnvironment(environmentCode)
    End Function

    ''' <summary>
    ''' Same rules as version 1: a literal "T" and "Z" around 8 and 6 digits, the Kind left
    ''' Unspecified, and any error rethrown as a FormatException.
    ''' </summary>
    Private Function ParseCreatedDate(createdDateAsIso8601 As String) As DateTime
        Try
            Return DateTime.ParseExact(createdDateAsIso8601, "yyyyMMddTHHmmssZ", CultureInfo.InvariantCulture, DateTimeStyles.None)
        Catch ex As Exception
            Throw New FormatException(String.Format("Could not parse token created date ({0})", createdDateAsIso8601))
        End Try
    End Function

    Private Function ParseTtl(ttl As String) As Integer
        Dim iTtl As Integer = 0
        If Not Integer.TryParse(ttl, iTtl) Then
            Throw New FormatException(String.Format("Invalid token ttl ({0})", ttl))
        End If
        Return iTtl
    End Function

    ''' <summary>
    ''' Differs from the version-1 pattern only by the "sut_02_" prefix and the "[0-9]*_" key-index
    ''' segment that follows it.
    ''' </summary>
    Protected Overrides Function IsValidFormat(tokenMetaData As String) As Boolean
        Return Regex.IsMatch(Trim(tokenMetaData), "sut_02_[0-9]*_[a-z_]*_0[1-3]_[0-9]{8}T[0-9]{6}Z_[0-9]{4}_[a-z0-9-]*_[a-f0-9]{32}_[a-f0-9]{64}")
    End Function
End Class
End Namespace
