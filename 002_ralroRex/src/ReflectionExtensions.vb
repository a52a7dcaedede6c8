' Reflection helpers that treat public fields and properties alike. They read a member's type,
' value and wire name, write values, test interfaces, and flatten an object into a name-to-value
' dictionary. The multipart form builder uses them to walk request objects.
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json

Public Module ReflectionExtensions

    <Extension>
    Public Function GetMemberType(member As MemberInfo) As Type
        If member.MemberType = MemberTypes.Property Then
            Return CType(member, PropertyInfo).PropertyType
        ElseIf member.MemberType = MemberTypes.Field Then
            Return CType(member, FieldInfo).FieldType
        End If

        ' Members that are neither a property nor a field report String as their type.
        Return GetType(String)
    End Function

    <Extension>
    Public Function GetMemberName(member As MemberInfo) As String
        Dim propName = member.Name
        Dim jsonProp = member.GetCustomAttribute(GetType(JsonPropertyAttribute))

        ' A JsonProperty attribute overrides the CLR name, so a member Foo marked
        ' JsonProperty("foo_bar") is sent as foo_bar.
        If jsonProp IsNot Nothing Then propName = CType(jsonProp, JsonPropertyAttribute).PropertyName

        Return propName
    End Function

    <Extension>
    Public Function GetMemberValue(member As MemberInfo, originalObject As Object) As Object
        If member.MemberType = MemberTypes.Property Then
            Return CType(member, PropertyInfo).GetValue(originalObject)
        ElseIf member.MemberType = MemberTypes.Field Then
            Return CType(member, FieldInfo).GetValue(originalObject)
        End If

        ' Members that are neither a field nor a property yield Nothing, and SetMemberValue below
        ' does nothing for them.
        Return Nothing
    End Function

    <Extension>
    Public Function GetMemberValueAsType(Of T)(memberInfo As MemberInfo, instance As Object) As T
        Return CType(memberInfo.GetMemberValue(instance), T)
    End Function

    <Extension>
    Public Sub SetMemberValue(member As MemberInfo, originalObject As Object, value As Object)
        If member.MemberType = MemberTypes.Property Then
            CType(member, PropertyInfo).SetValue(originalObject, value)
        ElseIf member.MemberType = MemberTypes.Field Then
            CType(member, FieldInfo).SetValue(originalObject, value)
        End If
    End Sub

    <Extension>
    Public Function ImplementsInterface(theType As Type, theInterface As Type) As Boolean
        If theType Is Nothing Then
            Return False
        Else
            ' Only an exact interface match counts. GetInterfaces lists every interface the type
            ' implements, including inherited ones.
            Return theType.GetInterfaces().Contains(theInterface)
        End If
    End Function

    <Extension>
    Public Function ObjectToDictionary(o As Object) As Dictionary(Of String, Object)
        Dim dict = New Dictionary(Of String, Object)()

        If (o IsNot Nothing) Then
            Dim memberList = New List(Of MemberInfo)()

            Dim fields = o.GetType().GetFields(BindingFlags.Public Or BindingFlags.Instance)
            ' Only public fields marked with CompilerGeneratedAttribute are kept, while all public
            ' instance properties are added after them.
            fields = fields.Where(Function(f) f.GetCustomAttributes(GetType(CompilerGeneratedAttribute)).Any()).ToArray()
            Dim props = o.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance)

            memberList.AddRange(fields)
            memberList.AddRange(props)

            For Each member As MemberInfo In memberList
                If member.GetCustomAttribute(GetType(JsonIgnoreAttribute)) Is Nothing Then
                    ' Keys are the CLR member names, not JsonProperty names, and members marked
                    ' JsonIgnore are left out.
                    dict.Add(member.Name, member.GetMemberValue(o))
                End If
            Next
        End If

        Return dict
    End Function

End Module
