Imports Lorvidor.NET.Services.Database

Partial Module Main

	''' <summary>
	''' Stores the fax of one *_log.recv line: a SYS_FAX row with FXTYP 2 for the file named in
	''' FileRecv, found in the Fax2Folder path, and the file as its SYS_ATT attachment. The file's
	''' path in FXRE2 marks it as stored, so a line read again adds nothing. RecordId stays 0 when
	''' nothing was stored.
	''' </summary>
	Private Function AddFax(ByVal sLogInfo As String) As FaxInfo
		AddFax.RecordId = 0
		AddFax.DateTime = DateTime.MinValue

		Dim msg As Log.Message
		Try
			Dim sFaxLog() As String = sLogInfo.Split(vbTab)
			Dim faxFile As String = Path.Combine(m_FaxPath_Fax2Folder, Path.GetFileName(sFaxLog(colRecvLog.FileRecv).Trim()))
			Dim content() As Byte = File.ReadAllBytes(faxFile)

			Dim table As New Table("SYS_FAX")
			table.Fields.AddList("RECORD_ID")
			table.Where = New Expression("FXRE2", SqlOperators.Equal, faxFile, SqlDataTypes.Text)
			Dim sysFax As Database.Query = New Database.Query(ServiceData, ServiceLog)
			If Provider.CZero(sysFax.Scalar(table)) <> 0 Then
				msg = New Log.Message(Log.MessageTypes.Warning)
				msg.Append("Received fax already stored")
				msg.Append("file", faxFile)
				m_ServiceLog.Add(msg)
				Exit Function
			End If

			' The received time is written as in the send log, e.g. "Gen-01-2012 10:30:00".
			AddFax.DateTime = DateTime.Parse(sFaxLog(colRecvLog.ReceivedTime).Trim(), New Globalization.CultureInfo("it-IT", False))
			AddFax.Number = sFaxLog(colRecvLog.Number).Trim()
			AddFax.CSID = sFaxLog(colRecvLog.CSID).Trim()

			Dim faxValues As New Values()
			faxValues.Add("FXTYP", 2, SqlDataTypes.Integer)
			faxValues.Add("FXNUM", AddFax.Number, SqlDataTypes.Text)
			faxValues.Add("FXRAS", AddFax.CSID, SqlDataTypes.Text)
			faxValues.Add("FXDAT", AddFax.DateTime, SqlDataTypes.DateTime)
			faxValues.Add("FXOBJ", "Fax ricevuto da " & AddFax.CSID, SqlDataTypes.Text)
			faxValues.Add("FXREF", sFaxLog(colRecvLog.FaxID).Trim(), SqlDataTypes.Text)
			faxValues.Add("FXRE2", faxFile, SqlDataTypes.Text)
			Dim recordId As Integer = sysFax.Insert("SYS_FAX", faxValues)

			Dim attValues As New Values()
			attValues.Add("ATTBL", "SYS_FAX", SqlDataTypes.Text)
			attValues.Add("ATKEY", recordId, SqlDataTypes.Integer)
			attValues.Add("ATNAM", Path.GetFileName(faxFile), SqlDataTypes.Text)
			attValues.Add("ATDOC", content, SqlDataTypes.Binary)
			sysFax.Insert("SYS_ATT", attValues)
			AddFax.RecordId = recordId
		Catch ex As Exception
			msg = New Log.Message(Log.MessageTypes.Err)
			msg.Append("Error adding received fax on SYS_FAX")
			msg.Append("fax", sLogInfo)
			msg.Append("error", ex.Message)
			m_ServiceLog.Add(msg)
		End Try
	End Function

End Module
