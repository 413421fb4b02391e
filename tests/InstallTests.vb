''' <summary>
''' Install, failed install, history and the connection switches and prompts.
''' </summary>
Public Class InstallTests
	<Fact>
	Public Sub InstallCreatesEveryObjectAndRecordsVersions()
		' NewServer yields a server with no database yet, so the run takes the install path.
		Dim server = Tool.NewServer()
		Dim r = Tool.Run($"/q /server:{server} /db:demo")
		Assert.Equal(0, r.Code)
		' AssertInOrder searches each text from the end of the previous match, so both presence
		' and order are checked.
		Tool.AssertInOrder(r.Output, "Installing Database [demo] ...", "Install System: Object (v1)", "Install Table: Canvas_Document (v1)",
			"Install Table: Form_Element (v1)", "Install Function: GetVersion (v1)", "Execute Script: Data", "Execute Script: CheckConstraints",
			"Database [demo] successfully installed.")
		Assert.DoesNotContain("Execute Task", r.Output)
		Assert.Equal("5.3.1.120", CStr(Tool.Sql(server, "SELECT [dbo].[GetVersion]()")))
		Assert.Equal(24, CInt(Tool.Sql(server, "SELECT COUNT(*) FROM [dbo].[Object]")))
		Assert.Equal(9, CInt(Tool.Sql(server, "SELECT [Version] FROM [dbo].[Object] WHERE [Name] = 'Canvas' AND [Type] = 'Task'")))
		Assert.Equal(1, CInt(Tool.Sql(server, "SELECT COUNT(*) FROM [dbo].[Query_Template] WHERE [CustomID] = 'document'")))

		' Without /q the warnings come before the question, and no leaves the server untouched.
		Dim other = Tool.NewServer()
		' The two blank lines keep the server and database from the switches, and "n" declines the
		' install, giving exit code 2.
		r = Tool.Run($"/server:{other} /db:demo", vbLf & vbLf & "n" & vbLf)
		Assert.Equal(2, r.Code)
		Tool.AssertInOrder(r.Output, "Please review the following warnings:", "Table System_Setting: Settings start", "Install new database (y/n)?", "Install aborted by user.")
		' The upgrade check confirms the declined install created no database.
		Assert.Contains("Database [demo] does not exist.", Tool.Run($"/q /upgrade /server:{other} /db:demo").Output)
	End Sub

	<Fact>
	Public Sub FailedInstallDropsTheDatabaseItCreatedUnlessKept()
		' A product assembly that does not load makes the install fail after the database exists.
		Dim dir = Path.Combine(Tool.StandInDir, "tool-" & Guid.NewGuid().ToString("N"))
		' The tool is copied to a private folder so the broken assembly affects only this test.
		Tool.CopyFolder(Tool.ToolDir, dir)
		File.WriteAllText(Path.Combine(dir, "ProspectDirector.Broken.dll"), "not an assembly")
		Dim server = Tool.NewServer()

		Dim r = Tool.Run($"/q /server:{server} /db:demo", toolDir:=dir)
		' Exit code 1, and the database created by this run is dropped.
		Assert.Equal(1, r.Code)
		Tool.AssertInOrder(r.Output, "Database installation failed.", "Dropping Database [demo] ...")
		Assert.Contains("Database [demo] does not exist.", Tool.Run($"/q /upgrade /server:{server} /db:demo").Output)

		' With /nodrop the failed install leaves the database in place, but empty.
		r = Tool.Run($"/q /nodrop /server:{server} /db:demo", toolDir:=dir)
		Assert.Equal(1, r.Code)
		Assert.DoesNotContain("Dropping", r.Output)
		Assert.Contains("Database [demo] is empty.", Tool.Run($"/q /upgrade /server:{server} /db:demo").Output)
		' An empty database is installed without being created.
		r = Tool.Run($"/q /server:{server} /db:demo")
		Assert.Equal(0, r.Code)
		Assert.Contains("Database [demo] successfully installed.", r.Output)

		' Asked without /q; no keeps it. An existing database is never dropped.
		r = Tool.Run($"/server:{server} /db:kept", vbLf & vbLf & "y" & vbLf & "n" & vbLf, toolDir:=dir)
		' Of the answers, the blanks keep the switches, "y" installs and "n" refuses the drop.
		Tool.AssertInOrder(r.Output, "Install new database (y/n)?", "Drop partially installed database (y/n)?")
		Assert.Contains("Database [kept] is empty.", Tool.Run($"/q /upgrade /server:{server} /db:kept").Output)
		' Kept already exists before this run, so its failed install does not drop it.
		r = Tool.Run($"/q /server:{server} /db:kept", toolDir:=dir)
		Assert.Equal(1, r.Code)
		Assert.DoesNotContain("Dropping", r.Output)
	End Sub

	<Fact>
	Public Sub HistoryPrintsEveryObjectAsIndentedXml()
		Dim server = Tool.Installed()
		Dim r = Tool.Run($"/q /history /server:{server} /db:demo")
		Assert.Equal(0, r.Code)
		' Parsing starts at "<Objects>" because the connection lines are printed before the XML.
		Dim xml = XDocument.Parse(r.Output.Substring(r.Output.IndexOf("<Objects>")))
		Dim objects = xml.Root.Elements("Object").ToList()
		Assert.Equal(24, objects.Count)
		Assert.Equal({"System", "Object", "1"}, {objects(0).@type, objects(0).@name, objects(0).@version})
		Assert.Equal("9", objects.Single(Function(o) o.@name = "Canvas").<History>.<Install>.@version)
		' CR is removed so the two-space indent check works with either line ending.
		Assert.Contains(vbLf & "  <Object type=""Table"" name=""Canvas_Document"" version=""1"">", r.Output.Replace(vbCr, ""))

		' An object table without rows prints an empty history.
		Tool.Sql(server, "DELETE FROM [dbo].[Object]")
		r = Tool.Run($"/q /history /server:{server} /db:demo")
		Assert.True(r.Code = 0, r.Output)
		Assert.Contains("<Objects />", r.Output)
	End Sub

	<Fact>
	Public Sub ConnectionPromptsTakeTypedAnswersAndAreLogged()
		Dim server = Tool.NewServer()
		' The typed server and database replace the values from the switches, and "y" confirms the
		' install.
		Dim r = Tool.Run("/server:ignored /db:ignored", server & vbLf & "typed" & vbLf & "y" & vbLf)
		Assert.Equal(0, r.Code)
		Tool.AssertInOrder(r.Output, "Server [ignored]:", "Database [ignored]:", $"Server: {server}", "Database: typed", "Login: Windows Authentication",
			"Database [typed] successfully installed.")
		' With /user the log names the SQL login instead of Windows Authentication.
		r = Tool.Run($"/history /np /server:{server} /db:typed /user:sa /pwd:secret", vbLf & vbLf)
		Assert.Contains("Login: sa", r.Output)
		Assert.Contains("<Objects>", r.Output)
	End Sub
End Class
