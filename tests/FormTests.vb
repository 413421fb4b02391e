Imports <xmlns:c="http://schemas.vendor.example/v6.0.0/canvas">

''' <summary>
''' The form conversion steps FormElementV3 and ConvertFormsV1.
''' </summary>
Public Class FormTests
	''' <summary>
	''' The xsi:type attribute of each canvas element holds its concrete class, such as
	''' "StringField". Every layout check below reads it to tell elements apart.
	''' </summary>
	Private Shared ReadOnly XsiType As XName = "{http://www.w3.org/2001/XMLSchema-instance}type"

	''' <summary>
	''' Inserts a Canvas_Document row with empty Content and the given Type, then a Form row whose
	''' FormTypeID is looked up by CustomID. The batch's final SELECT makes Tool.Sql return the new
	''' FormID. If no Form_Type matches, nothing is inserted, and ExecuteScalar gives Nothing for
	''' the form.
	''' </summary>
	Private Shared Function AddForm(server As String, formType As String, documentType As Integer) As (Form As Object, Document As Guid)
		Dim doc = Guid.NewGuid()
		Tool.Sql(server, "INSERT INTO [dbo].[Canvas_Document] ([DocumentID], [Type], [Content]) VALUES (@p0, @p1, '')", doc, documentType)
		Dim form = Tool.Sql(server, "INSERT INTO [dbo].[Form] ([FormTypeID], [DocumentID]) SELECT [FormTypeID], @p1 FROM [dbo].[Form_Type] WHERE [CustomID] = @p0;
SELECT [FormID] FROM [dbo].[Form] WHERE [DocumentID] = @p1;", formType, doc)
		Return (form, doc)
	End Function

	Private Shared Sub AddElement(server As String, form As Object, seq As Integer, cls As String, skip As Integer, span As Integer, label As String, fieldType As String, height As Integer, required As Boolean)
		Dim column = If(fieldType?.StartsWith("entity.") = False, Tool.Sql(server, "INSERT INTO [dbo].[Extension_Column] ([ExtensionID], [Name]) VALUES (1, @p0); SELECT MAX([ColumnID]) FROM [dbo].[Extension_Column];", label), Nothing)
		' FieldTypeID comes from a subquery on CustomID, so a null field type leaves it NULL.
		' Nothing values are passed as DBNull.Value so the parameters bind as SQL NULL.
		Tool.Sql(server, "INSERT INTO [dbo].[Form_Element] ([FormID], [Sequence], [ElementClass], [Skip], [Span], [Label], [ColumnID], [FieldTypeID], [Height], [IsRequired])
SELECT @p0, @p1, @p2, @p3, @p4, @p5, @p6, (SELECT [FieldTypeID] FROM [dbo].[Form_Field_Type] WHERE [CustomID] = @p7), @p8, @p9", form, seq, cls, skip, span, label, If(column, DBNull.Value), If(fieldType, DBNull.Value), height, required)
	End Sub

	<Fact>
	Public Sub FormElementV3LaysDesignableFormsOutOnCanvas()
		Dim server = Tool.Installed()
		Tool.SetBack(server, "FormElement", 2)
		Dim plain = AddForm(server, "designable", 0)
		AddElement(server, plain.Form, 1, "FormSection", 0, 1, "General", Nothing, 0, False)
		AddElement(server, plain.Form, 2, "FormField", 0, 1, "Title", "data.string", 0, True)
		AddElement(server, plain.Form, 3, "FormField", 0, 1, "Count", "data.int32", 0, False)
		' A skip of 1 pushes Done into the right column of the next row. The expected BooleanField
		' sits at 340,135, under Count, instead of at 20,135.
		AddElement(server, plain.Form, 4, "FormField", 1, 1, "Done", "data.boolean", 0, False)
		AddElement(server, plain.Form, 5, "FormSection", 0, 1, "Notes", Nothing, 0, False)
		' Span 2 stretches Description across both columns: 340 + 300 − 20 gives the expected
		' width of 620.
		AddElement(server, plain.Form, 6, "FormField", 0, 2, "Description", "entity.description", 125, False)
		AddElement(server, plain.Form, 7, "FormField", 0, 1, "Owner", "object.entity", 0, False)
		' A data-list form (document type 1) with only an empty section checks the fallback to the
		' default form.
		Dim list = AddForm(server, "list.data", 1)
		AddElement(server, list.Form, 1, "FormSection", 0, 1, "Empty", Nothing, 0, False)
		Dim r = Tool.Run($"/q /server:{server} /db:demo")
		Assert.True(r.Code = 0, r.Output)
		Assert.Contains("Converting Designable forms into Canvas forms ...", r.Output)

		Dim elements = Tool.Document(server, plain.Document).<c:Elements>.<c:Element>.ToList()
		Dim layout = elements.Select(Function(e) $"{e.Attribute(XsiType).Value} {Tool.Attr(e, "X")},{Tool.Attr(e, "Y")} {Tool.Attr(e, "Width")}x{Tool.Attr(e, "Height")}")
		' Expected order is the button, the panel, then headers and fields in sequence. Fields are
		' 300x50 in columns at x 20 and 340, and rows step 55 (80 to 135). A field row starts 35
		' below its header (45→80, 205→240), and the next header starts 20 below the last field
		' (135+50+20=205).
		Assert.Equal({"FormButton 10,10 80x25", "RectangleElement 0,45 660x425", "TextElement 0,45 660x30", "StringField 20,80 300x50",
			"Int32Field 340,80 300x50", "BooleanField 340,135 300x50", "TextElement 0,205 660x30", "EntityDescriptionField 20,240 620x160",
			"EntityField 20,405 300x50"}, layout)
		' elements(3) is the Title StringField; its required flag and column name come from the
		' element row and its Extension_Column.
		Assert.Equal("true", elements(3).<c:IsRequired>.Value)
		Assert.Equal("Title", elements(3).<c:ColumnName>.Value)
		Assert.Contains("General", elements(2).<c:Text>.Value)
		' TabIndexes, an attribute of the document root, is a JSON array of element IDs.
		Dim tabs = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Guid))(Tool.Attr(Tool.Document(server, plain.Document), "TabIndexes"))
		' The expected tab order is the five fields in sequence, then the button (index 0). The
		' panel and the section headers are left out.
		Assert.Equal({3, 4, 5, 7, 8, 0}.Select(Function(i) Guid.Parse(elements(i).<c:ID>.Value)), tabs)

		' An empty data-list form takes the default form, without a Save button.
		Dim defaults = Tool.Document(server, list.Document).<c:Elements>.<c:Element>.Select(Function(e) e.Attribute(XsiType).Value).ToList()
		Assert.NotEmpty(defaults)
		Assert.DoesNotContain("FormButton", defaults)
	End Sub

	<Fact>
	Public Sub ConvertFormsV1ReplacesEventHistoryAndProcessForms()
		Dim server = Tool.Installed()
		' Version 0 makes the run execute the ConvertForms step as v1.
		Tool.SetBack(server, "ConvertForms", 0)
		' A trigger (in the stand-in's SQLite dialect) refuses the converted form of folder Refused.
		Tool.Sql(server, "INSERT INTO [dbo].[Entity_Type] ([Name]) VALUES ('Project');
INSERT INTO [dbo].[Form] ([FormTypeID]) SELECT [FormTypeID] FROM [dbo].[Form_Type] WHERE [CustomID] IN ('event.history', 'process.manager') ORDER BY [CustomID];
INSERT INTO [dbo].[Explorer_Folder] ([EntityTypeID], [Name], [FormID]) SELECT 1, CASE f.[FormID] WHEN 1 THEN 'History' ELSE 'Process' END, f.[FormID] FROM [dbo].[Form] AS f;
INSERT INTO [dbo].[Form] ([FormTypeID]) SELECT [FormTypeID] FROM [dbo].[Form_Type] WHERE [CustomID] = 'event.history';
INSERT INTO [dbo].[Explorer_Folder] ([EntityTypeID], [Name], [FormID]) VALUES (1, 'Refused', 3);
CREATE TRIGGER [Refuse] BEFORE UPDATE OF [FormID] ON [Explorer_Folder] WHEN NEW.[Name] = 'Refused' AND EXISTS (SELECT 1 FROM [Form] AS f INNER JOIN [Canvas_Document] AS d ON d.[DocumentID] = f.[DocumentID] WHERE f.[FormID] = NEW.[FormID] AND d.[Content] LIKE '%EventHistoryView%') BEGIN SELECT RAISE(ABORT, 'refused'); END;")
		' The batch adds forms in CustomID order, so the CASE relies on event.history getting
		' FormID 1 (History) and process.manager FormID 2 (Process). A third event.history form
		' goes to folder Refused, whose update to a form containing EventHistoryView the trigger
		' aborts.
		Dim r = Tool.Run($"/q /server:{server} /db:demo")
		Assert.True(r.Code = 0, r.Output)
		' The console shows the tool's own lines only, and the step is recorded after the fallback.
		Dim lines = r.Output.Split(vbLf).Select(Function(l) l.TrimEnd()).SkipWhile(Function(l) l <> "Execute Task: ConvertForms (v1)").Skip(1).TakeWhile(Function(l) Not l.StartsWith("Execute Script:"))
		' The refusal is reported by entity type and folder name, and the run still exits 0.
		Assert.Equal({"Converting Event History and Process Manager forms ...", "Unable to convert form to canvas: Project / Refused"}, lines)
		Assert.Equal(1, CInt(Tool.Sql(server, "SELECT [Version] FROM [dbo].[Object] WHERE [Name] = 'ConvertForms'")))
		' All three old forms are gone, including the one folder Refused used.
		Assert.Equal(0, CInt(Tool.Sql(server, "SELECT COUNT(*) FROM [dbo].[Form] WHERE [FormID] IN (1, 2, 3)")))
		' The inner join on form type 'canvas' finds a row only when the named folder now points
		' to a canvas form.
		Dim docOf = Function(folder As String) Tool.Document(server, Tool.Sql(server, "SELECT f.[DocumentID] FROM [dbo].[Explorer_Folder] AS ef
INNER JOIN [dbo].[Form] AS f ON f.[FormID] = ef.[FormID]
INNER JOIN [dbo].[Form_Type] AS ft ON ft.[FormTypeID] = f.[FormTypeID] AND ft.[CustomID] = 'canvas'
WHERE ef.[Name] = @p0", folder))
		Dim history = docOf("History").<c:Elements>.<c:Element>.Single()
		Assert.Equal("EventHistoryView", history.Attribute(XsiType).Value)
		Assert.Equal("Entity", history.<c:Scope>.Value)
		' Refused keeps a canvas form, but with no elements.
		Assert.Empty(docOf("Refused").<c:Elements>.<c:Element>)
		' The history view sits at 10,10, anchored 10 from the right and bottom edges.
		Assert.Equal({"10", "10", "10", "10"}, {"X", "Y", "AnchorRight", "AnchorBottom"}.Select(Function(k) Tool.Attr(history, k)))
		Dim process = docOf("Process").<c:Elements>.<c:Element>.Select(Function(e) $"{e.Attribute(XsiType).Value} {Tool.Attr(e, "Y")}")
		Assert.Equal({"ProcessState 10", "ProcessView 70", "ProcessDecisions 200"}, process)
	End Sub
End Class
