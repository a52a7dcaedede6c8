' Builds a multipart/form-data POST body from the public fields and properties of any object,
' using reflection, and sends it to a URL, returning the handled response text.
' SendMultipartFormAsync calls GetMultipartForm, which turns each supported member into one form
' part. SendMultipartFormAsync then owns the resulting content for the length of the request.
Imports System.IO
Imports System.Threading.Tasks
Imports System.Web
Imports System.Net.Http
Imports System.Net.Http.Headers

Public Module MultipartForm

    Private Function GetMultipartForm(request As Object) As MultipartFormDataContent
        ' Static locals are initialized once and shared by every call, so the type lookups are not
        ' repeated for each request.
        Static StringType As Type = GetType(String)
        Static BoolType As Type = GetType(Boolean)
        Static DateTimeType As Type = GetType(DateTime)
        Static FileInfoType As Type = GetType(FileInfo)
        Static FileInfoListType As Type = GetType(IList(Of FileInfo))
        Dim members = request.GetType().GetMembers(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
        ' Each file part opens its own read-only stream that other readers may share, and that
        ' stream stays open inside the returned content until the form is disposed.
        Dim CreateFileContent = Function(ByVal info As FileInfo, ByVal fieldName As String) As StreamContent
                                    Dim sourceStream = New FileStream(info.FullName, FileMode.Open, FileAccess.Read, FileShare.Read)
                                    Dim content = New StreamContent(sourceStream)
                                    Dim disposition = New ContentDispositionHeaderValue("form-data") With {
                                        .Name = fieldName,
                                        .FileName = info.Name
                                    }

                                    content.Headers.ContentDisposition = disposition
                                    Return content
                                End Function
        Dim formContent As MultipartFormDataContent = New MultipartFormDataContent()

        Try
            For Each propInfo In members.Where(Function(x) x.MemberType.In(Reflection.MemberTypes.Field, Reflection.MemberTypes.Property))
                Dim propType = propInfo.GetMemberType()

                ' Cases are tested from top to bottom and only the first match runs, so a FileInfo
                ' member never reaches the string cases. A member of any other type adds no part.
                Select Case True

                    Case (propType = FileInfoType)
                        Dim fileValue = propInfo.GetMemberValueAsType(Of FileInfo)(request)
                        formContent.Add(CreateFileContent(fileValue, propInfo.GetMemberName()))

                    ' A type implementing IList(Of FileInfo), such as List(Of FileInfo), yields
                    ' one file part per entry, all under the same field name.
                    Case (propType.ImplementsInterface(FileInfoListType))
                        Dim fileInfoList = propInfo.GetMemberValueAsType(Of IList(Of FileInfo))(request)
                        fileInfoList.ToList().ForEach(Sub(x) formContent.Add(CreateFileContent(x, propInfo.GetMemberName())))

                    ' Enums are sent by name, so a member holding the value Red goes out as the
                    ' text "Red" rather than its number.
                    Case (propType.IsEnum)
                        Dim enumValue = propInfo.GetMemberValueAsType(Of [Enum])(request)
                        formContent.Add(New StringContent(enumValue.ToString()), propInfo.GetMemberName())

                    Case (propType.In(StringType, BoolType, DateTimeType) OrElse IsNumericType(propType))
                        Dim valueString = propInfo.GetMemberValueAsType(Of String)(request)
                        formContent.Add(New StringContent(valueString), propInfo.GetMemberName())

                End Select
            Next
        Catch
            ' Disposing the partly built form also disposes the parts already added, which closes
            ' any file streams opened so far before the exception propagates.
            formContent.Dispose()
            Throw
        End Try

        Return formContent
    End Function

    <Runtime.CompilerServices.Extension>
    Public Async Function SendMultipartFormAsync(ByVal url As String, request As Object) As Task(Of String)
        ' The Using block keeps the form and its file streams open until the response has been
        ' handled, then releases them.
        Using formContent = GetMultipartForm(request)
            Dim requestMessage = New HttpRequestMessage With {.Method = HttpMethod.Post, .RequestUri = New Uri(url), .Content = formContent}
            Dim responseMessage = Await xWeb2.HttpSendAsync(requestMessage, Nothing).ConfigureAwait(False)
            Dim responseJson = Await responseMessage.HandleResponseAsync().ConfigureAwait(False)
            Return responseJson
        End Using
    End Function

End Module
