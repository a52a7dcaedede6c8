Public Module xReflection
    '---------------------------------------------
    'Sets the value of fields and properties
    '---------------------------------------------
    Public Sub SetValue(ByVal obj As Object, ByVal name As String, ByVal value As Object)
        ' An unknown name yields no members, so nothing is set and no error is raised.
        For Each mbr As System.Reflection.MemberInfo In obj.GetType().GetMember(name)
            If mbr.MemberType = Reflection.MemberTypes.Field Then
                Dim fld As Reflection.FieldInfo = obj.GetType().GetField(name)
                ' apply the type of the field to the value before setting it
                Dim v As Object = ConvertValue(fld.FieldType, value)
                fld.SetValue(obj, v)
            ElseIf mbr.MemberType = Reflection.MemberTypes.Property Then
                Dim prp As Reflection.PropertyInfo = obj.GetType().GetProperty(name)
                ' apply the type of the property to the value before setting it
                Dim v As Object = ConvertValue(prp.PropertyType, value)
                prp.SetValue(obj, v)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the first field or property with this name. Returns Nothing when the name
    ''' matches neither, for example a method name.
    ''' </summary>
    Public Function GetValue(ByVal obj As Object, ByVal name As String) As Object
        For Each mbr As System.Reflection.MemberInfo In obj.GetType().GetMember(name)
            If mbr.MemberType = Reflection.MemberTypes.Field Then
                Return obj.GetType().GetField(name).GetValue(obj)
            ElseIf mbr.MemberType = Reflection.MemberTypes.Property Then
                Return obj.GetType().GetProperty(name).GetValue(obj)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The listed types go to the Nz helpers with a fallback of False, 0 or DateTime.MinValue.
    ''' Other types go to Convert.ChangeType, which throws for Nothing and a value-type target.
    ''' </summary>
    Public Function ConvertValue(ByVal type As Type, ByVal value As Object) As Object
        ' A nullable target with a value is matched on its underlying type; enums are converted from their name or number.
        If value IsNot Nothing AndAlso Nullable.GetUnderlyingType(type) IsNot Nothing Then type = Nullable.GetUnderlyingType(type)
        If type.IsEnum Then Return If(TypeOf value Is String, [Enum].Parse(type, CStr(value)), [Enum].ToObject(type, Convert.ChangeType(value, [Enum].GetUnderlyingType(type))))
        Select Case type
            Case GetType(Boolean) : Return solvodexCore.NzBool(value, False)
            Case GetType(Integer) : Return solvodexCore.NzInt(value, 0)
            Case GetType(Short) : Return solvodexCore.NzShort(value, 0)
            Case GetType(Decimal) : Return solvodexCore.NzDec(value, 0D)
            Case GetType(Long) : Return solvodexCore.NzLng(value, 0L)
            Case GetType(DateTime) : Return solvodexCore.NzDate(value, DateTime.MinValue)
            Case Else : Return Convert.ChangeType(value, type)
        End Select
    End Function

End Module
