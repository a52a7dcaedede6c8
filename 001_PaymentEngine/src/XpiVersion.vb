' Parses, compares and formats XPI version strings such as 02.15b, with an optional numeric suffix
' after a hyphen. Equality, hashing and every ordering operator use only major, minor and the
' lower-cased build letter. The letter's case and the suffix therefore never affect comparisons.
' Option Compare Text makes the letter range checks case-insensitive.
Option Compare Text

Imports System.Text.RegularExpressions
Imports ralroRex

Namespace PaymentEngine
Public Structure XpiVersion

	Private MajorVersion, MinorVersion As Int32
	Private BuildLetter As String
	Private BuildLetterUppercase As Boolean
	Private BuildDate As String

	Private Shared ValidFormat As String = "^[0-9]{2,4}.[0-9]{2}[a-zA-Z]{1}(-[0-9]{0,8})?$"
	Public Sub New(ByVal Version As String)
		Try
			' A regex mismatch or any other parsing failure ends in the single "Invalid: XPI
			' Version Format" exception.
			If Not Regex.IsMatch(Version, ValidFormat) Then Throw New Exception
			' E.g. 02.15B-7 splits into 02, 15B and 7: major 2, minor 15, letter b, uppercase flag
			' set, suffix 7.
			Dim Components() = Version.Split("."c, "-"c)
			Me.MajorVersion = NzInt(Components(0), 0)
			Me.MinorVersion = NzInt(Components(1).xLeft(2), 0)
			Me.BuildLetter = Nz(Components(1).xRight(1).ToLower(), "a")
			' The original case is kept only so that ToString can reproduce it.
			Me.BuildLetterUppercase = Char.IsUpper(Components(1).xRight(1))
			Me.BuildDate = If((Components.Length >= 3), Components(2), "")
			If BuildLetter < "a" OrElse BuildLetter > "z" Then
				Throw New Exception
			End If
		Catch ex As Exception
			Throw New Exception($"Invalid: XPI Version Format ({Me.BuildLetter})")
		End Try
	End Sub
	Public Sub New(ByVal MajorVersion As Int32, ByVal MinorVersion As Int32, ByVal BuildLetter As Char)
		' This constructor sets no suffix and leaves the uppercase flag False, so ToString prints
		' the letter in lower case.
		BuildLetter = Char.ToLower(BuildLetter)
		If BuildLetter < "a" OrElse BuildLetter > "z" Then
			Throw New ArgumentOutOfRangeException($"Invalid: BuildLetter ({BuildLetter})")
		End If
		Me.MajorVersion = MajorVersion
		Me.MinorVersion = MinorVersion
		Me.BuildLetter = BuildLetter
	End Sub

	Public Shared Operator <(ByVal XPIVersion1 As XpiVersion, ByVal XPIVersion2 As XpiVersion) As Boolean
		' Fields decide in order major, minor, letter; e.g. 02.15c < 02.16a because the minor
		' number is compared before the letter.
		If XPIVersion1.Equals(XPIVersion2) Then Return False
		If XPIVersion1.MajorVersion < XPIVersion2.MajorVersion Then Return True
		If XPIVersion1.MajorVersion = XPIVersion2.MajorVersion AndAlso XPIVersion1.MinorVersion < XPIVersion2.MinorVersion Then Return True
		If XPIVersion1.MajorVersion = XPIVersion2.MajorVersion AndAlso XPIVersion1.MinorVersion = XPIVersion2.MinorVersion AndAlso XPIVersion1.BuildLetter < XPIVersion2.BuildLetter Then
			Return True
		Else
			Return False
		End If
	End Operator
	Public Shared Operator >(ByVal XPIVersion1 As XpiVersion, ByVal XPIVersion2 As XpiVersion) As Boolean
		' Greater means neither equal nor less, so the three outcomes never overlap.
		Return Not XPIVersion1.Equals(XPIVersion2) AndAlso Not XPIVersion1 < XPIVersion2
	End Operator
	Public Shared Operator =(ByVal XPIVersion1 As XpiVersion, ByVal XPIVersion2 As XpiVersion) As Boolean
		Return XPIVersion1.Equals(XPIVersion2)
	End Operator
	Public Shared Operator <>(ByVal XPIVersion1 As XpiVersion, ByVal XPIVersion2 As XpiVersion) As Boolean
		Return Not XPIVersion1.Equals(XPIVersion2)
	End Operator
	Public Shared Operator >=(ByVal XPIVersion1 As XpiVersion, ByVal XPIVersion2 As XpiVersion) As Boolean
		Return XPIVersion1.Equals(XPIVersion2) OrElse XPIVersion1 > XPIVersion2
	End Operator
	Public Shared Operator <=(ByVal XPIVersion1 As XpiVersion, ByVal XPIVersion2 As XpiVersion) As Boolean
		Return XPIVersion1.Equals(XPIVersion2) OrElse XPIVersion1 < XPIVersion2
	End Operator

	Public Overrides Function ToString() As String
		Return $"{Me.MajorVersion.PadWithZeroesToLength(2)}.{Me.MinorVersion.PadWithZeroesToLength(2)}{If(Me.BuildLetterUppercase, Me.BuildLetter.ToUpper(), Me.BuildLetter)}{If(Not Me.BuildDate.IsNullOrWhiteSpace(), $"-{Me.BuildDate}", "")}"
	End Function
	Public Overrides Function Equals(obj As Object) As Boolean
		If TypeOf obj Is XpiVersion Then
			Dim Other = DirectCast(obj, XpiVersion)
			' The letter's case and the suffix are ignored, so 02.15B-7 equals 02.15b.
			Return (Me.MajorVersion = Other.MajorVersion AndAlso Me.MinorVersion = Other.MinorVersion AndAlso Me.BuildLetter = Other.BuildLetter)
		End If
		Return False
	End Function
	Public Overrides Function GetHashCode() As Int32
		' Hashes the same three fields that Equals compares, so equal versions hash alike.
		Return Me.MajorVersion.GetHashCode() Xor Me.MinorVersion.GetHashCode() Xor Me.BuildLetter.GetHashCode()
	End Function

End Structure
End Namespace
