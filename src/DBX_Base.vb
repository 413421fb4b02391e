' Shared base for database tool actions: server and target connections, permission checks and
' backups. InitConnections must run first, because it fills the shared connection builder and
' creates MasterDAL for the master catalog and TargetDAL for the configured database. Every other
' method uses those fields. Server-level and cross-database checks go through MasterDAL. The role
' check goes through TargetDAL, because IS_ROLEMEMBER looks at the database the connection is in.
Imports Jade.Core.CLI

Friend MustInherit Class DBX_Base
	Protected Shared MasterDAL As DAL
	Protected Shared TargetDAL As DAL
	Protected Shared ReadOnly CSB As New ConnectionStringBuilder("DBX")

	Protected Shared Sub BackupDatabase()
		Dim file As String = GetBackupFilePath()

		Console.WriteLine()
		Main.Log.InfoFormat("Backup File: {0}", file)

		' The BACKUP statement is assembled dynamically because the database name and file path
		' arrive as parameters. QUOTENAME brackets the name, and single quotes in the path are
		' doubled. COPY_ONLY keeps the normal backup sequence unchanged, and FORMAT with INIT
		' overwrites any existing media at that path.
		Const SQL As String = "
DECLARE @sql NVARCHAR(MAX);
DECLARE @lf CHAR(2) = CHAR(13) + CHAR(10);

SET @sql = CONCAT('BACKUP DATABASE ', QUOTENAME(@db), @lf);
SET @sql = CONCAT(@sql, 'TO DISK = ''', REPLACE(@backupFile, '''', ''''''), '''', @lf);
SET @sql = CONCAT(@sql, 'WITH COMPRESSION, COPY_ONLY, FORMAT, INIT;');

EXEC (@sql);
"

		MasterDAL.ExecuteNonQuery(SQL,
			New SqlClient.SqlParameter With {.ParameterName = "@db", .Value = CSB.DatabaseName},
			New SqlClient.SqlParameter With {.ParameterName = "@backupFile", .Value = file}
		)
	End Sub

	Protected Shared Function DatabaseEmpty() As Boolean
		' The checks run in a fixed order: database access, then db_owner membership, then VIEW
		' DEFINITION. The first one that fails throws. The message names the login only for SQL
		' authentication.
		If Not HasDatabaseAccess() Then
			If CSB.WindowsAuth Then
				Throw New Exception("The current user does not have access to the database.")
			Else
				Throw New Exception($"The user '{CSB.UserName}' does not have access to the database.")
			End If
		End If

		If Not HasDatabaseOwner() Then
			If CSB.WindowsAuth Then
				Throw New Exception("The current user must be a member of the 'db_owner' database role.")
			Else
				Throw New Exception($"The user '{CSB.UserName}' must be a member of the 'db_owner' role.")
			End If
		End If

		If Not HasViewDefinition() Then
			Throw New Exception("The database permission 'VIEW DEFINITION' is required.")
		End If

		Return TargetDAL.DatabaseEmpty()
	End Function

	Protected Shared Function DatabaseExists() As Boolean
		' A missing VIEW ANY DATABASE permission throws instead of returning False.
		If Not HasViewAnyDatabase() Then
			Throw New Exception("The server permission 'VIEW ANY DATABASE' is required.")
		End If

		Return MasterDAL.DatabaseExists(CSB.DatabaseName)
	End Function

	Protected Shared Function HasCreateAnyDatabase() As Boolean
		Const SQL As String = "
SELECT HAS_PERMS_BY_NAME(NULL, NULL, 'CREATE ANY DATABASE');
"

		Return MasterDAL.QueryBoolean(SQL)
	End Function

	Protected Shared Function HasDatabaseAccess() As Boolean
		Const SQL As String = "
SELECT HAS_DBACCESS(@name);
"

		Return MasterDAL.QueryBoolean(SQL,
			New SqlClient.SqlParameter With {.ParameterName = "@name", .Value = CSB.DatabaseName}
		)
	End Function

	Protected Shared Function HasDatabaseBackup() As Boolean
		Const SQL As String = "
SELECT HAS_PERMS_BY_NAME(@name, 'DATABASE', 'BACKUP DATABASE');
"

		Return MasterDAL.QueryBoolean(SQL,
			New SqlClient.SqlParameter With {.ParameterName = "@name", .Value = CSB.DatabaseName}
		)
	End Function

	Protected Shared Function HasDatabaseOwner() As Boolean
		' This runs on TargetDAL because role membership is evaluated in the connection's current
		' database.
		Const SQL As String = "
SELECT IS_ROLEMEMBER('db_owner');
"

		Return TargetDAL.QueryBoolean(SQL)
	End Function

	Protected Shared Function HasRegistryRead() As Boolean
		' This checks EXECUTE permission on the registry procedure that GetBackupFilePath calls.
		Const SQL As String = "
SELECT HAS_PERMS_BY_NAME('xp_instance_regread', 'OBJECT', 'EXECUTE');
"

		Return MasterDAL.QueryBoolean(SQL)
	End Function

	Protected Shared Function HasViewAnyDatabase() As Boolean
		Const SQL As String = "
SELECT HAS_PERMS_BY_NAME(NULL, NULL, 'VIEW ANY DATABASE');
"

		Return MasterDAL.QueryBoolean(SQL)
	End Function

	Protected Shared Function HasViewDefinition() As Boolean
		Const SQL As String = "
SELECT HAS_PERMS_BY_NAME(@name, 'DATABASE', 'VIEW DEFINITION');
"

		Return MasterDAL.QueryBoolean(SQL,
			New SqlClient.SqlParameter With {.ParameterName = "@name", .Value = CSB.DatabaseName}
		)
	End Function

	Protected Shared Sub InitConnections(clp As YACLParser, quiet As Boolean)
		Const DEFAULT_DB As String = "VELDEMEX"
		' When the command line gives no database, the builder falls back to the constant above.
		CSB.Init(clp, DEFAULT_DB)

		' In quiet mode the builder neither prompts nor logs the connection details.
		If Not quiet Then
			CSB.Prompt()
			CSB.LogInfo(Main.Log)
		End If

		' Passing "master" gives the server-level connection, and passing Nothing gives the
		' configured target database.
		MasterDAL = New DAL(CSB.GetConnectionString("master"))
		TargetDAL = New DAL(CSB.GetConnectionString(Nothing))
	End Sub

	Protected Shared Sub SetDatabaseVersion()
		' The running tool's version is recorded in the target database.
		TargetDAL.SetDatabaseVersion(Main.GetVersion().ToString())
	End Sub

#Region "Private Methods"

	Private Shared Function GetBackupFilePath() As String
		' The instance's default backup directory is read from the registry. The database name and
		' a timestamp down to milliseconds are appended, so the .bak name changes with each run.
		Const SQL As String = "
DECLARE @backupDirectory NVARCHAR(4000);

EXECUTE [dbo].[xp_instance_regread] N'HKEY_LOCAL_MACHINE',
	N'SOFTWARE\Microsoft\MSSQLServer\MSSQLServer', N'BackupDirectory',
	@backupDirectory OUTPUT, 'no_output';

SELECT CONCAT(@backupDirectory, '\', @db, FORMAT(GETDATE(), '_yyyyMMdd_HHmmss_fff'),'.bak');
"

		Return MasterDAL.QueryString(SQL,
			New SqlClient.SqlParameter With {.ParameterName = "@db", .Value = CSB.DatabaseName}
		)
	End Function

#End Region
End Class
