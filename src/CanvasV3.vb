' Rewrites every row of the Canvas_Document table in place. All rows are read into memory by id
' first, then each document's XML content is upgraded and written back through its own connection
' and UPDATE. The upgrade swaps the old core namespace URI for the canvas namespace by text
' replacement. It then drops the AutoPreviewEntityId and PreviewEntityId entries from the root,
' flattens the first Sections wrapper into a single Elements element, and finally renames and
' trims each element. The text replacement must happen before parsing, so that the XML literal
' queries bound to the imported default namespace match the elements.
Imports System.Data.SqlClient
Imports Jade.Logging
Imports <xmlns="http://schemas.vendor.example/v6.0.0/canvas">
Imports <xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance">

''' <summary>
''' Upgrades Canvas XML 3.x to 6.x, specifically removing bad "AutoPreviewEntityId"
''' </summary>
Friend NotInheritable Class CanvasV3
    Implements IDbxAction

#Region " SQL "

    ''' <summary>
    ''' No filter, so each run reads and rewrites all rows, including ones already upgraded.
    ''' </summary>
    Private Shared ReadOnly SQL_LOAD_DOCS As String = <![CDATA[
SELECT [DocumentID], [Content]
FROM [dbo].[Canvas_Document];
]]>.Value


    Private Shared ReadOnly SQL_SAVE_DOC As String = <![CDATA[
UPDATE [dbo].[Canvas_Document]
SET [Content] = @content
WHERE [DocumentID] = @id;
]]>.Value

#End Region


    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of CanvasV3)()


    ''' <summary>
    ''' Loading finishes and its connection is closed before any save starts, so no UPDATE runs
    ''' while the reader is open. An exception in one document stops the loop, and documents saved
    ''' before it keep their new content. The name argument is not used.
    ''' </summary>
    Friend Sub Execute(dal As DAL, name As String) Implements IDbxAction.Execute
        Dim docs As Dictionary(Of Guid, String) = LoadDocuments(dal)

        For Each pair As KeyValuePair(Of Guid, String) In docs
            Dim id As Guid = pair.Key
            Dim content As String = pair.Value

            If Log.IsDebugEnabled Then
                Log.DebugFormat("Upgrading {0} ...", id)
            End If
            content = UpgradeDocument(content)

            SaveDocument(dal, id, content)
        Next
    End Sub


    ''' <summary>
    ''' Load all Canvas documents.
    ''' </summary>
    Private Function LoadDocuments(dal As DAL) As Dictionary(Of Guid, String)
        ' Keyed by DocumentID, so a repeated id would make Add throw.
        Dim docs As New Dictionary(Of Guid, String)

        Using cn As SqlConnection = dal.CreateConnection()
            cn.Open()

            Using cm As SqlCommand = dal.CreateCommand(cn, SQL_LOAD_DOCS)
                Using dr As SqlDataReader = cm.ExecuteReader()
                    While dr.Read()
                        Dim id As Guid = dr.GetGuid(0)
                        Dim content As String = dr.GetString(1)

                        docs.Add(id, content)
                    End While
                End Using
            End Using

            cn.Close()
        End Using

        Return docs
    End Function

    Private Sub SaveDocument(dal As DAL, id As Guid, content As String)
        Using cn As SqlConnection = dal.CreateConnection()
            cn.Open()

            dal.ExecuteNonQuery(cn, SQL_SAVE_DOC, _
                New SqlParameter("@id", id), _
                New SqlParameter("@content", content))

            cn.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Remove "AutoPreviewEntityId" and "PreviewEntityId" attribute.
    ''' </summary>
    Private Function UpgradeDocument(xml As String) As String
        ' We are going to assume that if Canvas v3.x worked with v5.2 namespace that it will still work 
        ' with v6.0 namespace.
        xml = xml.Replace("http://schemas.vendor.example/v5.2/Core", "http://schemas.vendor.example/v6.0.0/canvas")

        Dim root As XDocument = XDocument.Parse(xml)
        Dim model As XElement = root.Root

        ' Removes the matching Key entries from the root's Attributes list; the next two lines
        ' drop the first direct child element of each name as well.
        RemoveAttribute(model, "AutoPreviewEntityId")
        RemoveAttribute(model, "PreviewEntityId")

        model.<AutoPreviewEntityId>.FirstOrDefault()?.Remove()
        model.<PreviewEntityId>.FirstOrDefault()?.Remove()

        ' Must run before UpgradeElements, which only looks at Elements/Element directly under the
        ' root; elements still inside Sections would be skipped.
        RemoveSections(model)

        UpgradeElements(model)

        ' OmitDuplicateNamespaces drops repeated xmlns declarations on descendants; without
        ' DisableFormatting the output is indented.
        Return root.ToString(SaveOptions.OmitDuplicateNamespaces)
    End Function

    Private Sub UpgradeElements(root As XElement)
        Dim elements As IEnumerable(Of XElement) = root.<Elements>.<Element>

        For Each e As XElement In elements
            RenameElement(e)

            RemoveAttribute(e, "scripts")

            ' Runs after RenameElement, so an element typed "Chart" is already "ChartElement" here
            ' and keeps its CacheExpiration and Context. Every other element, including one with
            ' no xsi:type, loses the first of each.
            If e.@xsi:type <> "ChartElement" Then
                e.<CacheExpiration>.FirstOrDefault()?.Remove()
                e.<Context>.FirstOrDefault()?.Remove()
            End If
        Next
    End Sub

    Private Sub RenameElement(e As XElement)
        Dim type As String = e.@xsi:type
        ' Types not listed, and a missing type, are left unchanged.
        Select Case type
            Case "Markup"
                e.@xsi:type = "MarkupElement"

            Case "Chart"
                e.@xsi:type = "ChartElement"

            Case "Button"
                e.@xsi:type = "ButtonElement"

            Case "Hyperlink"
                e.@xsi:type = "HyperlinkElement"

            Case "ImageButton"
                e.@xsi:type = "ImageButtonElement"

        End Select
    End Sub

    ''' <summary>
    ''' Remove one layer of sections. 
    ''' </summary>
    Private Sub RemoveSections(root As XElement)
        ' Only the first Sections is handled, and only the first Elements found under any of its
        ' Section children survives. Example: two sections each with Elements become one Elements
        ' holding just the first section's children.
        Dim sectionsE As XElement = root.<Sections>.FirstOrDefault()

        If sectionsE IsNot Nothing Then
            Dim elementsE As XElement = sectionsE.<Section>.<Elements>.FirstOrDefault()

            If elementsE IsNot Nothing Then
                ' Detached first so ReplaceWith moves this element instead of adding a copy of one
                ' still attached inside the Sections being replaced.
                elementsE.Remove()
                sectionsE.ReplaceWith(elementsE)
            Else
                ' A Sections with no Section/Elements still becomes an empty Elements.
                sectionsE.ReplaceWith(<Elements/>)
            End If
        End If
    End Sub

    Private Sub RemoveAttribute(e As XElement, key As String)
        ' Entries are Attribute elements whose Key child holds the name; only the first match is
        ' removed, so duplicate keys leave later copies.
        Dim attributesE As IEnumerable(Of XElement) = e.<Attributes>.<Attribute>
        Dim attrE As XElement = attributesE.Where(Function(a) a.<Key>.Value = key).FirstOrDefault()
        If attrE IsNot Nothing Then
            attrE.Remove()
        End If
    End Sub

End Class
