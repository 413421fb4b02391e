' Drives the command-line install or upgrade of the application database. Execute reads the
' options, loads the object list into shared state and opens the connections, then IsInstall
' decides whether to install into a new or empty database or to upgrade an existing one. An
' install creates the database if needed, installs every object and runs the data and constraint
' scripts. An upgrade first checks the stored version, may back the database up and runs the
' before-upgrade scripts, then upgrades or installs the regular objects followed by the task
' objects. Results are reported through Environment.ExitCode, and a failed install can drop the
' database it created.
Imports Jade.Core.CLI
Imports Jade.Core.Internals
Imports Jade.Core.Security
Imports Jade.Data
Imports ProspectDirector.Core.Objects

Friend NotInheritable Class DBX
    Inherits DBX_Base

    ' --------------------------------------------------------------------
    ' Constants
    ' --------------------------------------------------------------------

    Private Shared ReadOnly VER_MIN_DBX As New Version("5.3.0.80")

    ''' <summary>
    ''' Values written to Environment.ExitCode; OK is the process default and is not assigned
    ''' anywhere here.
    ''' </summary>
    Private Enum ExitCode
        OK = 0
        Exception = 1
        UserAborted = 2
        VersionNotSupported = 3
    End Enum

    ' --------------------------------------------------------------------
    ' Fields
    ' --------------------------------------------------------------------

    Private Shared Quiet As Boolean
    ''' <summary>
    ''' Loaded once per Execute call and read by the install, upgrade and warning methods.
    ''' </summary>
    Private Shared Objects As List(Of DbxObject)

    ' --------------------------------------------------------------------
    ' Constructors
    ' --------------------------------------------------------------------

    Friend Sub New()
    End Sub

    ' --------------------------------------------------------------------
    ' Methods
    ' --------------------------------------------------------------------

    Friend Shared Sub Execute(clp As YACLParser)
        Quiet = clp("q")
        CurrentUser.System()
        Try
            ' Objects are loaded before any connection is opened, so the objects option only loads
            ' the object list and returns without touching a database.
            Objects = DbxObject.LoadObjects(clp)
            If (clp("objects")) Then Return

            InitConnections(clp, Quiet)
            ' The history option dumps object history from the target database and skips install
            ' and upgrade entirely.
            If (clp("history")) Then
                TargetDAL.DumpHistory()
                Return
            End If

            Dim err As Exception = Nothing
            ' Existence is captured before any change, so dbExists later shows whether this run
            ' created the database.
            Dim dbExists As Boolean = DatabaseExists()
            Dim install As Boolean = IsInstall(clp, dbExists)
            ' Errors from the install or upgrade are caught here and kept in err so the cleanup
            ' below can run; errors from loading, connecting or IsInstall fall through to the
            ' outer catch instead.
            Try
                If (install) Then
                    InstallDatabase(dbExists)
                Else
                    UpgradeDatabase(clp("backup"))
                End If
            Catch ex As Exception
                err = ex
                Console.WriteLine()
                Main.LogConsole.Error(ex.Message)
                Main.LogFile.Error(ex.Message, ex)
                Environment.ExitCode = ExitCode.Exception
            End Try
            If (err IsNot Nothing) Then
                Console.WriteLine()
                If Not install Then
                    Main.Log.Error("Database upgrade failed.")
                Else
                    Main.Log.Error("Database installation failed.")
                    ' Cleanup applies only to a failed install of a database that did not exist at
                    ' the start, that the nodrop option does not protect, and that was actually
                    ' created. Example: an install into a new database that fails midway asks
                    ' whether to drop it, and in quiet mode drops it without asking.
                    Dim drop As Boolean = Not clp("nodrop")
                    If Not dbExists Then
                        ' drop database?
                        If (drop AndAlso DatabaseExists()) Then
                            If Not Quiet Then
                                Console.WriteLine()
                                Console.Write("Drop partially installed database (y/n)? ")
                                drop = Command.Confirm()
                            End If
                            If (drop) Then
                                Console.WriteLine()
                                Main.Log.InfoFormat("Dropping Database [{0}] ...", CSB.DatabaseName)
                                ' The session factory and pooled connections to the target are
                                ' released first, because the server refuses to drop a database
                                ' that still has open connections; the drop itself runs through
                                ' the master connection.
                                TargetDAL.Shutdown()
                                MasterDAL.DropDatabase(CSB.DatabaseName)
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Errors raised during cleanup, including a failed drop, also end here with exit code
            ' 1.
            Console.WriteLine()
            Main.LogConsole.Error(ex.Message)
            Main.LogFile.Error(ex.Message, ex)
            Environment.ExitCode = ExitCode.Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns True for install and False for upgrade, and throws when the options cannot be
    ''' honoured. With install set, an existing database must be empty and a missing one needs
    ''' CREATE ANY DATABASE; with upgrade set, the database must exist and not be empty; with
    ''' neither, an existing database is installed into only when empty and otherwise upgraded.
    ''' Example: no option and an existing database holding tables returns False.
    ''' </summary>
    Private Shared Function IsInstall(clp As YACLParser, exists As Boolean) As Boolean
        Dim install As Boolean = clp("install")
        Dim upgrade As Boolean = clp("upgrade")
        If (install AndAlso upgrade) Then
            Throw New Exception("Cannot use /install and /upgrade together.")
        End If
        ' Emptiness is queried only for an existing database; a missing database counts as empty.
        Dim empty As Boolean = If(exists, DatabaseEmpty(), True)
        If (install) Then
            If (exists) Then
                If Not Quiet Then
                    Console.WriteLine()
                    Main.Log.InfoFormat("Database [{0}] already exists.", CSB.DatabaseName)
                End If
                If Not empty Then
                    Throw New Exception(String.Format("Database [{0}] must be empty.", CSB.DatabaseName))
                End If
            Else
                If Not Quiet Then
                    Console.WriteLine()
                    Main.Log.InfoFormat("Database [{0}] does not exist.", CSB.DatabaseName)
                End If
                ' The permission is checked before anything is created, so a missing permission
                ' fails the run with no change on the server.
                If Not HasCreateAnyDatabase() Then
                    Throw New Exception("The server permission 'CREATE ANY DATABASE' is required.")
                End If
            End If
            Return True
        ElseIf (upgrade) Then
            If Not exists Then
                Throw New Exception(String.Format("Database [{0}] does not exist.", CSB.DatabaseName))
            ElseIf (empty) Then
                Throw New Exception(String.Format("Database [{0}] is empty.", CSB.DatabaseName))
            End If
            Return False
        Else
            If (exists) Then
                If Not Quiet Then
                    Console.WriteLine()
                    Main.Log.InfoFormat("Database [{0}] already exists.", CSB.DatabaseName)
                End If
                Return empty
            Else
                If Not Quiet Then
                    Console.WriteLine()
                    Main.Log.InfoFormat("Database [{0}] does not exist.", CSB.DatabaseName)
                End If
                If Not HasCreateAnyDatabase() Then
                    Throw New Exception("The server permission 'CREATE ANY DATABASE' is required.")
                End If
                Return True
            End If
        End If
    End Function

    Private Shared Sub InstallDatabase(exists As Boolean)
        ' Quiet mode skips the warnings and the prompt and always proceeds.
        If Not Quiet Then
            LogInstallWarnings()
            Console.WriteLine()
            If exists Then
                Console.Write("Install database objects (y/n)? ")
            Else
                Console.Write("Install new database (y/n)? ")
            End If
            If Not Command.Confirm() Then
                Console.WriteLine()
                Main.Log.WarnFormat("Install aborted by user.")
                Environment.ExitCode = ExitCode.UserAborted
                Return
            End If
        End If
        Console.WriteLine()
        Main.Log.InfoFormat("Installing Database [{0}] ...", CSB.DatabaseName)
        Console.WriteLine()
        ' The database is created only when it did not exist; an existing empty database is filled
        ' in place.
        If Not exists Then
            MasterDAL.CreateDatabase(CSB.DatabaseName)
        End If
        ' Init runs only after the target database exists, because the session factory is built on
        ' its connection string.
        TargetDAL.Init()
        Using s As New CoreSession()
            ' Objects are installed in list order with False passed to Install, while
            ' UpgradeObjects passes True for objects new to an upgrade. Data and CheckConstraints
            ' run after all objects, and the version is written last, so a failure before that
            ' point leaves no new version recorded by this run.
            For Each o As DbxObject In Objects
                o.Install(TargetDAL, False)
            Next
            TargetDAL.ExecuteScript("Data")
            TargetDAL.ExecuteScript("CheckConstraints")
            SetDatabaseVersion()
        End Using
        Console.WriteLine()
        Main.Log.InfoFormat("Database [{0}] successfully installed.", CSB.DatabaseName)
    End Sub

    Private Shared Sub UpgradeDatabase(backup As Boolean)
        ' Does nothing unless CheckDatabaseVersion accepts the stored version; that method has
        ' already set the exit code where one is needed.
        If CheckDatabaseVersion() Then
            ' confirm
            If Not Quiet Then
                LogUpgradeWarnings()
                Console.WriteLine()
                Console.Write("Upgrade existing database (y/n)? ")
                If Not Command.Confirm() Then
                    Console.WriteLine()
                    Main.Log.WarnFormat("Upgrade aborted by user.")
                    Environment.ExitCode = ExitCode.UserAborted
                    Return
                End If

                ' backup database?
                Console.WriteLine()
                ' In interactive mode this answer replaces the backup option; in quiet mode the
                ' option is used as given.
                Console.Write("Backup database before upgrade (y/n)? ")
                backup = Command.Confirm()
            End If

            ' backup database
            If backup Then
                ' Both permissions are checked and each missing one is reported; either one
                ' missing cancels the backup.
                If Not HasDatabaseBackup() Then
                    backup = False
                    Console.WriteLine()
                    Main.Log.WarnFormat("The database permission 'BACKUP DATABASE' is required.")
                End If
                If Not HasRegistryRead() Then
                    backup = False
                    Console.WriteLine()
                    Main.Log.WarnFormat("The 'EXECUTE' permission on the 'xp_instance_regread' procedure is required.")
                End If
                If backup Then
                    Console.WriteLine()
                    Main.Log.InfoFormat("Backing up database [{0}] ...", CSB.DatabaseName)
                    Try
                        ' A failed backup stops the upgrade before the database is changed.
                        BackupDatabase()
                    Catch ex As Exception
                        Main.Log.Error("Failed to backup database.", ex)
                        Environment.ExitCode = ExitCode.Exception
                        Return
                    End Try
                Else
                    Console.WriteLine()
                    Console.WriteLine("Unable to backup database due to lack of permissions.")
                    ' Without a backup, interactive mode asks whether to continue, while quiet
                    ' mode stops with exit code 1 and does not upgrade.
                    If Not Quiet Then
                        Console.WriteLine()
                        Console.Write("Upgrade database anyway (y/n)? ")
                        If Not Command.Confirm() Then
                            Environment.ExitCode = ExitCode.UserAborted
                            Return
                        End If
                    Else
                        Environment.ExitCode = ExitCode.Exception
                        Return
                    End If
                End If
            End If

            ' upgrade database
            Console.WriteLine()
            Main.Log.InfoFormat("Upgrading Database [{0}] ...", CSB.DatabaseName)
            Console.WriteLine()
            ' Prerequisites and BeforeUpgrade run on plain connections before Init builds the
            ' session factory; renames, object upgrades, AfterUpgrade and the version update then
            ' run inside a single CoreSession.
            TargetDAL.ExecuteScript("Prerequisites")
            TargetDAL.ExecuteScript("BeforeUpgrade")
            TargetDAL.Init()
            Using s As New CoreSession()
                DbxRename.RenameObjects()
                UpgradeObjects()
                TargetDAL.ExecuteScript("AfterUpgrade")
                SetDatabaseVersion()
            End Using
            Console.WriteLine()
            Main.Log.InfoFormat("Database [{0}] successfully upgraded.", CSB.DatabaseName)
        End If
    End Sub

    ''' <summary>
    ''' Regular objects go first, each one upgraded from its recorded info when the map holds its
    ''' name and installed otherwise; the Data and CheckConstraints scripts come next, and the task
    ''' objects run last, against the finished schema and data.
    ''' </summary>
    Private Shared Sub UpgradeObjects()
        ' install or upgrade objects
        Dim curr As ObjectInfoMap = ObjectInfo.LoadInfoMap()
        For Each o As DbxObject In (From o1 As DbxObject In Objects Where Not o1.IsTask)
            Dim i As ObjectInfo = Nothing
            If (curr.TryGetValue(o.Name, i)) Then
                o.Upgrade(TargetDAL, i)
            Else
                o.Install(TargetDAL, True)
            End If
        Next

        ' execute scripts after DDL
        TargetDAL.ExecuteScript("Data")
        TargetDAL.ExecuteScript("CheckConstraints")

        ' run generators
        For Each o As DbxObject In (From o1 As DbxObject In Objects Where o1.IsTask)
            Dim i As ObjectInfo = Nothing
            If (curr.TryGetValue(o.Name, i)) Then
                o.Upgrade(TargetDAL, i)
            Else
                o.Install(TargetDAL, True)
            End If
        Next
    End Sub

    Private Shared Function CheckDatabaseVersion() As Boolean
        ' load version
        Dim dbv As String = TargetDAL.GetDatabaseVersion()
        If String.IsNullOrWhiteSpace(dbv) Then
            Console.WriteLine()
            Main.Log.Error("Cannot determine database version.")
            Main.Log.ErrorFormat("[{0}] may not be a valid {1} database.", CSB.DatabaseName, Main.GetProductName())
            Environment.ExitCode = ExitCode.VersionNotSupported
            Return False
        End If
        ' ensure upgradeable
        Dim ver As Version = Main.ToVersion(dbv)
        Dim max As Version = Main.GetMaxVersion()
        Console.WriteLine()
        Main.Log.InfoFormat("Current database version: {0}", ver)
        If (ver < VER_MIN_DBX OrElse ver > max) Then
            Console.WriteLine()
            Main.Log.ErrorFormat("Database version {0} is not supported.", ver)
            Console.WriteLine()
            If ver < VER_MIN_DBX Then
                Main.Log.ErrorFormat("Must be at least version {0} to upgrade.", VER_MIN_DBX)
            Else
                Main.Log.Error("You may need to use a newer version of this tool.")
            End If
            Environment.ExitCode = ExitCode.VersionNotSupported
            Return False
        ElseIf (ver = Main.GetVersion() AndAlso ver <> Main.GetBaseVersion()) Then
            Console.WriteLine()
            Main.Log.Warn("The database is already up to date.")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Prints the header once, just before the first object with a non-blank install warning;
    ''' nothing is printed when no object has one.
    ''' </summary>
    Private Shared Sub LogInstallWarnings()
        ' print warnings
        Dim hasWarn As Boolean = False
        For Each o As DbxObject In Objects
            If Not String.IsNullOrWhiteSpace(o.InstallTask.Warn) Then
                If Not hasWarn Then
                    hasWarn = True
                    Console.WriteLine()
                    Console.WriteLine("Please review the following warnings:")
                    Console.WriteLine()
                End If
                Main.Log.WarnFormat("{0} {1}: {2}", o.Type, o.Name, o.InstallTask.Warn)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same pattern over every upgrade task of every object, so one object can produce several
    ''' warning lines.
    ''' </summary>
    Private Shared Sub LogUpgradeWarnings()
        Dim hasWarn As Boolean = False
        For Each o As DbxObject In Objects
            For Each t As DbxTask In o.UpgradeTasks
                If Not String.IsNullOrWhiteSpace(t.Warn) Then
                    If Not hasWarn Then
                        hasWarn = True
                        Console.WriteLine()
                        Console.WriteLine("Please review the following warnings:")
                        Console.WriteLine()
                    End If
                    Main.Log.WarnFormat("{0} {1}: {2}", o.Type, o.Name, t.Warn)
                End If
            Next
        Next
    End Sub

End Class
