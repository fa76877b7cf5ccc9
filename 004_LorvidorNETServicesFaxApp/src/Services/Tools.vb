Namespace Global.Lorvidor.NET.Services.Tools

	''' <summary>
	''' The services' settings: one INI file in IniFileFolder, with a section for each service.
	''' </summary>
	Public NotInheritable Class System

		Public Const INI_FILE As String = "Lorvidor.NET.Services.ini"

		Public Shared Property IniFileFolder As String = AppDomain.CurrentDomain.BaseDirectory

		Public Shared ReadOnly Property IniFilePath() As String
			Get
				Return Path.Combine(IniFileFolder, INI_FILE)
			End Get
		End Property

		''' <summary>
		''' Gives the value of key in [section] as the type of defaultValue, or defaultValue when
		''' the file or the key is missing. Names are matched in any case.
		''' </summary>
		Public Shared Function ReadINI(Of T)(ByVal section As String, ByVal key As String, ByVal defaultValue As T) As T
			If Not File.Exists(IniFilePath) Then Return defaultValue

			Dim currentSection As String = ""
			For Each line As String In File.ReadAllLines(IniFilePath)
				line = line.Trim()
				If line.StartsWith("[") AndAlso line.EndsWith("]") Then
					currentSection = line.Substring(1, line.Length - 2).Trim()
				ElseIf line.Contains("=") AndAlso currentSection.Equals(section, StringComparison.OrdinalIgnoreCase) Then
					If line.Substring(0, line.IndexOf("=")).Trim().Equals(key, StringComparison.OrdinalIgnoreCase) Then
						Return CType(Convert.ChangeType(line.Substring(line.IndexOf("=") + 1).Trim(), GetType(T), Globalization.CultureInfo.InvariantCulture), T)
					End If
				End If
			Next
			Return defaultValue
		End Function
	End Class

End Namespace
