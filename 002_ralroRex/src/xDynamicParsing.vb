' Reads and writes fixed-width text records by reflection over the public fields or properties of
' a type that carry ParseAttribute. Members are processed in ascending Position order, and each
' one consumes Length characters. A member flagged IsDynamicLength takes its width from an integer
' member named by LengthName that has already been read into the same object. That is why
' deserializing fills members strictly in order. Serializing right-aligns each value to its
' Length.
Imports System.IO
Imports System.Text
Imports System.Reflection
Imports ralroRex.modLogger

Public Module xDynamicParsing

    Public Delegate Function GetOrderedDelegate(Of T)(ByVal type As Type) As List(Of T)

    ''' <summary>
    ''' Only public fields carrying ParseAttribute are returned, ordered by Position; members with
    ''' equal positions keep reflection order.
    ''' </summary>
    Private GetOrderedFields As GetOrderedDelegate(Of FieldInfo) = Function(type As Type) type.GetFields.Where(Function([field]) [field].GetCustomAttributes(GetType(ParseAttribute), False).Any).OrderBy(Function([field]) CType(([field].GetCustomAttributes(GetType(ParseAttribute), False).First), ParseAttribute).Position).ToList

    Public Delegate Function GetIntValueDelegate(ByVal obj As Object, ByVal name As String) As Integer

    ''' <summary>
    ''' Reads the named public field of obj as an integer, which is used to size dynamic-length
    ''' chunks.
    ''' </summary>
    Private GetFieldIntValue As GetIntValueDelegate = Function(obj, fieldName) NzInt(obj.GetType.GetField(fieldName).GetValue(obj), 0)

    Private Function GetOrderedProperties(ByVal type As Type) As List(Of PropertyInfo)
        Dim attributeType As Type = GetType(ParseAttribute)
        Return type.GetProperties.Where(Function(prop) prop.GetCustomAttributes(attributeType, False).Any).OrderBy(Function(prop) CType(prop.GetCustomAttributes(attributeType, False).First, ParseAttribute).Position).ToList
    End Function

    Public Class ParseAttribute
        Inherits Attribute

        ''' <summary>
        ''' Position only orders members; it is not a character offset.
        ''' </summary>
        Public Property Position As Integer
        Public Property Length As Integer
        Public Property IsDynamicLength As Boolean = False
        Public Property LengthName As String = ""

        Public Sub New(ByVal setPosition As Integer, ByVal setLength As Integer)
            Me.Position = setPosition
            Me.Length = setLength
        End Sub

        ''' <summary>
        ''' Dynamic-length members leave Length at 0, so serializing them adds no padding.
        ''' </summary>
        Public Sub New(ByVal setPosition As Integer, ByVal setIsDynamicLength As Boolean, ByVal setLengthName As String)
            Me.Position = setPosition
            Me.IsDynamicLength = setIsDynamicLength
            Me.LengthName = setLengthName
        End Sub
    End Class

    Public Function GetPropIntValue(ByVal obj As Object, ByVal propName As String) As Integer
        Return NzInt(obj.GetType.GetProperty(propName).GetValue(obj, BindingFlags.GetProperty, Nothing, Nothing, Nothing), 0)
    End Function

    ''' <summary>
    ''' Example: a Length 3 integer at Position 1 and a dynamic Name at Position 2 that names it.
    ''' Input "005Alice" gives 5 and then "Alice". The length member needs a lower Position, or it
    ''' still holds its default when read. Input shorter than the layout yields short or empty
    ''' values. An empty value makes Convert.ChangeType fail for numeric types, and that failure is
    ''' logged and rethrown.
    ''' </summary>
    Public Function DeserializeFields(Of T As New)(ByVal source As String) As T
        Try
            Dim stream = GenerateStreamFromString(source)
            Dim result As New T()
            Dim items = GetOrderedFields(GetType(T))
            Using streamReader As New StreamReader(stream)
                For Each item In items
                    Dim parseAttribute = CType(item.GetCustomAttributes(GetType(ParseAttribute), False).First, ParseAttribute)
                    Dim chunk() As Char
                    If parseAttribute.IsDynamicLength Then
                        ' A width of 0 gives ReDim chunk(-1), an empty array, so the member reads
                        ' as empty.
                        ReDim chunk(GetFieldIntValue(result, parseAttribute.LengthName) - 1)
                    Else
                        ReDim chunk(parseAttribute.Length - 1)
                    End If
                    Dim readCount As Integer = streamReader.Read(chunk, 0, chunk.Length)
                    ' readCount limits the text to what was actually read at the end of input.
                    ' Trimming also removes the left padding added by serializing.
                    Dim value As String = New String(chunk, 0, readCount).Trim()
                    If item.FieldType IsNot GetType(String) Then
                        ' Non-string types are converted using the current culture's formatting.
                        item.SetValue(result, Convert.ChangeType(value, item.FieldType))
                    Else
                        item.SetValue(result, value.Trim())
                    End If
                Next
            End Using
            Return result
        Catch ex As Exception
            Throw Logger.LogException(ex, "")
        End Try
    End Function

    ''' <summary>
    ''' Applies the same layout rules as DeserializeFields to public properties.
    ''' </summary>
    Public Function DeserializeProperties(Of T As New)(ByVal source As String) As T
        Try
            Dim stream = GenerateStreamFromString(source)
            Dim result As New T()
            Dim items = GetOrderedProperties(GetType(T))
            Using streamReader As New StreamReader(stream)
                For Each item In items
                    Dim parseAttribute = CType(item.GetCustomAttributes(GetType(ParseAttribute), False).First, ParseAttribute)
                    Dim chunk() As Char
                    If parseAttribute.IsDynamicLength Then
                        ReDim chunk(GetPropIntValue(result, parseAttribute.LengthName) - 1)
                    Else
                        ReDim chunk(parseAttribute.Length - 1)
                    End If
                    Dim readCount As Integer = streamReader.Read(chunk, 0, chunk.Length)
                    Dim value As String = New String(chunk, 0, readCount).Trim()
                    If item.PropertyType IsNot GetType(String) Then
                        item.SetValue(result, Convert.ChangeType(value, item.PropertyType), Nothing)
                    Else
                        item.SetValue(result, value.Trim(), Nothing)
                    End If
                Next
            End Using
            Return result
        Catch ex As Exception
            Throw Logger.LogException(ex, "")
        End Try
    End Function

    Public Function SerializeFields(Of T)(ByVal obj As T) As String
        Dim stringBuilder As New StringBuilder()
        For Each item In GetOrderedFields(GetType(T))
            Dim value As String = item.GetValue(obj).ToString
            Dim parseAttribute = CType(item.GetCustomAttributes(GetType(ParseAttribute), False).First, ParseAttribute)
            ' PadLeft right-aligns to the width but never truncates, so a value longer than Length
            ' shifts every later column.
            value = value.PadLeft(parseAttribute.Length)
            stringBuilder.Append(value)
        Next
        Return stringBuilder.ToString()
    End Function

    Public Function SerializeProperties(Of T)(ByVal obj As T) As String
        Dim stringBuilder As New StringBuilder()
        For Each item In GetOrderedProperties(GetType(T))
            Dim value As String = item.GetValue(obj, Nothing).ToString
            Dim parseAttribute = CType(item.GetCustomAttributes(GetType(ParseAttribute), False).First, ParseAttribute)
            value = value.PadLeft(parseAttribute.Length)
            stringBuilder.Append(value)
        Next
        Return stringBuilder.ToString()
    End Function

    ''' <summary>
    ''' The writer is not disposed, since disposing it would close the stream; the caller's
    ''' StreamReader disposes it. Position is reset to 0 so reading starts at the first character.
    ''' </summary>
    Private Function GenerateStreamFromString(ByVal s As String) As Stream
        Try
            Dim stream = New MemoryStream()
            Dim writer = New StreamWriter(stream)
            writer.Write(s)
            writer.Flush()
            stream.Position = 0
            Return stream
        Catch ex As Exception
            Throw Logger.LogException(ex, "")
        End Try
    End Function

End Module
