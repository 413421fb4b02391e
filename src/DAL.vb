' Wraps one SQL Server connection string with helpers that open a short-lived connection per call,
' build text commands with a lazily read timeout, and run non-queries or scalar queries, logging
' the SQL of any failing statement before rethrowing. Higher-level operations build on these
' helpers: checking, creating and dropping databases, reading and writing the stored database
' version, dumping object history as XML, and running embedded .sql scripts split on GO lines.
' Init must run before sessions are opened against the database. Shutdown closes the session
' factory and releases pooled connections.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text

Imports Jade.Logging
Imports Jade.Core.Extensions
Imports Jade.Core.Internals
Imports Jade.Data
Imports ProspectDirector.Core.Canvas
Imports ProspectDirector.Core.Queries
Imports ProspectDirector.Core.Settings

Friend NotInheritable Class DAL
    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of DAL)()

    ''' <summary>
    ''' Read from the 'sql.command.timeout' setting on the first CreateCommand call and reused for
    ''' every later command from this instance; Nothing means the setting has not been read yet.
    ''' </summary>
    Private CommandTimeout As Integer?
    ''' <summary>
    ''' Becomes True once InitSystemSetting has run, so later calls on the same instance skip the
    ''' setting initialization.
    ''' </summary>
    Private SettingsInitialized As Boolean
    ''' <summary>
    ''' Fixed at construction and used for every connection and for the session factory built in
    ''' Init.
    ''' </summary>
    Private ReadOnly ConnectionString As String

    ' --------------------------------------------------------------------
    ' Constructors
    ' --------------------------------------------------------------------

    Friend Sub New(dbcs As String)
        ConnectionString = dbcs
    End Sub

    ' --------------------------------------------------------------------
    ' Database Methods
    ' --------------------------------------------------------------------

    Friend Function DatabaseEmpty() As Boolean
        ' Returns 1 only when no table exists outside the 'sys' schema, so a database holding only
        ' system tables counts as empty; QueryBoolean turns the 1 into True.
        Dim sql As String = _
<![CDATA[
SELECT CASE WHEN NOT EXISTS (
SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA <> 'sys'
) THEN 1 ELSE 0 END;
]]>.Value
        Return QueryBoolean(sql)
    End Function

    Friend Function DatabaseExists(dbName As String) As Boolean
        ' sys.databases lists every database on the server, so this check works from a connection
        ' to any database, such as the master connection.
        Dim sql As String = _
<![CDATA[
SELECT CASE WHEN EXISTS (
SELECT * FROM sys.databases WHERE [name] = @name
) THEN 1 ELSE 0 END;
]]>.Value
        Return QueryBoolean(sql, New SqlParameter("@name", dbName))
    End Function

    Friend Sub CreateDatabase(dbName As String)
        If (Log.IsDebugEnabled) Then Log.DebugFormat("Creating Database [{0}] ...", dbName)
        ' CREATE DATABASE and ALTER DATABASE take no parameter for the database name, so each
        ' statement is built as dynamic SQL with QUOTENAME, which wraps the name in brackets and
        ' doubles any closing bracket inside it.
        Dim sql As String = _
<![CDATA[
DECLARE @sql NVARCHAR(MAX);
SET @sql = N'CREATE DATABASE ' + QUOTENAME(@dbname);
EXEC(@sql);
]]>.Value

        ' Sets compatibility level 110 on the new database right after it is created.
        Dim sql2 As String = _
<![CDATA[
DECLARE @sql NVARCHAR(MAX);
SET @sql = N'ALTER DATABASE ' + QUOTENAME(@dbname) + CHAR(13) + CHAR(10);
SET @sql = @sql + N'SET COMPATIBILITY_LEVEL = 110';
EXEC(@sql);
]]>.Value

        Try
            ' Both statements share one opened connection; if the second fails, the database
            ' already exists, and the error is logged here and rethrown.
            Using con As SqlConnection = CreateConnection()
                con.Open()
                ExecuteNonQuery(con, sql, New SqlParameter("@dbname", dbName))
                ExecuteNonQuery(con, sql2, New SqlParameter("@dbname", dbName))
                con.Close()
            End Using
        Catch
            Log.Error("Failed to create database.")
            Throw
        End Try
    End Sub

    Friend Sub DropDatabase(dbName As String)
        If (Log.IsDebugEnabled) Then Log.DebugFormat("Dropping Database [{0}] ...", dbName)
        Dim sql As String = _
<![CDATA[
DECLARE @sql NVARCHAR(MAX);
SET @sql = N'DROP DATABASE ' + QUOTENAME(@dbname);
EXEC(@sql);
]]>.Value
        Try
            ' Runs on its own pooled connection; the server refuses to drop a database that is in
            ' use, which is why DBX calls TargetDAL.Shutdown before calling this.
            ExecuteNonQuery(sql, New SqlParameter("@dbname", dbName))
        Catch
            Log.Error("Failed to drop database.")
            Throw
        End Try
    End Sub

    ' --------------------------------------------------------------------
    ' Database Interface
    ' --------------------------------------------------------------------

    Friend Sub DumpHistory()
        ' Produces the whole document as one scalar: each [Object] row becomes an Object element
        ' with type, name and version attributes and its History cast to XML as content, ordered
        ' System, Schema, Table, View, Function, Procedure, then any other type, and by name
        ' within each type.
        Dim sql As String = _
<![CDATA[
SELECT
	[Type] AS [@type],
	[Name] AS [@name],
	[Version] AS [@version],
	CAST([History] AS XML)
FROM [dbo].[Object]
ORDER BY CASE [Type]
	WHEN 'System' THEN 0
	WHEN 'Schema' THEN 1
	WHEN 'Table' THEN 2
	WHEN 'View' THEN 3
	WHEN 'Function' THEN 4
	WHEN 'Procedure' THEN 5
	ELSE 9 END, [Name]
FOR XML PATH('Object'), ROOT('Objects'), TYPE;
]]>.Value

        ' When [Object] has no rows, the query yields NULL, and the history is an empty root.
        Dim xml As String = If(TryCast(ExecuteScalar(sql), String), "<Objects/>")
        ' The history content carries serialization namespace declarations; removing these exact
        ' attribute strings leaves unqualified elements for a readable dump. Each Replace matches
        ' only the precise text, so a declaration written with another prefix stays in place.
        xml = xml.Replace("xmlns:s=""http://schemas.microsoft.com/2003/10/Serialization/""", String.Empty)
        xml = xml.Replace("xmlns:a=""http://schemas.microsoft.com/2003/10/Serialization/Arrays""", String.Empty)
        xml = xml.Replace("xmlns:x=""http://www.w3.org/2001/XMLSchema""", String.Empty)
        xml = xml.Replace("xmlns:i=""http://www.w3.org/2001/XMLSchema-instance""", String.Empty)
        xml = xml.Replace("xmlns=""http://schemas.datacontract.org/2004/07/ProspectDirector.Tools.PDDBX""", String.Empty)
        ' Reparsing requires the stripped text to still be well-formed XML before it is
        ' reformatted and written to the console.
        xml = XDocument.Parse(xml).Format(True)

        Console.WriteLine(xml)
    End Sub

    ' --------------------------------------------------------------------
    ' Interface
    ' --------------------------------------------------------------------

    Friend Function CreateConnection() As SqlConnection
        Return New SqlConnection(ConnectionString)
    End Function

    ''' <summary>
    ''' Every command is built here, so each one gets CommandType.Text and the same timeout in
    ''' seconds, defaulting to 120 when the setting is absent. The SqlParameter objects are added as
    ''' given, and a parameter can belong to only one command, which is why callers such as
    ''' CreateDatabase create a fresh parameter for each statement.
    ''' </summary>
    Friend Function CreateCommand(con As SqlConnection, sql As String, ParamArray args() As SqlParameter) As SqlCommand
        If Not CommandTimeout.HasValue Then
            ' configurable so we can change for batch operations
            CommandTimeout = AppSettings.GetInteger("sql.command.timeout", 120)
        End If
        Dim cmd As New SqlCommand(sql, con)
        cmd.CommandType = CommandType.Text
        cmd.CommandTimeout = CommandTimeout.Value
        ' A ParamArray called with no arguments yields an empty array, and an explicit Nothing is
        ' tolerated as well.
        If args IsNot Nothing Then
            For Each arg As SqlParameter In args
                cmd.Parameters.Add(arg)
            Next
        End If
        Return cmd
    End Function

    ''' <summary>
    ''' Opens and closes a dedicated connection for this single statement.
    ''' </summary>
    Friend Sub ExecuteNonQuery(sql As String, ParamArray args() As SqlParameter)
        Using con As SqlConnection = CreateConnection()
            con.Open()
            ExecuteNonQuery(con, sql, args)
            con.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Blank SQL is a silent no-op here, whereas ExecuteScalar throws on it; ExecuteScript uses
    ''' this overload to run each GO batch on a shared connection.
    ''' </summary>
    Friend Sub ExecuteNonQuery(con As SqlConnection, sql As String, ParamArray args() As SqlParameter)
        If String.IsNullOrWhiteSpace(sql) Then Return
        sql = sql.Trim()
        If (Log.IsDebugEnabled) Then Log.DebugFormat("[{0}]", sql)
        Try
            Using cmd As SqlCommand = CreateCommand(con, sql, args)
                cmd.ExecuteNonQuery()
            End Using
        Catch
            ' The full statement goes to the file log so the failing batch can be identified; the
            ' original exception is then rethrown unchanged.
            Main.LogFile.ErrorFormat("Failed to execute SQL: [{0}{1}]", vbCrLf, sql)
            Throw
        End Try
    End Sub

    Friend Function ExecuteScalar(sql As String, ParamArray args() As SqlParameter) As Object
        If String.IsNullOrWhiteSpace(sql) Then Throw New ArgumentNullException("sql")
        sql = sql.Trim()
        If (Log.IsDebugEnabled) Then Log.DebugFormat("[{0}]", sql)
        Dim val As Object = Nothing
        Try
            Using con As SqlConnection = CreateConnection()
                con.Open()
                Using cmd As SqlCommand = CreateCommand(con, sql, args)
                    val = cmd.ExecuteScalar()
                End Using
                con.Close()
            End Using
        Catch
            Main.LogFile.ErrorFormat("Failed to execute SQL: [{0}{1}]", vbCrLf, sql)
            Throw
        End Try
        ' DBNull is folded into Nothing, so callers only test for Nothing; for example,
        ' GetDatabaseVersion falling through to SELECT NULL comes back as Nothing.
        If val Is Nothing OrElse Convert.IsDBNull(val) Then
            Return Nothing
        Else
            Return val
        End If
    End Function

    ''' <summary>
    ''' A NULL result or no row gives False; otherwise the value must convert to an integer, and
    ''' only exactly 1 means True, so a result of 2 gives False.
    ''' </summary>
    Friend Function QueryBoolean(sql As String, ParamArray args() As SqlParameter) As Boolean
        Dim val As Object = ExecuteScalar(sql, args)
        If val Is Nothing Then
            Return False
        Else
            Return CInt(val) = 1
        End If
    End Function

    ''' <summary>
    ''' A NULL result or no row gives Nothing rather than an empty string.
    ''' </summary>
    Friend Function QueryString(sql As String, ParamArray args() As SqlParameter) As String
        Dim val As Object = ExecuteScalar(sql, args)
        If val Is Nothing Then
            Return Nothing
        Else
            Return CStr(val)
        End If
    End Function

    ' --------------------------------------------------------------------
    ' Executing Scripts
    ' --------------------------------------------------------------------

    Friend Sub ExecuteScript(name As String)
        Log.InfoFormat("Execute Script: {0}", name)
        ' The resource name gets a .sql extension, so 'Data' loads Data.sql.
        ExecuteScript(name, LoadScript(name))
    End Sub

    Friend Sub ExecuteScript(name As String, script As String)
        ' The whole script runs on one connection, so all of its batches share the same session,
        ' including temporary tables and SET options.
        Using con As SqlConnection = CreateConnection()
            con.Open()
            ExecuteScript(con, name, script)
            con.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Splits the script into batches at lines that are exactly GO, in any case and with
    ''' surrounding spaces ignored, and runs each batch through ExecuteNonQuery. Comment lines whose
    ''' text starts with INFO: or WARN: are logged instead of sent; all other comment lines stay in
    ''' the batch.
    ''' </summary>
    Private Sub ExecuteScript(con As SqlConnection, name As String, script As String)
        Dim cmd As New StringBuilder()
        Dim [rem] As New StringBuilder()
        Using sr As New StringReader(script)
            While True
                Dim line As String = sr.ReadLine()
                If (line Is Nothing) Then Exit While
                ' Uppercased only for matching; the batch keeps the original line text.
                Dim trim As String = line.Trim().ToUpper()
                If (trim.StartsWith("--")) Then
                    trim = trim.Substring(2).Trim()
                    If (trim.StartsWith("INFO:")) Then
                        Log.Info(GetLogMessage(line))
                    ElseIf (trim.StartsWith("WARN:")) Then
                        Log.Warn(GetLogMessage(line))
                    Else
                        cmd.AppendLine(line)
                    End If
                ElseIf (trim.Equals("GO")) Then
                    If (cmd.Length > 0) Then
                        Dim txt As String = cmd.ToString().Trim()
                        If Not String.IsNullOrWhiteSpace(txt) Then
                            ExecuteNonQuery(con, txt)
                        End If
                    End If
                    ' Clearing both buffers starts the next batch; a GO with nothing before it
                    ' only resets them.
                    cmd.Clear()
                    [rem].Clear()
                Else
                    cmd.AppendLine(line)
                    ' rem collects only non-blank, non-comment lines since the last GO, so it
                    ' shows whether real SQL is still pending.
                    If (Not String.IsNullOrWhiteSpace(trim)) Then
                        [rem].AppendLine(trim)
                    End If
                End If
            End While
        End Using
        ' SQL after the last GO is never executed, so it raises an error, but only after the
        ' earlier batches have already run. Example: 'CREATE TABLE ...', 'GO', '-- INFO: done'
        ' runs the create and logs done without error, while a final INSERT line with no GO after
        ' it throws.
        If ([rem].Length > 0) Then
            Throw New InvalidOperationException(String.Format("Missing 'GO' in {0} script.", name))
        End If
    End Sub

    ''' <summary>
    ''' Returns the trimmed text after the first colon of the original line, so '-- Info: Creating
    ''' tables' logs 'Creating tables' with its case kept.
    ''' </summary>
    Private Shared Function GetLogMessage(line As String) As String
        Dim i As Integer = line.IndexOf(":"c)
        Return line.Substring(i + 1).Trim()
    End Function

    Private Shared Function LoadScript(name As String) As String
        name = Path.ChangeExtension(name, ".sql")
        ' The script is read from a resource located relative to the DAL type.
        Using s As Stream = ResourceLoader.GetStream(GetType(DAL), name)
            Using sr As New StreamReader(s)
                Return sr.ReadToEnd()
            End Using
        End Using
    End Function

    ' --------------------------------------------------------------------
    ' Database Version
    ' --------------------------------------------------------------------

    Friend Function GetDatabaseVersion() As String
        ' Probes the schema layouts of successive versions from newest to oldest and reads the
        ' version from the first one present: a scalar GetVersion function, then App_Setting, then
        ' System_App_Setting, then the attribute tables, each keyed by @dbv. When none is present
        ' it selects NULL, which ExecuteScalar turns into Nothing.
        Dim sql As String = _
<![CDATA[
-- v5.3.0+
IF EXISTS (SELECT * FROM sys.objects WHERE object_id =
    OBJECT_ID(N'[dbo].[GetVersion]') AND type IN (N'FN', N'IF', N'TF', N'FS', N'FT'))
    SELECT [dbo].[GetVersion]() AS [Value]
-- v5.1 to v5.2.X
ELSE IF EXISTS (SELECT * FROM sys.objects WHERE object_id =
        OBJECT_ID('[App_Setting]') AND type in (N'U'))
    SELECT COALESCE([CurrentValue], [DefaultValue]) AS [Value]
    FROM [App_Setting]
    WHERE [SettingId] = @dbv
-- v5.0
ELSE IF EXISTS (SELECT * FROM sys.objects WHERE object_id =
        OBJECT_ID('[System_App_Setting]') AND type in (N'U'))
    SELECT COALESCE([CurrentValue], [DefaultValue]) AS [Value]
    FROM [System_App_Setting]
    WHERE [SettingId] = @dbv
-- v4.1 to v4.5
ELSE IF EXISTS (SELECT * FROM sys.objects WHERE object_id =
        OBJECT_ID('[System_Entity_Attribute_Ref]') AND type in (N'U'))
    SELECT COALESCE(ea.[Value], ear.[DefaultValue]) AS [Value]
    FROM [System_Entity_Attribute_Ref] AS ear
    LEFT JOIN [System_Entity_Attribute] AS ea ON ea.[AttributeId] = ear.[AttributeId]
    WHERE ear.[Name] = @dbv
-- unknown
ELSE
    SELECT NULL AS [Value]
]]>.Value

        Dim param As New SqlParameter("@dbv", "database.version")
        Dim val As Object = ExecuteScalar(sql, param)
        If val Is Nothing Then
            Return Nothing
        Else
            ' The stored value is converted with ToString, so a non-string result still comes back
            ' as text.
            Return val.ToString()
        End If
    End Function

    Friend Sub SetDatabaseVersion(ver As String)
        ' Clears CurrentValue and stores the version as DefaultValue, so a read of
        ' COALESCE(CurrentValue, DefaultValue) returns the new version. If no 'database.version'
        ' row exists, the update affects no rows and raises no error.
        Dim sql As String = _
<![CDATA[
UPDATE [dbo].[System_Setting]
SET [CurrentValue] = NULL, [DefaultValue] = @ver
WHERE [SettingId] = 'database.version'
]]>.Value
        Try
            ExecuteNonQuery(sql, New SqlParameter("@ver", ver))
        Catch
            Log.Error("Failed to set database version.")
            Throw
        End Try
    End Sub

    ' --------------------------------------------------------------------
    ' Initialization
    ' --------------------------------------------------------------------

    Friend Sub Init()
        ' Runs the process-wide registrations and query configuration before building the session
        ' factory on this connection string; DBX calls this after the target database exists and
        ' before it opens a CoreSession.
        AssemblyLoader.Init()
        Element.RegisterKnownTypes()
        QueryConfiguration.Init()
        SessionManager.InitFactory(ConnectionString)
    End Sub

    ' HACK: may be loading a non-init DB
    Friend Sub InitSystemSetting()
        If Not SettingsInitialized Then
            ' cannot use SessionScope because it depends on SystemSetting
            Using tx As New CoreTransaction()
                SystemSetting.Init()
            End Using
            ' Set only after SystemSetting.Init returns, so a failure leaves the flag False and a
            ' later call tries again.
            SettingsInitialized = True
        End If
    End Sub

    Friend Function ObjectTableExists() As Boolean
        ' Selects 1 or 0 depending on whether dbo.Object exists, which is the table DumpHistory
        ' reads.
        Dim sql As String = _
<![CDATA[
IF EXISTS (SELECT 1	FROM INFORMATION_SCHEMA.TABLES
    WHERE TABLE_SCHEMA = 'dbo' AND TABLE_NAME = 'Object')
    SELECT 1;
ELSE
    SELECT 0;
]]>.Value
        Dim e As Object = ExecuteScalar(sql)
        Return (e IsNot Nothing AndAlso CInt(e) = 1)
    End Function

    ' --------------------------------------------------------------------
    ' Shutdown
    ' --------------------------------------------------------------------

    Friend Sub Shutdown()
        SessionManager.CloseFactory()
        ' ClearAllPools releases pooled connections for every connection string in the process,
        ' not only for this one.
        SqlConnection.ClearAllPools()
    End Sub

End Class
