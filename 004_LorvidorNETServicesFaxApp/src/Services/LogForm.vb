Namespace Global.Lorvidor.NET.Services.Debug

	''' <summary>
	''' A window that lists the log messages it is given, the newest last.
	''' </summary>
	Public Class LogForm
		Inherits Form

		Private ReadOnly m_List As New ListBox With {.Dock = DockStyle.Fill, .HorizontalScrollbar = True}

		Public Sub New()
			Text = "Lorvidor.NET.Services"
			Size = New Drawing.Size(900, 400)
			Controls.Add(m_List)
		End Sub

		''' <summary>
		''' Safe from any thread: the line is added on the window's own thread.
		''' </summary>
		Public Sub AddMessage(ByVal source As Log.Source, ByVal message As Log.Message)
			If InvokeRequired Then
				BeginInvoke(New Action(Of Log.Source, Log.Message)(AddressOf AddMessage), source, message)
			Else
				m_List.Items.Add(source.Name.ToString() & vbTab & message.ToString())
				m_List.TopIndex = m_List.Items.Count - 1
			End If
		End Sub
	End Class

End Namespace
