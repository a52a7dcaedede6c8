' Turns a version-1 single-use token string into a SingleUseToken object. The text after the last
' ";" is the metadata, and Parse splits it on "_" into positional fields; every segment before it
' is kept as the masked data. The base class factory runs this class's IsValidFormat on the
' metadata before returning the parser, so Parse reads fields by fixed index without its own
' bounds checks.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace Ifields.SingleUseToken
Public Class SingleUseTokenFormatVersion1Parser
    Inherits SingleUseTokenParser

    Friend Sub New(token As String)
        MyBase.New(token)
    End Sub
    ''' <summary>
    ''' Field order is sut, version, data type, optional type-specific parts, environment, created
    ''' date, TTL, region, guid, signature. For example, with "sut_01_cc_p_q_02_..." the type "cc"
    ''' brings 2 extra parts, so p and q become the type-specific data and the environment code sits
    ''' at index 3 + 2 = 5. With "cvv" there are no extra parts, so the environment code is at index
    ''' 3.
    ''' </summary>
    Public Overrides Function Parse() As SingleUseToken
        Dim maskedTokenParts = Me.Token.Split(";")
        Dim unmaskedPart = maskedTokenParts.Last
        Dim metaDataParts = unmaskedPart.Split("_")

        Dim suToken As New SingleUseToken
        ' Rejoins every segment except the last, so the token "a;b;sut_..." gives "a;b".
        suToken.MaskedData = String.Join(";", maskedTokenParts.Take(maskedTokenParts.Length - 1))
        suToken.FormatVersion = SingleUseTokenParser.ParseTokenFormatVersion(metaDataParts(1), 1)
        suToken.TokenDataType = ParseTokenDataType(metaDataParts(2))

        Dim extraParts = suToken.TokenDataType.ExtraDataPartsCount()
        suToken.TokenDataTypeSpecificData = metaDataParts.Skip(3).Take(extraParts)

        'Next 4 are Common Fields.
        suToken.DataEnvironment = ParseDataEnvironment(metaDataParts(3 + extraParts))
        suToken.CreatedDate = ParseCreatedDate(metaDataParts(4 + extraParts))
        suToken.TimeToLive = ParseTtl(metaDataParts(5 + extraParts))
        ' The region is stored after going through Rot(13), not as it appears in the token.
        suToken.AwsRegion = metaDataParts(6 + extraParts).Rot(13)
        suToken.Guid = metaDataParts(7 + extraParts)
        suToken.Signature = metaDataParts(8 + extraParts)

        Return suToken
    End Function

    Private Function ParseFormatVersion(formatVersion As String) As Integer
        Dim version As Integer = 0
        If Not Integer.TryParse(formatVersion, version) Then
            Throw New FormatException(String.Format("Invalid format version ({0}). Expected '1'", formatVersion))
        End If
        Return version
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
    ''' ParseExact with invariant culture needs exactly 8 date digits, a literal "T", 6 time digits
    ''' and a literal "Z". DateTimeStyles.None leaves the result's Kind as Unspecified. Any failure
    ''' becomes a FormatException that carries only the raw text.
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
    ''' The pattern is unanchored, so a match anywhere in the trimmed metadata is enough. "[a-z_]*"
    ''' covers the data type plus any lowercase type-specific parts. The environment must be 01 to
    ''' 03, which matches the base class mapping. The TTL must be 4 digits, the guid 32 hex
    ''' characters and the signature 64 hex characters.
    ''' </summary>
    Protected Overrides Function IsValidFormat(tokenMetaData As String) As Boolean
        Return Regex.IsMatch(Trim(tokenMetaData), "sut_01_[a-z_]*_0[1-3]_[0-9]{8}T[0-9]{6}Z_[0-9]{4}_[a-z0-9-]*_[a-f0-9]{32}_[a-f0-9]{64}")
    End Function
End Class
End Namespace
