' Stand-in for SQL Server (System.Data.SqlClient): keeps each database as a SQLite file.
' The ADO.NET classes the tool and NHibernate use; the T-SQL itself is run by TSql.

Namespace System.Data.SqlClient

	Public Class SqlConnection
		Inherits DbConnection
		Private _cs As String = ""
		Private _server As String = "", _db As String = ""
		Friend Sqlite As SqliteConnection
		Friend Tx As SqliteTransaction
		Friend ServerDir As String
		Public Sub New()
		End Sub
		Public Sub New(connectionString As String)
			Me.ConnectionString = connectionString
		End Sub
		Public Shared Sub ClearAllPools()
			SqliteConnection.ClearAllPools()
		End Sub
		Public Overrides Property ConnectionString As String
			Get
				Return _cs
			End Get
			Set(value As String)
				_cs = If(value, "")
				Dim b As New DbConnectionStringBuilder() With {.ConnectionString = _cs}
				_server = "" : _db = ""
				For Each k As String In b.Keys
					Select Case k.ToLowerInvariant()
						Case "data source", "server" : _server = CStr(b(k))
						Case "initial catalog", "database" : _db = CStr(b(k))
					End Select
				Next
			End Set
		End Property
		Public Overrides ReadOnly Property Database As String
			Get
				Return If(_db = "", "master", _db)
			End Get
		End Property
		Public Overrides ReadOnly Property DataSource As String
			Get
				Return _server
			End Get
		End Property
		''' <summary>
		''' Fixed in this stub; SQL Server reports the version of the server actually connected to.
		''' </summary>
		Public Overrides ReadOnly Property ServerVersion As String = "11.00.0000"
		Public Overrides ReadOnly Property State As ConnectionState
			Get
				Return If(Sqlite Is Nothing, ConnectionState.Closed, ConnectionState.Open)
			End Get
		End Property
		Friend Shared Function DbFile(serverDir As String, db As String) As String
			Return Path.Combine(serverDir, db & ".mdf")
		End Function
		Friend Shared Function IsMaster(db As String) As Boolean
			Return db = "" OrElse db.Equals("master", StringComparison.OrdinalIgnoreCase)
		End Function
		Public Overrides Sub Open()
			If Sqlite IsNot Nothing Then Return
			Dim root As String = Environment.GetEnvironmentVariable("SQLSERVER_STANDIN_DIR")
			If String.IsNullOrEmpty(root) Then root = Path.Combine(Path.GetTempPath(), "sqlserver-standin")
			ServerDir = Path.Combine(root, _server)
			Directory.CreateDirectory(ServerDir)
			Dim src As String = ":memory:"
			If Not IsMaster(_db) Then
				src = DbFile(ServerDir, _db)
				If Not File.Exists(src) Then Throw New SqlError($"Cannot open database ""{_db}"" requested by the login. The login failed.")
			End If
			Dim c As New SqliteConnection(OpenString(src))
			c.Open()
			TSql.Register(c, ServerDir)
			' Master lives only in memory here, so objects created in master are lost when the
			' connection closes, unlike SQL Server, where master persists.
			If src = ":memory:" Then TSql.Init(c)
			Sqlite = c
		End Sub
		Friend Shared Function OpenString(file As String) As String
			Return New SqliteConnectionStringBuilder() With {.DataSource = file, .Pooling = False, .DefaultTimeout = 30}.ToString()
		End Function
		Public Overrides Sub Close()
			If Sqlite Is Nothing Then Return
			Tx = Nothing
			Sqlite.Dispose()
			Sqlite = Nothing
		End Sub
		Protected Overrides Sub Dispose(disposing As Boolean)
			If disposing Then Close()
			MyBase.Dispose(disposing)
		End Sub
		''' <summary>
		''' This stub cannot switch databases and throws, whereas SqlClient switches the open
		''' connection to the named database.
		''' </summary>
		Public Overrides Sub ChangeDatabase(databaseName As String)
			Throw New NotSupportedException()
		End Sub
		''' <summary>
		''' The requested isolation level is ignored and the transaction reports Serializable,
		''' whereas SqlClient applies the level asked for.
		''' </summary>
		Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
			Tx = Sqlite.BeginTransaction(True)
			Return New SqlTransaction(Me, Tx)
		End Function
		Public Shadows Function BeginTransaction() As SqlTransaction
			Return CType(BeginDbTransaction(IsolationLevel.Unspecified), SqlTransaction)
		End Function
		Protected Overrides Function CreateDbCommand() As DbCommand
			Return New SqlCommand() With {.Connection = Me}
		End Function
	End Class

	Public Class SqlTransaction
		Inherits DbTransaction
		Private ReadOnly _con As SqlConnection
		Private _tx As SqliteTransaction
		Friend Sub New(con As SqlConnection, tx As SqliteTransaction)
			_con = con : _tx = tx : DbConnection = con
		End Sub
		Protected Overrides ReadOnly Property DbConnection As DbConnection
		Public Overrides ReadOnly Property IsolationLevel As IsolationLevel = IsolationLevel.Serializable
		Private Sub Finish(commit As Boolean)
			If _tx Is Nothing Then Throw New InvalidOperationException("This SqlTransaction has completed; it is no longer usable.")
			If commit Then _tx.Commit() Else _tx.Rollback()
			If _con.Tx Is _tx Then _con.Tx = Nothing
			_tx.Dispose() : _tx = Nothing
		End Sub
		Public Overrides Sub Commit()
			Finish(True)
		End Sub
		Public Overrides Sub Rollback()
			Finish(False)
		End Sub
		Protected Overrides Sub Dispose(disposing As Boolean)
			If disposing AndAlso _tx IsNot Nothing AndAlso _con.Tx Is _tx Then Finish(False)
			MyBase.Dispose(disposing)
		End Sub
	End Class

	Public Class SqlCommand
		Inherits DbCommand
		Public Sub New()
		End Sub
		Public Sub New(sql As String, con As SqlConnection)
			CommandText = sql : DbConnection = con
		End Sub
		Public Overrides Property CommandText As String = ""
		Public Overrides Property CommandTimeout As Integer = 30
		Public Overrides Property CommandType As CommandType = CommandType.Text
		Public Overrides Property DesignTimeVisible As Boolean
		Public Overrides Property UpdatedRowSource As UpdateRowSource
		Protected Overrides Property DbConnection As DbConnection
		Protected Overrides Property DbTransaction As DbTransaction ' ignored: a command joins its connection's transaction
		Public Shadows ReadOnly Property Parameters As New SqlParameterCollection()
		Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
			Get
				Return Parameters
			End Get
		End Property
		Protected Overrides Function CreateDbParameter() As DbParameter
			Return New SqlParameter()
		End Function
		Public Overrides Sub Cancel()
		End Sub
		Public Overrides Sub Prepare()
		End Sub
		Private Function Run() As TSql
			Dim con As SqlConnection = CType(DbConnection, SqlConnection)
			If con Is Nothing OrElse con.Sqlite Is Nothing Then Throw New InvalidOperationException("ExecuteReader requires an open and available Connection.")
			Dim t As New TSql(con, CommandTimeout, New List(Of Object()())(), New List(Of String())())
			' Only values are read: Direction is ignored, so output and return-value parameters
			' are never filled, unlike SqlClient.
			For Each p As SqlParameter In Parameters
				Dim n As String = p.ParameterName
				t.Vars(If(n.StartsWith("@"), n, "@" & n)) = p.Value
			Next
			t.Run(CommandText)
			Return t
		End Function
		Public Overrides Function ExecuteNonQuery() As Integer
			Return Run().Affected
		End Function
		Public Overrides Function ExecuteScalar() As Object
			Dim t As TSql = Run()
			If t.Sets.Count = 0 OrElse t.Sets(0).Length = 1 Then Return Nothing
			Return t.Sets(0)(1)(0)
		End Function
		Public Shadows Function ExecuteReader() As SqlDataReader
			Return CType(ExecuteDbDataReader(CommandBehavior.Default), SqlDataReader)
		End Function
		''' <summary>
		''' The CommandBehavior is ignored, so flags such as CloseConnection or SingleRow have no
		''' effect, unlike SqlClient.
		''' </summary>
		Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
			Dim t As TSql = Run()
			Return New SqlDataReader(t.Sets, t.Names, t.Affected)
		End Function
	End Class

	Public Class SqlParameter
		Inherits DbParameter
		Public Sub New()
		End Sub
		Public Sub New(name As String, value As Object)
			ParameterName = name : Me.Value = value
		End Sub
		Public Overrides Property DbType As DbType = DbType.String
		Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
		Public Overrides Property IsNullable As Boolean
		Public Overrides Property ParameterName As String = ""
		Public Overrides Property Size As Integer
		Public Overrides Property SourceColumn As String = ""
		Public Overrides Property SourceColumnNullMapping As Boolean
		Public Overrides Property Value As Object
		Public Overrides Sub ResetDbType()
			DbType = DbType.String
		End Sub
	End Class

	Public Class SqlParameterCollection
		Inherits DbParameterCollection
		Private ReadOnly L As New List(Of SqlParameter)()
		Public Overrides ReadOnly Property Count As Integer
			Get
				Return L.Count
			End Get
		End Property
		Public Overrides ReadOnly Property SyncRoot As Object = New Object()
		Public Overrides Function Add(value As Object) As Integer
			L.Add(CType(value, SqlParameter))
			Return L.Count - 1
		End Function
		Public Overrides Sub AddRange(values As Array)
			For Each v As Object In values : Add(v) : Next
		End Sub
		Public Overrides Sub Clear()
			L.Clear()
		End Sub
		Public Overrides Function Contains(value As Object) As Boolean
			Return L.Contains(TryCast(value, SqlParameter))
		End Function
		Public Overrides Function Contains(value As String) As Boolean
			Return IndexOf(value) >= 0
		End Function
		Public Overrides Sub CopyTo(array As Array, index As Integer)
			CType(L, ICollection).CopyTo(array, index)
		End Sub
		Public Overrides Function GetEnumerator() As IEnumerator
			Return L.GetEnumerator()
		End Function
		Protected Overrides Function GetParameter(index As Integer) As DbParameter
			Return L(index)
		End Function
		Protected Overrides Function GetParameter(parameterName As String) As DbParameter
			Return L(IndexOf(parameterName))
		End Function
		Public Overrides Function IndexOf(value As Object) As Integer
			Return L.IndexOf(TryCast(value, SqlParameter))
		End Function
		Public Overrides Function IndexOf(parameterName As String) As Integer
			Dim n As String = parameterName.TrimStart("@"c)
			Return L.FindIndex(Function(p) p.ParameterName.TrimStart("@"c).Equals(n, StringComparison.OrdinalIgnoreCase))
		End Function
		Public Overrides Sub Insert(index As Integer, value As Object)
			L.Insert(index, CType(value, SqlParameter))
		End Sub
		Public Overrides Sub Remove(value As Object)
			L.Remove(TryCast(value, SqlParameter))
		End Sub
		Public Overrides Sub RemoveAt(index As Integer)
			L.RemoveAt(index)
		End Sub
		Public Overrides Sub RemoveAt(parameterName As String)
			L.RemoveAt(IndexOf(parameterName))
		End Sub
		Protected Overrides Sub SetParameter(index As Integer, value As DbParameter)
			L(index) = CType(value, SqlParameter)
		End Sub
		Protected Overrides Sub SetParameter(parameterName As String, value As DbParameter)
			L(IndexOf(parameterName)) = CType(value, SqlParameter)
		End Sub
	End Class

	' Reads result sets that TSql materialized: row 0 of each set holds the column types.
	Public Class SqlDataReader
		Inherits DbDataReader
		Private ReadOnly _sets As List(Of Object()()), _names As List(Of String())
		Private _set As Integer, _row As Integer, _closed As Boolean
		Friend Sub New(sets As List(Of Object()()), names As List(Of String()), affected As Integer)
			_sets = sets : _names = names : RecordsAffected = affected
		End Sub
		Private ReadOnly Property Cur As Object()()
			Get
				Return If(_set < _sets.Count, _sets(_set), Nothing)
			End Get
		End Property
		Public Overrides Function Read() As Boolean
			If Cur Is Nothing OrElse _row + 1 >= Cur.Length Then _row = If(Cur Is Nothing, 0, Cur.Length) : Return False
			_row += 1
			Return True
		End Function
		Public Overrides Function NextResult() As Boolean
			_set += 1 : _row = 0
			Return _set < _sets.Count
		End Function
		Public Overrides ReadOnly Property FieldCount As Integer
			Get
				Return If(Cur Is Nothing, 0, Cur(0).Length)
			End Get
		End Property
		Public Overrides ReadOnly Property HasRows As Boolean
			Get
				Return Cur IsNot Nothing AndAlso Cur.Length > 1
			End Get
		End Property
		Public Overrides ReadOnly Property IsClosed As Boolean
			Get
				Return _closed
			End Get
		End Property
		''' <summary>
		''' Closing only sets a flag and rows stay readable, whereas a closed SqlDataReader throws
		''' on Read or any getter.
		''' </summary>
		Public Overrides Sub Close()
			_closed = True
		End Sub
		Public Overrides ReadOnly Property RecordsAffected As Integer
		Public Overrides ReadOnly Property Depth As Integer = 0
		Public Overrides Function GetValue(ordinal As Integer) As Object
			If _row < 1 OrElse _row >= Cur.Length Then Throw New InvalidOperationException("Invalid attempt to read when no data is present.")
			Return Cur(_row)(ordinal)
		End Function
		Public Overrides Function GetValues(values() As Object) As Integer
			Dim n As Integer = Math.Min(values.Length, FieldCount)
			For i As Integer = 0 To n - 1 : values(i) = GetValue(i) : Next
			Return n
		End Function
		Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
			Get
				Return GetValue(ordinal)
			End Get
		End Property
		Default Public Overrides ReadOnly Property Item(name As String) As Object
			Get
				Return GetValue(GetOrdinal(name))
			End Get
		End Property
		Public Overrides Function GetName(ordinal As Integer) As String
			Return _names(_set)(ordinal)
		End Function
		Public Overrides Function GetOrdinal(name As String) As Integer
			Dim i As Integer = Array.IndexOf(_names(_set), name)
			If i < 0 Then i = Array.FindIndex(_names(_set), Function(n) n.Equals(name, StringComparison.OrdinalIgnoreCase))
			If i < 0 Then Throw New IndexOutOfRangeException(name)
			Return i
		End Function
		Public Overrides Function GetFieldType(ordinal As Integer) As Type
			Return CType(Cur(0)(ordinal), Type)
		End Function
		Public Overrides Function GetDataTypeName(ordinal As Integer) As String
			Return GetFieldType(ordinal).Name
		End Function
		Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
			Return TypeOf GetValue(ordinal) Is DBNull
		End Function
		''' <summary>
		''' Typed getters convert with Visual Basic conversions, so GetInt32 on the string "5"
		''' returns 5, where SqlClient throws InvalidCastException for a column of another type.
		''' </summary>
		Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
			Return CBool(GetValue(ordinal))
		End Function
		Public Overrides Function GetByte(ordinal As Integer) As Byte
			Return CByte(GetValue(ordinal))
		End Function
		''' <summary>
		''' Unsupported here, like GetChars; SqlClient reads a range of a binary or text column.
		''' </summary>
		Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer() As Byte, bufferOffset As Integer, length As Integer) As Long
			Throw New NotSupportedException()
		End Function
		Public Overrides Function GetChar(ordinal As Integer) As Char
			Return CChar(GetValue(ordinal))
		End Function
		Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer() As Char, bufferOffset As Integer, length As Integer) As Long
			Throw New NotSupportedException()
		End Function
		Public Overrides Function GetDateTime(ordinal As Integer) As Date
			Return CDate(GetValue(ordinal))
		End Function
		Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
			Return CDec(GetValue(ordinal))
		End Function
		Public Overrides Function GetDouble(ordinal As Integer) As Double
			Return CDbl(GetValue(ordinal))
		End Function
		Public Overrides Function GetFloat(ordinal As Integer) As Single
			Return CSng(GetValue(ordinal))
		End Function
		Public Overrides Function GetGuid(ordinal As Integer) As Guid
			Return CType(GetValue(ordinal), Guid)
		End Function
		Public Overrides Function GetInt16(ordinal As Integer) As Short
			Return CShort(GetValue(ordinal))
		End Function
		Public Overrides Function GetInt32(ordinal As Integer) As Integer
			Return CInt(GetValue(ordinal))
		End Function
		Public Overrides Function GetInt64(ordinal As Integer) As Long
			Return CLng(GetValue(ordinal))
		End Function
		Public Overrides Function GetString(ordinal As Integer) As String
			Return CStr(GetValue(ordinal))
		End Function
		Public Overrides Function GetEnumerator() As IEnumerator
			Return New DbEnumerator(Me)
		End Function
	End Class

	''' <summary>
	''' Errors arrive as this exception, not SqlException, so a catch for SqlException misses them.
	''' </summary>
	Friend Class SqlError
		Inherits DbException
		Public Sub New(message As String, Optional inner As Exception = Nothing)
			MyBase.New(message, inner)
		End Sub
	End Class

End Namespace
