' Converts legacy designable and list forms stored as Form_Element rows into canvas document
' content. Execute reads all qualifying forms as one XML tree built by a single FOR XML query. For
' each form, it either lays out sections and fields at absolute coordinates through ConvertForm,
' or, when no section has a field, resets the document to its default form. ConvertForm places
' fields in a two-column grid driven by the skip and span attributes and records their IDs as the
' tab order. The private Set helpers store geometry and style as string attributes, which GetWidth
' and GetHeight parse back.
Option Explicit On
Option Strict On

Imports System.Data.SqlClient
Imports System.Xml.Linq
Imports Newtonsoft.Json
Imports Jade.Data
Imports Jade.Data.Entities
Imports ProspectDirector.Core.Canvas
Imports ProspectDirector.Core.Canvas.Common
Imports ProspectDirector.Core.Canvas.Forms
Imports ProspectDirector.Services.Canvas

''' <summary>
''' Runs as a database action through IDbxAction and holds no instance state, so all conversion work
''' happens in shared helpers.
''' </summary>
Friend NotInheritable Class FormElementV3
    Implements IDbxAction

#Region " Fields "

    Private Const BUTTON_WIDTH As Integer = 80
    Private Const BUTTON_HEIGHT As Integer = 25
    Private Const BUTTON_PAD_X As Integer = 10
    Private Const BUTTON_PAD_Y As Integer = 10

    ''' <summary>
    ''' Two columns fit inside a header: the first field starts at x=20 and ends at 320, and the
    ''' second starts at 340 and ends at 640, within HEADER_WIDTH 660.
    ''' </summary>
    Private Const FIELD_WIDTH As Integer = 300
    Private Const FIELD_HEIGHT As Integer = 50
    Private Const FIELD_PAD_X As Integer = 20
    Private Const FIELD_PAD_Y As Integer = 5

    ''' <summary>
    ''' HEADER_WIDTH is also used as the width of the background rectangle behind all sections.
    ''' </summary>
    Private Const HEADER_WIDTH As Integer = 660
    Private Const HEADER_HEIGHT As Integer = 30
    Private Const HEADER_PAD_Y As Integer = 15

    Private Const TOP_PAD_Y As Integer = 10

#End Region

#Region " Queries "

    ''' <summary>
    ''' Produces a forms root with one form per designable or list form, plus canvas forms whose
    ''' content is empty. Each FormSection row becomes a section element holding the fields whose
    ''' Sequence lies after it and before the next section, or before 99999 for the last one. A zero
    ''' height and a false IsRequired become NULL, so those attributes are omitted.
    ''' </summary>
    Private Shared ReadOnly SQL_EXPORT_FORMS As String =
<![CDATA[
SELECT doc.DocumentID AS [@doc],
(
    SELECT
        fs.[Skip] AS [@skip],
        fs.[Span] AS [@span],
        fs.[Label] AS [@label],
        (
            SELECT
                fe.[Skip] AS [@skip],
                fe.[Span] AS [@span],
                fe.[ColumnID] AS [@col],
                ft.[CustomID] AS [@type],
                col.[Name] AS [@name],
                (CASE fe.[Height] WHEN 0 THEN NULL ELSE fe.[Height] END) AS [@height],
                (CASE WHEN fe.[IsRequired] = 1 THEN 'True' ELSE NULL END) AS [@req]
            FROM [dbo].[Form_Element] AS fe
            LEFT JOIN [dbo].[Form_Field_Type] AS ft ON ft.[FieldTypeID] = fe.[FieldTypeID]
            LEFT JOIN [dbo].[Extension_Column] AS col ON col.[ColumnID] = fe.[ColumnID]
            WHERE fe.[FormID] = f.[FormID]
                AND fe.[Sequence] > fs.[Sequence]
                AND fe.[Sequence] < (
                    SELECT ISNULL(MIN(sec.[Sequence]), 99999)
                    FROM [dbo].[Form_Element] AS sec
                    WHERE sec.[FormID] = f.[FormID] AND sec.[Sequence] > fs.[Sequence]
                        AND sec.[ElementClass] = 'FormSection'
                )
            ORDER BY fe.[Sequence]
            FOR XML PATH('field'), TYPE
        )
    FROM [dbo].[Form_Element] AS fs
    WHERE fs.[FormID] = f.[FormID] AND fs.[ElementClass] = 'FormSection'
    ORDER BY fs.[Sequence]
    FOR XML PATH('section'), TYPE
)
FROM [dbo].[Form] AS f
INNER JOIN [dbo].[Form_Type] AS ft ON ft.[FormTypeID] = f.[FormTypeID]
LEFT JOIN [dbo].[Canvas_Document] AS doc ON doc.[DocumentID] = f.[DocumentID]
WHERE ft.[CustomID] IN ('designable' , 'designable.list', 'list.data')
OR (ft.[CustomID] = 'canvas' AND CAST(doc.[Content] AS VARCHAR(MAX)) = '')
FOR XML PATH('form'), ROOT('forms'), TYPE;
]]>.Value

#End Region

#Region " Constructors "

    Public Sub New()
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Returns without logging or work when the query yields no XML. Each form is processed inside
    ''' its own CoreTransaction scope.
    ''' </summary>
    Friend Sub Execute(dal As DAL, name As String) Implements IDbxAction.Execute

        Dim xform = FormElementV3.ExportForms(dal)
        If xform Is Nothing Then
            Exit Sub
        End If

        Main.Log.Info("Converting Designable forms into Canvas forms ...")
        dal.InitSystemSetting()

        Dim id As Guid
        Dim form As XElement

        For Each form In xform.<form>

            Using New CoreTransaction

                ' The doc attribute carries the Canvas_Document ID selected by the query.
                id = Guid.Parse(form.@doc)
                Dim document = PersistableBase(Of CanvasDocument, Guid).Load(id)

                ' A form whose sections contain no fields counts as empty, the same as one with no
                ' sections.
                Dim hasContent = form.<section>.<field>.Any

                If hasContent Then
                    ' Convert existing form to canvas element
                    document.Content = FormElementV3.ConvertForm(form, document.Type)

                Else

                    ' An empty form of any other document type is left unchanged.
                    If document.Type = CanvasType.Form_Data_List OrElse
                        document.Type = CanvasType.Form_Data_Single Then

                        ' Empty form.  Overwrite db-designed form with default form
                        document.ImportDefaultForm()

                    ElseIf document.Type = CanvasType.Form_Data_File Then

                        ' Empty form.  Overwrite db-designed form with default form
                        document.ImportDefaultForm_File()

                    End If

                End If

            End Using

        Next

    End Sub

    ''' <summary>
    ''' Lays out elements top to bottom. posY is the top of the current row, pos is the column
    ''' within it (0 or 1), and maxH is the tallest field placed in the row so far, so the next row
    ''' clears it. For example, fields of height 50 and 80 sharing a row move the next row down by
    ''' 80 + 5.
    ''' </summary>
    Private Shared Function ConvertForm(form As XElement, type As CanvasType) As DocumentContent

        Dim content = CreateDocument()
        Dim tabSeq As New List(Of Guid)

        Dim posX As Integer = 0
        Dim posY As Integer = TOP_PAD_Y

        Dim button As Element = Nothing
        ' Only plain canvas Form documents get a Save button at (10,10), and the sections then
        ' start at y = 10 + 25 + 10 = 45 instead of TOP_PAD_Y.
        If type = CanvasType.Form Then
            posX = BUTTON_PAD_X
            posY = BUTTON_PAD_Y

            button = CreateFormButton(posX, posY)
            content.Elements.Add(button)

            posY += BUTTON_HEIGHT + BUTTON_PAD_Y
        End If

        ' Add form background at current position
        Dim posR = posY

        ' The rectangle is added before any section so it precedes them in Elements. Its height is
        ' unknown until layout finishes and is set afterwards from posY - posR.
        Dim rectangle = CreateRectangle(0, posR)
        content.Elements.Add(rectangle)

        For Each section As XElement In form.<section>

            posX = 0

            ' Headers always start at x=0 and span the full width. Fields in the section start one
            ' header height plus padding below.
            Dim header = CreateHeader(section, 0, posY)
            content.Elements.Add(header)

            posY += HEADER_HEIGHT + FIELD_PAD_Y

            Dim pos = 0
            Dim maxH = FIELD_HEIGHT
            For Each field As XElement In section.<field>
                ' Field skip (whitespace)
                Dim skip = Integer.Parse(field.@skip)

                ' Field span (width of field)
                Dim span = Integer.Parse(field.@span)

                ' Each skipped slot advances one column. From column 0 it moves posX past one
                ' field and pad; from column 1 it wraps to a new row. For example, skip=1 at the
                ' start of a row puts the next field at x = 320 + 20 = 340.
                For i As Integer = 1 To skip
                    If pos = 0 Then
                        posX += FIELD_WIDTH + FIELD_PAD_X
                        pos = 1
                    Else
                        posX = 0
                        posY += maxH + FIELD_PAD_Y
                        pos = 0
                        maxH = FIELD_HEIGHT
                    End If
                Next

                ' Adds the left pad before the field, giving x=20 in column 0 and x=340 in column
                ' 1.
                posX += FIELD_PAD_X

                Dim element = CreateField(field, posX, posY, span)
                content.Elements.Add(element)

                Dim w = GetWidth(element)
                Dim h = GetHeight(element)

                posX += w
                If h > maxH Then
                    maxH = h
                End If
                ' A spanning field fills the whole row, so setting pos to 1 makes the next step
                ' wrap to a new row.
                If span > 1 Then
                    pos = 1
                End If

                ' A field in column 0 leaves the row open for a second field. A field in column 1
                ' closes the row by advancing posY by the tallest height plus FIELD_PAD_Y and
                ' resetting maxH.
                If pos = 0 Then
                    pos = 1
                Else
                    posX = 0
                    posY += maxH + FIELD_PAD_Y
                    pos = 0
                    maxH = FIELD_HEIGHT
                End If

                ' Tab order follows layout order, section by section.
                tabSeq.Add(element.ID)

            Next
            ' A row left half filled has not yet added its height, so it is added here, without
            ' the field pad.
            If pos = 1 Then
                posY += maxH
            End If

            ' Adds the gap between one section's last row and the next header.
            posY += HEADER_PAD_Y

        Next

        ' Update rectangle to actual height
        SetSize(rectangle, HEADER_WIDTH, (posY - posR))

        ' The Save button, when present, is the last tab stop.
        If button IsNot Nothing Then
            tabSeq.Add(button.ID)
        End If
        ' TabIndexes holds an indented JSON array of element GUIDs and is written only when at
        ' least one ID exists.
        If tabSeq.Count > 0 Then
            content.Attributes("TabIndexes") = JsonConvert.SerializeObject(tabSeq, Formatting.Indented)
        End If

        content.UpdateHash()
        Return content

    End Function

    Private Shared Function CreateDocument() As DocumentContent

        Dim document As New DocumentContent

        ' Background colors are CSS custom-property references, resolved wherever the canvas is
        ' rendered.
        document.Attributes("BackgroundColor") = "var(--base-1-back-color)"

        Return document

    End Function

    Private Shared Function CreateRectangle(x As Integer, y As Integer) As RectangleElement

        Dim element As New RectangleElement

        SetBackgroundColor(element, "var(--base-1-back-color)")
        SetBorderColor(element, "var(--base-1-border-color)")
        SetBorderStyle(element, "solid")
        SetLocation(element, x, y)

        Return element

    End Function

    ''' <summary>
    ''' The section label is inserted into a bold 14px HTML paragraph. The left padding reuses the
    ''' value 10 from BUTTON_PAD_Y.
    ''' </summary>
    Private Shared Function CreateHeader(e As XElement, x As Integer, y As Integer) As Element

        Dim element As New TextElement With {
            .Text = String.Format(<![CDATA[
<p><span style="font-size:14px;"><strong>{0}</strong></span></p>
]]>.Value.Trim(), e.@label)
        }

        SetBackgroundColor(element, "var(--base-2-back-color)")
        SetBorderStyle(element, "none")
        SetHorizontalAlignment(element, "left")
        SetPaddingLeft(element, BUTTON_PAD_Y)

        SetLocation(element, x, y)
        SetSize(element, HEADER_WIDTH, HEADER_HEIGHT)

        Return element

    End Function

    Private Shared Function CreateFormButton(x As Integer, y As Integer) As Element

        ' Builds the Save button with EnforceSecurity set, enabled and sized 80 by 25.
        Dim element As New FormButton With {.Label = "Save", .EnforceSecurity = True}

        SetEnabled(element, True)
        SetLocation(element, x, y)
        SetSize(element, BUTTON_WIDTH, BUTTON_HEIGHT)

        Return element

    End Function

    ''' <summary>
    ''' Maps the Form_Field_Type custom ID to a field class. An unrecognised ID throws
    ''' NotSupportedException, which propagates out of Execute and stops processing the remaining
    ''' forms.
    ''' </summary>
    Private Shared Function CreateField(e As XElement, x As Integer, y As Integer, span As Integer) As Element

        Dim element As FormField = Nothing
        Select Case e.@type
            Case FormFieldType.Boolean
                element = New BooleanField
            Case FormFieldType.DateTime
                element = New DateField
            Case FormFieldType.Decimal
                element = New DecimalField
            Case FormFieldType.Int32
                element = New Int32Field
            Case FormFieldType.Int64
                element = New Int64Field
            Case FormFieldType.String
                element = New StringField
            Case FormFieldType.MultiSelect
                element = New MultiSelectField
            Case FormFieldType.SingleSelect
                element = New SingleSelectField
            Case FormFieldType.EntityReference
                element = New EntityField
            Case FormFieldType.UserReference
                element = New UserField
            Case FormFieldType.EntityName
                element = New EntityNameField
            Case FormFieldType.EntityDescription
                element = New EntityDescriptionField
            Case FormFieldType.EntityProcess
                element = New EntityProcessField
            Case Else
                Throw New NotSupportedException(
                    String.Format("Field Type '{0}' not supported.", e.@type)
                )
        End Select

        ' The query emits req only as 'True', so this sets IsRequired to True whenever the
        ' attribute exists.
        If e.@req IsNot Nothing Then
            element.IsRequired = Boolean.Parse(e.@req)
        End If

        ' Only ExtensionField subclasses are bound to a column. ColumnName is set only when the
        ' joined Extension_Column row supplied a name.
        Select Case True
            Case TypeOf element Is ExtensionField
                Dim extensionField As ExtensionField = CType(element, ExtensionField)
                extensionField.ColumnID = Integer.Parse(e.@col)
                If e.@name IsNot Nothing Then
                    extensionField.ColumnName = e.@name
                End If
        End Select

        Dim height As Integer = FIELD_HEIGHT
        Dim width As Integer = FIELD_WIDTH
        ' 620 covers two field widths plus the 20 gap between them, ending at x=640.
        If span > 1 Then
            width = 620
        End If
        ' The stored height plus 30 is rounded to a multiple of 10 with banker's rounding, then
        ' raised to at least 50. Stored 44 gives 74, then 70. Stored 15 gives 45, and 4.5 rounds
        ' to 4, giving 40, which is raised to 50.
        If e.@height IsNot Nothing Then
            height = Integer.Parse(e.@height) + HEADER_HEIGHT
            height = CType(height / 10, Integer) * 10
            If height < FIELD_HEIGHT Then
                height = FIELD_HEIGHT
            End If
        End If

        SetLocation(element, x, y)
        SetSize(element, width, height)

        Return element

    End Function

#End Region

#Region " Database Helpers "

    ''' <summary>
    ''' Returns Nothing when the scalar result is null or DBNull; otherwise it parses the XML string
    ''' and returns its forms root.
    ''' </summary>
    Private Shared Function ExportForms(dal As DAL) As XElement
        Using conn As SqlConnection = dal.CreateConnection
            conn.Open()
            Dim o = dal.ExecuteScalar(SQL_EXPORT_FORMS)
            conn.Close()

            If o IsNot Nothing AndAlso o IsNot DBNull.Value Then
                Return XDocument.Parse(CType(o, String)).Root
            End If
        End Using

        Return Nothing
    End Function

#End Region

#Region " JSON Helpers "

    ''' <summary>
    ''' These read back the strings written by SetSize, so they apply only to elements already
    ''' sized.
    ''' </summary>
    Private Shared Function GetHeight(e As Element) As Integer
        Return Integer.Parse(e.Attributes("Height"))
    End Function
    Private Shared Function GetWidth(e As Element) As Integer
        Return Integer.Parse(e.Attributes("Width"))
    End Function

    Private Shared Sub SetBackgroundColor(e As Element, color As String)
        e.Attributes("BackgroundColor") = color
    End Sub
    Private Shared Sub SetBorderColor(e As Element, color As String)
        e.Attributes("BorderColor") = color
    End Sub
    Private Shared Sub SetBorderStyle(e As Element, style As String)
        e.Attributes("BorderStyle") = style
    End Sub

    ''' <summary>
    ''' CStr on a Boolean yields "True" or "False".
    ''' </summary>
    Private Shared Sub SetEnabled(e As Element, val As Boolean)
        e.Attributes("Enabled") = CStr(val)
    End Sub

    Private Shared Sub SetHorizontalAlignment(e As Element, val As String)
        e.Attributes("HorizontalAlignment") = val
    End Sub
    Private Shared Sub SetPaddingLeft(e As Element, val As Integer)
        e.Attributes("PaddingLeft") = CStr(val)
    End Sub

    ''' <summary>
    ''' Coordinates are stored as decimal strings under the X and Y attribute keys.
    ''' </summary>
    Private Shared Sub SetLocation(e As Element, x As Integer, y As Integer)
        e.Attributes("X") = x.ToString()
        e.Attributes("Y") = y.ToString()
    End Sub
    Private Shared Sub SetSize(e As Element, width As Integer, height As Integer)
        e.Attributes("Width") = width.ToString()
        e.Attributes("Height") = height.ToString()
    End Sub

#End Region

#Region " Nested Classes "

    ''' <summary>
    ''' These string constants match the Form_Field_Type CustomID values that the query returns as
    ''' the type attribute. The private constructor prevents instances.
    ''' </summary>
    Private NotInheritable Class FormFieldType

        Friend Const [Boolean] As String = "data.boolean"
        Friend Const [DateTime] As String = "data.datetime"
        Friend Const [Decimal] As String = "data.decimal"
        Friend Const [Int32] As String = "data.int32"
        Friend Const [Int64] As String = "data.int64"
        Friend Const [String] As String = "data.string"

        Friend Const [MultiSelect] As String = "list.multi.select"
        Friend Const [SingleSelect] As String = "list.single.select"

        Friend Const [EntityReference] As String = "object.entity"
        Friend Const [UserReference] As String = "object.user"

        Friend Const [EntityName] As String = "entity.name"
        Friend Const [EntityDescription] As String = "entity.description"
        Friend Const [EntityProcess] As String = "entity.process"

        Private Sub New()
        End Sub

    End Class

#End Region

End Class
