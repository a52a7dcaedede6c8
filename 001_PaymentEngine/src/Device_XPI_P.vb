' Adds signature capture to the XPI EMV device. Signature builds a nested capturer, which checks
' the requested format once in its constructor. The capturer then repeatedly sends the S22 command
' through the device's GetData and validates and splits each reply with
' SignatureCaptureResponse.Parse. Each reply's response code decides whether to ask for another
' packet or throw. The reply payloads are concatenated and returned Base64 encoded.
Imports System.ComponentModel
Imports System.Text
Imports ralroRex

Namespace PaymentEngine

    Friend Class Device_XPI_P : Inherits Device_XPI_EMV : Implements IDevice_Signature

        Public Sub New()
            MyBase.New(False)
        End Sub

        Public Function Signature(WorkerBee As BackgroundWorker, Message As String, SignatureFormat As SignatureRequest.SignatureFormat) As String Implements IDevice_Signature.Signature
            Try
                Logger.Log("Enter")
                Return New P400SignatureCapturer(Me, SignatureFormat).CaptureSignature.ToBase64String
            Catch ex As Exception
                Logger.LogException_LogOnly(ex)
                ' Rethrows after logging so the caller gets the original exception, while Finally
                ' still logs Exit.
                Throw
            Finally
                Logger.Log("Exit")
            End Try
        End Function

        Private Class P400SignatureCapturer

            Public Class SignatureCaptureResponse

                Private Sub New()
                End Sub

                Public RawResponseCode As Integer
                Public ResponseCode As SignatureCaptureResponseCode = SignatureCaptureResponseCode.Unknown
                Public ResponseData As Byte()

                Public Shared Function Parse(ResponseData As Byte()) As SignatureCaptureResponse
                    Dim Result As New SignatureCaptureResponse

                    ' Five bytes is the minimum frame: three for the command name and two for the
                    ' response code.
                    If ResponseData.Count < 5 Then
                        Throw New Exception("S22 Response is too short.")
                    End If

                    If Not ResponseData.GetString.StartsWith("S22") Then
                        Throw New Exception($"Received response from a different command. Expected: 'S22'. Received: '{ResponseData.GetString.Substring(0, 3)}")
                    End If

                    ' Bytes 3 and 4 are read as a decimal number, so "S2204..." gives 4;
                    ' non-numeric characters make CInt throw.
                    Result.RawResponseCode = CInt(ResponseData.Skip(3).Take(2).ToArray.GetString)

                    ' An undefined code such as 7 leaves ResponseCode as Unknown, while
                    ' RawResponseCode keeps 7 for the error message.
                    If [Enum].IsDefined(GetType(SignatureCaptureResponseCode), Result.RawResponseCode) Then
                        Result.ResponseCode = CType(Result.RawResponseCode, SignatureCaptureResponseCode)
                    End If

                    ' Everything after the code is payload; a five-byte reply yields an empty
                    ' array.
                    Result.ResponseData = ResponseData.Skip(5).ToArray

                    Return Result
                End Function

            End Class

            Public Enum SignatureCaptureResponseCode
                Unknown = -1
                Success = 0
                NotSupported = 1
                Timeout = 2
                Cancel = 3
                MorePackets = 4
            End Enum

            ''' <summary>
            ''' One-element array that nothing shown assigns, so it holds the enum's default value
            ''' and only that format passes the constructor check.
            ''' </summary>
            Private SupportedSignatureFormats(0) As SignatureRequest.SignatureFormat
            Private Device As Device_XPI_P

            Public Sub New(Device As Device_XPI_P, SignatureFormat As SignatureRequest.SignatureFormat)
                If SignatureFormat.NotIn(SupportedSignatureFormats) Then
                    Throw New Exception($"Signature format '{SignatureFormat}' not supported. Supported signature formats: {String.Join(", ", SupportedSignatureFormats.Select(Function(x) $"'{x}'"))}")
                End If

                Me.Device = Device
            End Sub

            Public Function CaptureSignature() As Byte()
                Dim Result As New List(Of Byte)
                Dim MorePackets As Boolean = False

                Do
                    ' Fields are joined with character 28 (the ASCII file separator); the flag is
                    ' 0 on the first request and 1 when asking for the next packet.
                    Dim Command = ToJoin(New String() {"S22", If(MorePackets, "1", "0")}, ChrW(28)).GetBytes

                    Dim Response = SignatureCaptureResponse.Parse(Device.GetData(Command))

                    Select Case Response.ResponseCode
                        Case SignatureCaptureResponseCode.Success
                            MorePackets = False

                        Case SignatureCaptureResponseCode.NotSupported
                            Throw New Exception("Terminal does not support signature capture")

                        Case SignatureCaptureResponseCode.Timeout
                            Throw New Exception("Terminal timed out")

                        Case SignatureCaptureResponseCode.Cancel
                            Throw New Exception("Signature capture was cancelled")

                        ' Code 4 means the terminal holds more data, so the loop repeats with the
                        ' flag set.
                        Case SignatureCaptureResponseCode.MorePackets
                            MorePackets = True

                        Case SignatureCaptureResponseCode.Unknown
                            Throw New Exception($"Unknown response code '{Response.RawResponseCode}' (NK)")

                        Case Else
                            Throw New Exception($"Unknown response code '{Response.RawResponseCode}' (NH)")

                    End Select

                    ' Only Success and MorePackets reach here, so payloads are kept in order:
                    ' replies S2204 with A, then S2200 with B, give A followed by B.
                    Result.AddRange(Response.ResponseData)
                Loop While MorePackets = True

                Return Result.ToArray
            End Function

        End Class

    End Class

End Namespace
