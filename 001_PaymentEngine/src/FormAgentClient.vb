' Drives forms and text on a device through the Device_XPI_Core passed to the constructor. Each
' method sends a four-letter code and a payload whose fields are separated by ChrW(28), the ASCII
' file separator. Most methods wrap the send in enter and exit logging and in log-then-rethrow
' handling, so callers still see every failure.
Imports ralroRex

Namespace PaymentEngine
	Friend Class FormAgentClient
		''' <summary>
		''' Bit masks meant to be combined with Or. DisplayText sends the combined value as a
		''' decimal number, e.g. Visible Or BorderVisible Or WrapText = 1 + 2 + 16384 = 16387.
		''' </summary>
		<Flags()>
		Friend Enum DisplayTextOptionFlags As Integer
			Visible = &H1
			BorderVisible = &H2
			DisplayBordersWithScrollbar = &H200
			ShowVerticalScrollbar = &H400
			ShowHorizontalScrollbar = &H800
			StripLeadingBlanks = &H1000
			ShowAllText = &H2000
			WrapText = &H4000
			TransparentBackground = &H8000
		End Enum
		''' <summary>
		''' These members are sent by name, not by number, so renaming one changes the text put on
		''' the wire.
		''' </summary>
		Friend Enum FormAgentPropertyName
			Caption
			Input_String
			Selected
		End Enum
		Friend Enum FormAgentPropertyType
			[String]
			[Bool]
		End Enum
		''' <summary>
		''' ShowForm sends the numeric value, e.g. FadeIn goes out as "6".
		''' </summary>
		Friend Enum PresentationMode
			Normal = 1
			LeftToRight = 2
			RightToLeft = 3
			TopToBottom = 4
			BottomToTop = 5
			FadeIn = 6
		End Enum
		Friend Class DisplayTextOptions
			Public X As Integer = 0
			Public Y As Integer = 0
			Public Height As Integer
			Public Width As Integer
			Public FontSize As Integer = 18
			Public OptionFlags As DisplayTextOptionFlags
			Public Fonts As IEnumerable(Of String) = New String() {}
			Public Colors As IEnumerable(Of String) = New String() {}
		End Class
		Private Device As Device_XPI_Core
		Public Sub New(Device As Device_XPI_Core)
			If Device Is Nothing Then
				Throw New Exception($"{NameOf(Device)} cannot be null")
			End If
			Me.Device = Device
		End Sub
		Friend Sub InitForm(FormName As String, Optional DisableFormAfterSingleEvent As Boolean = True)
			Try
				Logger.Log("Enter", NameOf(InitForm))
				Device.MxCommand("XIFM", FormName & ChrW(28) & If(DisableFormAfterSingleEvent, "1", "0"))
			Catch ex As Exception
				Logger.LogException_LogOnly(ex, NameOf(InitForm))
				Throw
			Finally
				Logger.Log("Exit", NameOf(InitForm))
			End Try
		End Sub
		''' <summary>
		''' For example, field 3, Caption, String, "Hi" sends
		''' "3&lt;FS&gt;Caption&lt;FS&gt;String&lt;FS&gt;Hi", with FS being ChrW(28). No logging
		''' wraps this call.
		''' </summary>
		Friend Sub SetPropertyValue(FieldId As Integer, PropertyName As FormAgentPropertyName, PropertyType As FormAgentPropertyType, NewPropertyValue As String)
			Device.MxCommand("XSPV", $"{FieldId}{ChrW(28)}{PropertyName}{ChrW(28)}{PropertyType}{ChrW(28)}{NewPropertyValue}")
		End Sub
		Friend Function GetPropertyValue(FieldId As Integer, PropertyName As FormAgentPropertyName, PropertyType As FormAgentPropertyType) As String
			' The request is upper-cased, so the same read sends "3<FS>CAPTION<FS>STRING". The
			' value is response element 1, and a shorter response yields an empty string.
			Dim response = Device.MxGetData("XGPV", $"{FieldId}{ChrW(28)}{PropertyName}{ChrW(28)}{PropertyType}".ToUpper, 0, 5000)
			If response.Length > 1 Then Return response(1) Else Return ""
		End Function
		Friend Sub ShowForm(Optional PresentationMode As PresentationMode = PresentationMode.Normal)
			Try
				Logger.Log("Enter", NameOf(ShowForm))
				Device.MxCommand("XSFM", CInt(PresentationMode).ToString)
			Catch ex As Exception
				Logger.LogException_LogOnly(ex, NameOf(ShowForm))
				Throw
			Finally
				Logger.Log("Exit", NameOf(ShowForm))
			End Try
		End Sub
		Friend Sub EnableForm()
			Try
				Logger.Log("Enter", NameOf(EnableForm))
				Device.MxSend("XEFM", "1")
			Catch ex As Exception
				Logger.LogException_LogOnly(ex, NameOf(EnableForm))
				Throw
			Finally
				Logger.Log("Exit", NameOf(EnableForm))
			End Try
		End Sub
		Friend Sub ClearScreen()
			Try
				Logger.Log("Enter", NameOf(ClearScreen))
				Device.MxCommand("XCLS", "")
			Catch ex As Exception
				Logger.LogException_LogOnly(ex, NameOf(ClearScreen))
				Throw
			Finally
				Logger.Log("Exit", NameOf(ClearScreen))
			End Try
		End Sub
		Friend Sub DisplayText(Message As String, Options As DisplayTextOptions)
			Try
				Logger.Log("Enter", NameOf(DisplayText))
				' Both limits are checked before anything is sent: the message may be at most 1024
				' bytes as counted by the GetBytes extension, and Colors may have at most three
				' entries.
				If Message.GetBytes(Nothing).Length > 1024 Then Throw New Exception("Message cannot be more than 1024 bytes")
				If Options.Colors.Count > 3 Then Throw New Exception("DisplayTextOptions.Colors cannot have more than 3 values")
				' Nine fields in this order: X, Y, Height, Width, flags, fonts joined by "|", font
				' size, message, colors joined by "|". With defaults, Height 40, Width 200, flags
				' Visible and message "Hi", this gives 0,0,40,200,1,,18,Hi followed by an empty
				' color field.
				Dim xpi As String() = {Options.X.ToString, Options.Y.ToString, Options.Height.ToString, Options.Width.ToString, CInt(Options.OptionFlags).ToString, Options.Fonts.ToArray.ToJoin("|"), Options.FontSize.ToString, Message, Options.Colors.ToArray.ToJoin("|")}
				Device.MxSend("XDTX", xpi.ToJoin(ChrW(28)))
			Catch ex As Exception
				Logger.LogException_LogOnly(ex, NameOf(DisplayText))
				Throw
			Finally
				Logger.Log("Exit", NameOf(DisplayText))
			End Try
		End Sub
	End Class
End Namespace
