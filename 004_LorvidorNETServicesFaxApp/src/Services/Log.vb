Namespace Global.Lorvidor.NET.Services.Log

	Public Enum Sources
		Fax
	End Enum

	Public Enum LogLevels
		Minimal = 0
		Normal = 1
		Full = 2
	End Enum

	Public Enum MessageTypes
		Informative
		Warning
		Err
		Initialization
	End Enum

	''' <summary>
	''' One log entry: its type, the level a source must have to keep it, and its text.
	''' </summary>
	Public Class Message
		Public ReadOnly Property Type As MessageTypes
		Public ReadOnly Property Level As LogLevels
		Public ReadOnly Property Time As DateTime = DateTime.Now
		Public ReadOnly Property Text As String = ""

		Public Sub New(Optional ByVal type As MessageTypes = MessageTypes.Informative, Optional ByVal level As LogLevels = LogLevels.Normal)
			Me.Type = type
			Me.Level = level
		End Sub

		''' <summary>
		''' Adds a part to the text, "; " between parts.
		''' </summary>
		Public Sub Append(ByVal text As String)
			_Text &= If(_Text.Length > 0, "; ", "") & text
		End Sub

		Public Sub Append(ByVal name As String, ByVal value As Object)
			Append(name & ": " & Convert.ToString(value))
		End Sub

		Public Overrides Function ToString() As String
			Return Time.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & Type.ToString() & vbTab & Text
		End Function
	End Class

	''' <summary>
	''' The log of one source. A kept message raises MessageAdded and is appended as one line to
	''' the source's file beside the INI file, e.g. Fax.log.
	''' </summary>
	Public Class Source
		Public Event MessageAdded(ByVal msg As Message)

		Public ReadOnly Property Name As Sources
		Public ReadOnly Property Level As LogLevels

		Public Sub New(ByVal name As Sources, ByVal level As LogLevels)
			Me.Name = name
			Me.Level = level
		End Sub

		''' <summary>
		''' Keeps the message only when its level is within the source's.
		''' </summary>
		Public Sub Add(ByVal msg As Message)
			If msg.Level <= Level Then AddForced(msg)
		End Sub

		Public Sub AddForced(ByVal msg As Message)
			SyncLock Me
				File.AppendAllText(Path.Combine(Tools.System.IniFileFolder, Name.ToString() & ".log"), msg.ToString() & Environment.NewLine)
			End SyncLock
			RaiseEvent MessageAdded(msg)
		End Sub
	End Class

End Namespace
