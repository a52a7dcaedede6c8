' JSON converter that stores byte arrays as Base64 text and reads that text back as bytes.
Imports Newtonsoft.Json

Public Module modAttributes
    Public Class Base64Converter
        Inherits JsonConverter

        ''' <summary>
        ''' Byte arrays become Base64 strings; any other value, Nothing included, is written
        ''' unchanged.
        ''' </summary>
        Public Overrides Sub WriteJson(ByVal writer As JsonWriter, ByVal value As Object, ByVal serializer As JsonSerializer)
            If value IsNot Nothing AndAlso TypeOf value Is Byte() Then
                value = DirectCast(value, Byte()).ToBase64String
            End If
            writer.WriteValue(value)
        End Sub

        Public Overrides Function ReadJson(ByVal reader As JsonReader, ByVal objectType As Type, ByVal existingValue As Object, ByVal serializer As JsonSerializer) As Object
            If reader.Value IsNot Nothing Then
                Return reader.Value.ToString.Base64ToBytes
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' When this converter is in the serializer's converter list, this check makes it claim
        ''' only String-typed members.
        ''' </summary>
        Public Overrides Function CanConvert(ByVal objectType As Type) As Boolean
            Return (objectType = GetType(String))
        End Function
    End Class
End Module
