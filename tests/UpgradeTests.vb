''' <summary>
''' Upgrade, its version checks and switches, and the backup.
''' </summary>
Public Class UpgradeTests
	<Fact>
	Public Sub UpgradeRunsScriptsRenamesStepsAndNewObjects()
		Dim server = Tool.Installed()
		Tool.SetBack(server, "Query_Template", 1)
		' The batch removes IsFileBased so the Query_Template v2 upgrade must restore it. It drops
		' the UpgradePDEs record so that task runs as new at v1, and renames UpgradeRules to Rules
		' so the run must rename it back.
		Tool.Sql(server, "ALTER TABLE [dbo].[Query_Template] DROP COLUMN [IsFileBased];
DELETE FROM [dbo].[Object] WHERE [Name] = 'UpgradePDEs';
UPDATE [dbo].[Object] SET [Name] = 'Rules' WHERE [Name] = 'UpgradeRules';")
		Dim r = Tool.Run($"/q /server:{server} /db:demo")
		Assert.Equal(0, r.Code)
		' Backup-free upgrade order: Prerequisites and BeforeUpgrade, object upgrades, Data and
		' CheckConstraints, tasks, then AfterUpgrade.
		Tool.AssertInOrder(r.Output, "Current database version: 5.3.0.80", "Upgrading Database [demo] ...", "Execute Script: Prerequisites",
			"Execute Script: BeforeUpgrade", "Upgrade Table: Query_Template (v2)", "Execute Script: Data", "Execute Script: CheckConstraints",
			"Execute Task: UpgradePDEs (v1)", "Execute Script: AfterUpgrade", "Database [demo] successfully upgraded.")
		' Renaming the record back does not execute the UpgradeRules task.
		Assert.DoesNotContain("Execute Task: UpgradeRules", r.Output)
		Assert.Equal("5.3.1.120", CStr(Tool.Sql(server, "SELECT [dbo].[GetVersion]()")))
		' The restored column holds 0 for the existing document template.
		Assert.Equal(0, CInt(Tool.Sql(server, "SELECT [IsFileBased] FROM [dbo].[Query_Template] WHERE [CustomID] = 'document'")))
		Assert.Contains("<Upgrade version=""2""", CStr(Tool.Sql(server, "SELECT [History] FROM [dbo].[Object] WHERE [Name] = 'Query_Template'")))
		' The rename is kept in the history of the record under its restored name.
		Assert.Contains("<Rename name=""UpgradeRules""", CStr(Tool.Sql(server, "SELECT [History] FROM [dbo].[Object] WHERE [Name] = 'UpgradeRules'")))
		Assert.Equal(1, CInt(Tool.Sql(server, "SELECT COUNT(*) FROM [dbo].[Object] WHERE [Name] = 'UpgradePDEs'")))

		' A second run finds nothing to do.
		r = Tool.Run($"/q /server:{server} /db:demo")
		Assert.Equal(0, r.Code)
		Assert.Contains("The database is already up to date.", r.Output)
	End Sub

	<Fact>
	Public Sub VersionsOutsideTheSupportedRangeEndWithCode3()
		Dim server = Tool.Installed()
		For Each c In {("5.3.0.79", "Must be at least version 5.3.0.80 to upgrade."), ("5.3.2.1", "You may need to use a newer version of this tool."),
				(" ", "Cannot determine database version.")}
			Tool.Sql(server, "UPDATE [dbo].[System_Setting] SET [DefaultValue] = @p0 WHERE [SettingID] = 'database.version'", c.Item1)
			Dim r = Tool.Run($"/q /server:{server} /db:demo")
			Assert.Equal(3, r.Code)
			Assert.Contains(c.Item2, r.Output)
		Next
		' The next build is still supported.
		Tool.Sql(server, "UPDATE [dbo].[System_Setting] SET [DefaultValue] = '5.3.2.0' WHERE [SettingID] = 'database.version'")
		Assert.Contains("successfully upgraded", Tool.Run($"/q /server:{server} /db:demo").Output)
	End Sub

	<Fact>
	Public Sub InstallAndUpgradeSwitchesCheckTheDatabase()
		Dim server = Tool.Installed()
		' Each misuse of the switches exits with code 1 and names the problem.
		Dim cases = {($"/install /upgrade /db:demo", "Cannot use /install and /upgrade together."), ($"/install /db:demo", "Database [demo] must be empty."),
			($"/upgrade /db:missing", "Database [missing] does not exist.")}
		For Each c In cases
			Dim r = Tool.Run($"/q /server:{server} {c.Item1}")
			Assert.Equal(1, r.Code)
			Assert.Contains(c.Item2, r.Output)
		Next
	End Sub

	<Fact>
	Public Sub BackupIsWrittenBeforeAnyStepRuns()
		Dim server = Tool.Installed()
		' Lowering Query_Template gives the run an upgrade to perform, so a backup is taken.
		Tool.SetBack(server, "Query_Template", 2)
		Dim r = Tool.Run($"/q /backup /server:{server} /db:demo")
		Assert.Equal(0, r.Code)
		Dim backups = Directory.GetFiles(Path.Combine(Tool.StandInDir, server, "Backup"))
		' The backup goes to the Backup folder of the server, named demo_ followed by date, time
		' and milliseconds.
		Assert.Matches("demo_\d{8}_\d{6}_\d{3}\.bak$", Assert.Single(backups))
		Tool.AssertInOrder(r.Output, "Backup File:", "Execute Script: Prerequisites")

		' Answering the question decides without /q; no backup unless asked.
		Tool.SetBack(server, "Query_Template", 2)
		' One "y" and one "n" follow the blank connection answers. The folder still holds a single
		' file afterwards, so no second backup was written.
		r = Tool.Run($"/server:{server} /db:demo", vbLf & vbLf & "y" & vbLf & "n" & vbLf)
		Assert.Contains("Please review the following warnings:", r.Output)
		Assert.Contains("Backup database before upgrade (y/n)?", r.Output)
		Assert.Contains("successfully upgraded", r.Output)
		Assert.Single(Directory.GetFiles(Path.Combine(Tool.StandInDir, server, "Backup")))

		' A backup that fails stops the upgrade, and the run fails.
		Tool.SetBack(server, "Query_Template", 2)
		Directory.Delete(Path.Combine(Tool.StandInDir, server, "Backup"), True)
		' A plain file named Backup replaces the folder, so writing the backup fails.
		File.WriteAllText(Path.Combine(Tool.StandInDir, server, "Backup"), "")
		r = Tool.Run($"/q /backup /server:{server} /db:demo")
		Assert.Equal(1, r.Code)
		Tool.AssertInOrder(r.Output, "Failed to backup database.")
		' No upgrade script runs after the failed backup.
		Assert.DoesNotContain("Execute Script: Prerequisites", r.Output)
	End Sub
End Class
