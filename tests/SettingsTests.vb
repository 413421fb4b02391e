''' <summary>
''' The settings, property data and rule script steps: SettingsV5, UpgradePDEsV1, UpgradeRules.
''' </summary>
Public Class SettingsTests
	<Fact>
	Public Sub SettingsV5CopiesTheLoginPartOfTheFrameworkTheme()
		Dim server = Tool.Installed()
		' Settings at version 4 makes the run execute the Settings step as v5.
		Tool.SetBack(server, "Settings", 4)
		' Only the Login part of this theme should reach the login theme; the UI colours must not.
		Tool.Sql(server, "UPDATE [dbo].[System_Setting] SET [CurrentValue] = @p0 WHERE [SettingID] = 'web.ui.framework.theme'",
			"<FrameworkTheme xmlns=""http://schemas.vendor.example/v5.2/Core""><Login><BackgroundColor>#102030</BackgroundColor><BackgroundImage>bg.png</BackgroundImage><TextColor>#FAFAFA</TextColor></Login><UI><BackgroundColor>#000000</BackgroundColor><TextColor>#FFFFFF</TextColor></UI></FrameworkTheme>")
		Assert.Equal(0, Tool.Run($"/q /server:{server} /db:demo").Code)
		Dim login = XElement.Parse(CStr(Tool.Sql(server, "SELECT [CurrentValue] FROM [dbo].[System_Setting] WHERE [SettingID] = 'web.ui.login.theme'")))
		Assert.Equal("LoginTheme", login.Name.LocalName)
		' The three Login values arrive in their original order under a LoginTheme root.
		Assert.Equal({"#102030", "bg.png", "#FAFAFA"}, login.Elements().Select(Function(e) e.Value))

		' Without a framework theme the login theme stays as it is.
		Dim other = Tool.Installed()
		Tool.SetBack(other, "Settings", 4)
		Tool.Sql(other, "UPDATE [dbo].[System_Setting] SET [CurrentValue] = 'kept' WHERE [SettingID] = 'web.ui.login.theme'")
		Assert.Equal(0, Tool.Run($"/q /server:{other} /db:demo").Code)
		Assert.Equal("kept", CStr(Tool.Sql(other, "SELECT [CurrentValue] FROM [dbo].[System_Setting] WHERE [SettingID] = 'web.ui.login.theme'")))
	End Sub

	<Fact>
	Public Sub UpgradePDEsV1ReportsEntitiesWithSeveralRows()
		Dim server = Tool.Installed()
		Tool.SetBack(server, "UpgradePDEs", 0)
		' Alpha (EntityID 1) has three PDE_Project rows and Beta (EntityID 2) has one.
		Tool.Sql(server, "INSERT INTO [dbo].[Extension] ([Name]) VALUES ('Project');
CREATE TABLE [dbo].[PDE_Project] ([EntityID] INT NOT NULL, [Value] NVARCHAR(50) NULL);
INSERT INTO [dbo].[Entity] ([EntityTypeID], [Name]) VALUES (1, 'Alpha'), (1, 'Beta');
INSERT INTO [dbo].[PDE_Project] ([EntityID], [Value]) VALUES (1, 'a'), (1, 'b'), (1, 'c'), (2, 'd');")
		Dim r = Tool.Run($"/q /server:{server} /db:demo")
		Assert.Equal(0, r.Code)
		' Alpha is reported exactly once, with its row count and ID.
		Assert.Single(r.Output.Split(vbLf), Function(l) l.Contains("Found 3 rows in Project for Alpha (ID=1)"))
		' Beta, with a single row, is not reported.
		Assert.DoesNotContain("Beta", r.Output)
		' The step only reports: all four rows remain.
		Assert.Equal(4, CInt(Tool.Sql(server, "SELECT COUNT(*) FROM [dbo].[PDE_Project]")))
	End Sub

	<Fact>
	Public Sub UpgradeRulesRewritesOldNamesAndSkipsBadScripts()
		Dim server = Tool.Installed()
		Tool.SetBack(server, "UpgradeRules", 0)
		' The script uses old element names, a subj child, msg attributes and one for-each-entity
		' without active.
		Dim script = "<rule><assign name=""a"" /><assign-process /><include script=""x"" /><select /><send-mail><subj>Hi</subj></send-mail>" &
			"<alert msg=""1"" /><error msg=""2"" /><format msg=""3"" /><log msg=""4"" /><validation-error msg=""5"" /><for-each-entity /><for-each-entity active=""true"" /></rule>"
		Tool.Sql(server, "INSERT INTO [dbo].[Rule_Script] ([ScriptID], [Name], [Content]) VALUES (@p0, 'Good', @p1), (@p2, 'Bad', 'not <xml'), (@p3, 'Blank', ' ')",
			Guid.NewGuid(), script, Guid.NewGuid(), Guid.NewGuid())
		Dim r = Tool.Run($"/q /server:{server} /db:demo")
		Assert.Equal(0, r.Code)
		Assert.Contains("Unable to upgrade: Bad", r.Output)
		Dim good = XElement.Parse(CStr(Tool.Sql(server, "SELECT [Content] FROM [dbo].[Rule_Script] WHERE [Name] = 'Good'")))
		' assign, assign-process, include and select become set, set-process, execute and switch.
		' The other names stay, in their original order.
		Assert.Equal({"set", "set-process", "execute", "switch", "send-mail", "alert", "error", "format", "log", "validation-error", "for-each-entity", "for-each-entity"},
			good.Elements().Select(Function(e) e.Name.LocalName))
		Assert.Equal("subject", good.<send-mail>.Elements().Single().Name.LocalName)
		' The five msg values move to text attributes, in order, and no msg remains anywhere.
		Assert.Equal({"1", "2", "3", "4", "5"}, good.Elements().Where(Function(e) e.@text IsNot Nothing).Select(Function(e) e.@text))
		Assert.Empty(good.Descendants().Where(Function(e) e.@msg IsNot Nothing))
		' A missing active becomes "false", while an existing "true" is kept.
		Assert.Equal({"false", "true"}, good.<for-each-entity>.Select(Function(e) e.@active))
		' The unparsable script and the whitespace-only script are stored unchanged.
		Assert.Equal("not <xml", CStr(Tool.Sql(server, "SELECT [Content] FROM [dbo].[Rule_Script] WHERE [Name] = 'Bad'")))
		Assert.Equal(" ", CStr(Tool.Sql(server, "SELECT [Content] FROM [dbo].[Rule_Script] WHERE [Name] = 'Blank'")))
	End Sub
End Class
