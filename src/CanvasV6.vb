' Changes the declared type of specific OnClick action parameters to String in Canvas documents.
' Only rows whose XML contains an OnClick element anywhere are loaded, all into memory first. Each
' row is then parsed, updated and written back by DocumentID over its own connection. Within a
' document, only the OnClick children of top-level Elements/Element entries are examined, and each
' action's PluginID and ID choose which named parameter is retyped.
Imports System.Data.SqlClient
Imports Jade.Logging
Imports <xmlns="http://schemas.vendor.example/v6.0.0/canvas">

''' <summary>
''' Upgrades the parameter types of Canvas OnClick actions.
''' </summary>
Friend NotInheritable Class CanvasV6
    Implements IDbxAction

    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of CanvasV6)()


    ''' <summary>
    ''' The read connection is closed before any update. An exception in one document stops the
    ''' rest, while earlier saves stand. The name argument is not used.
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


    Private Function LoadDocuments(dal As DAL) As Dictionary(Of Guid, String)
        ' exist() is the SQL Server xml-type method, so Content must be an xml column. The *:
        ' wildcard matches OnClick in any namespace and at any depth, while UpgradeDocument only
        ' looks under Elements/Element.
        Dim sql As String = <![CDATA[
SELECT [DocumentID], [Content]
FROM [dbo].[Canvas_Document]
WHERE [Content].exist('//*:OnClick') = 1;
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

    Private Function UpgradeDocument(xml As String) As String
        Dim root As XDocument = XDocument.Parse(xml)
        Dim model As XElement = root.Root

        Dim actions As IEnumerable(Of XElement) = model.<Elements>.<Element>.<OnClick>

        For Each action As XElement In actions
            ' A missing ID or PluginID yields Nothing, which compares equal to no Case value and
            ' to neither import id below.
            Dim id As String = action.<ID>.FirstOrDefault()?.Value
            Dim pluginID As String = action.<PluginID>.FirstOrDefault()?.Value

            Select Case pluginID
                Case "builtin"
                    Select Case id
                        Case "open-entity"
                            UpgradeParameter(action, "Folder ID", "String")

                        Case "open-global-view"
                            UpgradeParameter(action, "View ID", "String")

                    End Select

                ' For these plugins, both import actions retype the same Folder ID parameter.
                Case "appra", "impex", "rosera"
                    If id = "import" OrElse id = "import-project" Then
                        UpgradeParameter(action, "Folder ID", "String")
                    End If

            End Select
        Next

        Return root.ToString(SaveOptions.OmitDuplicateNamespaces)
    End Function

    Private Sub UpgradeParameter(action As XElement, name As String, newType As String)
        ' Parameters are Name/Type child pairs. String.Equals is ordinal and case-sensitive, so
        ' "folder id" would not match "Folder ID".
        Dim parameters As IEnumerable(Of XElement) = action.<Parameters>.<Parameter>

        For Each param As XElement In parameters
            If String.Equals(param.<Name>.FirstOrDefault()?.Value, name) Then
                Dim typeE As XElement = param.<Type>.FirstOrDefault()
                If typeE IsNot Nothing Then typeE.Value = newType
                ' Only the first parameter with the name is considered; a match lacking a Type
                ' element still ends the search.
                Exit Sub
            End If
        Next
    End Sub

End Class
