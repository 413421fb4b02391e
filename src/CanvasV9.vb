' Upgrades every stored canvas document in the database in place. All non-blank documents are read
' into memory, each is parsed into the canvas object model, rewritten, serialized back to XML and
' saved to its row on a separate connection. The rewrite does four things: it swaps specific
' default colors for CSS variable references, renames action parameters to camelCase per plugin
' and action, converts flag and script-name parameters to typed values, and adds an eventName
' parameter to execute-rule actions. The rule-script name-to-ID map must be loaded before any
' document is upgraded, because script-name parameters are resolved against it. A document that
' fails to upgrade stops the whole run after its text is written to local files; documents saved
' before it stay upgraded.
Imports System.Data.SqlClient
Imports System.IO
Imports Jade.Logging
Imports Newtonsoft.Json.Linq
Imports Action = ProspectDirector.Core.Canvas.Action
Imports Attributes = ProspectDirector.Core.Canvas.Attributes

Friend NotInheritable Class CanvasV9
    Implements IDbxAction

    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of CanvasV9)()

    ''' <summary>
    ''' Maps rule script names to their IDs, ignoring case, so a parameter value "Calc Totals" finds
    ''' a row named "calc totals". InitRuleScriptMap fills it and UpgradeScriptParameter reads it.
    ''' </summary>
    Private ReadOnly RuleScriptMap As Dictionary(Of String, Guid)

    Sub New()
        RuleScriptMap = New Dictionary(Of String, Guid)(StringComparer.OrdinalIgnoreCase)
    End Sub

    ''' <summary>
    ''' Order matters here: the script map is loaded first, and all documents are read into memory
    ''' before the first save. That way the reader's connection is closed before any UPDATE runs.
    ''' Each save is its own statement on its own connection, with no transaction spanning
    ''' documents.
    ''' </summary>
    Friend Sub Execute(dal As DAL, name As String)
        dal.InitSystemSetting()
        InitRuleScriptMap(dal)
        Dim docs = LoadDocuments(dal)
        For Each pair In docs
            Dim docId = pair.Key
            Dim content = pair.Value

            Try
                ' Any exception from parsing, JSON style handling or serialization lands here.
                content = UpgradeDocument(content)
            Catch ex As Exception
                ' The files go to the process's current directory, named "!" plus the document ID
                ' in hyphenated form, for example "!<guid>-new.xml" and "!<guid>-old.xml". The
                ' bare Throw rethrows with the original stack trace, which ends the loop.
                File.WriteAllText($"!{docId:D}-new.xml", content)
                File.WriteAllText($"!{docId:D}-old.xml", pair.Value)
                Throw
            End Try

            SaveDocument(dal, docId, content)
        Next
    End Sub

    ''' <summary>
    ''' The interface entry point only forwards to the Friend Execute, passing name through
    ''' unchanged.
    ''' </summary>
    Private Sub IDbxAction_Execute(dal As DAL, name As String) Implements IDbxAction.Execute
        Execute(dal, name)
    End Sub

    ''' <summary>
    ''' Reads every row of Rule_Script. Ordinals 0 and 1 follow the SELECT column order, so both
    ''' must change together.
    ''' </summary>
    Private Sub InitRuleScriptMap(dal As DAL)
        ' Trim removes the leading and trailing line breaks of the multi-line literal.
        Dim sql = "
SELECT [ScriptID], [Name]
FROM [dbo].[Rule_Script];
".Trim()

        Using c = dal.CreateConnection()
            c.Open()
            Using cmd = dal.CreateCommand(c, sql)
                Using r = cmd.ExecuteReader()
                    While (r.Read())
                        Dim id = r.GetGuid(0)
                        Dim name = r.GetString(1)
                        ' The indexer assignment, rather than Add, keeps names that repeat or
                        ' differ only by case from throwing; the row read last wins.
                        RuleScriptMap(name) = id
                    End While
                End Using
            End Using
            c.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Gets a list of canvas documents to upgrade
    ''' </summary>
    Private Function LoadDocuments(dal As DAL) As Dictionary(Of Guid, String)
        Dim sql = "
SELECT [DocumentID], [Content]
FROM [dbo].[Canvas_Document];
".Trim()

        Dim map = New Dictionary(Of Guid, String)

        Using c = dal.CreateConnection()
            c.Open()
            Using cmd = dal.CreateCommand(c, sql)
                Using r = cmd.ExecuteReader()
                    While (r.Read())
                        Dim id As Guid = r.GetGuid(0)
                        Dim content = r.GetString(1)
                        ' Blank or whitespace-only contents are never added, so those documents
                        ' are never upgraded or saved back.
                        If (Not String.IsNullOrWhiteSpace(content)) Then
                            map.Add(id, content)
                        End If
                    End While
                End Using
            End Using
            c.Close()
        End Using

        Return map
    End Function

    ''' <summary>
    ''' The parameters are bound by name, so their order in the call need not match the SQL. A
    ''' DocumentID with no matching row updates nothing and raises no error.
    ''' </summary>
    Private Sub SaveDocument(dal As DAL, id As Guid, content As String)
        Dim sql = "
UPDATE [dbo].[Canvas_Document]
SET [Content] = @content
WHERE [DocumentID] = @id;
".Trim()

        Using c = dal.CreateConnection()
            c.Open()
            dal.ExecuteNonQuery(c, sql, New SqlParameter("@id", id), New SqlParameter("@content", content))
            c.Close()
        End Using
    End Sub

    Private Function UpgradeDocument(xml As String) As String
        ' The document-level background color is handled before the elements and uses the same
        ' default and variable as MarkupElement.
        Dim doc = Core.Canvas.DocumentContent.ToObject(xml)
        UpgradeColor(doc, "BackgroundColor", "#FFFFFF", "base-1-back-color")
        For Each element In doc.Elements
            UpgradeElement(element)
        Next
        ' UpdateHash is called after every change and before serialization, so it runs on the
        ' upgraded content.
        doc.UpdateHash()
        Return Core.Canvas.DocumentContent.ToXML(doc)
    End Function

    Private Sub UpgradeElement(e As Core.Canvas.Element)
        ' Dispatch compares the runtime type's simple name without its namespace. The DirectCast
        ' in a case therefore assumes the name identifies that exact type. Shape names such as
        ' "IsoscelesTriangle" have no "Element" suffix and must be spelled exactly. ProcessView
        ' and any unlisted type are left untouched.
        Dim type = e.[GetType]().Name
        Select Case type
            Case "ChartElement"
                UpgradeChart(e)
            Case "ButtonElement"
                UpgradeAction(DirectCast(e, Core.Canvas.Common.ButtonElement).OnClick)
            Case "HyperlinkElement"
                UpgradeAction(DirectCast(e, Core.Canvas.Common.HyperlinkElement).OnClick)
            Case "ImageButtonElement"
                UpgradeAction(DirectCast(e, Core.Canvas.Common.ImageButtonElement).OnClick)
            Case "MarkupElement"
                ' Each element family maps to its own variable tier: markup uses base-1, shapes
                ' base-2, lines base-3. The default being replaced differs per family, so
                ' "#FFFFFF" on a shape stays as it is.
                UpgradeColor(e, "BackgroundColor", "#FFFFFF", "base-1-back-color")
                UpgradeColor(e, "BorderColor", "#666666", "base-1-border-color")
            Case "EllipseElement",
                    "IsoscelesTriangle",
                    "RectangleElement",
                    "RightTriangle"
                UpgradeColor(e, "BackgroundColor", "#EEEEEE", "base-2-back-color")
                UpgradeColor(e, "BorderColor", "#CCCCCC", "base-2-border-color")
            Case "LineElement"
                ' All three line colors share one default and one variable, so a black line with
                ' black caps becomes uniformly themed.
                UpgradeColor(e, "LineColor", "#000000", "base-3-border-color")
                UpgradeColor(e, "StartCapColor", "#000000", "base-3-border-color")
                UpgradeColor(e, "EndCapColor", "#000000", "base-3-border-color")
            Case "ReportElement"
                UpgradeColor(e, "BorderColor", "#CCCCCC", "base-1-border-color")
            Case "ProcessView"
        End Select
    End Sub

    Private Sub UpgradeAction(action As Action)
        ' If any part is missing, the action is left as it is, so the handlers below can assume
        ' PluginID, ID and Parameters are all present.
        If (action Is Nothing) OrElse
           String.IsNullOrWhiteSpace(action.PluginID) OrElse
           String.IsNullOrWhiteSpace(action.ID) OrElse
           action.Parameters Is Nothing Then
            Return
        End If

        ' The plugin ID is trimmed and lowercased before matching, so " BuiltIn " selects
        ' "builtin". Unknown plugins pass through unchanged.
        Select Case action.PluginID.Trim().ToLower()
            Case "builtin"
                ' The eventName insert runs before the renames. Its name matches no rename case,
                ' so the builtin handler leaves it alone.
                UpgradeBuiltinAction(action)
                UpgradeActionParameters(action, AddressOf UpgradeBuiltinParameter)
            Case "appra"
                UpgradeActionParameters(action, AddressOf UpgradeAppraParameter)
            Case "impex"
                UpgradeActionParameters(action, AddressOf UpgradeImpexParameter)
            Case "rosera"
                UpgradeActionParameters(action, AddressOf UpgradeRoseRAParameter)
            Case "kawa"
                UpgradeActionParameters(action, AddressOf UpgradeKawaParameter)
        End Select
    End Sub

    Private Sub UpgradeActionParameters(action As Action, task As System.Action(Of String, Core.Canvas.ActionParameter))
        ' The action ID is normalized once here, so every handler compares against lowercase,
        ' trimmed IDs such as "execute-rule".
        Dim actionID = action.ID.Trim.ToLower()
        For Each pa In action.Parameters
            ' Parameters with blank names are skipped, so handlers can call Trim on p.Name without
            ' a null check. Each handler changes the parameter in place.
            If Not String.IsNullOrWhiteSpace(pa.Name) Then
                task.Invoke(actionID, pa)
            End If
        Next
    End Sub

    Private Sub UpgradeBuiltinAction(action As Action)
        If (String.Equals(action.ID, "execute-rule", StringComparison.OrdinalIgnoreCase)) Then
            ' The guard keeps a rerun from inserting again: once the list has 4 entries,
            ' nothing is added. The new parameter goes in at index 2 (or last), so earlier entries keep
            ' their positions and later ones shift up by one. This runs before the parameter
            ' renames, and the name "eventName" matches no rename case, so it passes through
            ' unchanged.
            If (action.Parameters?.Count < 4) Then

                Dim eventName = New Core.Canvas.ActionParameter With {
                    .Name = "eventName",
                    .Type = Services.Canvas.ParameterType.Text
                }

                ' With parameters [a, b, c] the result is [a, b, eventName, c]. With [a] it is [a,
                ' eventName], and an empty list gets just [eventName]. The new parameter has no
                ' value set.
                action.Parameters.Insert(Math.Min(2, action.Parameters.Count), eventName)

            End If
        End If
    End Sub

    Private Sub UpgradeBuiltinParameter(actionID As String, p As Core.Canvas.ActionParameter)
        ' Matching uses trimmed, lowercased names, so "Entity ID" matches "entity id". Renamed
        ' names such as "entityId" lowercase to "entityid", which matches no case, so running the
        ' upgrade twice changes nothing more.
        Dim paramName = p.Name.Trim().ToLower()
        Select Case actionID
            Case "create-entity"
                Select Case paramName
                    Case "entity type id"
                        p.Name = "entityTypeId"
                    Case "parent entity id"
                        p.Name = "parentId"
                End Select
            Case "download-report"
                Select Case paramName
                    Case "entity id"
                        p.Name = "entityId"
                    Case "report id"
                        p.Name = "reportId"
                        p.Type = Services.Canvas.ParameterType.Report
                End Select
            Case "execute-rule"
                Select Case paramName
                    Case "entity id"
                        p.Name = "entityId"
                    Case "script name"
                        UpgradeScriptParameter(p)
                    Case "refresh"
                        UpgradeBooleanParameter(p, "refresh")
                End Select
            Case "open-email-client-message"
                ' For this action every parameter is only trimmed and lowercased, for example "
                ' Subject " becomes "subject", with no other renaming.
                p.Name = paramName
            Case "open-entity"
                Select Case paramName
                    Case "entity id"
                        p.Name = "entityId"
                    Case "folder id"
                        p.Name = "folderId"
                    Case "new window?"
                        UpgradeBooleanParameter(p, "newWindow")
                End Select
            Case "open-global-view"
                Select Case paramName
                    Case "view id"
                        p.Name = "viewId"
                    Case "new window?"
                        UpgradeBooleanParameter(p, "newWindow")
                End Select
        End Select
    End Sub

    Private Sub UpgradeAppraParameter(actionID As String, p As Core.Canvas.ActionParameter)
        Dim paramName = p.Name.Trim().ToLower()
        ' Unlike the impex handler, download-workbook here renames only "entity id" and leaves
        ' "file type" unchanged.
        Select Case actionID
            Case "download-template"
                Select Case paramName
                    Case "template type"
                        p.Name = "templateType"
                End Select
            Case "download-workbook"
                Select Case paramName
                    Case "entity id"
                        p.Name = "entityId"
                End Select
            Case "export"
                Select Case paramName
                    Case "entity id"
                        p.Name = "entityId"
                    Case "file type"
                        p.Name = "fileType"
                End Select
            Case "import"
                Select Case paramName
                    Case "entity id"
                        p.Name = "entityId"
                    Case "file type"
                        p.Name = "fileType"
                    Case "folder id"
                        p.Name = "folderId"
                    Case "document type"
                        p.Name = "documentType"
                    Case "script name"
                        UpgradeScriptParameter(p)
                End Select
        End Select
    End Sub

    Private Sub UpgradeImpexParameter(actionID As String, p As Core.Canvas.ActionParameter)
        Dim paramName = p.Name.Trim().ToLower()
        ' This is the appra mapping plus two extras: "file type" under download-workbook, and the
        ' "refresh" flag under import.
        Select Case actionID
            Case "download-template"
                Select Case paramName
                    Case "template type"
                        p.Name = "templateType"
                End Select
            Case "download-workbook"
                Select Case paramName
                    Case "entity id"
                        p.Name = "entityId"
                    Case "file type"
                        p.Name = "fileType"
                End Select
            Case "export"
                Select Case paramName
                    Case "entity id"
                        p.Name = "entityId"
                    Case "file type"
                        p.Name = "fileType"
                End Select
            Case "import"
                Select Case paramName
                    Case "entity id"
                        p.Name = "entityId"
                    Case "file type"
                        p.Name = "fileType"
                    Case "folder id"
                        p.Name = "folderId"
                    Case "document type"
                        p.Name = "documentType"
                    Case "script name"
                        UpgradeScriptParameter(p)
                    Case "refresh"
                        UpgradeBooleanParameter(p, "refresh")
                End Select
        End Select
    End Sub

    Private Sub UpgradeRoseRAParameter(actionID As String, p As Core.Canvas.ActionParameter)
        Dim paramName = p.Name.Trim().ToLower()
        ' Only download-project and import-project are handled. Any other RoseRA action keeps its
        ' parameter names.
        Select Case actionID
            Case "download-project"
                Select Case paramName
                    Case "entity id"
                        p.Name = "entityId"
                End Select
            Case "import-project"
                Select Case paramName
                    Case "entity id"
                        p.Name = "entityId"
                    Case "folder id"
                        p.Name = "folderId"
                    Case "document type"
                        p.Name = "documentType"
                    Case "script name"
                        UpgradeScriptParameter(p)
                    Case "refresh"
                        UpgradeBooleanParameter(p, "refresh")
                End Select
        End Select
    End Sub

    Private Sub UpgradeKawaParameter(actionID As String, p As Core.Canvas.ActionParameter)
        Dim paramName = p.Name.Trim().ToLower()
        Select Case actionID
            ' All five instance and plugin-install actions share the single "application id"
            ' rename.
            Case "copy-instance", "delete-instance", "install-instance", "install-plugin", "upgrade-instance"
                Select Case paramName
                    Case "application id"
                        p.Name = "applicationId"
                End Select
            Case "upload-platform"
                Select Case paramName
                    Case "platform id"
                        p.Name = "platformId"
                End Select
            Case "delete-plugin-package", "upload-plugin-package"
                Select Case paramName
                    Case "plugin id"
                        p.Name = "pluginId"
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' The parameter is renamed and typed as Boolean, and then the value is converted. A blank or
    ''' missing value becomes False. Integer text becomes value &lt;&gt; 0, so "1" and "-3" give
    ''' True and "0" gives False. Other text such as "yes" is left as the original string. On a
    ''' second run a stored True becomes "True", which fails TryParse, so the value is kept.
    ''' </summary>
    Private Sub UpgradeBooleanParameter(p As Core.Canvas.ActionParameter, name As String)
        p.Name = name
        p.Type = Services.Canvas.ParameterType.Boolean
        Dim sv = CStr(p.Value)
        If (String.IsNullOrWhiteSpace(sv)) Then
            p.Value = False
        Else
            Dim v = 0
            If (Int32.TryParse(sv, v)) Then
                p.Value = v <> 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' The parameter becomes a typed script reference. The original name is kept in Label even when
    ''' no script matches, and the value becomes the script ID string, for example "3f2c…-…" in
    ''' hyphenated form. A blank name clears the value and leaves Label untouched.
    ''' </summary>
    Private Sub UpgradeScriptParameter(p As Core.Canvas.ActionParameter)
        p.Name = "scriptId"
        p.Type = Services.Canvas.ParameterType.Script
        Dim scriptName = CStr(p.Value)
        If (String.IsNullOrWhiteSpace(scriptName)) Then
            p.Value = Nothing
            Return
        End If
        p.Label = scriptName
        Dim scriptId As Guid
        ' The lookup ignores case, through the map's comparer. A name that is not in Rule_Script
        ' leaves the value empty.
        If (RuleScriptMap.TryGetValue(scriptName, scriptId)) Then
            p.Value = scriptId.ToString()
        Else
            p.Value = Nothing
        End If
    End Sub

    Private Sub UpgradeChart(element As Core.Canvas.Element)
        ' Style
        ' {
        '   "title": {
        '     "color": "#000000"
        '   },
        '   "chartArea": {
        '     "backColor": "#FFFFFF",
        '     "borderColor": "#OOOOOO"
        '   },
        '   "plotArea": {
        '     "backColor": "#FFFFFF",
        '     "borderColor": "#OOOOOO"
        '   },
        '   "series": {
        '     "labels": {
        '       "color": "#AAAAAA"
        '     },
        '     "tooltip": {
        '       "backColor": "#FFFFFF",
        '       "borderColor": "#EEEEEE",
        '       "color": "#000000"
        '     }
        '   },
        '   "categoryAxis": {
        '     "title": {
        '       "color": "#AAAAAA"
        '     },
        '     "labels": {
        '       "color": "#AAAAAA"
        '     },
        '     "line": {
        '       "color": "#222222"
        '     },
        '     "majorGridLines": {
        '       "color": "#222222"
        '     },
        '     "minorGridLines": {
        '       "color": "#222222"
        '     }
        '   },
        '   "valueAxis": {
        '     "color": "#FFFFFF",
        '     "title": {
        '       "color": "#AAAAAA"
        '     },
        '     "labels": {
        '       "color": "#AAAAAA"
        '     },
        '     "line": {
        '       "color": "#CCCCCC"
        '     },
        '     "majorGridLines": {
        '       "color": "#CCCCCC"
        '     },
        '     "minorGridLines": {
        '       "color": "#CCCCCC"
        '     }
        '   },
        '   "legend": {
        '     "border": {
        '       "color": "#FFFFFF"
        '     },
        '     "labels": {
        '       "color": "#AAAAAA"
        '     }
        '   }
        ' }
        '
        ' { "title": { "color": "#000000" }, "chartArea": { "borderColor": "#000000", "backColor": "#e8e4d9" }, "plotArea": { "borderColor": "#000000", "backColor": "#e8e4d9" }, "series": { "labels": { "color": "#AAAAAA" }, "tooltip": { "backColor": "#FFFFFF", "borderColor": "#EEEEEE", "color": "#000000" } }, "categoryAxis": { "line": { "color": "#222222" }, "title": { "color": "#AAAAAA" }, "labels": { "color": "#AAAAAA" }, "majorGridLines": { "color": "#222222" }, "minorGridLines": { "color": "#222222" } }, "valueAxis": { "color": "#FFFFFF", "line": { "color": "#CCCCCC" }, "title": { "color": "#AAAAAA" }, "labels": { "color": "#AAAAAA" }, "majorGridLines": { "color": "#CCCCCC" }, "minorGridLines": { "color": "#CCCCCC" } }, "legend": { "border": { "color": "#FFFFFF" }, "labels": { "color": "#AAAAAA" } } }
        Dim sv As String = Nothing
        ' Charts without a Style attribute are left unchanged.
        If (Not element.Attributes.TryGetValue("Style", sv)) Then
            Return
        End If

        ' Comments inside the stored JSON are tolerated and dropped on parse, so they do not
        ' survive the rewrite. Invalid JSON makes Parse throw, which triggers the failure path in
        ' Execute.
        Dim settings As New JsonLoadSettings() With {
            .LineInfoHandling = LineInfoHandling.Load,
            .CommentHandling = CommentHandling.Ignore
        }

        Dim root = JToken.Parse(sv, settings)
        ' Each JSONPath is replaced only when its current string equals the given default,
        ' ignoring case. The defaults here are what the upgrade recognizes, not the values in the
        ' sample above.
        UpgradeColor(root, "$.title.color", "#000000", "base-1-text-color")
        UpgradeColor(root, "$.chartArea.backColor", "#FFFFFF", "base-1-back-color")
        UpgradeColor(root, "$.chartArea.borderColor", "#000000", "base-1-border-color")
        UpgradeColor(root, "$.plotArea.backColor", "#FFFFFF", "base-1-back-color")
        UpgradeColor(root, "$.plotArea.borderColor", "#000000", "base-1-border-color")
        UpgradeColor(root, "$.series.labels.color", "#000000", "base-1-text-color")
        UpgradeColor(root, "$.series.tooltip.backColor", "#FFFFFF", "base-1-back-color")
        UpgradeColor(root, "$.series.tooltip.borderColor", "#EEEEEE", "base-1-border-color")
        UpgradeColor(root, "$.series.tooltip.color", "#000000", "base-1-text-color")
        UpgradeColor(root, "$.categoryAxis.title.color", "#000000", "base-1-text-color")
        UpgradeColor(root, "$.categoryAxis.labels.color", "#000000", "base-1-text-color")
        UpgradeColor(root, "$.categoryAxis.line.color", "#DDDDDD", "base-1-border-color")
        UpgradeColor(root, "$.categoryAxis.majorGridLines.color", "#DDDDDD", "base-1-border-color")
        UpgradeColor(root, "$.categoryAxis.minorGridLines.color", "#DDDDDD", "base-1-border-color")
        ' The value axis's own color maps to the back-color variable, while its lines and
        ' gridlines map to the border-color variable.
        UpgradeColor(root, "$.valueAxis.color", "#AAAAAA", "base-1-back-color")
        UpgradeColor(root, "$.valueAxis.title.color", "#000000", "base-1-text-color")
        UpgradeColor(root, "$.valueAxis.labels.color", "#000000", "base-1-text-color")
        UpgradeColor(root, "$.valueAxis.line.color", "#DDDDDD", "base-1-border-color")
        UpgradeColor(root, "$.valueAxis.majorGridLines.color", "#DDDDDD", "base-1-border-color")
        UpgradeColor(root, "$.valueAxis.minorGridLines.color", "#DDDDDD", "base-1-border-color")
        UpgradeColor(root, "$.legend.border.color", "#FFFFFF", "base-1-border-color")
        UpgradeColor(root, "$.legend.labels.color", "#000000", "base-1-text-color")
        ' The whole style is written back as re-serialized JSON even when no color matched, so its
        ' formatting can change on every run.
        element.Attributes("Style") = root.ToString()
    End Sub

    ''' <summary>
    ''' Both this overload and the Element one forward to the Attributes overload, so documents and
    ''' elements follow one matching rule.
    ''' </summary>
    Private Sub UpgradeColor(content As Core.Canvas.DocumentContent, name As String, def As String, var As String)
        UpgradeColor(content.Attributes, name, def, var)
    End Sub

    Private Sub UpgradeColor(element As Core.Canvas.Element, name As String, def As String, var As String)
        UpgradeColor(element.Attributes, name, def, var)
    End Sub

    Private Sub UpgradeColor(attrs As Attributes, name As String, def As String, var As String)
        Dim sv As String = Nothing
        ' A value is replaced only when the attribute exists and matches the default ignoring
        ' case, so "#ffffff" matches "#FFFFFF". After the upgrade the value is
        ' "var(--base-1-back-color)", which no longer equals the default, so reruns leave it
        ' alone.
        If (attrs.TryGetValue(name, sv) AndAlso
            String.Equals(sv, def, StringComparison.OrdinalIgnoreCase)) Then

            ' A blank variable name clears the attribute instead of writing "var(--)". Every call
            ' in this class passes a non-blank name.
            If (String.IsNullOrWhiteSpace(var)) Then
                attrs(name) = Nothing
            Else
                attrs(name) = $"var(--{var})"
            End If
        End If
    End Sub

    Private Sub UpgradeColor(root As JToken, path As String, def As String, var As String)
        ' A path that is missing in the style yields Nothing and changes nothing. A path that
        ' resolves to an object or array makes the string conversion throw.
        Dim token = root.SelectToken(path)
        If (token IsNot Nothing AndAlso
            String.Equals(CType(token, String), def, StringComparison.OrdinalIgnoreCase)) Then

            ' Replace swaps the value inside the parsed tree itself, so the root.ToString call in
            ' UpgradeChart sees the change.
            token.Replace($"var(--{var})")
        End If
    End Sub

End Class
