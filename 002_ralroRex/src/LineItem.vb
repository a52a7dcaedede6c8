' Defines a line-item model with JSON names, plus a Json.NET contract resolver that masks
' properties marked with SensitiveDataAttribute during serialization. LineItem can also flatten
' itself into index-numbered keys through ToDictionary. MaskSensitiveDataResolver gives each
' marked property a MaskedValueProvider. That provider masks values on read and passes writes
' through, so deserialization stores values as received.
Imports Newtonsoft.Json

Public Class LineItem

    <JsonProperty("xdescription")>
    Public Property Description As String

    <JsonProperty("xupc")>
    Public Property UPC As String

    <JsonProperty("xqty")>
    Public Property Quantity As Decimal

    <JsonProperty("xunit")>
    Public Property Unit As String

    <JsonProperty("xunitprice")>
    Public Property UnitPrice As Decimal

    <JsonProperty("xcategorycode")>
    Public Property CategoryCode As String

    <JsonProperty("xsubcategory")>
    Public Property SubcategoryCode As String

    ''' <summary>
    ''' Each key puts the index between "x" and the field name, so index 2 gives "x2description" and
    ''' "x2qty". The JSON property names carry no index.
    ''' </summary>
    Public Function ToDictionary(index As Integer) As solvodexDictionary
        Return New solvodexDictionary From {
            {String.Format("x{0}description", index), Me.Description},
            {String.Format("x{0}upc", index), Me.UPC},
            {String.Format("x{0}qty", index), Nz(Me.Quantity, "")},
            {String.Format("x{0}unit", index), Me.Unit},
            {String.Format("x{0}unitprice", index), Nz(Me.UnitPrice, "")},
            {String.Format("x{0}categorycode", index), Me.CategoryCode},
            {String.Format("x{0}subcategory", index), Me.SubcategoryCode}
        }.ToCopy(True)

    End Function

End Class

Public Class MaskSensitiveDataResolver
    Inherits Serialization.DefaultContractResolver

    ''' <summary>
    ''' Only properties are considered; fields and other members keep the default value provider.
    ''' The attribute is looked up on the member itself with inherit set to False.
    ''' </summary>
    Protected Overrides Function CreateProperty(ByVal member As Reflection.MemberInfo, ByVal memberSerialization As MemberSerialization) As Serialization.JsonProperty
        Dim jsonProperty = MyBase.CreateProperty(member, memberSerialization)
        Dim targetProperty = TryCast(member, Reflection.PropertyInfo)
        If targetProperty Is Nothing Then Return jsonProperty
        Dim numberOfAttributes = member.GetCustomAttributes(GetType(SensitiveDataAttribute), False).Count
        If numberOfAttributes > 0 Then
            jsonProperty.ValueProvider = New MaskedValueProvider(targetProperty)
        End If
        Return jsonProperty
    End Function
End Class

Public Class MaskedValueProvider
    Implements Serialization.IValueProvider

    Private _targetProperty As Reflection.PropertyInfo

    Sub New(targetProperty As Reflection.PropertyInfo)
        _targetProperty = targetProperty
    End Sub

    ''' <summary>
    ''' Writes skip masking entirely and set the raw value on the target.
    ''' </summary>
    Public Sub SetValue(target As Object, value As Object) Implements Serialization.IValueProvider.SetValue
        _targetProperty.SetValue(target, value)
    End Sub

    Public Function GetValue(target As Object) As Object Implements Serialization.IValueProvider.GetValue
        ' For a string-array property, each element is masked with MaskString(s, 1, 4). A null
        ' array is written as an empty array rather than null.
        If _targetProperty.PropertyType.IsArray AndAlso _targetProperty.PropertyType.GetElementType() = GetType(String) Then
            Dim maskedItems As New List(Of String)
            Dim items = DirectCast(_targetProperty.GetValue(target), String())
            If items IsNot Nothing Then
                items.ToList.ForEach(Sub(s) maskedItems.Add(xMask.MaskString(s, 1, 4)))
            End If
            Return maskedItems.ToArray()
        Else
            ' For any other property, the value comes from Nz(..., ""). A value longer than 5
            ' characters uses MaskString(value, 1, 4), so "123456" takes this branch while "12345"
            ' takes MaskString(value, 0).
            Dim value = Nz(_targetProperty.GetValue(target), "")
            If value.Length > 5 Then
                Return xMask.MaskString(value, 1, 4)
            Else
                Return xMask.MaskString(value, 0)
            End If
        End If
    End Function
End Class

''' <summary>
''' Marker with no members, usable only on properties; MaskSensitiveDataResolver looks for it when
''' building each property.
''' </summary>
<AttributeUsage(AttributeTargets.Property)>
Public Class SensitiveDataAttribute
    Inherits Attribute
End Class
