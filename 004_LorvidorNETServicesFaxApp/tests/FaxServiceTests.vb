Imports System.Threading
Imports ImageMagick
Imports Lorvidor.NET.Services.Database
Imports Lorvidor.NET.Services.Log
Imports Xunit

''' <summary>
''' Runs the service as its start does, with its log window, on a fax server's folders made for
''' each test under a new temporary folder, against the database that build.sh creates.
''' </summary>
Public Class FaxServiceTests
	Implements IDisposable

	Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "faxtest_" & Guid.NewGuid().ToString("N"))
	Private ReadOnly faxPath As String = Path.Combine(folder, "fax")
	Private ReadOnly form As New Debug.LogForm()

	Public Sub New()
		Directory.CreateDirectory(folder)
		Dim ini As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Tools.System.INI_FILE))
		File.WriteAllText(Path.Combine(folder, Tools.System.INI_FILE), ini.Replace("LogLevel=1", "LogLevel=2"))
		Tools.System.IniFileFolder = folder
		For Each subfolder As String In {"fax2folder", "folder2fax", "Recv_Log", "Send_Log", "archive"}
			Directory.CreateDirectory(Path.Combine(faxPath, subfolder))
		Next
		Sql("TRUNCATE SYS_AZI, SYS_CFG, SYS_FAX, SYS_ATT RESTART IDENTITY")
		Sql("INSERT INTO SYS_AZI (CDAZI, AZALS) VALUES (@p0, @p1)", "01", "ACME")
		Config("FAX_SERVER", "MYFAX")
		Config("FAX_SERVER_CHECK", "3600")
		Config("FAX_SERVER_MYF_FAXPATH", faxPath)
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		If Main.ServiceLog IsNot Nothing Then Main.Stop()
		form.Dispose()
		Directory.Delete(folder, True)
	End Sub

	Private Function Sql(ByVal text As String, ParamArray values() As Object) As Object
		Using connection = New Provider().Open(), command = connection.CreateCommand()
			command.CommandText = text
			For i As Integer = 0 To values.Length - 1
				command.Parameters.AddWithValue("p" & i, values(i))
			Next
			Return command.ExecuteScalar()
		End Using
	End Function

	Private Sub Config(ByVal key As String, ByVal value As String)
		Sql("INSERT INTO SYS_CFG (CFKEY, CFVAL) VALUES (@p0, @p1)", key, value)
	End Sub

	Private Function LogText() As String
		Dim logFile As String = Path.Combine(folder, "Fax.log")
		Return If(File.Exists(logFile), File.ReadAllText(logFile), "")
	End Function

	Private Function Fax(ByVal sub1 As String, ByVal sub2 As String, Optional ByVal name As String = "") As String
		Return Path.Combine(faxPath, sub1, sub2, name)
	End Function

	<Fact>
	Public Sub StartRunsTheTimerAndStopEndsIt()
		Sql("UPDATE SYS_CFG SET CFVAL = @p0 WHERE CFKEY = @p1", "1", "FAX_SERVER_CHECK")
		Main.Start(form, folder)
		Assert.Contains("Lorvidor.NET.Services.Fax STARTED; interval: 1", LogText())
		Assert.Contains(DirectCast(form.Controls(0), ListBox).Items.Cast(Of String)(), Function(item) item.Contains("Lorvidor.NET.Services.Fax STARTED"))
		Thread.Sleep(2500)
		Assert.Contains("Lorvidor.NET.Services.Fax executed", LogText())

		Main.Stop()
		Assert.Contains("Lorvidor.NET.Services.Fax STOPPED", LogText())
	End Sub

	<Fact>
	Public Sub StartAbortsWithoutMyFaxOrAFolderAndStartsNoTimer()
		Sql("UPDATE SYS_CFG SET CFVAL = @p0 WHERE CFKEY = @p1", "1", "FAX_SERVER_CHECK")
		Sql("UPDATE SYS_CFG SET CFVAL = @p0 WHERE CFKEY = @p1", "OTHER", "FAX_SERVER")
		Main.Start(form, folder)
		Assert.Contains("Lorvidor.NET.Services.Fax starting aborted; enabled: False", LogText())

		Sql("UPDATE SYS_CFG SET CFVAL = @p0 WHERE CFKEY = @p1", "MYFAX", "FAX_SERVER")
		Directory.Delete(Path.Combine(faxPath, "archive"))
		Main.Start(form, folder)
		Assert.Contains("Can't find Archive path", LogText())

		Thread.Sleep(1500)
		Assert.DoesNotContain("STARTED", LogText())
		Assert.DoesNotContain("Executing", LogText())
	End Sub

	<Fact>
	Public Sub SourceKeepsMessagesWithinItsLevelUnlessForced()
		Dim source As New Source(Sources.Fax, LogLevels.Normal)
		Dim kept As New List(Of String)
		AddHandler source.MessageAdded, Sub(msg) kept.Add(msg.Text)
		Dim full As New Message(MessageTypes.Informative, LogLevels.Full)
		full.Append("full")
		Dim normal As New Message()
		normal.Append("normal")
		normal.Append("id", 5)

		source.Add(full)
		source.Add(normal)
		source.AddForced(full)

		Assert.Equal({"normal; id: 5", "full"}, kept)
		Assert.Equal(2, File.ReadAllLines(Path.Combine(folder, "Fax.log")).Length)
	End Sub

	<Fact>
	Public Sub QueryTakesValuesAsParametersOfTheirType()
		Sql("INSERT INTO SYS_FAX (FXTYP, FXREF) VALUES (3, @p0)", "it's")
		Dim table As New Table("SYS_FAX")
		table.Fields.AddList("RECORD_ID, FXREF")
		table.Where = New Expression("FXTYP", SqlOperators.Equal, "3", SqlDataTypes.Integer)
		table.Where.And("FXREF", SqlOperators.Equal, "it's", SqlDataTypes.Text)
		Dim query As New Query(New Provider(), New Source(Sources.Fax, LogLevels.Minimal))

		Assert.Equal(1, query.Select(table).Rows.Count)
		Dim values As New Values()
		values.Add("FXTYP", "4", SqlDataTypes.Integer)
		Assert.Equal(1, query.Update("SYS_FAX", values, table.Where))
		Assert.Equal(0, query.Select(table).Rows.Count)
	End Sub

	<Fact>
	Public Sub ReadConfigGivesTheDefaultOrTheSavedValue()
		Dim sys As New Database.System(New Provider(), New Source(Sources.Fax, LogLevels.Minimal))
		Dim received As New DateTime(2026, 12, 15, 9, 30, 15, 250)

		Assert.Equal(300, sys.ReadConfig("FAX_SERVER_MISSING", 300))
		Assert.Equal(3600, sys.ReadConfig("FAX_SERVER_CHECK", 300))
		sys.SaveConfig("FAX_SERVER_MYF_DATE_RECEIVED", "", received)
		sys.SaveConfig("FAX_SERVER_MYF_DATE_RECEIVED", "", received.AddDays(1))
		Assert.Equal(received.AddDays(1), sys.ReadConfig("FAX_SERVER_MYF_DATE_RECEIVED", DateTime.MinValue))
	End Sub

	<Fact>
	Public Sub CheckStoresEachReceivedFaxOnce()
		Dim header As String = "FaxID" & vbTab & "CSID" & vbTab & "Number"
		Dim line1 As String = String.Join(vbTab, {"1", "ACME", "021234567", "", "Dic-14-2026 10:30:00", "30", "1", "14400", "TIF", "RCV1.tif", "1", "4", "Good", "7"})
		Dim line2 As String = String.Join(vbTab, {"2", "BETA", "029876543", "", "Dic-15-2026 09:00:00", "30", "1", "14400", "TIF", "RCV2.tif", "1", "4", "Good", "8"})
		Dim missing As String = line2.Replace("RCV2", "RCV3")
		File.WriteAllBytes(Fax("fax2folder", "RCV1.tif"), {1, 2, 3, 4})
		File.WriteAllBytes(Fax("fax2folder", "RCV2.tif"), {5, 6, 7, 8})
		File.WriteAllLines(Fax("Recv_Log", "a_log.recv"), {header, line1, vbTab & " ", line2, missing})
		Main.Start(form, folder)

		Main.Execute(Nothing)

		Assert.Equal(2, CInt(Sql("SELECT COUNT(*) FROM SYS_FAX f JOIN SYS_ATT a ON a.ATTBL = 'SYS_FAX' AND a.ATKEY = f.RECORD_ID WHERE f.FXTYP = 2 AND f.FXRAS IN ('ACME', 'BETA')")))
		Assert.Equal(New Byte() {5, 6, 7, 8}, Sql("SELECT a.ATDOC FROM SYS_FAX f JOIN SYS_ATT a ON a.ATKEY = f.RECORD_ID WHERE f.FXNUM = '029876543'"))
		Assert.True(File.Exists(Fax("Recv_Log", "CPT_Processed", "a_log.recv")))
		Assert.False(File.Exists(Fax("Recv_Log", "a_log.recv")))
		Assert.Equal(New DateTime(2026, 12, 15, 9, 0, 0), New Database.System(New Provider(), Main.ServiceLog).ReadConfig("FAX_SERVER_MYF_DATE_RECEIVED", DateTime.MinValue))
		Assert.Contains("Error adding received fax on SYS_FAX", LogText())

		File.WriteAllLines(Fax("Recv_Log", "b_log.recv"), {header, line1})
		Main.Execute(Nothing)
		Assert.Equal(2, CInt(Sql("SELECT COUNT(*) FROM SYS_FAX")))
		Assert.Contains("Received fax already stored", LogText())
	End Sub

	<Fact>
	Public Sub SendHandsEachFaxToTheServerAsTifAndContact()
		Main.Start(form, folder)
		Dim pdf As String = Path.Combine(folder, "two.pdf")
		Using pages As New MagickImageCollection()
			pages.Add(New MagickImage(MagickColors.White, 300, 200))
			pages.Add(New MagickImage(MagickColors.White, 200, 300))
			pages.Write(pdf)
		End Using
		Dim id As Integer = CInt(Sql("INSERT INTO SYS_FAX (CDAZI, FXTYP, FXNUM, FXRAS) VALUES ('01', 3, '+39 (02) 1234.567', 'Beta, Srl') RETURNING RECORD_ID"))
		Dim attachment As Integer = CInt(Sql("INSERT INTO SYS_ATT (ATTBL, ATKEY, ATNAM, ATDOC) VALUES ('SYS_FAX', @p0, 'two.PDF', @p1) RETURNING RECORD_ID", id, File.ReadAllBytes(pdf)))
		Dim second As Integer = CInt(Sql("INSERT INTO SYS_ATT (ATTBL, ATKEY, ATNAM, ATDOC) VALUES ('SYS_FAX', @p0, 'again.pdf', @p1) RETURNING RECORD_ID", id, File.ReadAllBytes(pdf)))
		Dim wrong As Integer = CInt(Sql("INSERT INTO SYS_FAX (FXTYP, FXNUM) VALUES (3, '( )') RETURNING RECORD_ID"))
		Dim temporary() As String = Directory.GetFiles(Path.GetTempPath(), "tmp*")

		Main.Execute(Nothing)

		Dim name As String = id & "_" & attachment
		Using tif As New MagickImageCollection(Fax("folder2fax", name & ".tif"))
			Assert.Equal(2, tif.Count)
			Assert.All(tif, Sub(page)
								Assert.Equal(CompressionMethod.Group4, page.Compression)
								Assert.True(page.Height > page.Width)
							End Sub)
		End Using
		Assert.Equal("ACME,Beta  Srl,021234567", File.ReadAllText(Fax("folder2fax", name & "_contact.csv")))
		Assert.Equal(name & "|" & id & "_" & second, Sql("SELECT FXREF FROM SYS_FAX WHERE RECORD_ID = @p0 AND FXTYP = 4", id))
		Assert.Equal(temporary, Directory.GetFiles(Path.GetTempPath(), "tmp*"))
		Assert.Equal(3, CInt(Sql("SELECT FXTYP FROM SYS_FAX WHERE RECORD_ID = @p0", wrong)))
		Assert.Contains("Error sending new fax. Wrong fax number; id: " & wrong, LogText())
	End Sub

	<Fact>
	Public Sub CloseMarksEachSentFaxOnce()
		Dim sent As Integer = CInt(Sql("INSERT INTO SYS_FAX (FXTYP, FXREF) VALUES (4, '7_8') RETURNING RECORD_ID"))
		Dim failed As Integer = CInt(Sql("INSERT INTO SYS_FAX (FXTYP, FXREF) VALUES (4, '9_10') RETURNING RECORD_ID"))
		Dim lost As Integer = CInt(Sql("INSERT INTO SYS_FAX (FXTYP, FXREF) VALUES (4, '11_12') RETURNING RECORD_ID"))
		Dim two As Integer = CInt(Sql("INSERT INTO SYS_FAX (FXTYP, FXREF) VALUES (4, '13_14|13_15') RETURNING RECORD_ID"))
		For Each name As String In {"7_8", "9_10", "13_14", "13_15"}
			File.WriteAllBytes(Fax("archive", name & "_001_submit.tif"), {1})
		Next
		Dim columns() As String = Enumerable.Repeat("x", 21).ToArray()
		Dim lines As New List(Of String) From {"header"}
		' The last line has no submitted time.
		For Each fax As String In {"7_8.tif S", "9_10.tif F", "11_12.tif S", "13_14.tif S", "13_15.tif S "}
			columns(6) = If(fax.EndsWith(" "), "", "Dic-15-2026 10:30:00")
			columns(7) = fax.Split(" "c)(0)
			columns(9) = fax.Split(" "c)(1)
			lines.Add(String.Join(vbTab, columns))
		Next
		File.WriteAllLines(Fax("Send_Log", "a_log.send"), lines)
		Main.Start(form, folder)

		Main.Execute(Nothing)

		Assert.Equal(1, CInt(Sql("SELECT FXTYP FROM SYS_FAX WHERE RECORD_ID = @p0 AND FXDAT = '2026-12-15 10:30:00' AND FXRE2 = @p1 AND FXTXT LIKE 'Job: x%'", sent, Fax("archive", "7_8_001_submit.tif"))))
		Assert.Equal(6, CInt(Sql("SELECT FXTYP FROM SYS_FAX WHERE RECORD_ID = @p0", failed)))
		Assert.Equal(4, CInt(Sql("SELECT FXTYP FROM SYS_FAX WHERE RECORD_ID = @p0", lost)))
		Assert.Equal(1, CInt(Sql("SELECT FXTYP FROM SYS_FAX WHERE RECORD_ID = @p0 AND FXDAT = '2026-12-15 10:30:00' AND FXREF = '13_15'", two)))
		Assert.Contains("Error reading submitted time; fxref: 13_15", LogText())
		Assert.Contains("File not found on Archive Path; fxref: 11_12", LogText())
		Assert.True(File.Exists(Fax("Send_Log", "CPT_Processed", "a_log.send")))

		Sql("UPDATE SYS_FAX SET FXTYP = 4 WHERE RECORD_ID = @p0", sent)
		File.WriteAllLines(Fax("Send_Log", "b_log.send"), lines.Take(2))
		Main.Execute(Nothing)
		Assert.Equal(4, CInt(Sql("SELECT FXTYP FROM SYS_FAX WHERE RECORD_ID = @p0", sent)))
	End Sub

End Class
