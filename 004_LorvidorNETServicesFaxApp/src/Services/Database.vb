Imports Npgsql
Imports NpgsqlTypes

Namespace Global.Lorvidor.NET.Services.Database

	Public Enum SqlOperators
		Equal
		[Like]
	End Enum

	Public Enum SqlDataTypes
		[Integer]
		Text
		DateTime
		Binary
	End Enum

	''' <summary>
	''' The PostgreSQL database named by ConnectionString in the INI file's [Database] section.
	''' </summary>
	Public Class Provider
		Public ReadOnly Property ConnectionString As String = Tools.System.ReadINI("Database", "ConnectionString", "")

		Friend Function Open() As NpgsqlConnection
			Dim connection As New NpgsqlConnection(ConnectionString)
			connection.Open()
			Return connection
		End Function

		''' <summary>
		''' The value as text, "" for DBNull or Nothing.
		''' </summary>
		Public Shared Function CNull(ByVal value As Object) As String
			Return If(value Is Nothing OrElse IsDBNull(value), "", value.ToString())
		End Function

		''' <summary>
		''' The value itself, 0 for DBNull or Nothing.
		''' </summary>
		Public Shared Function CZero(ByVal value As Object) As Object
			Return If(value Is Nothing OrElse IsDBNull(value), 0, value)
		End Function
	End Class

	''' <summary>
	''' One field with its value, which goes into the SQL as a parameter of its data type: "3"
	''' with Integer goes in as 3.
	''' </summary>
	Friend Class Term
		Private ReadOnly m_Value As Object, m_DataType As SqlDataTypes, m_Operator As SqlOperators
		Public ReadOnly Field As String

		Public Sub New(ByVal field As String, ByVal value As Object, ByVal dataType As SqlDataTypes, Optional ByVal [operator] As SqlOperators = SqlOperators.Equal)
			Me.Field = field
			m_Value = value
			m_DataType = dataType
			m_Operator = [operator]
		End Sub

		''' <summary>
		''' Adds the value to the command as a parameter and gives back its name.
		''' </summary>
		Public Function Parameter(ByVal command As NpgsqlCommand) As String
			Dim name As String = "@p" & command.Parameters.Count
			Dim param As New NpgsqlParameter(name, DBNull.Value)
			If m_Value IsNot Nothing AndAlso Not IsDBNull(m_Value) Then
				Select Case m_DataType
					Case SqlDataTypes.Integer
						param.NpgsqlDbType = NpgsqlDbType.Integer
						param.Value = CInt(m_Value)
					Case SqlDataTypes.DateTime
						param.NpgsqlDbType = NpgsqlDbType.Timestamp
						param.Value = CDate(m_Value)
					Case SqlDataTypes.Binary
						param.NpgsqlDbType = NpgsqlDbType.Bytea
						param.Value = CType(m_Value, Byte())
					Case Else
						param.NpgsqlDbType = NpgsqlDbType.Text
						param.Value = CStr(m_Value)
				End Select
			End If
			command.Parameters.Add(param)
			Return name
		End Function

		Public Function Equality(ByVal command As NpgsqlCommand) As String
			Return Field & If(m_Operator = SqlOperators.Like, " LIKE ", " = ") & Parameter(command)
		End Function
	End Class

	''' <summary>
	''' A WHERE condition: its terms joined by AND. With no term there is no condition.
	''' </summary>
	Public Class Expression
		Private ReadOnly m_Terms As New List(Of Term)

		Public Sub New()
		End Sub

		Public Sub New(ByVal field As String, ByVal [operator] As SqlOperators, ByVal value As Object, ByVal dataType As SqlDataTypes)
			[And](field, [operator], value, dataType)
		End Sub

		Public Sub [And](ByVal field As String, ByVal [operator] As SqlOperators, ByVal value As Object, ByVal dataType As SqlDataTypes)
			m_Terms.Add(New Term(field, value, dataType, [operator]))
		End Sub

		Friend Function Sql(ByVal command As NpgsqlCommand) As String
			If m_Terms.Count = 0 Then Return ""
			Return " WHERE " & String.Join(" AND ", m_Terms.Select(Function(t) t.Equality(command)).ToArray())
		End Function
	End Class

	''' <summary>
	''' The values of an UPDATE or INSERT, each with its data type.
	''' </summary>
	Public Class Values
		Friend ReadOnly Terms As New List(Of Term)

		Public Sub Add(ByVal field As String, ByVal value As Object, ByVal dataType As SqlDataTypes)
			Terms.Add(New Term(field, value, dataType))
		End Sub
	End Class

	Public Class Field
		Public Property Name As String
		Public Property [Alias] As String
	End Class

	Public Class Fields
		Inherits List(Of Field)

		''' <summary>
		''' Adds each name of a comma-separated list such as "*" or "RECORD_ID, FXREF".
		''' </summary>
		Public Sub AddList(ByVal names As String)
			For Each name As String In names.Split(","c)
				Add(New Field With {.Name = name.Trim()})
			Next
		End Sub
	End Class

	Public Class Table
		Public ReadOnly Property Name As String
		Public ReadOnly Property Fields As New Fields
		Public Property Where As New Expression

		Public Sub New(ByVal name As String)
			Me.Name = name
		End Sub
	End Class

	''' <summary>
	''' Runs SQL built from a Table, Values and an Expression, every value as a parameter. Each
	''' statement is logged at the Full level.
	''' </summary>
	Public Class Query
		Private ReadOnly m_Provider As Provider, m_Log As Log.Source

		Public Sub New(ByVal provider As Provider, ByVal log As Log.Source)
			m_Provider = provider
			m_Log = log
		End Sub

		Private Function Run(Of T)(ByVal sql As Func(Of NpgsqlCommand, String), ByVal execute As Func(Of NpgsqlCommand, T)) As T
			Using connection As NpgsqlConnection = m_Provider.Open(), command As NpgsqlCommand = connection.CreateCommand()
				command.CommandText = sql(command)
				Dim msg As New Log.Message(Log.MessageTypes.Informative, Log.LogLevels.Full)
				msg.Append("sql", command.CommandText)
				m_Log.Add(msg)
				Return execute(command)
			End Using
		End Function

		Private Function SelectSql(ByVal table As Table, ByVal command As NpgsqlCommand) As String
			Return "SELECT " & String.Join(", ", table.Fields.Select(Function(f) f.Name).ToArray()) & " FROM " & table.Name & table.Where.Sql(command)
		End Function

		Public Function [Select](ByVal table As Table) As DataTable
			Return Run(Function(command) SelectSql(table, command),
				Function(command)
					Dim result As New DataTable()
					Using reader As NpgsqlDataReader = command.ExecuteReader()
						result.Load(reader)
					End Using
					Return result
				End Function)
		End Function

		''' <summary>
		''' The first column of the first row, Nothing when there is no row.
		''' </summary>
		Public Function Scalar(ByVal table As Table) As Object
			Return Run(Function(command) SelectSql(table, command), Function(command) command.ExecuteScalar())
		End Function

		''' <summary>
		''' Gives back the number of rows updated.
		''' </summary>
		Public Function Update(ByVal tableName As String, ByVal values As Values, ByVal where As Expression) As Integer
			Return Run(Function(command) "UPDATE " & tableName & " SET " & String.Join(", ", values.Terms.Select(Function(t) t.Equality(command)).ToArray()) & where.Sql(command),
				Function(command) command.ExecuteNonQuery())
		End Function

		''' <summary>
		''' Gives back the RECORD_ID of the new row.
		''' </summary>
		Public Function Insert(ByVal tableName As String, ByVal values As Values) As Integer
			Return Run(Function(command) "INSERT INTO " & tableName & " (" & String.Join(", ", values.Terms.Select(Function(t) t.Field).ToArray()) & ") VALUES (" & String.Join(", ", values.Terms.Select(Function(t) t.Parameter(command)).ToArray()) & ") RETURNING RECORD_ID",
				Function(command) CInt(command.ExecuteScalar()))
		End Function
	End Class

	''' <summary>
	''' The system tables: firms in SYS_AZI, settings in SYS_CFG and attachments in SYS_ATT.
	''' </summary>
	Public Class System
		Private ReadOnly m_Query As Query, m_Log As Log.Source

		Public Sub New(ByVal provider As Provider, ByVal log As Log.Source)
			m_Query = New Query(provider, log)
			m_Log = log
		End Sub

		''' <summary>
		''' Each firm as a field: Name is its code, Alias its alias.
		''' </summary>
		Public Function ReadFirms() As Fields
			Dim table As New Table("SYS_AZI")
			table.Fields.AddList("CDAZI, AZALS")
			Dim firms As New Fields
			For Each row As DataRow In m_Query.Select(table).Rows
				firms.Add(New Field With {.Name = Provider.CNull(row("CDAZI")), .Alias = Provider.CNull(row("AZALS"))})
			Next
			Return firms
		End Function

		''' <summary>
		''' The value of key saved for no firm, as the type of defaultValue, or defaultValue when
		''' there is none.
		''' </summary>
		Public Function ReadConfig(Of T)(ByVal key As String, ByVal defaultValue As T) As T
			Dim table As New Table("SYS_CFG")
			table.Fields.AddList("CFVAL")
			table.Where.And("CFKEY", SqlOperators.Equal, key, SqlDataTypes.Text)
			table.Where.And("CDAZI", SqlOperators.Equal, "", SqlDataTypes.Text)
			Dim value As Object = m_Query.Scalar(table)
			If value Is Nothing OrElse IsDBNull(value) Then Return defaultValue
			Return CType(Convert.ChangeType(value, GetType(T), Globalization.CultureInfo.InvariantCulture), T)
		End Function

		''' <summary>
		''' Saves the value of key for the firm ("" for none) as text; a DateTime keeps its
		''' fractions of a second.
		''' </summary>
		Public Sub SaveConfig(ByVal key As String, ByVal firm As String, ByVal value As Object)
			Dim values As New Values()
			values.Add("CFVAL", If(TypeOf value Is DateTime, CDate(value).ToString("o"), Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)), SqlDataTypes.Text)
			Dim where As New Expression("CFKEY", SqlOperators.Equal, key, SqlDataTypes.Text)
			where.And("CDAZI", SqlOperators.Equal, firm, SqlDataTypes.Text)
			If m_Query.Update("SYS_CFG", values, where) = 0 Then
				values.Add("CFKEY", key, SqlDataTypes.Text)
				values.Add("CDAZI", firm, SqlDataTypes.Text)
				m_Query.Insert("SYS_CFG", values)
			End If
		End Sub

		''' <summary>
		''' Writes the content of the SYS_ATT row to file. A missing row or content is logged and
		''' gives False.
		''' </summary>
		Public Function ReadAttachment(ByVal attachmentId As String, ByVal file As String) As Boolean
			Try
				Dim table As New Table("SYS_ATT")
				table.Fields.AddList("ATDOC")
				table.Where = New Expression("RECORD_ID", SqlOperators.Equal, attachmentId, SqlDataTypes.Integer)
				Dim content As Object = m_Query.Scalar(table)
				If content Is Nothing OrElse IsDBNull(content) Then Throw New FileNotFoundException("The attachment has no content")
				IO.File.WriteAllBytes(file, CType(content, Byte()))
				Return True
			Catch ex As Exception
				Dim msg As New Log.Message(Log.MessageTypes.Warning)
				msg.Append("Error reading attachment")
				msg.Append("id", attachmentId)
				msg.Append("err", ex.Message)
				m_Log.Add(msg)
				Return False
			End Try
		End Function
	End Class

End Namespace
