' Moves chart and view filters from the old Unassigned document-type flag to an explicit
' document-type ID. Execute first reads the default document type ID and the template ID whose
' CustomID is 'document'. It then rewrites Canvas documents containing chart elements, and
' afterwards view Bounds XML, with both passes sharing the default ID. In each pass the Unassigned
' element under Anchor/DocTypes is removed. When that element was true and the owner qualifies (a
' chart on the 'document' template, or a view whose template is file-based), the default ID is
' appended to the DocTypes Items list. Rows are loaded fully before any is saved.
Imports System.Data.SqlClient
Imports Jade.Logging
Imports <xmlns="http://schemas.vendor.example/v6.0.0/canvas">
Imports <xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance">
Imports <xmlns:pdq="http://schemas.datacontract.org/2004/07/ProspectDirector.Core.Queries">

''' <summary>
''' Upgrades ProspectDirector to document type support for charts/views.
''' </summary>
''' <remarks>
''' The changes include:
'''  - Canvas Chart "Unassigned" is replaced by the default Document Type ID.
'''  - View "Unassigned" is replaced by the default Document Type ID.
''' </remarks>
Friend NotInheritable Class DocTypeV5
    Implements IDbxAction

    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of DocTypeV5)()


    Public Sub Execute(dal As DAL, name As String) Implements IDbxAction.Execute
        ' Both IDs are read before anything is written, so an exception while reading them leaves
        ' every document and view untouched.
        Dim docTypeID As Integer = GetDocTypeID(dal)
        Dim templateID As Integer = GetTemplateID(dal)

        ' Canvas charts are upgraded before views. The two passes are independent apart from
        ' sharing docTypeID.
        UpgradeCanvasDocs(dal, docTypeID, templateID)

        UpgradeViewBounds(dal, docTypeID)
    End Sub

    ''' <summary>
    ''' Gets the Document Type ID marked as default.
    ''' </summary>
    Private Function GetDocTypeID(dal As DAL) As Integer
        Dim sql As String = <![CDATA[
SELECT [DocTypeID]
FROM [dbo].[Document_Type]
WHERE [IsDefault] = 1;
]]>.Value

        Return CInt(dal.ExecuteScalar(sql))
    End Function

    ''' <summary>
    ''' Gets the existing default Document Template ID, aka "document".
    ''' </summary>
    Private Function GetTemplateID(dal As DAL) As Integer
        Dim sql As String = <![CDATA[
SELECT [TemplateID]
FROM [Query_Template]
WHERE [CustomID] = 'document';
]]>.Value

        Return CInt(dal.ExecuteScalar(sql))
    End Function

#Region " Canvas "

    ''' <summary>
    ''' Update Canvas Charts into document type specific charts.
    ''' </summary>
    Private Sub UpgradeCanvasDocs(dal As DAL, docTypeID As Integer, templateID As Integer)
        Dim docs As Dictionary(Of Guid, String) = LoadDocuments(dal)

        For Each pair As KeyValuePair(Of Guid, String) In docs
            Dim id As Guid = pair.Key
            Dim content As String = pair.Value

            If Log.IsDebugEnabled Then
                Log.DebugFormat("Upgrading Canvas {0} ...", id)
            End If
            content = UpgradeDocument(content, docTypeID, templateID)

            SaveDocument(dal, id, content)
        Next

        ' Ensure documents are garbage collected.
        docs.Clear()
    End Sub


    Private Function LoadDocuments(dal As DAL) As Dictionary(Of Guid, String)
        ' The LIKE on the text cast is only a prefilter that matches ="ChartElement" in any
        ' attribute; UpgradeDocument checks xsi:type itself.
        Dim sql As String = <![CDATA[
SELECT [DocumentID], [Content]
FROM [dbo].[Canvas_Document]
WHERE CAST([Content] AS VARCHAR(MAX)) LIKE '%="ChartElement"%'
]]>.Value
        Dim docs As New Dictionary(Of Guid, String)

        Using cn As SqlConnection = dal.CreateConnection()
            cn.Open()

            Using cm As SqlCommand = dal.CreateCommand(cn, sql)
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
        Dim sql As String = <![CDATA[
UPDATE [dbo].[Canvas_Document]
SET [Content] = @content
WHERE [DocumentID] = @id;
]]>.Value

        Using cn As SqlConnection = dal.CreateConnection()
            cn.Open()

            dal.ExecuteNonQuery(cn, sql, _
                New SqlParameter("@id", id), _
                New SqlParameter("@content", content))

            cn.Close()
        End Using
    End Sub

    Private Function UpgradeDocument(xml As String, docTypeID As Integer, templateID As Integer) As String
        Dim root As XDocument = XDocument.Parse(xml)
        Dim model As XElement = root.Root
        Dim elements As IEnumerable(Of XElement) = model.<Elements>.<Element>

        For Each element As XElement In elements
            ' Non-chart elements are untouched, but every loaded document is still reserialised
            ' and saved.
            If element.@xsi:type = "ChartElement" Then
                UpgradeChart(element, docTypeID, templateID)
            End If
        Next

        Return root.ToString(SaveOptions.OmitDuplicateNamespaces)
    End Function

    Private Sub UpgradeChart(chart As XElement, docTypeID As Integer, templateID As Integer)
        If Log.IsDebugEnabled Then
            Log.DebugFormat("Upgrade Chart {0} ...", chart.<Id>.Value)
        End If

        Dim anchorE As XElement = chart.<Anchor>.FirstOrDefault()
        If anchorE IsNot Nothing Then
            ' Anchor is in the canvas namespace, while DocTypes and Unassigned are in the pdq
            ' data-contract namespace.
            Dim unassignedE As XElement = anchorE.<pdq:DocTypes>.<pdq:Unassigned>.FirstOrDefault()

            If unassignedE IsNot Nothing Then
                ' Remove the old "Unassigned". 
                unassignedE.Remove()

                ' Unassigned is removed from every chart that has it, whatever the template; only
                ' adding the default ID depends on the template and the flag.
                Dim templateIDE As XElement = chart.<TemplateId>.FirstOrDefault()

                If templateIDE IsNot Nothing Then
                    Dim chartTemplateID As Integer = 0

                    ' Example: with templateID 7 from GetTemplateID, a chart with TemplateId "7"
                    ' and Unassigned "true" gets the default ID appended. TemplateId "8", a
                    ' non-numeric value or Unassigned "false" only removes the flag.
                    If Integer.TryParse(templateIDE.Value, chartTemplateID) Then
                        If chartTemplateID = templateID Then
                            Dim value As Boolean = False

                            ' The detached element still holds its text, so its value is readable
                            ' after removal. Boolean.TryParse ignores case and surrounding
                            ' whitespace, but rejects "1".
                            If Boolean.TryParse(unassignedE.Value, value) Then
                                If value Then
                                    AddDocTypeID(anchorE, docTypeID)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

#End Region

#Region " Views "

    Private Sub UpgradeViewBounds(dal As DAL, docTypeID As Integer)
        Dim views As List(Of ViewData) = LoadViews(dal)

        For Each view As ViewData In views
            If Log.IsDebugEnabled Then
                Log.DebugFormat("Upgrading View {0} ...", view.ID)
            End If
            ' Only views whose Bounds had Anchor/DocTypes/Unassigned are written back.
            If UpgradeView(view, docTypeID) Then
                SaveView(dal, view)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Load all views that have bounds.
    ''' </summary>
    Private Function LoadViews(dal As DAL) As List(Of ViewData)
        ' The inner join skips views whose TemplateID has no Query_Template row. IsFileBased comes
        ' from the template and decides in UpgradeView whether the default ID is added.
        Dim sql As String = <![CDATA[
SELECT v.[ViewID], v.[Bounds], qt.[IsFileBased]
FROM [dbo].[View] AS v
INNER JOIN [dbo].[Query_Template] AS qt ON qt.[TemplateID] = v.[TemplateID]
WHERE v.[Bounds] IS NOT NULL;
]]>.Value
        Dim views As New List(Of ViewData)

        Using cn As SqlConnection = dal.CreateConnection()
            cn.Open()

            Using cm As SqlCommand = dal.CreateCommand(cn, sql)
                Using dr As SqlDataReader = cm.ExecuteReader()
                    While dr.Read()

                        ' The WHERE filter keeps Bounds non-NULL, so GetString never meets DBNull.
                        Dim view As New ViewData() With {
                            .ID = dr.GetInt32(0),
                            .Bounds = dr.GetString(1),
                            .IsFileBased = dr.GetBoolean(2)
                        }

                        views.Add(view)
                    End While
                End Using
            End Using

            cn.Close()
        End Using

        Return views
    End Function

    Private Sub SaveView(dal As DAL, view As ViewData)
        Dim sql As String = <![CDATA[
UPDATE [dbo].[View]
SET [Bounds] = @bounds
WHERE [ViewID] = @id;
]]>.Value

        Using cn As SqlConnection = dal.CreateConnection()
            cn.Open()

            dal.ExecuteNonQuery(cn, sql, _
                New SqlParameter("@id", view.ID), _
                New SqlParameter("@bounds", view.Bounds))

            cn.Close()
        End Using
    End Sub

    Private Function UpgradeView(view As ViewData, docTypeID As Integer) As Boolean
        ' Unlike charts, Anchor here is a pdq-namespace child of the root.
        Dim xe As XDocument = XDocument.Parse(view.Bounds)

        Dim anchorE As XElement = xe.Root.<pdq:Anchor>.FirstOrDefault()
        If anchorE Is Nothing Then
            Return False
        End If

        Dim unassignedE As XElement = anchorE.<pdq:DocTypes>.<pdq:Unassigned>.FirstOrDefault()

        If unassignedE Is Nothing Then
            Return False
        End If

        ' Remove the old "Unassigned". It is no longer valid.
        unassignedE.Remove()

        ' Views qualify by a file-based template rather than by the 'document' template ID used
        ' for charts.
        If view.IsFileBased Then
            Dim value As Boolean = False

            If Boolean.TryParse(unassignedE.Value, value) Then
                If value Then
                    AddDocTypeID(anchorE, docTypeID)
                End If
            End If
        End If

        ' Bounds changes only in memory; returning True is what makes UpgradeViewBounds call
        ' SaveView.
        view.Bounds = xe.ToString(SaveOptions.OmitDuplicateNamespaces)
        Return True
    End Function

    Private Sub AddDocTypeID(anchor As XElement, docTypeID As Integer)
        ' Items holds comma-separated text. Example: "3,4" with docTypeID 1 becomes "3,4,1", and
        ' empty or whitespace-only text becomes "1". An ID already present is appended again, and
        ' nothing is added when DocTypes or Items is missing.
        Dim docTypes As XElement = anchor.<pdq:DocTypes>.FirstOrDefault()

        If docTypes IsNot Nothing Then
            Dim itemsE As XElement = docTypes.<pdq:Items>.FirstOrDefault()

            If itemsE IsNot Nothing Then
                If Log.IsDebugEnabled Then
                    Log.DebugFormat("Adding Default DocTypeID {0} ...", docTypeID)
                End If
                Dim value As String = itemsE.Value

                If String.IsNullOrWhiteSpace(value) Then
                    itemsE.Value = docTypeID.ToString()
                Else
                    itemsE.Value = value & "," & docTypeID.ToString()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' One row of the view query, carried from LoadViews through UpgradeView, which replaces
    ''' Bounds, to SaveView.
    ''' </summary>
    Private NotInheritable Class ViewData
        Friend ID As Integer
        Friend Bounds As String
        Friend IsFileBased As Boolean
    End Class

#End Region

End Class
