' Converts enum values to and from strings through TypeDescriptor, with a generic EnumConverter
' subclass that uses each member's DescriptionAttribute text, or the member name when there is
' none. The converter's constructor fills two dictionaries, one from value to text and one from
' text back to value, and ConvertTo and ConvertFrom consult them before falling back to the base
' EnumConverter. The module functions simply ask TypeDescriptor for whatever converter is
' registered for the type. Most methods log Enter and Exit, and they log any exception before
' rethrowing it.
Imports System.ComponentModel
Imports System.Reflection

Public Module xEnum
    Public Function ConvertToString(Of T As Structure)(ByVal _Enum As T) As String
        ' GetConverter returns the converter named by a TypeConverter attribute on the enum, such
        ' as EnumStringTypeConverter, and otherwise the standard EnumConverter.
        Dim converer = TypeDescriptor.GetConverter(_Enum)
        Return converer.ConvertTo(_Enum, GetType(String))
    End Function
    Public Function ConvertFrom(Of T As Structure)(ByVal s As String) As T
        Try
            Logger.Log("Enter")
            ' CType unboxes the converter's Object result into T; text that no converter can match
            ' raises an exception, which is logged and rethrown.
            Return CType(TypeDescriptor.GetConverter(GetType(T)).ConvertFrom(s), T)
        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Function
    Public Class EnumStringTypeConverter(Of T As Structure)
        Inherits EnumConverter

        ''' <summary>
        ''' Holds the text produced for each enum value, lowercased when CaseSensitive was False
        ''' while Initialize ran.
        ''' </summary>
        Private EnumToString As New Dictionary(Of T, String)
        ''' <summary>
        ''' Maps description or name text back to its value; the keys have the same casing as the
        ''' values in EnumToString.
        ''' </summary>
        Private StringToEnum As New Dictionary(Of String, T)
        Private IsInitialized As Boolean = False
        Public CaseSensitive As Boolean = False

        Sub New()
            MyBase.New(GetType(T))
            If IsInitialized = False Then
                Initialize()
                IsInitialized = True
            End If
        End Sub

        Protected Sub Initialize()
            Try
                Logger.Log("Enter")
                ' When two members share a description, the later member in GetValues order
                ' (ascending underlying value) overwrites the StringToEnum entry.
                For Each optionValue As T In [Enum].GetValues(GetType(T))
                    Dim key As String = GetDescription(optionValue)
                    If Not CaseSensitive Then
                        key = key.ToLower
                    End If
                    EnumToString(optionValue) = key
                    StringToEnum(key) = optionValue
                Next
            Catch ex As Exception
                Logger.LogException_LogOnly(ex)
                Throw
            Finally
                Logger.Log("Exit")
            End Try
        End Sub

        Private Function GetDescription(optionValue As T) As String
            Try
                Logger.Log("Enter")
                Dim fieldName As String = optionValue.ToString
                ' The field is looked up by the name ToString returns; GetValues supplies only
                ' defined members, so that name matches a declared field.
                Dim fieldInfo As FieldInfo = optionValue.GetType().GetField(fieldName)
                If Attribute.IsDefined(fieldInfo, GetType(DescriptionAttribute)) Then
                    Return DirectCast(Attribute.GetCustomAttribute(fieldInfo, GetType(DescriptionAttribute)), DescriptionAttribute).Description
                Else
                    Return fieldName
                End If
            Catch ex As Exception
                Logger.LogException_LogOnly(ex)
                Throw
            Finally
                Logger.Log("Exit")
            End Try
        End Function

        Public Overrides Function ConvertTo(context As System.ComponentModel.ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object, destinationType As System.Type) As Object
            Dim optionValue As T
            Try
                Logger.Log("Enter")
                ' The assignment converts the boxed value to T, so a value of another type fails
                ' here and is logged and rethrown.
                optionValue = value
                If destinationType Is GetType(String) Then
                    ' Example: a member Red marked Description "Bright Red" yields "bright red"
                    ' when keys were lowercased.
                    If EnumToString.ContainsKey(optionValue) Then
                        Return EnumToString(optionValue)
                    End If
                End If
                Return MyBase.ConvertTo(context, culture, value, destinationType)
            Catch ex As Exception
                Logger.LogException_LogOnly(ex)
                Throw
            Finally
                Logger.Log("Exit")
            End Try
        End Function

        Public Overrides Function ConvertFrom(context As System.ComponentModel.ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object) As Object
            Dim result As String
            Try
                Logger.Log("Enter")
                result = CStr(value)
                ' Lowercasing the input matches the lowercased keys, so "BRIGHT RED" finds Red;
                ' the case-sensitive branch compares the raw text against each member's exact
                ' description.
                If Not CaseSensitive Then
                    result = result.ToLower
                Else
                    For Each optionValue As T In [Enum].GetValues(GetType(T))
                        If Not String.IsNullOrEmpty(result) AndAlso GetDescription(optionValue) = result Then Return optionValue
                    Next
                End If

                If Not result.IsNullOrEmpty AndAlso StringToEnum.ContainsKey(result) Then
                    Return StringToEnum(result)
                End If
                ' Text that matches no key goes to the base EnumConverter, which parses member
                ' names.
                Return MyBase.ConvertFrom(context, culture, value)
            Catch ex As Exception
                Logger.LogException_LogOnly(ex)
                Throw
            Finally
                Logger.Log("Exit")
            End Try
        End Function

        Public Overrides Function CanConvertFrom(context As System.ComponentModel.ITypeDescriptorContext, sourceType As System.Type) As Boolean
            ' Declaring String as a source lets callers such as property grids offer text entry
            ' for T.
            Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
        End Function

        Public Overrides Function CanConvertTo(context As System.ComponentModel.ITypeDescriptorContext, destinationType As System.Type) As Boolean
            Return destinationType Is GetType(String) OrElse MyBase.CanConvertTo(context, destinationType)
        End Function
    End Class
End Module
