Imports System.Collections.Concurrent
Imports Newtonsoft.Json

''' <summary>
''' The contract resolver that ToJSON uses: it can write every property name in lowercase (the
''' Redshift form) and leave out string properties that are blank.
''' </summary>
Public Class CustomContractResolver
    Inherits Serialization.DefaultContractResolver

    Private ReadOnly Lowercase As Boolean
    Private ReadOnly IgnoreBlankProperties As Boolean

    Public Sub New(lowercase As Boolean, ignoreBlankProperties As Boolean)
        Me.Lowercase = lowercase
        Me.IgnoreBlankProperties = ignoreBlankProperties
    End Sub

    ''' <summary>
    ''' One resolver per combination, reused so that Json.NET keeps the contracts it has built.
    ''' </summary>
    Public Shared Function CachedResolver(lowercase As Boolean, ignoreBlankProperties As Boolean) As CustomContractResolver
        Static cache As New ConcurrentDictionary(Of Tuple(Of Boolean, Boolean), CustomContractResolver)
        Return cache.GetOrAdd(Tuple.Create(lowercase, ignoreBlankProperties), Function(key) New CustomContractResolver(key.Item1, key.Item2))
    End Function

    Public Shared Function LowercaseContractResolver() As CustomContractResolver
        Return CachedResolver(True, False)
    End Function

    Protected Overrides Function ResolvePropertyName(propertyName As String) As String
        Return If(Lowercase, propertyName.ToLowerInvariant, propertyName)
    End Function

    Protected Overrides Function CreateProperty(member As Reflection.MemberInfo, memberSerialization As MemberSerialization) As Serialization.JsonProperty
        Dim jsonProperty = MyBase.CreateProperty(member, memberSerialization)
        If IgnoreBlankProperties AndAlso jsonProperty.PropertyType Is GetType(String) Then
            Dim provider = jsonProperty.ValueProvider
            jsonProperty.ShouldSerialize = Function(instance) Not String.IsNullOrWhiteSpace(CStr(provider.GetValue(instance)))
        End If
        Return jsonProperty
    End Function
End Class
