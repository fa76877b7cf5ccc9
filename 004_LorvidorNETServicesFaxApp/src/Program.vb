Partial Module Main

	''' <summary>
	''' Starts the service with the INI folder given on the command line (the exe's folder when
	''' none is), shows its log window, and stops the service when the window is closed.
	''' </summary>
	Public Sub Main(ByVal args As String())
		Dim form As New Debug.LogForm()
		Start(form, If(args.Length > 0, args(0), Nothing))
		Application.Run(form)
		[Stop]()
	End Sub

End Module
