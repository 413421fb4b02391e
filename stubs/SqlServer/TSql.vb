' Stand-in for SQL Server (System.Data.SqlClient): keeps each database as a SQLite file.
' TSql runs one T-SQL batch: a tokenizer, a small statement interpreter (DECLARE, SET, IF/ELSE,
' BEGIN/END, EXEC, the database and function statements) and a token rewrite of everything
' else to SQLite.

Namespace System.Data.SqlClient

	' A token: K is w word, s string, i [identifier], v @variable, n number, p punctuation.
	Friend Class Tk
		Public K As Char, T As String, V As String
		' Set on the ")" that closes an XML-typed expression (CAST AS XML, FOR XML ... TYPE).
		Public X As Boolean
		Public Sub New(k As Char, t As String, Optional v As String = Nothing)
			Me.K = k : Me.T = t : Me.V = If(v, t)
		End Sub
		Public Function W() As String
			Return If(K = "w"c, T.ToUpperInvariant(), "")
		End Function
		Public Overrides Function ToString() As String
			Select Case K
				Case "s"c : Return TSql.Quote(V)
				Case "i"c : Return "[" & V & "]"
				Case Else : Return T
			End Select
		End Function
	End Class

	Friend Class TSql
		Public ReadOnly Vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
		Public ReadOnly Sets As List(Of Object()()), Names As List(Of String())
		Public Affected As Integer = -1
		Private ReadOnly StrVars As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
		Private ReadOnly Con As SqlConnection, Timeout As Integer
		Private T As List(Of Tk)
		Private LastXml As Boolean
		Private Shared ReadOnly StmtWords As New HashSet(Of String) From {"SELECT", "SET", "EXEC", "EXECUTE", "INSERT", "UPDATE", "DELETE", "BEGIN", "DECLARE", "IF", "PRINT", "CREATE", "ALTER", "DROP", "RETURN", "BACKUP"}
		Private Shared ReadOnly TextTypes As New HashSet(Of String) From {"NVARCHAR", "VARCHAR", "NCHAR", "CHAR", "XML", "UNIQUEIDENTIFIER", "NTEXT", "TEXT", "SYSNAME"}
		Private Const Hidden As String = "name NOT LIKE 'sqlite%' AND name <> '__functions'"
		Private Const SysObjects As String = "(SELECT obj_id(name) AS object_id, name COLLATE NOCASE AS name, type FROM (SELECT name, CASE type WHEN 'view' THEN 'V' ELSE 'U' END AS type FROM sqlite_master WHERE type IN ('table', 'view') AND " & Hidden & " UNION ALL SELECT name, 'FN' FROM __functions))"
		Private Const SysDatabases As String = "(SELECT value COLLATE NOCASE AS name FROM json_each(db_names()))"
		Private Const InfoTables As String = "(SELECT 'dbo' AS TABLE_SCHEMA, name COLLATE NOCASE AS TABLE_NAME, CASE type WHEN 'view' THEN 'VIEW' ELSE 'BASE TABLE' END AS TABLE_TYPE FROM sqlite_master WHERE type IN ('table', 'view') AND " & Hidden & ")"
		Public Sub New(con As SqlConnection, timeout As Integer, sets As List(Of Object()()), names As List(Of String()))
			Me.Con = con : Me.Timeout = timeout : Me.Sets = sets : Me.Names = names
		End Sub
		Public Sub Run(sql As String)
			T = Lex(sql)
			RunRange(0, T.Count)
		End Sub
		Friend Shared Function Lex(s As String) As List(Of Tk)
			Dim o As New List(Of Tk), i As Integer = 0, n As Integer = s.Length
			While i < n
				Dim c As Char = s(i), j As Integer = i + 1
				If Char.IsWhiteSpace(c) Then i += 1 : Continue While
				If c = "-"c AndAlso j < n AndAlso s(j) = "-"c Then
					j = s.IndexOf(ControlChars.Lf, i) : i = If(j < 0, n, j) : Continue While
				End If
				If c = "/"c AndAlso j < n AndAlso s(j) = "*"c Then
					j = s.IndexOf("*/", i + 2) : i = If(j < 0, n, j + 2) : Continue While
				End If
				If (c = "N"c OrElse c = "n"c) AndAlso j < n AndAlso s(j) = "'"c Then i += 1 : j += 1 : c = "'"c
				If c = "'"c OrElse c = "["c OrElse c = """"c Then
					Dim q As Char = If(c = "["c, "]"c, c), sb As New StringBuilder()
					While j < n AndAlso (s(j) <> q OrElse (j + 1 < n AndAlso s(j + 1) = q))
						sb.Append(s(j)) : j += If(s(j) = q, 2, 1)
					End While
					o.Add(New Tk(If(c = "'"c, "s"c, "i"c), s.Substring(i, Math.Min(j + 1, n) - i), sb.ToString()))
					j += 1
				ElseIf c = "@"c OrElse c = "_"c OrElse c = "#"c OrElse Char.IsLetter(c) Then
					While j < n AndAlso (Char.IsLetterOrDigit(s(j)) OrElse "_@#$".Contains(s(j))) : j += 1 : End While
					o.Add(New Tk(If(c = "@"c, "v"c, "w"c), s.Substring(i, j - i)))
				ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso j < n AndAlso Char.IsDigit(s(j))) Then
					While j < n AndAlso (Char.IsLetterOrDigit(s(j)) OrElse s(j) = "."c) : j += 1 : End While
					o.Add(New Tk("n"c, s.Substring(i, j - i)))
				Else
					If j < n AndAlso {"<>", "<=", ">=", "!=", "||"}.Contains(s.Substring(i, 2)) Then j += 1
					o.Add(New Tk("p"c, s.Substring(i, j - i)))
				End If
				i = j
			End While
			Return o
		End Function
		Friend Shared Function Quote(s As String) As String
			Return "'" & s.Replace("'", "''") & "'"
		End Function
		Private Shared Function P(s As String) As Tk
			Return New Tk("p"c, s)
		End Function
		Private Shared Function Wd(s As String) As Tk
			Return New Tk("w"c, s)
		End Function
		Private Shared Function W(t As List(Of Tk), i As Integer) As String
			Return If(i >= 0 AndAlso i < t.Count, t(i).W(), "")
		End Function
		Private Shared Function Pt(t As List(Of Tk), i As Integer, s As String) As Boolean
			Return i >= 0 AndAlso i < t.Count AndAlso t(i).K = "p"c AndAlso t(i).T = s
		End Function
		' Nesting change of a token: ( CASE BEGIN open, ) END close.
		Private Shared Function Dep(k As Tk) As Integer
			If k.K = "p"c Then Return If(k.T = "(", 1, If(k.T = ")", -1, 0))
			Select Case k.W()
				Case "CASE", "BEGIN" : Return 1
				Case "END" : Return -1
			End Select
			Return 0
		End Function
		' Index of the token that closes the one at i.
		Private Shared Function Match(t As List(Of Tk), i As Integer) As Integer
			Dim d As Integer = 0
			For j As Integer = i To t.Count - 1
				d += Dep(t(j))
				If d = 0 Then Return j
			Next
			Throw New SqlError("Incorrect syntax: '" & t(i).T & "' is not closed.")
		End Function
		' Index of the first depth-0 keyword w (followed by w2 when given), or -1.
		Private Shared Function Top(t As List(Of Tk), kw As String, Optional kw2 As String = Nothing) As Integer
			Dim d As Integer = 0
			For i As Integer = 0 To t.Count - 1
				If d = 0 AndAlso t(i).W() = kw AndAlso (kw2 Is Nothing OrElse W(t, i + 1) = kw2) Then Return i
				d += Dep(t(i))
			Next
			Return -1
		End Function
		' Splits t from start at depth-0 commas.
		Private Shared Function Split(t As List(Of Tk), start As Integer) As List(Of List(Of Tk))
			Dim r As New List(Of List(Of Tk)) From {New List(Of Tk)}, d As Integer = 0
			For i As Integer = start To t.Count - 1
				If d = 0 AndAlso Pt(t, i, ",") Then r.Add(New List(Of Tk)) : Continue For
				d += Dep(t(i)) : r(r.Count - 1).Add(t(i))
			Next
			Return r
		End Function
		Private Function StmtEnd(i As Integer) As Integer
			Select Case W(T, i)
				Case "IF"
					Dim j As Integer = StmtEnd(CondEnd(i + 1)), k As Integer = j
					If Pt(T, k, ";") Then k += 1
					Return If(W(T, k) = "ELSE", StmtEnd(k + 1), j)
				Case "BEGIN"
					Return Match(T, i) + 1
			End Select
			Dim d As Integer = 0
			For k As Integer = i To T.Count - 1
				If d = 0 AndAlso k > i AndAlso (Pt(T, k, ";") OrElse W(T, k) = "ELSE") Then Return k
				d += Dep(T(k))
				If d < 0 Then Return k
			Next
			Return T.Count
		End Function
		' End of an IF condition: the first depth-0 statement keyword.
		Private Function CondEnd(i As Integer) As Integer
			Dim d As Integer = 0
			For k As Integer = i To T.Count - 1
				If d = 0 AndAlso StmtWords.Contains(W(T, k)) Then Return k
				d += Dep(T(k))
			Next
			Throw New SqlError("Incorrect syntax near 'IF'.")
		End Function
		Private Sub RunRange(a As Integer, b As Integer)
			Dim i As Integer = a
			While i < b
				If Pt(T, i, ";") Then i += 1 : Continue While
				Dim e As Integer = Math.Min(StmtEnd(i), b)
				If e <= i Then Throw New SqlError("Incorrect syntax near '" & T(i).T & "'.")
				Exec(i, e)
				i = e
			End While
		End Sub
		Private Sub Exec(a As Integer, e As Integer)
			Dim s As List(Of Tk) = T.GetRange(a, e - a), verb As String = W(T, a)
			Select Case verb
				Case "IF"
					Dim c As Integer = CondEnd(a + 1), j As Integer = StmtEnd(c), k As Integer = j
					If Pt(T, k, ";") Then k += 1
					If CInt(Scalar(Tr(T.GetRange(a + 1, c - a - 1)), "SELECT CASE WHEN ", " THEN 1 ELSE 0 END")) = 1 Then
						RunRange(c, j)
					ElseIf k < e AndAlso W(T, k) = "ELSE" Then
						RunRange(k + 1, e)
					End If
				Case "BEGIN"
					RunRange(a + 1, e - 1)
				Case "DECLARE"
					For Each d As List(Of Tk) In Split(s, 1)
						Dim name As String = d(0).T, eq As Integer = d.FindIndex(Function(x) x.K = "p"c AndAlso x.T = "=")
						If d.Count > 1 AndAlso TextTypes.Contains(d(1).W()) Then StrVars.Add(name)
						Vars(name) = If(eq < 0, Nothing, Eval(name, d.GetRange(eq + 1, d.Count - eq - 1)))
					Next
				Case "SET"
					' SET of a session option (NOCOUNT, ANSI_NULLS, ...) changes nothing here.
					If s.Count > 3 AndAlso s(1).K = "v"c Then Vars(s(1).T) = Eval(s(1).T, s.GetRange(3, s.Count - 3))
				Case "EXEC", "EXECUTE"
					If Pt(s, 1, "(") Then
						Dim inner As New TSql(Con, Timeout, Sets, Names)
						inner.Run(CStr(If(s(2).K = "v"c, Vars(s(2).T), s(2).V)))
						If inner.Affected >= 0 Then Affected = Math.Max(Affected, 0) + inner.Affected
					ElseIf s.Exists(Function(x) x.V.Equals("xp_instance_regread", StringComparison.OrdinalIgnoreCase)) Then
						Dim dir As String = Path.Combine(Con.ServerDir, "Backup")
						Directory.CreateDirectory(dir)
						For i As Integer = 2 To s.Count - 1
							If s(i).W() = "OUTPUT" AndAlso s(i - 1).K = "v"c Then Vars(s(i - 1).T) = dir
						Next
					Else
						' Any other stored procedure, system ones included, raises this error even
						' where SQL Server provides it.
						Throw New SqlError("Could not find stored procedure '" & s(1).V & "'.")
					End If
				' PRINT is skipped with no output; SQL Server sends the text to the client as an
				' informational message.
				Case "PRINT"
				Case "CREATE", "ALTER", "DROP", "BACKUP"
					Select Case W(T, a + 1)
						Case "DATABASE" : DbOp(verb, s)
						Case "FUNCTION" : FuncOp(verb, s)
						Case "TABLE"
							If verb = "CREATE" Then CreateTable(s) Else If verb = "ALTER" Then AlterTable(s) Else RunSql(Tr(s))
						Case Else : RunSql(Tr(s))
					End Select
				Case Else
					RunSql(Tr(s))
			End Select
		End Sub
		Private Function Eval(name As String, expr As List(Of Tk)) As Object
			Return Scalar(Tr(expr, StrVars.Contains(name)), "SELECT ")
		End Function
		Private Sub DbOp(verb As String, s As List(Of Tk))
			Dim name As String = s(2).V, f As String = SqlConnection.DbFile(Con.ServerDir, name)
			If SqlConnection.IsMaster(name) OrElse File.Exists(f) Then
				If verb = "CREATE" Then Throw New SqlError($"Database '{name}' already exists. Choose a different database name.")
			ElseIf verb = "DROP" Then
				Throw New SqlError($"Cannot drop the database '{name}', because it does not exist or you do not have permission.")
			ElseIf verb <> "CREATE" Then
				Throw New SqlError($"Database '{name}' does not exist. Make sure that the name is entered correctly.")
			End If
			Select Case verb
				Case "CREATE"
					Using c As New SqliteConnection(SqlConnection.OpenString(f))
						c.Open() : Init(c)
					End Using
				Case "DROP"
					For Each x As String In {"", "-wal", "-shm", "-journal"} : File.Delete(f & x) : Next
				Case "BACKUP"
					' BACKUP writes a SQLite copy of the database file to the first quoted path in
					' the statement, replacing any file there; WITH options are not read and the
					' result is not a SQL Server backup file.
					Dim dst As String = Path.GetFullPath(s.Find(Function(x) x.K = "s"c).V.Replace("\"c, Path.DirectorySeparatorChar))
					Directory.CreateDirectory(Path.GetDirectoryName(dst))
					File.Delete(dst)
					Using c As New SqliteConnection(SqlConnection.OpenString(f))
						c.Open()
						Direct(c, Nothing, "VACUUM INTO $p0", dst)
					End Using
			End Select
		End Sub
		' CREATE/ALTER/DROP FUNCTION [dbo].[Name]() RETURNS type AS BEGIN RETURN (expr) END: the expression is kept in __functions.
		Private Sub FuncOp(verb As String, s As List(Of Tk))
			' Only parameterless functions whose body is one RETURN expression are kept; a call
			' dbo.Name() is later replaced by that expression in parentheses inside Tr, so other
			' function forms do not work as in SQL Server.
			Dim name As String = s(If(Pt(s, 3, "."), 4, 2)).V
			If verb = "DROP" Then Direct(Con.Sqlite, Con.Tx, "DELETE FROM __functions WHERE name = $p0", name) : Return
			If verb = "CREATE" AndAlso FuncBody(name) IsNot Nothing Then Throw New SqlError($"There is already an object named '{name}' in the database.")
			Dim r As Integer = s.FindIndex(Function(x) x.W() = "RETURN"), e As Integer = s.FindLastIndex(Function(x) x.W() = "END")
			Dim body As List(Of Tk) = s.GetRange(r + 1, e - r - 1)
			body.RemoveAll(Function(x) x.T = ";")
			Direct(Con.Sqlite, Con.Tx, "INSERT OR REPLACE INTO __functions (name, body) VALUES ($p0, $p1)", name, String.Join(" ", body))
		End Sub
		Private Function FuncBody(name As String) As String
			Return TryCast(Direct(Con.Sqlite, Con.Tx, "SELECT body FROM __functions WHERE name = $p0", name), String)
		End Function
		Private Sub CreateTable(s As List(Of Tk))
			Dim pa As Integer = s.FindIndex(Function(x) x.K = "p"c AndAlso x.T = "("), q As Integer = Match(s, pa)
			Dim r As List(Of Tk) = s.GetRange(0, pa + 1)
			For Each d As List(Of Tk) In Split(s.GetRange(pa + 1, q - pa - 1), 0)
				If r.Count > pa + 1 Then r.Add(P(","))
				r.AddRange(ColDef(d))
			Next
			r.Add(P(")")) ' anything after the column list (ON [PRIMARY], ...) is dropped
			RunSql(Tr(r))
		End Sub
		' ALTER TABLE x ADD a ..., b ...: SQLite adds one column per statement.
		Private Sub AlterTable(s As List(Of Tk))
			Dim ad As Integer = Top(s, "ADD")
			If ad < 0 Then RunSql(Tr(s)) : Return
			For Each d As List(Of Tk) In Split(s, ad + 1)
				Dim r As List(Of Tk) = s.GetRange(0, ad + 1)
				r.Add(Wd("COLUMN")) : r.AddRange(ColDef(d))
				RunSql(Tr(r))
			Next
		End Sub
		' INT IDENTITY(1,1) becomes INTEGER [PRIMARY KEY AUTOINCREMENT]; text columns compare ignoring case.
		Private Shared Function ColDef(d As List(Of Tk)) As List(Of Tk)
			Dim r As New List(Of Tk)(d)
			If r.Count < 2 OrElse {"CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK", "INDEX"}.Contains(r(0).W()) Then Return r
			Dim id As Integer = r.FindIndex(Function(x) x.W() = "IDENTITY")
			If id > 0 Then
				r.RemoveRange(id, If(Pt(r, id + 1, "("), Match(r, id + 1) - id + 1, 1))
				r(1) = Wd("INTEGER")
				Dim pk As Integer = r.FindIndex(Function(x) x.W() = "KEY")
				If pk > 0 Then r.Insert(pk + If(W(r, pk + 1) = "CLUSTERED", 2, 1), Wd("AUTOINCREMENT"))
			ElseIf TextTypes.Contains(r(1).V.ToUpperInvariant()) Then
				r.InsertRange(If(Pt(r, 2, "("), Match(r, 2) + 1, 2), {Wd("COLLATE"), Wd("NOCASE")})
			End If
			Return r
		End Function
		Private Function Cmd(o As List(Of Tk), pre As String, post As String) As SqliteCommand
			Dim c As SqliteCommand = Con.Sqlite.CreateCommand()
			c.Transaction = Con.Tx
			c.CommandTimeout = Timeout
			c.CommandText = pre & String.Join(" ", o) & post
			For Each k As Tk In o
				If k.K = "v"c AndAlso Not c.Parameters.Contains(k.T) Then
					If Not Vars.ContainsKey(k.T) Then Throw New SqlError($"Must declare the scalar variable ""{k.T}"".")
					c.Parameters.AddWithValue(k.T, ToDb(Vars(k.T)))
				End If
			Next
			Return c
		End Function
		Private Shared Function Wrap(Of R)(c As SqliteCommand, f As Func(Of R)) As R
			Try
				Return f()
			Catch ex As SqliteException
				Throw New SqlError(ex.Message & " [SQLite: " & c.CommandText & "]", ex)
			End Try
		End Function
		Private Function Scalar(o As List(Of Tk), pre As String, Optional post As String = "") As Object
			Using c As SqliteCommand = Cmd(o, pre, post)
				Dim v As Object = Wrap(c, Function() c.ExecuteScalar())
				Return If(TypeOf v Is DBNull, Nothing, v)
			End Using
		End Function
		' Runs the stand-in's own SQL, its values as parameters $p0, $p1, ...
		Private Shared Function Direct(con As SqliteConnection, tx As SqliteTransaction, sql As String, ParamArray values() As Object) As Object
			Using c As SqliteCommand = con.CreateCommand()
				c.CommandText = sql : c.Transaction = tx
				For i As Integer = 0 To values.Length - 1
					c.Parameters.AddWithValue("$p" & i, values(i))
				Next
				Return Wrap(c, Function() c.ExecuteScalar())
			End Using
		End Function
		' Runs one translated statement; a result set is kept with its column types in row 0.
		Private Sub RunSql(o As List(Of Tk))
			Dim dml As Boolean = {"INSERT", "UPDATE", "DELETE"}.Contains(W(o, 0))
			Using c As SqliteCommand = Cmd(o, "", "")
				Using r As SqliteDataReader = Wrap(c, Function() c.ExecuteReader())
					Dim n As Integer = r.FieldCount
					If n > 0 Then
						Dim rows As New List(Of Object()), decl(n - 1) As String, cols(n - 1) As String, types(n - 1) As Object
						For i As Integer = 0 To n - 1
							cols(i) = r.GetName(i)
							Try
								decl(i) = r.GetDataTypeName(i).ToUpperInvariant()
							Catch ex As InvalidOperationException
								decl(i) = ""
							End Try
						Next
						While Wrap(c, Function() r.Read())
							Dim row(n - 1) As Object
							r.GetValues(row) : rows.Add(row)
						End While
						For i As Integer = 0 To n - 1
							types(i) = ColType(decl(i), rows, i)
							For Each row As Object() In rows : row(i) = Conv(row(i), CType(types(i), Type)) : Next
						Next
						rows.Insert(0, types)
						Sets.Add(rows.ToArray()) : Names.Add(cols)
					End If
					If dml Then Affected = Math.Max(Affected, 0) + Math.Max(r.RecordsAffected, 0)
				End Using
			End Using
		End Sub
		' The .NET type SQL Server gives a column of this declared type; undeclared ones go by their values.
		Private Shared Function ColType(d As String, rows As List(Of Object()), i As Integer) As Type
			If d = "" OrElse d = "INTEGER" OrElse d = "TEXT" OrElse d = "REAL" OrElse d = "BLOB" Then
				Dim vs As List(Of Object) = rows.Select(Function(r) r(i)).Where(Function(v) Not TypeOf v Is DBNull).ToList()
				If vs.Count = 0 Then Return GetType(String)
				If TypeOf vs(0) Is Long Then Return If(vs.All(Function(v) TypeOf v Is Long AndAlso CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue), GetType(Integer), GetType(Long))
				Return vs(0).GetType()
			End If
			If d = "BIT" Then Return GetType(Boolean)
			If d = "UNIQUEIDENTIFIER" Then Return GetType(Guid)
			If d.Contains("DATE") Then Return GetType(Date)
			If d = "BIGINT" Then Return GetType(Long)
			If d.Contains("INT") Then Return GetType(Integer)
			If d = "DECIMAL" OrElse d = "NUMERIC" OrElse d.Contains("MONEY") Then Return GetType(Decimal)
			If d = "FLOAT" OrElse d = "DOUBLE" Then Return GetType(Double)
			If d.Contains("BINARY") OrElse d = "IMAGE" Then Return GetType(Byte())
			Return GetType(String)
		End Function
		Private Shared Function Conv(v As Object, t As Type) As Object
			If TypeOf v Is DBNull OrElse v.GetType() Is t Then Return v
			If t Is GetType(Boolean) Then Return CBool(v)
			If t Is GetType(Guid) Then Return If(TypeOf v Is Byte(), New Guid(CType(v, Byte())), Guid.Parse(CStr(v)))
			If t Is GetType(Date) Then Return Date.Parse(CStr(v), CultureInfo.InvariantCulture)
			Return Convert.ChangeType(v, t, CultureInfo.InvariantCulture)
		End Function
		' Parameter values as stored: GUIDs in upper-case D form, booleans 1/0, dates as text.
		Friend Shared Function ToDb(v As Object) As Object
			If v Is Nothing Then Return DBNull.Value
			If TypeOf v Is Guid Then Return CType(v, Guid).ToString("D").ToUpperInvariant()
			If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
			If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
			If TypeOf v Is Decimal Then Return CDbl(v)
			Return v
		End Function
		' Rewrites T-SQL tokens to SQLite; str makes + join strings (string variables).
		Private Function Tr(t As List(Of Tk), Optional str As Boolean = False) As List(Of Tk)
			Dim o As New List(Of Tk), i As Integer = 0, qual As Boolean = False
			While i < t.Count
				Dim k As Tk = t(i), kw As String = k.W(), q As Boolean = qual
				qual = False
				If Pt(t, i, "(") Then
					Dim j As Integer = Match(t, i)
					If j = i + 2 AndAlso W(t, i + 1) = "MAX" Then i = j + 1 : Continue While
					Dim inner As List(Of Tk) = Tr(t.GetRange(i + 1, j - i - 1), str), x As Boolean = LastXml
					If W(o, o.Count - 1) = "CAST" Then x = CastType(inner)
					o.Add(P("(")) : o.AddRange(inner) : o.Add(New Tk("p"c, ")") With {.X = x})
					i = j + 1 : Continue While
				End If
				If k.V.Equals("dbo", StringComparison.OrdinalIgnoreCase) AndAlso (k.K = "w"c OrElse k.K = "i"c) AndAlso Pt(t, i + 1, ".") Then
					qual = True : i += 2 : Continue While
				End If
				Dim rep As String = Nothing
				If kw = "SYS" AndAlso Pt(t, i + 1, ".") Then
					rep = If(W(t, i + 2) = "DATABASES", SysDatabases, SysObjects)
				ElseIf kw = "INFORMATION_SCHEMA" AndAlso Pt(t, i + 1, ".") AndAlso W(t, i + 2) = "TABLES" Then
					rep = InfoTables
				ElseIf kw = "OBJECT_ID" AndAlso Pt(t, i + 1, "(") AndAlso i + 3 < t.Count AndAlso t(i + 2).K = "s"c Then
					Dim n As String = t(i + 2).V.Replace("[", "").Replace("]", "")
					If n.StartsWith("dbo.", StringComparison.OrdinalIgnoreCase) Then n = n.Substring(4)
					rep = "(SELECT object_id FROM " & SysObjects & " WHERE object_id = obj_id(" & Quote(n) & "))"
				ElseIf q AndAlso Pt(t, i + 1, "(") AndAlso Pt(t, i + 2, ")") Then
					Dim body As String = FuncBody(k.V)
					If body IsNot Nothing Then
						o.Add(P("(")) : o.AddRange(Tr(Lex(body))) : o.Add(P(")"))
						i += 3 : Continue While
					End If
				ElseIf kw = "EXIST" AndAlso Pt(o, o.Count - 1, ".") AndAlso Pt(t, i + 1, "(") Then
					' [col].exist('xpath') -> xml_exist([col], 'xpath')
					o.RemoveAt(o.Count - 1)
					Dim c As Integer = If(Pt(o, o.Count - 2, "."), o.Count - 3, o.Count - 1), j As Integer = Match(t, i + 1)
					Dim col As List(Of Tk) = o.GetRange(c, o.Count - c)
					o.RemoveRange(c, o.Count - c)
					o.Add(Wd("xml_exist")) : o.Add(P("(")) : o.AddRange(col) : o.Add(P(","))
					o.AddRange(Tr(t.GetRange(i + 2, j - i - 2))) : o.Add(P(")"))
					i = j + 1 : Continue While
				End If
				If rep IsNot Nothing Then
					o.AddRange(Lex(rep))
					i += If(kw = "OBJECT_ID", 4, 3) : Continue While
				End If
				Select Case kw
					Case "ISNULL" : k = Wd("IFNULL")
					Case "SCOPE_IDENTITY" : k = Wd("last_insert_rowid")
					Case "CLUSTERED", "NONCLUSTERED" : i += 1 : Continue While
				End Select
				' The plus sign becomes || only beside a string literal or when the target
				' variable was declared with a text type; two text columns joined with + are added
				' as numbers by SQLite, unlike SQL Server's concatenation.
				If k.K = "p"c AndAlso k.T = "+" AndAlso (str OrElse (o.Count > 0 AndAlso o(o.Count - 1).K = "s"c) OrElse (i + 1 < t.Count AndAlso t(i + 1).K = "s"c)) Then k = P("||")
				o.Add(k) : i += 1
			End While
			LastXml = False
			Dim f As Integer = Top(o, "FOR", "XML")
			If f >= 0 Then o = ForXml(o, f)
			Return o
		End Function
		' Maps the type of CAST(x AS type) to SQLite; True when it is XML.
		Private Shared Function CastType(inner As List(Of Tk)) As Boolean
			Dim a As Integer = inner.FindLastIndex(Function(x) x.W() = "AS")
			If a < 0 OrElse a + 1 >= inner.Count Then Return False
			Dim ty As String = inner(a + 1).W()
			Select Case ty
				' DATETIME and DATE casts become TEXT, so the value keeps the text form it had
				' instead of being parsed into a date as SQL Server does.
				Case "XML", "NVARCHAR", "VARCHAR", "NCHAR", "CHAR", "UNIQUEIDENTIFIER", "NTEXT", "DATETIME", "DATE" : inner(a + 1) = Wd("TEXT")
				Case "INT", "BIT", "BIGINT", "SMALLINT", "TINYINT" : inner(a + 1) = Wd("INTEGER")
			End Select
			Return ty = "XML"
		End Function
		''' <summary>
		''' SELECT items FROM rest [ORDER BY ord] FOR XML PATH('p')[, ROOT('r')][, TYPE] becomes
		''' SELECT xml_root('r', group_concat(xml_row('p', key, item, ...), '' ORDER BY ord)) FROM rest.
		''' Keys: '@a' attribute, 'e' element, '' text, '*' / '*e' XML content.
		''' </summary>
		Private Function ForXml(o As List(Of Tk), f As Integer) As List(Of Tk)
			Dim path As String = "row", root As String = Nothing, typ As Boolean = False
			' Only PATH, ROOT and TYPE are honored; FOR XML RAW or AUTO is built as PATH('row'),
			' and ELEMENTS or XMLSCHEMA are ignored.
			For j As Integer = f + 2 To o.Count - 1
				Dim arg As String = If(Pt(o, j + 1, "(") AndAlso j + 2 < o.Count AndAlso o(j + 2).K = "s"c, o(j + 2).V, Nothing)
				Select Case o(j).W()
					Case "PATH" : path = If(arg, "row")
					Case "ROOT" : root = If(arg, "root")
					Case "TYPE" : typ = True
				End Select
			Next
			Dim ob As Integer = Top(o, "ORDER", "BY"), fr As Integer = Top(o, "FROM")
			If ob < 0 OrElse ob > f Then ob = f
			If fr < 0 OrElse fr > ob Then fr = ob
			Dim r As List(Of Tk) = Lex("SELECT " & If(root Is Nothing, "", "xml_root(" & Quote(root) & ", ") & "group_concat(xml_row(" & Quote(path))
			For Each it As List(Of Tk) In Split(o.GetRange(1, fr - 1), 0)
				Dim n As Integer = it.Count, key As String = "", e As List(Of Tk) = it
				If n >= 3 AndAlso it(n - 2).W() = "AS" Then
					key = it(n - 1).V : e = it.GetRange(0, n - 2)
				ElseIf n >= 2 AndAlso it(n - 1).K = "i"c AndAlso Not Pt(it, n - 2, ".") Then
					key = it(n - 1).V : e = it.GetRange(0, n - 1)
				ElseIf it.All(Function(x) x.K = "w"c OrElse x.K = "i"c OrElse x.T = ".") Then
					key = it(n - 1).V
				End If
				If key = "*" Then key = ""
				If Not key.StartsWith("@") AndAlso e(e.Count - 1).X Then key = "*" & key
				r.Add(P(",")) : r.Add(New Tk("s"c, "", key)) : r.Add(P(",")) : r.AddRange(e)
			Next
			r.Add(P(")")) : r.Add(P(",")) : r.Add(New Tk("s"c, "", ""))
			r.AddRange(o.GetRange(ob, f - ob))
			r.Add(P(")"))
			If root IsNot Nothing Then r.Add(P(")"))
			r.AddRange(o.GetRange(fr, ob - fr))
			LastXml = typ
			Return r
		End Function
		' Every database holds __functions, where CREATE FUNCTION keeps its expressions.
		Friend Shared Sub Init(c As SqliteConnection)
			Direct(c, Nothing, "PRAGMA journal_mode=WAL; CREATE TABLE IF NOT EXISTS __functions (name TEXT PRIMARY KEY COLLATE NOCASE, body TEXT)")
		End Sub
		Private Shared Function IsNull(v As Object) As Boolean
			Return v Is Nothing OrElse TypeOf v Is DBNull
		End Function
		Private Shared Function Esc(s As String) As String
			Return s.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
		End Function
		Friend Shared Sub Register(c As SqliteConnection, serverDir As String)
			' These permission and role checks return 1 whatever their arguments, unlike SQL
			' Server, which checks the current login.
			c.CreateFunction(Of Integer)("HAS_PERMS_BY_NAME", Function(a As Object()) 1, True)
			c.CreateFunction(Of Integer)("IS_ROLEMEMBER", Function(a As Object()) 1, True)
			c.CreateFunction("HAS_DBACCESS", New Func(Of Object, Object)(Function(n) If(Not IsNull(n) AndAlso (SqlConnection.IsMaster(CStr(n)) OrElse File.Exists(SqlConnection.DbFile(serverDir, CStr(n)))), CObj(1), Nothing)))
			c.CreateFunction("QUOTENAME", New Func(Of Object, Object)(Function(s) If(IsNull(s), Nothing, "[" & CStr(s).Replace("]", "]]") & "]")), True)
			' The date comes back as text, so a selected GETDATE() reads as a String rather than a
			' DateTime unless the result column is declared with a date type.
			c.CreateFunction("GETDATE", New Func(Of String)(Function() Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)))
			c.CreateFunction("NEWID", New Func(Of String)(Function() Guid.NewGuid().ToString("D").ToUpperInvariant()))
			c.CreateFunction("db_names", New Func(Of String)(Function() Json.JsonSerializer.Serialize({"master"}.Concat(Directory.GetFiles(serverDir, "*.mdf").Select(AddressOf Path.GetFileNameWithoutExtension)))))
			c.CreateFunction("obj_id", New Func(Of Object, Object)(AddressOf ObjId), True)
			c.CreateFunction("FORMAT", New Func(Of Object, Object, Object)(AddressOf Format))
			c.CreateFunction(Of Object)("xml_row", AddressOf XmlRow, True)
			c.CreateFunction("xml_root", New Func(Of Object, Object, Object)(Function(r, s) If(IsNull(s), Nothing, $"<{r}>{s}</{r}>")), True)
			c.CreateFunction("xml_exist", New Func(Of Object, Object, Integer)(AddressOf XmlExist), True)
		End Sub
		' A stable object_id: FNV-1a of the upper-cased name.
		Private Shared Function ObjId(n As Object) As Object
			If IsNull(n) Then Return Nothing
			Dim h As Long = 2166136261L
			For Each ch As Char In CStr(n).ToUpperInvariant()
				h = ((h Xor AscW(ch)) * 16777619L) And &HFFFFFFFFL
			Next
			Return h And &H7FFFFFFFL
		End Function
		Private Shared Function Format(v As Object, f As Object) As Object
			If IsNull(v) OrElse IsNull(f) Then Return Nothing
			Dim d As Date
			If TypeOf v Is String AndAlso Date.TryParse(CStr(v), CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d.ToString(CStr(f), CultureInfo.InvariantCulture)
			Return CDbl(v).ToString(CStr(f), CultureInfo.InvariantCulture)
		End Function
		Private Shared Function XmlRow(a As Object()) As Object
			Dim attrs As New StringBuilder(), body As New StringBuilder()
			For i As Integer = 1 To a.Length - 2 Step 2
				If IsNull(a(i + 1)) Then Continue For
				Dim k As String = CStr(a(i)), v As String = Convert.ToString(a(i + 1), CultureInfo.InvariantCulture)
				If k.StartsWith("@") Then
					attrs.Append(" "c).Append(k.Substring(1)).Append("=""").Append(Esc(v).Replace("""", "&quot;")).Append(""""c)
				ElseIf k.StartsWith("*") Then
					v = Regex.Replace(v, "^\s*<\?xml[^>]*\?>", "")
					body.Append(If(k = "*", v, $"<{k.Substring(1)}>{v}</{k.Substring(1)}>"))
				Else
					body.Append(If(k = "", Esc(v), $"<{k}>{Esc(v)}</{k}>"))
				End If
			Next
			Dim p As String = CStr(a(0))
			If p = "" Then Return body.ToString()
			Return If(body.Length = 0, $"<{p}{attrs}/>", $"<{p}{attrs}>{body}</{p}>")
		End Function
		' xml.exist(XQuery path): *:Name steps match any namespace.
		Private Shared Function XmlExist(x As Object, p As Object) As Integer
			' Malformed XML or an invalid path yields 0 here, where SQL Server raises an error.
			If IsNull(x) Then Return 0
			Try
				Dim path As String = Regex.Replace(CStr(p), "\*:([\w.-]+)", "*[local-name()='$1']")
				Dim nav As XPathNavigator = New XPathDocument(New StringReader(CStr(x))).CreateNavigator()
				Return If(CBool(nav.Evaluate("boolean(" & path & ")")), 1, 0)
			Catch ex As Exception When TypeOf ex Is XmlException OrElse TypeOf ex Is XPathException
				Return 0
			End Try
		End Function
	End Class

End Namespace
