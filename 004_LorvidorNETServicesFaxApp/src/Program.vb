Partial Module Main

	Private Declare Function dlopen Lib "libdl.so.2" (ByVal fileName As String, ByVal flags As Integer) As IntPtr

	''' <summary>
	''' Runs before the first use of the module, so before Magick.NET's first call. Magick.NET's
	''' native library carries its own GLib; opened by Mono (RTLD_GLOBAL) after the log window has
	''' loaded the system's, it binds to that one and aborts. Opened first with RTLD_LAZY Or
	''' RTLD_DEEPBIND, it binds to its own copies, and Mono's later load finds it loaded.
	''' </summary>
	Sub New()
		If Environment.OSVersion.Platform <> PlatformID.Unix Then Return
		Dim arch As String = If(Runtime.InteropServices.RuntimeInformation.ProcessArchitecture = Runtime.InteropServices.Architecture.Arm64, "arm64", "x64")
		dlopen(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "libMagick.Native-Q8-" & arch & ".dll.so"), &H1 Or &H8)
	End Sub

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
