Imports <xmlns:c="http://schemas.vendor.example/v6.0.0/canvas">
Imports <xmlns:q="http://schemas.datacontract.org/2004/07/ProspectDirector.Core.Queries">

''' <summary>
''' The canvas upgrade steps (CanvasV3, V6, V8, V9 and DocTypeV5), each run by an upgrade of a
''' database whose task version is set back.
''' </summary>
Public Class CanvasTests
	''' <summary>
	''' Declares the i prefix on each built document's root so every i:type attribute resolves to
	''' the XML Schema instance namespace, the same namespace the V3 test reads back through an
	''' XName.
	''' </summary>
	Private Const XSI As String = "xmlns:i=""http://www.w3.org/2001/XMLSchema-instance"""
	''' <summary>
	''' Marks a parameter Value as xs:string under the a prefix; Param attaches it only when a value
	''' is given.
	''' </summary>
	Private Const STR As String = "i:type=""a:string"" xmlns:a=""http://www.w3.org/2001/XMLSchema"""

	''' <summary>
	''' Element markup goes into a document with empty Attributes under a default namespace, so the
	''' elements land in the canvas namespace that the c: prefix queries unless another ns is
	''' passed.
	''' </summary>
	Private Shared Function Doc(elements As String, Optional ns As String = "http://schemas.vendor.example/v6.0.0/canvas") As String
		Return $"<DocumentContent xmlns=""{ns}"" {XSI}><Attributes/><Elements>{elements}</Elements></DocumentContent>"
	End Function

	''' <summary>
	''' A Nothing value leaves out the Value element entirely, while an empty string still yields an
	''' empty typed Value.
	''' </summary>
	Private Shared Function Param(name As String, type As String, Optional value As String = Nothing) As String
		Return $"<Parameter><Name>{name}</Name><Type>{type}</Type>" & If(value Is Nothing, "", $"<Value {STR}>{value}</Value>") & "</Parameter>"
	End Function

	''' <summary>
	''' Each call gets a fresh element ID, and the parameters keep the order given, which the V6 and
	''' V9 tests compare position by position.
	''' </summary>
	Private Shared Function Clickable(type As String, plugin As String, id As String, ParamArray params() As String) As String
		Return $"<Element i:type=""{type}""><Attributes/><ID>{Guid.NewGuid()}</ID><OnClick><ID>{id}</ID><Parameters>{String.Concat(params)}</Parameters><PluginID>{plugin}</PluginID></OnClick></Element>"
	End Function

	''' <summary>
	''' Inserts the content with Type 0 under a new GUID and returns that GUID so the test can read
	''' the same row back after the upgrade.
	''' </summary>
	Private Shared Function AddDocument(server As String, content As String) As Guid
		Dim id = Guid.NewGuid()
		Tool.Sql(server, "INSERT INTO [dbo].[Canvas_Document] ([DocumentID], [Type], [Content]) VALUES (@p0, 0, @p1)", id, content)
		Return id
	End Function

	''' <summary>
	''' Runs the tool quietly against the demo database; a nonzero exit code fails the test with the
	''' tool's output as the message.
	''' </summary>
	Private Shared Sub Upgrade(server As String)
		Dim r = Tool.Run($"/q /server:{server} /db:demo")
		Assert.True(r.Code = 0, r.Output)
	End Sub

	<Fact>
	Public Sub CanvasV3FlattensSectionsAndRenamesOldElements()
		Dim server = Tool.Installed()
		Tool.SetBack(server, "Canvas", 2)
		' The input is in the older Core namespace, with preview ids, a Sections wrapper and type
		' names without the Element suffix, so each of these conversions has something to act on.
		Dim id = AddDocument(server, $"<DocumentContent xmlns=""http://schemas.vendor.example/v5.2/Core"" {XSI}>
<Attributes><Attribute><Key>AutoPreviewEntityId</Key><Value>12</Value></Attribute><Attribute><Key>Title</Key><Value>T</Value></Attribute></Attributes>
<AutoPreviewEntityId>12</AutoPreviewEntityId><PreviewEntityId>7</PreviewEntityId>
<Sections><Section><Elements>
<Element i:type=""Chart""><Attributes/><ID>{Guid.NewGuid()}</ID><CacheExpiration>5</CacheExpiration><Context>c</Context></Element>
<Element i:type=""Button""><Attributes><Attribute><Key>scripts</Key><Value>x</Value></Attribute></Attributes><ID>{Guid.NewGuid()}</ID><CacheExpiration>5</CacheExpiration></Element>
</Elements></Section></Sections></DocumentContent>")
		Upgrade(server)
		Dim root = Tool.Document(server, id)
		Assert.Equal("http://schemas.vendor.example/v6.0.0/canvas", root.Name.NamespaceName)
		Assert.Empty(root.<c:Sections>)
		Dim xsiType As XName = "{http://www.w3.org/2001/XMLSchema-instance}type"
		Dim elements = root.<c:Elements>.<c:Element>.ToList()
		' Chart came first inside the section, so it must still come first once the elements are
		' lifted out of it.
		Assert.Equal({"ChartElement", "ButtonElement"}, elements.Select(Function(e) e.Attribute(xsiType).Value))
		Assert.Single(elements(0).<c:CacheExpiration>)
		Assert.Empty(elements(1).<c:CacheExpiration>)
		Dim text = root.ToString()
		' Searching the whole serialized text checks that these names are gone as element names,
		' attribute keys and values alike.
		For Each gone In {"AutoPreviewEntityId", "PreviewEntityId", "scripts"}
			Assert.DoesNotContain(gone, text)
		Next
		Assert.Contains("<Key>Title</Key>", text)
	End Sub

	<Fact>
	Public Sub CanvasV6TypesFolderAndViewParametersAsString()
		Dim server = Tool.Installed()
		Tool.SetBack(server, "Canvas", 5)
		' The first button renames both parameters and types only folderId as String. The
		' hyperlink's import action and the global view action rename theirs as well. The last
		' button uses the same action id under the plugin "other" and stays unchanged.
		Dim id = AddDocument(server, Doc(
			Clickable("ButtonElement", "builtin", "open-entity", Param("Entity ID", "Text"), Param("Folder ID", "Text")) &
			Clickable("HyperlinkElement", "impex", "import", Param("Folder ID", "Text")) &
			Clickable("ImageButtonElement", "builtin", "open-global-view", Param("View ID", "Text")) &
			Clickable("ButtonElement", "other", "open-entity", Param("Folder ID", "Text"))))
		Upgrade(server)
		Dim types = Tool.Document(server, id).<c:Elements>.<c:Element>.Select(Function(e) String.Join(",", e.<c:OnClick>.<c:Parameters>.<c:Parameter>.Select(Function(p) p.<c:Name>.Value & ":" & p.<c:Type>.Value)))
		Assert.Equal({"entityId:Text,folderId:String", "folderId:String", "viewId:String", "Folder ID:Text"}, types)
	End Sub

	<Fact>
	Public Sub CanvasV8BindsConditionsThroughVariables()
		Dim server = Tool.Installed()
		Tool.SetBack(server, "Canvas", 7)
		' Conditions are [[...]] path texts, and the button's text carries surrounding spaces to
		' show that the stored value is trimmed.
		Dim id = AddDocument(server, $"<DocumentContent xmlns=""http://schemas.vendor.example/v6.0.0/canvas"" {XSI}><Attributes/><Elements>
<Element i:type=""ButtonElement""><Attributes/><Enabled><Text> [[~/canEdit]] </Text><Value/></Enabled><Hash>old</Hash><ID>{Guid.NewGuid()}</ID></Element>
<Element i:type=""BatchField""><Attributes/><Hash>old</Hash><ID>{Guid.NewGuid()}</ID><EntityID><Text>[[~/parent]]</Text></EntityID><IsRequired><Text>[[~/canEdit]]</Text><Value>true</Value></IsRequired></Element>
<Element i:type=""DateField""><Hash>old</Hash><ID>{Guid.NewGuid()}</ID><IsRequired><Text>[[~/order/needsDate]]</Text></IsRequired><ColumnID>3</ColumnID></Element>
</Elements><Hash>old</Hash></DocumentContent>")
		Upgrade(server)
		Dim root = Tool.Document(server, id)
		Dim vars = root.<c:Variables>.<c:Variable>.ToList()
		' Variables are numbered in the order their condition texts are first met. canEdit becomes
		' var1, parent becomes var2, and the batch field's second canEdit reuses var1. Enabled and
		' IsRequired give Boolean, while EntityID gives Number.
		Assert.Equal({"var1:Boolean:[[~/canEdit]]", "var2:Number:[[~/parent]]", "var3:Boolean:[[~/order/needsDate]]"}, vars.Select(Function(v) $"{v.<c:Name>.Value}:{v.<c:Type>.Value}:{v.<c:LocalValue>.Value}"))
		Dim button = root.<c:Elements>.<c:Element>(0)
		Dim batch = root.<c:Elements>.<c:Element>(1)
		Dim dateField = root.<c:Elements>.<c:Element>(2)
		' The button binds through the client path "enabled", and its Enabled element is removed.
		Assert.Equal(vars(0).<c:ID>.Value, button.<c:Dynamics>.<c:Property>.Single(Function(p) p.<c:ClientPath>.Value = "enabled").<c:VariableID>.Value)
		Assert.Empty(button.<c:Enabled>)
		' The batch field gets Entity scope and server-path bindings in element order, and its
		' literal IsRequired value true is kept beside the binding.
		Assert.Equal("Entity", batch.<c:Scope>.Value)
		Assert.Equal({"entityId:" & vars(1).<c:ID>.Value, "isRequired:" & vars(0).<c:ID>.Value},
			batch.<c:Dynamics>.<c:Property>.Select(Function(p) p.<c:ServerPath>.Value & ":" & p.<c:VariableID>.Value))
		Assert.Equal("true", batch.<c:IsRequired>.Value)
		' A condition alone leaves IsRequired empty, bound to its variable, also where the element has no Attributes.
		Assert.Equal("isRequired:" & vars(2).<c:ID>.Value, dateField.<c:Dynamics>.<c:Property>.Select(Function(p) p.<c:ServerPath>.Value & ":" & p.<c:VariableID>.Value).Single())
		Assert.Equal("", dateField.<c:IsRequired>.Single().Value)
		' The hashes of the root and of every element are recomputed, so each must differ from
		' "old" and must not be empty.
		For Each hashed In {root, button, batch, dateField}
			Assert.NotEqual("old", hashed.<c:Hash>.Value)
			Assert.False(String.IsNullOrEmpty(hashed.<c:Hash>.Value))
		Next
	End Sub

	<Fact>
	Public Sub CanvasV9UsesThemeVariablesAndScriptIds()
		Dim server = Tool.Installed()
		Tool.SetBack(server, "Canvas", 8)
		Dim scriptId = Guid.NewGuid()
		' The script is stored as "Approve" while the buttons name "approve", so the lookup from
		' name to id is expected to match despite the case.
		Tool.Sql(server, "INSERT INTO [dbo].[Rule_Script] ([ScriptID], [Name], [Content]) VALUES (@p0, 'Approve', '')", scriptId)
		Dim style = "{ ""title"": { ""color"": ""#000000"" }, ""chartArea"": { ""backColor"": ""#ffffff"", ""borderColor"": ""#112233"" } }"
		' Only the rectangle's background and the chart's title color and back color have theme
		' values expected. Both border colors serve as controls that must keep their literal
		' values.
		Dim id = AddDocument(server, Doc(
			$"<Element i:type=""RectangleElement""><Attributes><Attribute><Key>BackgroundColor</Key><Value>#EEEEEE</Value></Attribute><Attribute><Key>BorderColor</Key><Value>#123456</Value></Attribute></Attributes><ID>{Guid.NewGuid()}</ID></Element>" &
			$"<Element i:type=""ChartElement""><Attributes><Attribute><Key>Style</Key><Value>{style}</Value></Attribute></Attributes><ID>{Guid.NewGuid()}</ID></Element>" &
			Clickable("ButtonElement", "builtin", "execute-rule", Param("Entity ID", "Text"), Param("Script Name", "Text", "approve"), Param("Refresh", "Text", "1")) &
			Clickable("ButtonElement", "builtin", "execute-rule", Param("Script Name", "Text", "approve"))))
		Upgrade(server)
		Dim elements = Tool.Document(server, id).<c:Elements>.<c:Element>.ToList()
		Assert.Equal("var(--base-2-back-color)", Tool.Attr(elements(0), "BackgroundColor"))
		Assert.Equal("#123456", Tool.Attr(elements(0), "BorderColor"))
		Dim json = Newtonsoft.Json.Linq.JObject.Parse(Tool.Attr(elements(1), "Style"))
		Assert.Equal("var(--base-1-text-color)", CStr(json.SelectToken("title.color")))
		Assert.Equal("var(--base-1-back-color)", CStr(json.SelectToken("chartArea.backColor")))
		Assert.Equal("#112233", CStr(json.SelectToken("chartArea.borderColor")))
		Dim params = elements(2).<c:OnClick>.<c:Parameters>.<c:Parameter>.ToList()
		Assert.Equal({"entityId:Text", "scriptId:Script", "eventName:Text", "refresh:Boolean"}, params.Select(Function(p) p.<c:Name>.Value & ":" & p.<c:Type>.Value))
		' The parameter Value now holds the script's GUID, while its Label keeps the name as
		' written.
		Assert.Equal(scriptId, Guid.Parse(params(1).<c:Value>.Value))
		Assert.Equal("approve", params(1).<c:Label>.Value)
		Assert.Equal("true", params(3).<c:Value>.Value)
		Assert.Equal({"scriptId:Script", "eventName:Text"}, elements(3).<c:OnClick>.<c:Parameters>.<c:Parameter>.Select(Function(p) p.<c:Name>.Value & ":" & p.<c:Type>.Value))
	End Sub

	<Fact>
	Public Sub CanvasV9StopsAtADocumentThatDoesNotLoad()
		Dim server = Tool.Installed()
		Tool.SetBack(server, "Canvas", 8)
		' An element type the tool cannot load makes this document fail to convert.
		Dim id = AddDocument(server, Doc($"<Element i:type=""UnknownElement""><Attributes/><ID>{Guid.NewGuid()}</ID></Element>"))
		' A fresh folder together with /nocd makes the tool write its dump files where the test
		' can look for them.
		Dim work = Path.Combine(Tool.StandInDir, "work-" & Guid.NewGuid().ToString("N"))
		Directory.CreateDirectory(work)
		Dim r = Tool.Run($"/q /nocd /server:{server} /db:demo", workDir:=work)
		Assert.Equal(1, r.Code)
		Assert.Contains("Database upgrade failed.", r.Output)
		' On failure the old content is dumped as !{id}-old.xml and a -new.xml is written next to
		' it.
		Assert.Contains("UnknownElement", File.ReadAllText(Path.Combine(work, $"!{id:D}-old.xml")))
		Assert.True(File.Exists(Path.Combine(work, $"!{id:D}-new.xml")))
	End Sub

	<Fact>
	Public Sub DocTypeV5AddsTheDefaultDocumentType()
		Dim server = Tool.Installed()
		Tool.SetBack(server, "DocType", 4)
		' This is the default document type id, which the upgrade is expected to add to anchors.
		Dim docType = Tool.Sql(server, "SELECT [DocTypeID] FROM [dbo].[Document_Type] WHERE [IsDefault] = 1")
		Dim template = Tool.Sql(server, "SELECT [TemplateID] FROM [dbo].[Query_Template] WHERE [CustomID] = 'document'")
		' A file-based template is added to contrast with the "document" template.
		Dim fileTemplate = Tool.Sql(server, "INSERT INTO [dbo].[Query_Template] ([CustomID], [IsFileBased]) VALUES ('files', 1); SELECT [TemplateID] FROM [dbo].[Query_Template] WHERE [CustomID] = 'files';")
		Dim anchor = "<Anchor><DocTypes xmlns=""http://schemas.datacontract.org/2004/07/ProspectDirector.Core.Queries""><Items>3</Items><Unassigned>true</Unassigned></DocTypes></Anchor>"
		' Each chart anchors doc type 3 with Unassigned true. Template 999 has no row, so the
		' second chart shows what happens with an unknown template.
		Dim chart = Function(t As Object) $"<Element i:type=""ChartElement""><Attributes/><ID>{Guid.NewGuid()}</ID>{anchor}<TemplateId>{t}</TemplateId></Element>"
		Dim id = AddDocument(server, Doc(chart(template) & chart(999)))
		Dim bounds = "<Bounds xmlns=""http://schemas.datacontract.org/2004/07/ProspectDirector.Core.Queries""><Anchor><DocTypes><Items></Items><Unassigned>true</Unassigned></DocTypes></Anchor></Bounds>"
		' Both views share the same bounds, @p2, with empty Items and Unassigned true.
		Tool.Sql(server, "INSERT INTO [dbo].[View] ([TemplateID], [Bounds]) VALUES (@p0, @p2), (@p1, @p2)", fileTemplate, template, bounds)
		Upgrade(server)
		Dim charts = Tool.Document(server, id).<c:Elements>.<c:Element>.Select(Function(e) e.<c:Anchor>.<q:DocTypes>.Single()).ToList()
		' Only the chart on the document template gets the default type appended ("3," plus the
		' id). The chart on 999 keeps "3", and both lose Unassigned.
		Assert.Equal({$"3,{docType}", "3"}, charts.Select(Function(d) d.<q:Items>.Value))
		Assert.All(charts, Sub(d) Assert.Empty(d.<q:Unassigned>))
		Dim views = {fileTemplate, template}.Select(Function(t) XElement.Parse(CStr(Tool.Sql(server, "SELECT [Bounds] FROM [dbo].[View] WHERE [TemplateID] = @p0", t))).<q:Anchor>.<q:DocTypes>.Single()).ToList()
		' The view on the file-based template gets the default type, while the view on the
		' document template keeps empty Items.
		Assert.Equal({$"{docType}", ""}, views.Select(Function(d) d.<q:Items>.Value))
		Assert.All(views, Sub(d) Assert.Empty(d.<q:Unassigned>))
	End Sub
End Class
