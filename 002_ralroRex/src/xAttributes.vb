''' <summary>
''' Declares marker attributes for fields and properties, plus one for enums that carries a fallback
''' Value. The first attribute also provides per-type caches of the public instance fields and
''' properties that lack it, keyed case-insensitively by name, so that later calls for the same type
''' reuse the first stored result.
''' </summary>
<AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, Inherited:=False, AllowMultiple:=False)>
Public Class xNonSerialized
    Inherits Attribute

    ''' <summary>
    ''' Holds the attribute's own type, taken from the declaring type of the shared initializer, and
    ''' is the type passed to CachedIsDefined below.
    ''' </summary>
    Public Shared CachedType As Type = Reflection.MethodBase.GetCurrentMethod().DeclaringType

    Public Shared Function CachedSerializableFields(objectType As Type) As Dictionary(Of String, System.Reflection.FieldInfo)
        Static _CachedSerializableFields As New Concurrent.ConcurrentDictionary(Of Type, Dictionary(Of String, System.Reflection.FieldInfo))
        Dim mySerializableFields As Dictionary(Of String, System.Reflection.FieldInfo)
        mySerializableFields = Nothing
        ' A cached entry is returned as the same dictionary instance, so a caller that modifies it
        ' changes every later result for that type.
        If _CachedSerializableFields.TryGetValue(objectType, mySerializableFields) Then Return mySerializableFields
        mySerializableFields =
            objectType.GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase).
            Where(Function(x) Not solvodexExtensions.CachedIsDefined(x, CachedType)).
            ToDictionary(Function(x) x.Name, Function(x) x, StringComparer.OrdinalIgnoreCase)

        ' If another thread stored a result first, TryAdd keeps that one and this call returns its
        ' own equal copy.
        _CachedSerializableFields.TryAdd(objectType, mySerializableFields)
        Return mySerializableFields
    End Function
    ''' <summary>
    ''' Same caching as for fields, kept in a separate static map for properties.
    ''' </summary>
    Public Shared Function CachedSerializableProperties(objectType As Type) As Dictionary(Of String, System.Reflection.PropertyInfo)
        Static _CachedSerializableProperties As New Concurrent.ConcurrentDictionary(Of Type, Dictionary(Of String, System.Reflection.PropertyInfo))
        Dim mySerializableProperties As Dictionary(Of String, System.Reflection.PropertyInfo)
        mySerializableProperties = Nothing
        If _CachedSerializableProperties.TryGetValue(objectType, mySerializableProperties) Then Return mySerializableProperties
        mySerializableProperties =
            objectType.GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase).
            Where(Function(x) Not solvodexExtensions.CachedIsDefined(x, CachedType)).
            ToDictionary(Function(x) x.Name, Function(x) x, StringComparer.OrdinalIgnoreCase)

        _CachedSerializableProperties.TryAdd(objectType, mySerializableProperties)
        Return mySerializableProperties
    End Function
End Class

<AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, Inherited:=False, AllowMultiple:=False)>
Public Class xEnumAsString
    Inherits Attribute

    Public Shared CachedType As Type = Reflection.MethodBase.GetCurrentMethod().DeclaringType

End Class

<AttributeUsage(AttributeTargets.Enum, Inherited:=False, AllowMultiple:=False)>
Public Class xEnumValueIfNotFound
    Inherits Attribute

    Public Shared CachedType As Type = Reflection.MethodBase.GetCurrentMethod().DeclaringType

    ''' <summary>
    ''' Value is untyped, and nothing here checks it against the enum it decorates.
    ''' </summary>
    Public Value As Object

End Class

<AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, Inherited:=False, AllowMultiple:=False)>
Public Class xEnumAsInt
    Inherits Attribute

    Public Shared CachedType As Type = Reflection.MethodBase.GetCurrentMethod().DeclaringType

End Class
