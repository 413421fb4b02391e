''' <summary>
''' The jobs that need no database: usage, object order, missing origins and the console flow.
''' </summary>
Public Class ConsoleTests
	<Fact>
	Public Sub UsageShowsLogoAndEverySwitchWithoutPausing()
		' Both help switches must exit 0, show the logo and every switch, and must not wait for a
		' key.
		For Each sw In {"/?", "/help"}
			Dim r = Tool.Run(sw)
			Assert.Equal(0, r.Code)
			Assert.Matches("ProspectDirector Database Tool v5\.3\.1\.120", r.Output)
			For Each name In {"server:", "db:", "user:", "pwd:", "install", "upgrade", "backup", "nodrop", "history", "objects", "mo", "io", "q", "np", "nologo", "log:", "nocd", "help"}
				Assert.Contains("/" & name, r.Output)
			Next
			Assert.DoesNotContain("Press any key", r.Output)
		Next
	End Sub

	<Fact>
	Public Sub ObjectsListsEveryPassInOrderWithoutConnecting()
		' The fresh server name lets the test check that listing objects creates no folder for
		' that server.
		Dim server = Tool.NewServer()
		Dim r = Tool.Run($"/objects /server:{server}")
		Assert.Equal(0, r.Code)
		' Carriage returns are stripped and each expected entry ends in a line feed, so entries
		' are matched as whole lines in pass order.
		Tool.AssertInOrder(r.Output.Replace(vbCr, ""), {"---- PASS #1 (System) ----", "System Object", "---- PASS #1 (Table) ----", "Table Canvas_Document",
			"---- PASS #2 (Table) ----", "Table Form", "---- PASS #3 (Table) ----", "Table Explorer_Folder", "Table Form_Element",
			"---- PASS #1 (Function, View) ----", "Function GetVersion", "---- PASS #1 (Task) ----", "Task Canvas",
			"---- PASS #2 (Task) ----", "Task DocType", "Task FormElement", "---- PASS #3 (Task) ----", "Task ConvertForms"}.Select(Function(l) l & vbLf).ToArray())
		' Without /q or /np the run ends by waiting for a key; the end of input ends it.
		Assert.Contains("Press any key", r.Output)
		Assert.False(Directory.Exists(Path.Combine(Tool.StandInDir, server)))
		' Switch names ignore case.
		Assert.DoesNotContain("Press any key", Tool.Run("/OBJECTS /NP").Output)
	End Sub

	<Fact>
	Public Sub MissingOriginsListUpgradeStepsAndWithIoInstallSteps()
		' /mo alone lists upgrade steps only, with Canvas v9 but not Canvas v3. Adding /io brings
		' in install steps, though Table Form still shows no install entry.
		Dim upgrades = Tool.Run("/mo /objects /q").Output
		Assert.Contains("Task Canvas (upgrade v9)", upgrades)
		Assert.Contains("Task UpgradePDEs (upgrade v1)", upgrades)
		Assert.DoesNotContain("(install)", upgrades)
		Assert.DoesNotContain("Task Canvas (upgrade v3)", upgrades)
		Dim all = Tool.Run("/mo /io /objects /q").Output
		Assert.Contains("Task Canvas (install)", all)
		Assert.Contains("Task Canvas (upgrade v9)", all)
		Assert.DoesNotContain("Table Form (install)", all)
	End Sub

	<Fact>
	Public Sub NologoAndLogFileAndWorkingFolder()
		Dim work = Path.Combine(Tool.StandInDir, "work-" & Guid.NewGuid().ToString("N"))
		Directory.CreateDirectory(work)
		' /nologo hides the banner, and a relative log name resolves against the tool folder.
		Dim r = Tool.Run("/nologo /objects /q /log:custom.txt")
		Assert.DoesNotContain("Database Tool", r.Output)
		' Without /nocd a relative log path lands beside the executable.
		Assert.Contains("Task Canvas", File.ReadAllText(Path.Combine(Tool.ToolDir, "custom.txt")))
		' With /nocd the default log goes to logs/log.txt under the working folder, with
		' timestamped INFO lines.
		Tool.Run("/objects /q /nocd", workDir:=work)
		Dim log = File.ReadAllText(Path.Combine(work, "logs", "log.txt"))
		Assert.Matches("\d{4}-\d\d-\d\d [\d:,]+ INFO  ProspectDirector Database Tool", log)
		' Without /nocd the default log goes under the tool folder instead.
		Tool.Run("/objects /q")
		Assert.True(File.Exists(Path.Combine(Tool.ToolDir, "logs", "log.txt")))
	End Sub
End Class
