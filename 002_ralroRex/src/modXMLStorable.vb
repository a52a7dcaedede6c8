Imports System.IO
Imports System.Reflection

''' <summary>
''' Objects kept in an XML file with one element per public field and property (those marked
''' xNonSerialized, read-only ones and delegates aside). Text, numbers, booleans, dates and enums
''' are written as text, anything else as JSON.
''' </summary>
Public Module modXMLStorable

    ''' <summary>
    ''' Settings that load themselves from such a file.
    ''' </summary>
    Public MustInherit Class SettingsBaseV2
        ''' <summary>A missing file leaves the defaults.</summary>
        Public Sub Load(fileName As String)
            ' Passes Me, so LoadXml reflects over the derived class's runtime type and fills the
            ' members that subclass declares as well as inherited ones.
            LoadXml(Me, fileName)
        End Sub
    End Class

    Public Sub SaveXml(value As Object, fileName As String)
        ' The root element takes the runtime type's name, but LoadXml never checks the root's
        ' name. A file saved from one type therefore loads onto any type whose member names match.
        Dim root As New XElement(value.GetType.Name)
        For Each member In StorableMembers(value.GetType)
            ' A member holding Nothing becomes an empty element, since ToText returns "" for it.
            root.Add(New XElement(member.Name, ToText(GetValue(value, member))))
        Next
        ' GetFullPath comes first because GetDirectoryName of a bare name such as "a.xml" is "",
        ' and CreateDirectory throws on "". The full path resolves against the current directory.
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(fileName)))
        Dim document As New XDocument(root)
        document.Save(fileName)
    End Sub

    ''' <summary>
    ''' Reads the file's values onto value. A missing file changes nothing; an element whose value
    ''' can't be read is logged and skipped.
    ''' </summary>
    Public Sub LoadXml(value As Object, fileName As String)
        If Not File.Exists(fileName) Then Exit Sub
        ' Names match case-insensitively, so an element named "XKEY" still reaches a member named
        ' xKey.
        Dim members = StorableMembers(value.GetType).ToDictionary(Function(m) m.Name, StringComparer.OrdinalIgnoreCase)
        For Each element In XDocument.Load(fileName).Root.Elements
            Dim member As MemberInfo = Nothing
            ' Elements that name no storable member, including read-only or xNonSerialized ones,
            ' are skipped silently.
            If Not members.TryGetValue(element.Name.LocalName, member) Then Continue For
            Try
                ' The conversion follows the member's declared type, not the type of the value it
                ' holds now.
                SetValue(value, member, FromText(element.Value, MemberType(member)))
            Catch ex As Exception
                ' A bad element leaves that member at its previous value, and the loop goes on
                ' with the next element.
                Logger.LogIgnoredException(ex, $"Setting {member.Name}", NameOf(LoadXml))
            End Try
        Next
    End Sub

    Private Function StorableMembers(valueType As Type) As IEnumerable(Of MemberInfo)
        ' IsInitOnly drops ReadOnly fields. Shared fields and constants are already left out by
        ' BindingFlags.Instance.
        Dim fields = valueType.GetFields(BindingFlags.Public Or BindingFlags.Instance).Where(Function(f) Not f.IsInitOnly).Cast(Of MemberInfo)
        ' The property must have both a getter and a setter, because SaveXml reads it and LoadXml
        ' writes it. Indexed properties are excluded because GetValue and SetValue pass no index.
        Dim properties = valueType.GetProperties(BindingFlags.Public Or BindingFlags.Instance).Where(Function(p) p.CanRead AndAlso p.CanWrite AndAlso p.GetIndexParameters.Length = 0).Cast(Of MemberInfo)
        Return fields.Concat(properties).Where(Function(m) Not Attribute.IsDefined(m, GetType(xNonSerialized)) AndAlso Not GetType([Delegate]).IsAssignableFrom(MemberType(m)))
    End Function

    Private Function MemberType(member As MemberInfo) As Type
        ' Anything that is not a FieldInfo is cast to PropertyInfo. This holds only because
        ' StorableMembers yields nothing else.
        Return If(TypeOf member Is FieldInfo, DirectCast(member, FieldInfo).FieldType, DirectCast(member, PropertyInfo).PropertyType)
    End Function

    Private Function GetValue(value As Object, member As MemberInfo) As Object
        Return If(TypeOf member Is FieldInfo, DirectCast(member, FieldInfo).GetValue(value), DirectCast(member, PropertyInfo).GetValue(value, Nothing))
    End Function

    Private Sub SetValue(value As Object, member As MemberInfo, memberValue As Object)
        If TypeOf member Is FieldInfo Then
            DirectCast(member, FieldInfo).SetValue(value, memberValue)
        Else
            DirectCast(member, PropertyInfo).SetValue(value, memberValue, Nothing)
        End If
    End Sub

    Private Function IsText(valueType As Type) As Boolean
        ' Boolean, Char and the numeric types are primitive. String, Decimal and Date are not, so
        ' they are named here to be stored as plain text rather than JSON.
        Return valueType.IsPrimitive OrElse valueType.IsEnum OrElse valueType.In(GetType(String), GetType(Decimal), GetType(Date))
    End Function

    Private Function ToText(value As Object) As String
        If value Is Nothing Then Return ""
        ' The round-trip "o" format keeps the full precision and the Kind. FromText reads it back
        ' with RoundtripKind.
        If TypeOf value Is Date Then Return DirectCast(value, Date).ToString("o", Globalization.CultureInfo.InvariantCulture)
        ' The invariant culture writes 1.5 as "1.5" on every machine, and an enum as its member
        ' name.
        If IsText(value.GetType) Then Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        Return Newtonsoft.Json.JsonConvert.SerializeObject(value)
    End Function

    Private Function FromText(text As String, valueType As Type) As Object
        ' A String member saved as Nothing comes back as "", not Nothing.
        If valueType Is GetType(String) Then Return text
        ' The enum name is parsed ignoring case. Unknown text throws, and LoadXml logs it.
        If valueType.IsEnum Then Return [Enum].Parse(valueType, text, True)
        If valueType Is GetType(Date) Then Return Date.Parse(text, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind)
        ' An empty element for a number or Boolean throws here and is logged by LoadXml, so the
        ' member keeps its default.
        If IsText(valueType) Then Return Convert.ChangeType(text, valueType, Globalization.CultureInfo.InvariantCulture)
        ' Empty text for a JSON-stored type gives Nothing, which mirrors ToText writing "" for
        ' Nothing.
        If text = "" Then Return Nothing
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(text, valueType)
    End Function

End Module
