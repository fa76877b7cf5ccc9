' Runs a polling fax service that exchanges files with a fax server through shared folders. Start
' reads INI and database configuration and checks that every exchange folder exists; only then
' does it create a timer that calls Execute once per interval. Each tick runs Check, Send and
' Close in that order under a non-blocking lock, so a tick that finds the previous one still
' working is skipped rather than queued. Send turns SYS_FAX rows at FXTYP 3 into TIFF and
' contact-file pairs in the outgoing folder and moves the rows to FXTYP 4. Close reads the
' server's send logs and moves those rows to their final state, and Check reads the receive logs.
' The methods share the configuration fields, the firm list and the database objects created in
' Start, which the timer methods expect to be set.
Imports System.Threading
Imports Lorvidor.NET.Services.Tools
Imports Lorvidor.NET.Services.Database
Imports Lorvidor.NET.Services.Log
Imports Lorvidor.NET.Services.Debug
Imports System.IO

Partial Module Main

#Region " Const "
	''' <summary>
	''' Zero-based column positions in a tab-separated line of a receive log, from FaxID at 0 to
	''' CommID at 13.
	''' </summary>
	Private Enum colRecvLog
		FaxID = 0
		CSID
		Number
		Ext
		ReceivedTime
		TimeToRecv
		Line
		Speed
		Format
		FileRecv
		Pages
		Size
		Quality
		CommID
	End Enum
	''' <summary>
	''' Zero-based column positions in a tab-separated line of a send log, used by UpdateFax to
	''' index the result of Split(vbTab); FaxId is 0, DocqFile 7, Result 9 and Account 20.
	''' </summary>
	Private Enum colSendLog
		FaxId = 0
		Sender
		ServerIp
		Company
		Recipient
		Number
		SubmittedTime
		DocqFile
		Pages
		Result
		Speed
		Quality
		Size
		SentTime
		TTS
		FailedReason
		CSID
		Line
		COMMONID
		Notify
		Account
	End Enum
	''' <summary>
	''' Section of the INI file from which Start reads LogLevel.
	''' </summary>
	Public Const INI_SECTION = "Fax"
#End Region

#Region " Properties "
	''' <summary>
	''' Both properties return Nothing until Start has created the objects; Send passes them to
	''' every Database.Query it builds.
	''' </summary>
	Public ReadOnly Property ServiceLog() As Log.Source
		Get
			Return m_ServiceLog
		End Get
	End Property
	Public ReadOnly Property ServiceData() As Database.Provider
		Get
			Return m_ServiceData
		End Get
	End Property
#End Region

#Region " Declarations "
	''' <summary>
	''' Declared WithEvents so that m_ServiceLog_MessageAdded receives each message added to it.
	''' </summary>
	Private WithEvents m_ServiceLog As Log.Source
	Private m_LogForm As LogForm
	Private m_ServiceData As Database.Provider
	''' <summary>
	''' Set in Start. Check, Send, Close and UpdateFax read and save configuration and attachments
	''' through it, which is why the timer is created only after it is assigned.
	''' </summary>
	Private sys As Database.System
	''' <summary>
	''' Firm list read once in Start. An empty list stops the service from starting, and Send maps a
	''' row's CDAZI to the matching firm's Alias through it.
	''' </summary>
	Private firms As Database.Fields
	''' <summary>
	''' The timer fires Execute on a pool thread; the lock object keeps at most one Execute doing
	''' its work at a time.
	''' </summary>
	Private m_FaxSpoolTimer As System.Threading.Timer, m_FaxSpoolLock As New Object
#End Region

#Region " Initialization "
	''' <summary>
	''' Polling interval in seconds. Start multiplies it by 1000 for the timer, so 300 means a tick
	''' every 300000 ms, and zero prevents the start.
	''' </summary>
	Private m_CheckInterval As Integer = 300
	''' <summary>
	''' With the prefix below, FilterFaxNumber turns "+39" into "0039" and strips it from numbers
	''' that begin with it.
	''' </summary>
	Private m_InternationalCode As String = "+39"
	Private m_InternationalCodePrefix As String = "+"
	Private m_ForwardTo As String = ""
	''' <summary>
	''' Base folder. Start joins each of the following folder settings to it unless the configured
	''' value begins with "\\".
	''' </summary>
	Private m_FaxPath As String = ""
	Private m_FaxPath_Folder2Fax As String = "folder2fax"
	Private m_FaxPath_Fax2Folder As String = "fax2folder"
	Private m_FaxPath_RecvLog As String = "Recv_Log"
	Private m_FaxPath_SendLog As String = "Send_Log"
	''' <summary>
	''' Start overwrites this with the FAX_SERVER_MYF_PATH_ARCHIVE setting, whose default "archive"
	''' is taken under the base folder.
	''' </summary>
	Private m_FaxPath_Archive As String = "folder2fax\archive"
	''' <summary>
	''' Not read from configuration. CopyFile creates this subfolder under each log folder when it
	''' is missing, and processed logs are kept there.
	''' </summary>
	Private m_FaxPath_SubfolderProcessed As String = "CPT_Processed"
	Private m_FaxPrefix_Receive As String = "RCV"
	Private m_FaxPrefix_Sent As String = "SND"

	Private m_FaxOption_User As String = "user"
	Private m_FaxOption_Email As String = ""
	''' <summary>
	''' Put directly in front of the number in the contact file Send writes; empty by default.
	''' </summary>
	Private m_FaxOption_Prefix As String = ""

	''' <summary>
	''' Works in two phases. Logging is set up first so that the second phase can log its own
	''' failures; then configuration is read and checked, and the timer is created as the last step,
	''' so no tick can run against half-initialized fields. Every abort path logs and leaves the
	''' timer unset.
	''' </summary>
	Public Sub Start(Optional ByRef logForm As Lorvidor.NET.Services.Debug.LogForm = Nothing, Optional iniPath As String = Nothing)
		' *************************************************************************************************
		' Start Service
		' *************************************************************************************************
		Dim logLevel As LogLevels

		Try
			' A given path replaces the folder where the INI file is looked up, before LogLevel is
			' read from it.
			If iniPath IsNot Nothing Then Lorvidor.NET.Services.Tools.System.IniFileFolder = iniPath

			' LogLevel defaults to 1 when the INI file has no value. A failure in this phase is
			' shown in a message box, since the log source may not exist yet.
			logLevel = Tools.System.ReadINI(INI_SECTION, "LogLevel", 1)
			m_ServiceLog = New Log.Source(Log.Sources.Fax, logLevel)
			m_LogForm = logForm
		Catch ex As Exception
			'Application Error
			MessageBox.Show(ex.Message)
		End Try

		Try
			Dim checkType As Boolean
			m_ServiceData = New Database.Provider
			Dim msgStart As New Log.Message(Log.MessageTypes.Informative)
			msgStart.Append("Lorvidor.NET.Services.Fax initialization")
			msgStart.Append("ini path", Tools.System.IniFilePath)
			msgStart.Append("log level", logLevel.ToString() & " " & "(" & CInt(logLevel) & ")")
			msgStart.Append("data provider", m_ServiceData.ConnectionString)
			m_ServiceLog.Add(msgStart)

			' Firms and configuration come from the database only after the provider exists.
			sys = New Database.System(m_ServiceData, m_ServiceLog)
			firms = sys.ReadFirms

			' Controlli di Sistema/Utility
			checkType = sys.ReadConfig("FAX_SERVER", "").Equals("MYFAX")
			' Each setting below uses the field's current value as its default, so an absent key
			' keeps the value assigned at declaration.
			m_CheckInterval = sys.ReadConfig("FAX_SERVER_CHECK", m_CheckInterval)
			m_InternationalCode = sys.ReadConfig("FAX_SERVER_INTCODE", m_InternationalCode)
			m_InternationalCodePrefix = sys.ReadConfig("FAX_SERVER_INTCODE_PRE", m_InternationalCodePrefix)
			m_ForwardTo = sys.ReadConfig("FAX_SERVER_FORWARD", m_ForwardTo)

			' A folder setting beginning with "\\" is taken as is; any other value is joined to
			' this base, so with base "D:\Fax" the default "folder2fax" becomes
			' "D:\Fax\folder2fax". Path.Combine also returns the second value alone when it is
			' rooted, such as "E:\out".
			m_FaxPath = sys.ReadConfig("FAX_SERVER_MYF_FAXPATH", m_FaxPath)
			' Valorizzazione Fasi Elaborazone FAX
			m_FaxPath_Folder2Fax = If(sys.ReadConfig("FAX_SERVER_MYF_PATH_FOLDER2FAX", "folder2fax").StartsWith("\\"), sys.ReadConfig("FAX_SERVER_MYF_PATH_FOLDER2FAX", "folder2fax"), Path.Combine(m_FaxPath, sys.ReadConfig("FAX_SERVER_MYF_PATH_FOLDER2FAX", "folder2fax")))
			m_FaxPath_Fax2Folder = If(sys.ReadConfig("FAX_SERVER_MYF_PATH_FAX2FOLDER", "fax2folder").StartsWith("\\"), sys.ReadConfig("FAX_SERVER_MYF_PATH_FAX2FOLDER", "fax2folder"), Path.Combine(m_FaxPath, sys.ReadConfig("FAX_SERVER_MYF_PATH_FAX2FOLDER", "fax2folder")))
			m_FaxPath_RecvLog = If(sys.ReadConfig("FAX_SERVER_MYF_PATH_RECVLOG", "Recv_Log").StartsWith("\\"), sys.ReadConfig("FAX_SERVER_MYF_PATH_RECVLOG", "Recv_Log"), Path.Combine(m_FaxPath, sys.ReadConfig("FAX_SERVER_MYF_PATH_RECVLOG", "Recv_Log")))
			m_FaxPath_SendLog = If(sys.ReadConfig("FAX_SERVER_MYF_PATH_SENDLOG", "Send_Log").StartsWith("\\"), sys.ReadConfig("FAX_SERVER_MYF_PATH_SENDLOG", "Send_Log"), Path.Combine(m_FaxPath, sys.ReadConfig("FAX_SERVER_MYF_PATH_SENDLOG", "Send_Log")))
			m_FaxPath_Archive = If(sys.ReadConfig("FAX_SERVER_MYF_PATH_ARCHIVE", "archive").StartsWith("\\"), sys.ReadConfig("FAX_SERVER_MYF_PATH_ARCHIVE", "archive"), Path.Combine(m_FaxPath, sys.ReadConfig("FAX_SERVER_MYF_PATH_ARCHIVE", "archive")))

			m_FaxPrefix_Receive = sys.ReadConfig("FAX_SERVER_MYF_PREFIX_RECEIVE", "RCV")
			m_FaxPrefix_Sent = sys.ReadConfig("FAX_SERVER_MYF_PREFIX_SENT", "SND")

			m_FaxOption_User = sys.ReadConfig("FAX_SERVER_MYF_OPT_USER", m_FaxOption_User)
			m_FaxOption_Email = sys.ReadConfig("FAX_SERVER_MYF_OPT_EMAIL", m_FaxOption_Email)
			m_FaxOption_Prefix = sys.ReadConfig("FAX_SERVER_MYF_OPT_PREFIX", m_FaxOption_Prefix)

			' Controllo per l'avvio del Service
			If m_CheckInterval = 0 Or firms.Count = 0 Or Not checkType Then
				' The start is abandoned when the interval is 0, no firm exists or FAX_SERVER does
				' not hold the expected server type. The warning records all three values, so the
				' cause can be read from the log.
				Dim msg As New Log.Message(Log.MessageTypes.Warning, Log.LogLevels.Minimal)
				msg.Append("Lorvidor.NET.Services.Fax starting aborted")
				msg.Append("enabled", checkType)
				msg.Append("interval", m_CheckInterval)
				msg.Append("firms", firms.Count)
				m_ServiceLog.Add(msg)
				Exit Sub
			End If
			' Each exchange folder must exist; the first missing one is logged with its full path
			' and the service does not start. Directory.Exists returns False for an empty string,
			' so an unset base folder stops here.
			If Not Directory.Exists(m_FaxPath) Then
				Dim msg As New Log.Message(Log.MessageTypes.Err, Log.LogLevels.Minimal)
				msg.Append("Unable to initialize Fax: myFAX. Can't find base path")
				msg.Append("path", m_FaxPath)
				m_ServiceLog.Add(msg)
				Exit Sub
			End If
			If Not Directory.Exists(m_FaxPath_Folder2Fax) Then
				Dim msg As New Log.Message(Log.MessageTypes.Err, Log.LogLevels.Minimal)
				msg.Append("Unable to initialize Fax: myFAX. Can't find Folder2Fax path")
				msg.Append("path", m_FaxPath_Folder2Fax)
				m_ServiceLog.Add(msg)
				Exit Sub
			End If
			If Not Directory.Exists(m_FaxPath_Fax2Folder) Then
				Dim msg As New Log.Message(Log.MessageTypes.Err, Log.LogLevels.Minimal)
				msg.Append("Unable to initialize Fax: myFAX. Can't find Fax2Folder path")
				msg.Append("path", m_FaxPath_Fax2Folder)
				m_ServiceLog.Add(msg)
				Exit Sub
			End If
			If Not Directory.Exists(m_FaxPath_RecvLog) Then
				Dim msg As New Log.Message(Log.MessageTypes.Err, Log.LogLevels.Minimal)
				msg.Append("Unable to initialize Fax: myFAX. Can't find Receive Log path")
				msg.Append("path", m_FaxPath_RecvLog)
				m_ServiceLog.Add(msg)
				Exit Sub
			End If
			If Not Directory.Exists(m_FaxPath_SendLog) Then
				Dim msg As New Log.Message(Log.MessageTypes.Err, Log.LogLevels.Minimal)
				msg.Append("Unable to initialize Fax: myFAX. Can't find Send Log path")
				msg.Append("path", m_FaxPath_SendLog)
				m_ServiceLog.Add(msg)
				Exit Sub
			End If
			If Not Directory.Exists(m_FaxPath_Archive) Then
				Dim msg As New Log.Message(Log.MessageTypes.Err, Log.LogLevels.Minimal)
				msg.Append("Unable to initialize Fax: myFAX. Can't find Archive path")
				msg.Append("path", m_FaxPath_Archive)
				m_ServiceLog.Add(msg)
				Exit Sub
			End If


			' Start Timer
			m_FaxSpoolTimer = New System.Threading.Timer(AddressOf Execute, Nothing, m_CheckInterval * 1000, m_CheckInterval * 1000)

			' Logged only after the timer exists. The first Execute call comes one full interval
			' after creation and then repeats at the same period.
			Dim msgEnd As New Log.Message(Log.MessageTypes.Initialization, Log.LogLevels.Normal)
			msgEnd.Append("Lorvidor.NET.Services.Fax STARTED")
			msgEnd.Append("interval", m_CheckInterval)
			m_ServiceLog.Add(msgEnd)
		Catch ex As Exception
			' Errors in reading configuration or checking folders end here. When they occur before
			' the timer line, no timer is created.
			Dim msgEx As New Log.Message(Log.MessageTypes.Err, Log.LogLevels.Minimal)
			msgEx.Append("Error starting Lorvidor.NET.Services.Fax")
			msgEx.Append("err", ex.Message)
			m_ServiceLog.Add(msgEx)
		End Try
	End Sub
	''' <summary>
	''' Disposing the timer stops further ticks, but a tick already inside Execute is not waited
	''' for.
	''' </summary>
	Public Sub [Stop]()
		' *************************************************************************************************
		' Stop Service
		' *************************************************************************************************
		Try
			If (m_FaxSpoolTimer IsNot Nothing) Then m_FaxSpoolTimer.Dispose()
			' Clearing the field lets a later Start create a fresh timer and lets a second Stop
			' skip the Dispose.
			m_FaxSpoolTimer = Nothing

			Dim msg As New Log.Message()
			msg.Append("Lorvidor.NET.Services.Fax STOPPED")
			m_ServiceLog.AddForced(msg)
		Catch ex As Exception
			Dim msg As New Log.Message(Log.MessageTypes.Err, Log.LogLevels.Minimal)
			msg.Append("Error stopping Lorvidor.NET.Services.Fax")
			msg.Append("err", ex.Message)
			m_ServiceLog.AddForced(msg)
		End Try
	End Sub
#End Region

	''' <summary>
	''' Timer callback; the state argument is not read. TryEnter with a zero timeout returns at
	''' once, so when a previous tick is still working, this one only logs a warning and returns
	''' instead of waiting behind it.
	''' </summary>
	Public Sub Execute(ByVal state As Object)
		' *************************************************************************************************
		' Execute Thread lock
		' *************************************************************************************************
		Try
			If Monitor.TryEnter(m_FaxSpoolLock, 0) Then
				Try
					Dim startTime As DateTime = DateTime.Now
					Dim msg As Log.Message = New Log.Message(Log.MessageTypes.Informative, Log.LogLevels.Full)
					msg.Append("Executing Lorvidor.NET.Services.Fax")
					m_ServiceLog.Add(msg)

					' Errors from the fax work are caught by the inner handler, so the
					' Monitor.Exit below is still reached.
					Dim result As Boolean = ExecuteFaxServer()

					msg = New Log.Message(Log.MessageTypes.Informative, Log.LogLevels.Full)
					msg.Append("Lorvidor.NET.Services.Fax executed")
					msg.Append("time", DateTime.Now.Subtract(startTime).TotalSeconds.ToString("0.00000"))
					msg.Append("result", result)
					m_ServiceLog.Add(msg)
				Catch ex As Exception
					Dim msg As New Log.Message(Log.MessageTypes.Err, Log.LogLevels.Minimal)
					msg.Append("Error starting execution Lorvidor.NET.Services.Fax")
					msg.Append("err", ex.Message)
					m_ServiceLog.Add(msg)
				End Try

				' Releases the lock taken by TryEnter; only the thread that holds it reaches this
				' line.
				Monitor.Exit(m_FaxSpoolLock)
			Else
				Dim msgWarning As New Log.Message(Log.MessageTypes.Warning)
				msgWarning.Append("Lorvidor.NET.Services.Fax is still working, check aborted")
				m_ServiceLog.Add(msgWarning)
			End If
		Catch ex As Exception
			Dim msg As New Log.Message(Log.MessageTypes.Err, Log.LogLevels.Minimal)
			msg.Append("Unable to execute Lorvidor.NET.Services.Fax")
			msg.Append("err", ex.Message)
			m_ServiceLog.Add(msg)
		End Try
	End Sub
	''' <summary>
	''' Forwards each message added to the service log to the log form when Start was given one; a
	''' failure in the form is logged back into the service log.
	''' </summary>
	Private Sub m_ServiceLog_MessageAdded(ByVal msg As Log.Message) Handles m_ServiceLog.MessageAdded
		' *************************************************************************************************
		' Messages to Log Form
		' *************************************************************************************************
		Try
			If m_LogForm IsNot Nothing Then m_LogForm.AddMessage(m_ServiceLog, msg)
		Catch ex As Exception
			Dim msgEx As New Log.Message(Log.MessageTypes.Err)
			msgEx.Append("Error adding message on log form")
			msgEx.Append("err", ex.Message)
			m_ServiceLog.Add(msgEx)
		End Try
	End Sub

	''' <summary>
	''' Runs the three phases in a fixed order: incoming faxes from the receive logs, new outgoing
	''' faxes to the server folder, then results from the send logs. The summary is logged only when
	''' at least one count is positive, and the result is always True.
	''' </summary>
	Private Function ExecuteFaxServer() As Boolean
		Dim iNewFax As Integer = Check()
		Dim iSentFax As Integer = Send()
		Dim iClosedFax As Integer = Close()
		If iNewFax + iSentFax + iClosedFax > 0 Then
			Dim msg As New Log.Message(Log.MessageTypes.Informative)
			msg.Append("Lorvidor.NET.Services.Fax executed")
			msg.Append("newfax", iNewFax.ToString())
			msg.Append("sentfax", iSentFax.ToString())
			msg.Append("closedfax", iClosedFax.ToString())
			m_ServiceLog.Add(msg)
		End If
		Return True
	End Function

	'*************************************************************
	'*************************************************************
	'	Acquisizione Fax Archiviati
	'*************************************************************
	'*************************************************************
	Private Function Check() As Integer
		' The count is accumulated in the function's own name, so an exception part way through
		' returns the faxes counted so far. The latest date of a counted fax, starting from the
		' stored FAX_SERVER_MYF_DATE_RECEIVED, is saved back at the end.
		Dim lastDate As DateTime
		Dim firstLine As Boolean
		Dim logFile As String, line As String

		Try
			lastDate = sys.ReadConfig("FAX_SERVER_MYF_DATE_RECEIVED", DateTime.MinValue)

			' Only top-level files ending in "_log.recv" are read; processed logs sit in a
			' subfolder and are not found again.
			For Each logFile In Directory.GetFiles(m_FaxPath_RecvLog, "*_log.recv", SearchOption.TopDirectoryOnly)
				' Struttura file
				' 0 - fax id, 1 - terminal station id, 2 - telephone number, 3 - extension, 4 - received time of day, 5 - received elapsed time set, 6 - line, 7 - image resolution, 8 - file format, 9 - file received, 10 - number pages, 11 - file size, 12 - line quality, 13 - comm id
				' 0 - Fax ID;1 - CSID;2 - Telephone number;3 - Extension;4 - Received time of day;5 - Received elapsed time (s);6 - Line;7 - Speed (bps);8 - Image Resolution;9 - Image Format;10 - File Received;11 - Number of pages;12 - File size;13 - Line quality;14 - Comm ID

				firstLine = True

				' The first line of each file is a header and is skipped, as are lines made only
				' of tabs and spaces. Each remaining line goes to AddFax and counts when the
				' returned RecordId is positive.
				For Each line In File.ReadAllLines(logFile)
					If Not firstLine Then
						If line.Replace(vbTab, "").Trim().Length > 0 Then
							Dim fax As FaxInfo = AddFax(line)

							If fax.RecordId > 0 Then
								Check += 1
								If fax.DateTime > lastDate Then lastDate = fax.DateTime
							End If
						End If
					Else
						firstLine = False
					End If
				Next

				' The log is deleted only after its copy into the processed subfolder succeeded. A
				' failed copy leaves the log in place, and it is read again on the next tick.
				If CopyFile(logFile, Path.Combine(Path.Combine(m_FaxPath_RecvLog, m_FaxPath_SubfolderProcessed), Path.GetFileName(logFile))) Then File.Delete(logFile)
			Next

			' Not reached when an exception leaves the loop, so the stored date then stays as it
			' was.
			sys.SaveConfig("FAX_SERVER_MYF_DATE_RECEIVED", String.Empty, lastDate)
		Catch ex As Exception
			Dim msg As New Log.Message(Log.MessageTypes.Err)
			msg.Append("Error getting new fax")
			msg.Append("error", ex.Message)
			m_ServiceLog.Add(msg)
		End Try
	End Function
	''' <summary>
	''' Removes extension text anywhere in the name, not just at the end. ".TIFF" and ".tiff" are
	''' removed before ".TIF" and ".tif", since the other order would turn "12_34.TIFF" into
	''' "12_34F".
	''' </summary>
	Private Function ExtractFXREF(ByVal sDocqFile As String) As String
		Return sDocqFile.Replace(".PDF", "").Replace(".pdf", "").Replace(".TIFF", "").Replace(".tiff", "").Replace(".TIF", "").Replace(".tif", "").Trim()
	End Function
	''' <summary>
	''' With prefix "+" and code "+39", " +39 (02) 123.456" is trimmed, becomes "0039 (02) 123.456",
	''' then loses spaces, brackets and dots to give "003902123456"; the leading "0039" is cut,
	''' leaving "02123456". "+44 20 1234" becomes "0044201234" and is kept whole. Any exception
	''' gives an empty string, which Send logs as a wrong number.
	''' </summary>
	Private Function FilterFaxNumber(ByVal faxNumber As String, ByVal intCodePrefix As String, ByVal intCode As String) As String
		Try
			Dim fax As String = faxNumber.Trim().Replace(intCodePrefix, "00").Replace(" ", "").Replace("""", "").Replace("(", "").Replace(")", "").Replace(".", "").Replace(",", "")
			intCode = intCode.Replace(intCodePrefix, "00")

			If fax.StartsWith(intCode) Then fax = fax.Substring(intCode.Length)

			Return fax
		Catch ex As Exception
			Return String.Empty
		End Try
	End Function
	''' <summary>
	''' Creates the destination folder when needed and overwrites an existing file. Only an
	''' IOException is retried: there are three attempts one second apart, and the third failure is
	''' rethrown to the outer handler. Any failure is logged as a warning and returns False, which
	''' callers use to keep the source.
	''' </summary>
	Private Function CopyFile(ByVal source As String, ByVal dest As String) As Boolean
		Try
			Dim destDir As String = Path.GetDirectoryName(dest)
			If Not Directory.Exists(destDir) Then
				Directory.CreateDirectory(destDir)
			End If

			Dim attempt As Integer = 0
			While True
				Try
					System.IO.File.Copy(source, dest, True)
					Exit While
				Catch ex As System.IO.IOException
					attempt += 1
					If attempt >= 3 Then Throw ex
					System.Threading.Thread.Sleep(1000)
				End Try
			End While

			Dim msgQuick As New Log.Message(Log.MessageTypes.Informative, Log.LogLevels.Full)
			msgQuick.Append("File copied")
			msgQuick.Append("source", source)
			msgQuick.Append("dest", dest)
			m_ServiceLog.Add(msgQuick)
			Return True
		Catch ex As Exception
			Dim msg As New Log.Message(Log.MessageTypes.Warning, Log.LogLevels.Minimal)
			msg.Append("Error copying file")
			msg.Append("source", source)
			msg.Append("dest", dest)
			msg.Append("err", ex.Message)
			m_ServiceLog.Add(msg)
			Return False
		End Try
	End Function
	''' <summary>
	''' The count is accumulated in the function's name with one per attachment handed over, so a
	''' row with attachments 34 and 35 adds 2.
	''' </summary>
	Private Function Send() As Integer
		Dim recordId As String = ""
		Dim faxNumber As String = "", attachmentId As String = ""
		Dim firmName As String, firmAlias As String

		Try
			' Only rows at FXTYP 3 are taken. A row left at 3, because its number is empty or none
			' of its PDF attachments was handed over, is selected again on every tick.
			Dim table As New Table("SYS_FAX")
			table.Fields.AddList("*")
			table.Where = New Expression("FXTYP", SqlOperators.Equal, "3", SqlDataTypes.Integer)
			Dim sysFax As Database.Query = New Database.Query(ServiceData, ServiceLog)
			For Each row As DataRow In sysFax.Select(table).Rows
				recordId = Provider.CZero(row("RECORD_ID")).ToString()
				attachmentId = ""
				faxNumber = FilterFaxNumber(Provider.CNull(row("FXNUM")), m_InternationalCodePrefix, m_InternationalCode)
				' Commas in the name and alias become spaces because the contact file written
				' below separates alias, name and number with commas.
				firmName = Provider.CNull(row("FXRAS")).Replace(",", Space(1))
				firmAlias = Provider.CNull(row("CDAZI"))
				' The CDAZI value is compared, ignoring case, with each firm's Name and replaced
				' by that firm's Alias; when no firm matches, the CDAZI value itself is written.
				If firmAlias.Length > 0 Then
					For i As Integer = 0 To firms.Count - 1
						If firms(i).Name.ToUpper() = firmAlias.ToUpper() Then firmAlias = firms(i).Alias.Replace(",", Space(1)) : Exit For
					Next
				End If
				If faxNumber.Length > 0 Then
					' Attachments belong to the row through ATTBL "SYS_FAX" and an ATKEY equal to
					' its RECORD_ID. The last three letters of ATNAM must be "pdf" in any case.
					table = New Table("SYS_ATT")
					table.Fields.AddList("*")
					table.Where.And("ATTBL", SqlOperators.Equal, "SYS_FAX", SqlDataTypes.Text)
					table.Where.And("ATKEY", SqlOperators.Equal, Provider.CZero(row("RECORD_ID")).ToString(), SqlDataTypes.Integer)
					table.Where.And("LOWER(RIGHT(ATNAM, 3))", SqlOperators.Equal, "pdf", SqlDataTypes.Text)
					For Each attachmentRow As DataRow In sysFax.Select(table).Rows
						attachmentId = Provider.CZero(attachmentRow("RECORD_ID")).ToString()

						' GetTempFileName creates an empty file, which ReadAttachment fills; the
						' TIFF is written beside it with ".tif" appended.
						Dim faxFileTemp As String = IO.Path.GetTempFileName()
						' Record 12 with attachment 34 gives "12_34", the base name of both files
						' put in the outgoing folder and the name added to FXREF.
						Dim faxName As String = recordId & "_" & attachmentId

						If sys.ReadAttachment(attachmentId, faxFileTemp) Then
							If ConvertPDF2TIF(faxFileTemp, faxFileTemp + ".tif", 300, 300) Then
								' Both files are built in the temp folder and moved into the
								' outgoing folder only once complete, the TIFF first and its
								' contact file second.
								File.Move(faxFileTemp + ".tif", Path.Combine(m_FaxPath_Folder2Fax, faxName & ".tif"))

								Dim Contact As String = Path.GetTempFileName()
								' One ASCII line holds the alias, the firm name, then the option
								' prefix joined directly to the filtered number; with an empty
								' prefix this gives a line such as "ALIAS,Firm Name,02123456".
								System.IO.File.WriteAllText(Contact, firmAlias & "," & firmName & "," & m_FaxOption_Prefix & faxNumber, System.Text.Encoding.ASCII)
								File.Move(Contact, Path.Combine(m_FaxPath_Folder2Fax, faxName & "_contact.csv"))

								table = New Table("SYS_FAX")
								table.Where = New Expression("RECORD_ID", SqlOperators.Equal, recordId, SqlDataTypes.Integer)

								Dim FaxValues As New Values()
								Dim fxref As String = Provider.CNull(row("FXREF"))
								' The fax name is appended to any existing FXREF with "|", and
								' FXTYP 4 marks the row as handed to the fax server. The row keeps
								' the names, so the next attachment's name is appended to them.
								If fxref.Length > 0 Then fxref &= "|"
								fxref &= faxName
								row("FXREF") = fxref
								FaxValues.Add("FXREF", fxref, SqlDataTypes.Text)
								FaxValues.Add("FXTYP", 4, SqlDataTypes.Integer)
								sysFax = New Database.Query(ServiceData, ServiceLog)
								' The update is keyed by RECORD_ID, so each further attachment
								' rewrites the same row with the longer FXREF.
								sysFax.Update("SYS_FAX", FaxValues, table.Where)
								Send += 1

							Else
								Dim msgWErr As New Log.Message(Log.MessageTypes.Warning)
								msgWErr.Append("Error sending new fax. Problem on pdf2tif conversion")
								msgWErr.Append("id", recordId)
								msgWErr.Append("fax", Provider.CNull(row("FXNUM")))
								m_ServiceLog.Add(msgWErr)
							End If
						Else
							Dim msgErr As New Log.Message(Log.MessageTypes.Warning)
							msgErr.Append("Error sending new fax. Error reading attachment")
							msgErr.Append("id", recordId)
							msgErr.Append("fax", Provider.CNull(row("FXNUM")))
							m_ServiceLog.Add(msgErr)
						End If
						' The temporary copy, and the tif where it was not handed on, are deleted.
						File.Delete(faxFileTemp)
						File.Delete(faxFileTemp + ".tif")
					Next
				Else
					' A number that filters to empty is logged as an error on each tick, because
					' the row is not updated.
					Dim msgErr As New Log.Message(Log.MessageTypes.Err)
					msgErr.Append("Error sending new fax. Wrong fax number")
					msgErr.Append("id", recordId)
					msgErr.Append("fax", Provider.CNull(row("FXNUM")))
					m_ServiceLog.Add(msgErr)
				End If

			Next

			Return Send
		Catch ex As Exception
			' An exception skips the remaining rows; the count reached so far is still returned
			' through the function name.
			Dim msg As New Log.Message(Log.MessageTypes.Err)
			msg.Append("Error sending fax")
			msg.Append("fax", recordId)
			msg.Append("error", ex.Message)
			m_ServiceLog.Add(msg)
		End Try
	End Function
	'*************************************************************
	'*************************************************************
	'	Update Fax Inviati
	'*************************************************************
	'*************************************************************
	Private Function Close() As Integer
		' Mirrors Check for the send logs. Header and blank lines are skipped, each line goes to
		' UpdateFax, a positive RecordId is counted and its date kept, the log moves to the
		' processed subfolder only after a good copy, and the latest date is saved as
		' FAX_SERVER_MYF_DATE_CLOSED.
		Dim lastDate As DateTime
		Dim firstLine As Boolean
		Dim logFile As String, line As String

		Try
			lastDate = sys.ReadConfig("FAX_SERVER_MYF_DATE_CLOSED", DateTime.MinValue)

			For Each logFile In Directory.GetFiles(m_FaxPath_SendLog, "*_log.send", SearchOption.TopDirectoryOnly)
				firstLine = True

				For Each line In File.ReadAllLines(logFile)
					If Not firstLine Then
						If line.Replace(vbTab, "").Trim().Length > 0 Then
							Dim fax As FaxInfo = UpdateFax(line)
							If fax.RecordId > 0 Then
								Close += 1
								If fax.DateTime > lastDate Then lastDate = fax.DateTime
							End If
						End If
					Else
						firstLine = False
					End If
				Next

				If CopyFile(logFile, Path.Combine(Path.Combine(m_FaxPath_SendLog, m_FaxPath_SubfolderProcessed), Path.GetFileName(logFile))) Then File.Delete(logFile)
			Next

			sys.SaveConfig("FAX_SERVER_MYF_DATE_CLOSED", String.Empty, lastDate)
		Catch ex As Exception
			Dim msg As New Log.Message(Log.MessageTypes.Err)
			msg.Append("Error getting new fax")
			msg.Append("error", ex.Message)
			m_ServiceLog.Add(msg)
		End Try
	End Function
	''' <summary>
	''' Starts from defaults with Failure True and RecordId 0. RecordId becomes positive only when a
	''' matching SYS_FAX row at FXTYP 4 is found, and Close counts only those lines.
	''' </summary>
	Private Function UpdateFax(ByVal sLogInfo As String) As FaxInfo
		UpdateFax.JobId = ""
		UpdateFax.RecordId = 0
		UpdateFax.DateTime = DateTime.MinValue
		UpdateFax.CSID = ""
		UpdateFax.Number = ""
		UpdateFax.Failure = True
		UpdateFax.Log = ""
		UpdateFax.Pages = 0
		UpdateFax.User = ""
		UpdateFax.Ref = ""

		Dim sFXREF As String = ""
		Dim sArchive() As String
		Dim table As Table
		Dim tableResult As DataTable

		Try
			Dim sFaxLog() As String = sLogInfo.Split(vbTab)
			' The DocqFile column without its extension is the fax name written by Send, such as
			' "12_34".
			sFXREF = ExtractFXREF(sFaxLog(colSendLog.DocqFile))

			' The archive folder must hold a file named "<name>_*_submit.tif". The full path of
			' the first match is stored in FXRE2 and used to detect a line already applied.
			sArchive = Directory.GetFiles(m_FaxPath_Archive, sFXREF & "_*_submit.tif", SearchOption.TopDirectoryOnly)
			If sArchive.Length > 0 Then
				table = New Table("SYS_FAX")
				table.Fields.AddList("RECORD_ID")
				table.Where = New Expression("FXRE2", SqlOperators.Equal, sArchive(0), SqlDataTypes.Text)
				Dim sysFax As Database.Query = New Database.Query(ServiceData, ServiceLog)
				' A row that already holds this archive path in FXRE2 means the line was applied
				' before, so the function returns with RecordId 0 and the line is not counted
				' again.
				If Provider.CZero(sysFax.Scalar(table)) <> 0 Then Exit Function

				UpdateFax.JobId = sFaxLog(colSendLog.FaxId).Trim()
				' Only "F" in the Result column, in any case, counts as failure; any other value
				' is success.
				UpdateFax.Failure = sFaxLog(colSendLog.Result).Trim().ToUpper() = "F"
				UpdateFax.Ref = sFXREF
				' CSID takes the dialled number column and feeds the FXOBJ text.
				UpdateFax.CSID = sFaxLog(colSendLog.Number).Trim()
				UpdateFax.User = sFaxLog(colSendLog.Account).Trim()

				Try
					' A Pages value that is not a number leaves Pages at 0.
					UpdateFax.Pages = CInt(sFaxLog(colSendLog.Pages).Trim())
				Catch eEx As Exception
				End Try

				'SubmittedTime     ( "Jan-01-2012 00:00:00" )
				'SubmittedTime     ( "Gen-01-2012 00:00:00" )
				Try
					' "Gen-01-2012 10:30:00" is rebuilt as "2012/01/Gen" plus "10:30:00" and
					' parsed with it-IT. If parsing fails, the error is logged, DateTime stays
					' MinValue and FXDAT is left as it was.
					Dim sDate As String = sFaxLog(colSendLog.SubmittedTime).Split(Space(1))(0).Split("-")(2) & "/" & sFaxLog(colSendLog.SubmittedTime).Split(Space(1))(0).Split("-")(1) & "/" & sFaxLog(colSendLog.SubmittedTime).Split(Space(1))(0).Split("-")(0)
					Dim sTime As String = sFaxLog(colSendLog.SubmittedTime).Split(Space(1))(1)
					Dim myCulture As New System.Globalization.CultureInfo("it-IT", False)
					UpdateFax.DateTime = DateTime.Parse(sDate & " " & sTime, myCulture)
				Catch ex As Exception
					Dim msgDate As New Log.Message(Log.MessageTypes.Warning)
					msgDate.Append("Error reading submitted time")
					msgDate.Append("fxref", sFXREF)
					msgDate.Append("err", ex.Message)
					m_ServiceLog.Add(msgDate)
				End Try

				' Each part of the text is added in its own Try, so a short line missing a column
				' loses only that part.
				UpdateFax.Log = ""
				Try
					UpdateFax.Log &= "Job: " & UpdateFax.JobId & vbCrLf
				Catch ex As Exception
				End Try
				Try
					UpdateFax.Log &= "Esito: " & (Not UpdateFax.Failure).ToString & vbCrLf
				Catch ex As Exception
				End Try
				Try
					UpdateFax.Log &= "Errore: " & sFaxLog(colSendLog.FailedReason) & vbCrLf
				Catch ex As Exception
				End Try
				Try
					UpdateFax.Log &= "Data/Ora: " & UpdateFax.DateTime.ToString & vbCrLf
				Catch ex As Exception
				End Try
				Try
					UpdateFax.Log &= "Utente: " & UpdateFax.User & vbCrLf
				Catch ex As Exception
				End Try
				Try
					UpdateFax.Log &= "Concept ID: " & sFXREF & vbCrLf
				Catch ex As Exception
				End Try
				Try
					UpdateFax.Log &= "Sender: " & sFaxLog(colSendLog.Sender) & vbCrLf
				Catch ex As Exception
				End Try
				Try
					UpdateFax.Log &= "Server IP: " & sFaxLog(colSendLog.ServerIp) & vbCrLf
				Catch ex As Exception
				End Try
				Try
					UpdateFax.Log &= "Company: " & sFaxLog(colSendLog.Company) & vbCrLf
				Catch ex As Exception
				End Try
				Try
					UpdateFax.Log &= "Recipient: " & sFaxLog(colSendLog.Recipient) & vbCrLf
				Catch ex As Exception
				End Try
				Try
					UpdateFax.Log &= "Number: " & sFaxLog(colSendLog.Number) & vbCrLf
				Catch ex As Exception
				End Try
				Try
					UpdateFax.Log &= "Submitted Time: " & sFaxLog(colSendLog.SubmittedTime) & vbCrLf
				Catch ex As Exception
				End Try
				Try
					UpdateFax.Log &= "Sent Time: " & sFaxLog(colSendLog.SentTime) & vbCrLf
				Catch ex As Exception
				End Try
				Try
					UpdateFax.Log &= "Docq File: " & sFaxLog(colSendLog.DocqFile) & vbCrLf
				Catch ex As Exception
				End Try
				Try
					UpdateFax.Log &= "Pagine: " & sFaxLog(colSendLog.Pages) & vbCrLf
				Catch ex As Exception
				End Try
				Try
					UpdateFax.Log &= "Velocità: " & sFaxLog(colSendLog.Speed) & vbCrLf
				Catch ex As Exception
				End Try
				Try
					UpdateFax.Log &= "Qualità: " & sFaxLog(colSendLog.Quality) & vbCrLf
				Catch ex As Exception
				End Try
				Try
					UpdateFax.Log &= "Dimensioni: " & sFaxLog(colSendLog.Size) & vbCrLf
				Catch ex As Exception
				End Try
				Try
					UpdateFax.Log &= "Tempo Invio: " & sFaxLog(colSendLog.TTS) & vbCrLf
				Catch ex As Exception
				End Try
				Try
					UpdateFax.Log &= "Linea: " & sFaxLog(colSendLog.Line) & vbCrLf
				Catch ex As Exception
				End Try
				Try
					UpdateFax.Log &= "CSID: " & sFaxLog(colSendLog.CSID) & vbCrLf
				Catch ex As Exception
				End Try
				Try
					UpdateFax.Log &= "CommonID: " & sFaxLog(colSendLog.COMMONID) & vbCrLf
				Catch ex As Exception
				End Try
				Try
					UpdateFax.Log &= "Notify: " & sFaxLog(colSendLog.Notify) & vbCrLf
				Catch ex As Exception
				End Try

				'file fax originale
				table = New Table("SYS_FAX")
				table.Fields.AddList("RECORD_ID, FXREF")
				' The match is on one of the "|"-separated names in FXREF together with FXTYP 4.
				' Only the first matching row is updated.
				table.Where.And("'|' || FXREF || '|'", SqlOperators.Like, "%|" & sFXREF & "|%", SqlDataTypes.Text)
				table.Where.And("FXTYP", SqlOperators.Equal, 4, SqlDataTypes.Integer)
				sysFax = New Database.Query(ServiceData, ServiceLog)
				tableResult = sysFax.Select(table)
				' For "12_34" the pattern "%|12_34|%" matches FXREF "12_34|12_35", because the
				' value is wrapped as "|12_34|12_35|"; the wrapping stops a name such as "12_3"
				' from matching "12_34".
				If tableResult.Rows.Count > 0 Then UpdateFax.RecordId = CInt(Provider.CZero(tableResult.Rows(0)("RECORD_ID")))

				If UpdateFax.RecordId > 0 Then
					'aggiornamento fax
					table = New Table("SYS_FAX")
					Dim FaxValues As New Values()
					' FXDAT is written only when the submitted time was parsed.
					If UpdateFax.DateTime <> DateTime.MinValue Then FaxValues.Add("FXDAT", UpdateFax.DateTime, SqlDataTypes.DateTime)
					FaxValues.Add("FXOBJ", "Fax inviato a " & UpdateFax.CSID, SqlDataTypes.Text)
					FaxValues.Add("FXTXT", UpdateFax.Log, SqlDataTypes.Text)
					' After a sent fax, the names of the row's other faxes stay in FXREF and the row
					' stays at FXTYP 4 until the last of them. Then, or at the first failure, FXTYP
					' becomes 1 on success and 6 on failure; the row leaves state 4 and is not
					' matched again.
					Dim pending As String = If(UpdateFax.Failure, "", String.Join("|", Provider.CNull(tableResult.Rows(0)("FXREF")).Split("|"c).Where(Function(name) name <> sFXREF).ToArray()))
					' With FXREF "12_34|12_35", a sent "12_34" gives pending "12_35", so FXTYP
					' stays 4 and FXREF becomes "12_35". When "12_35" is sent, pending is empty,
					' FXTYP becomes 1 and FXREF keeps "12_35".
					FaxValues.Add("FXTYP", IIf(pending.Length > 0, 4, IIf(Not UpdateFax.Failure, 1, 6)), SqlDataTypes.Integer)
					FaxValues.Add("FXREF", If(pending.Length > 0, pending, UpdateFax.Ref), SqlDataTypes.Text)
					FaxValues.Add("FXRE2", sArchive(0), SqlDataTypes.Text)
					' FXSTA is set to 1 on every applied line.
					FaxValues.Add("FXSTA", 1, SqlDataTypes.Integer)
					table.Where = New Expression("RECORD_ID", SqlOperators.Equal, UpdateFax.RecordId, SqlDataTypes.Integer)

					sysFax = New Database.Query(ServiceData, ServiceLog)
					sysFax.Update("SYS_FAX", FaxValues, table.Where)
				End If
			Else
				' File non trovato nell'archvio per cui imposto un errore
				Dim msg As New Log.Message(Log.MessageTypes.Err)
				' Without an archive file the row is not touched and the line is not counted.
				' Close still moves the log to the processed subfolder, so the line is not tried
				' again.
				msg.Append("File not found on Archive Path")
				msg.Append("fxref", sFXREF)
				msg.Append("fax", sLogInfo)
				m_ServiceLog.Add(msg)
			End If
		Catch ex As Exception
			' The whole line is logged with the error, and Close still moves the log away
			' afterwards.
			Dim msg As New Log.Message(Log.MessageTypes.Err)
			msg.Append("Error updating fax on SYS_FAX")
			msg.Append("fax", sLogInfo)
			msg.Append("error", ex.Message)
			m_ServiceLog.Add(msg)
		End Try
	End Function

#Region "converting"

	''' <summary>
	''' Reads every page of the PDF at the given density, 300 by 300 dpi as Send calls it, and
	''' writes the pages as one multi-page TIFF. Any failure is logged and returns False, and Send
	''' then leaves that attachment unsent.
	''' </summary>
	Private Function ConvertPDF2TIF(ByVal sSourcePDF As String, ByVal sDestinationTIF As String, Optional ByVal widthResolution As Integer = 300, Optional ByVal heightResolution As Integer = 300) As Boolean
		Try
			Dim settings = New ImageMagick.MagickReadSettings()
			settings.Density = New ImageMagick.Density(widthResolution, heightResolution)
			' Settings the density to 300 dpi will create an image with a better quality

			Using images = New ImageMagick.MagickImageCollection()
				' Add all the pages of the pdf file to the collection
				images.Read(sSourcePDF, settings)

				Using allTiffPages = New ImageMagick.MagickImageCollection()
					' Each page is converted in place and added to a second collection, which is
					' written as a single file.
					For Each image In images
						image.Format = ImageMagick.MagickFormat.Tiff
						' Group 4 is a black-and-white encoding, and ColorType is set to Bilevel
						' below before the write.
						image.Settings.Compression = ImageMagick.CompressionMethod.Group4

						' Landscape pages are turned a quarter turn so that every page is written
						' portrait; a 3508 by 2480 page becomes 2480 by 3508.
						If image.Width > image.Height Then
							image.Rotate(-90)
						End If

						image.ColorType = ImageMagick.ColorType.Bilevel

						allTiffPages.Add(image)
					Next

					allTiffPages.Write(sDestinationTIF)
				End Using
			End Using
			Return True
		Catch ex As Exception
			Dim msg As New Log.Message(Log.MessageTypes.Warning, Log.LogLevels.Minimal)
			msg.Append("Error converting pdf to tif")
			msg.Append("source", sSourcePDF)
			msg.Append("dest", sDestinationTIF)
			msg.Append("err", ex.Message)
			m_ServiceLog.Add(msg)
			Return False
		End Try
	End Function

#End Region

#Region " Nested Type Definitions "
	''' <summary>
	''' Result of parsing one log line. A RecordId above zero is the only signal Check and Close use
	''' to count the line, and DateTime feeds the stored latest date.
	''' </summary>
	Private Structure FaxInfo
		Public JobId As String
		Public CSID As String
		Public Number As String
		Public DateTime As DateTime
		Public Failure As Boolean
		Public RecordId As Integer
		Public Log As String
		Public Pages As Integer
		Public User As String
		Public Ref As String
	End Structure
	Public Structure FaxNumberReference
		Public Firm As String
		Public Table As String
		Public KeyField As String
		Public Number As String
		Public Description As String

		Public Sub New(ByVal number As String, ByVal firmCode As String, ByVal tableName As String, ByVal tableKey As String, ByVal description As String)
			Me.Number = number
			Me.Firm = firmCode
			Me.Table = tableName
			Me.KeyField = tableKey
			Me.Description = description
		End Sub
	End Structure

#End Region

End Module
