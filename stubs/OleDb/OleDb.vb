' Stand-in for the Jet OLE DB provider (Microsoft Access), which these machines do not have and
' which Mono's System.Data.OleDb cannot run. The .mdb that the connection string's Data Source
' names is an SQLite file here, and the SQL goes unchanged to SQLite through Mono.Data.Sqlite.
' It holds only the members that 003 calls.
Imports Mono.Data.Sqlite

Public Class OleDbConnection
	Friend ReadOnly Sqlite As New SqliteConnection
	Private m_ConnectionString As String = ""

	''' <summary>Takes the Data Source of an OLE DB connection string; the other parts are left.</summary>
	Public Property ConnectionString As String
		Get
			Return m_ConnectionString
		End Get
		Set(value As String)
			m_ConnectionString = value
			For Each part As String In Split(value, ";")
				Dim kv() As String = Split(part, "=", 2)
				If kv.Length = 2 AndAlso LCase(Trim(kv(0))) = "data source" Then
					Sqlite.ConnectionString = "Data Source=" & Trim(kv(1)).Replace("\", "/") & ";FailIfMissing=True"
				End If
			Next
		End Set
	End Property

	Public Sub Open()
		Sqlite.Open()
	End Sub

	Public Sub Close()
		Sqlite.Close()
	End Sub
End Class

Public Class OleDbCommand
	Private ReadOnly m_Command As New SqliteCommand
	Public ReadOnly Parameters As New OleDbParameterCollection With {.Sqlite = m_Command.Parameters}
	Public Property Connection As OleDbConnection
	Public Property CommandType As CommandType
	Public Property CommandText As String

	Public Function ExecuteReader() As OleDbDataReader
		Return New OleDbDataReader With {.Sqlite = Prepared().ExecuteReader()}
	End Function

	Public Function ExecuteNonQuery() As Integer
		Return Prepared().ExecuteNonQuery()
	End Function

	Private Function Prepared() As SqliteCommand
		m_Command.Connection = Connection.Sqlite
		m_Command.CommandText = CommandText
		Return m_Command
	End Function
End Class

Public Class OleDbParameterCollection
	Friend Sqlite As SqliteParameterCollection

	Public Sub AddWithValue(name As String, value As Object)
		Sqlite.AddWithValue(name, value)
	End Sub
End Class

Public Class OleDbDataReader
	Friend Sqlite As SqliteDataReader

	''' <summary>One row a column, with ColumnName and ColumnSize (the n of TEXT(n)).</summary>
	Public Function GetSchemaTable() As DataTable
		Return Sqlite.GetSchemaTable()
	End Function

	Public Sub Close()
		Sqlite.Close()
	End Sub
End Class
