' Replaces the form of each explorer folder that has an event-history or process-manager form type
' with a new canvas form built in code. Execute gets the folder IDs from QueryFolders. It then
' converts each folder in its own transaction: it creates a canvas, fills its content according to
' the old form type, deletes the old form and attaches the new one. The process-manager helpers
' share a running Y offset passed ByRef, so the elements stack from top to bottom. When a
' conversion throws, the session is rebound and the folder receives an empty canvas in place of
' its old form.
Imports NHibernate
Imports Jade.Core
Imports Jade.Data
Imports Jade.Data.Entities
Imports ProspectDirector.Core.Canvas
Imports ProspectDirector.Core.Canvas.Process
Imports ProspectDirector.Core.Canvas.Views
Imports ProspectDirector.Core.Explorer
Imports ProspectDirector.Services.Canvas

Friend NotInheritable Class ConvertFormsV1 : Implements IDbxAction
	''' <summary>
	''' Margin used as the left X, the first Y and the anchor offsets. The stacking helpers also add
	''' this amount below each element's height.
	''' </summary>
	Private Const GAP As Int32 = 10

	Public Sub Execute(dal As DAL, name As String) Implements IDbxAction.Execute
		' When no folder matches, the method returns before logging or loading system settings.
		Dim folders = QueryFolders()
		If folders.Count = 0 Then
			Return
		End If

		Main.Log.Info("Converting Event History and Process Manager forms ...")

		dal.InitSystemSetting()

		For Each g In folders
			Dim failed = False

			Try
				Using New CoreTransaction()
					' The folder is reloaded by ID inside the per-folder transaction, so an
					' exception affects only that folder's attempt.
					Dim folder = PersistableBase(Of ExplorerFolder, Int32).Load(g)
					Dim form As CanvasForm = CanvasForm.Create()

					Dim content = form.Document.Content

					' Any other type id leaves the canvas empty, although the query only returns
					' these two.
					Select Case folder.Form.FormType.CustomID
						Case "event.history"
							UpgradeEventHistory(content)
						Case "process.manager"
							UpgradeProcessManager(content)
						Case Else
							' Do nothing.
					End Select

					' The old form is deleted and the reference is cleared and flushed before the
					' new form is persisted. The second flush then writes the new association.
					CurrentSession.Delete(folder.Form)
					folder.Form = Nothing
					CurrentSession.Flush()

					form.Persist()
					folder.Form = form
					CurrentSession.Flush()
				End Using
			Catch ex As Exception
				' Exception details go to the file log only at debug level. The warning with the
				' entity type and folder name is logged in the fallback below.
				failed = True

				If LogFile.IsDebugEnabled Then
					LogFile.Warn("Failed to convert form to canvas.", ex)
				End If
			End Try

			If Not failed Then
				Continue For
			End If

			' The session is rebound before the fallback transaction, so state left by the failed
			' attempt does not carry into the second one.
			SessionManager.RebindSession()

			Using New CoreTransaction()
				Dim folder = PersistableBase(Of ExplorerFolder, Int32).Load(g)

				Main.Log.WarnFormat("Unable to convert form to canvas: {0} / {1}", folder.EntityType.Name, folder.Name)

				CurrentSession.Delete(folder.Form)
				folder.Form = Nothing
				CurrentSession.Flush()

				Dim form As CanvasForm = CanvasForm.Create()
				' The hash is refreshed on the empty content, just as the upgrade helpers do after
				' they add elements.
				form.Document.Content.UpdateHash()

				form.Persist()
				folder.Form = form
				CurrentSession.Flush()
			End Using
		Next
	End Sub

	Private Function QueryFolders() As List(Of Int32)
		' Results are ordered by form type and then by folder ID, so folders are converted grouped
		' by type.
		Const SQL As String = "
SELECT ef.[FolderID]
FROM [dbo].[Explorer_Folder] AS ef
INNER JOIN [dbo].[Form] AS f ON f.[FormID] = ef.[FormID]
INNER JOIN [dbo].[Form_Type] AS ft ON ft.[FormTypeID] = f.[FormTypeID]
WHERE ft.[CustomID] IN ('event.history', 'process.manager')
ORDER BY ft.[CustomID], ef.[FolderID];
"

		Dim query As IQuery = CurrentSession.CreateSQLQuery(SQL, False)

		Using New CoreTransaction()
			' The list is materialized inside the transaction, before the Using block disposes it.
			Return query.List(Of Int32)().ToList()
		End Using
	End Function

	Private Sub UpgradeEventHistory(content As DocumentContent)
		Dim eh As New EventHistoryView()
		eh.Scope = ElementContextScope.Entity
		SetLocation(eh, GAP, GAP)
		SetAnchor(eh, GAP, GAP)
		eh.LoadDesign()

		content.Elements.Add(eh)

		content.UpdateHash()
	End Sub

	Private Sub UpgradeProcessManager(content As DocumentContent)
		' Trace of y: it starts at 10. The state is placed at 10 with height 50, so y becomes 70.
		' The view is placed at 70 with height 120, so y becomes 200. The decisions are placed at
		' 200 with height 150, so y ends at 360.
		Dim y = GAP

		AddProcessState(content, y)
		AddProcessView(content, y)
		AddProcessDecisions(content, y)

		content.UpdateHash()
	End Sub

	Private Shared Sub AddProcessState(content As DocumentContent, ByRef y As Int32)
		Dim state As New ProcessState()
		state.Attributes("Orientation") = "horizontal"
		state.Attributes("ShowProcess") = Boolean.FalseString
		state.Attributes("ShowKey") = Boolean.TrueString
		state.Attributes("ShowStage") = Boolean.TrueString
		state.Attributes("ShowStatus") = Boolean.TrueString
		' Equal min and max heights pin this element at the 50 it is sized to below.
		state.Attributes("MinHeight") = 50.ToString()
		state.Attributes("MaxHeight") = 50.ToString()
		' Only a right anchor is set, and the bottom anchor attribute is cleared to Nothing.
		SetAnchor(state, GAP)
		SetLocation(state, GAP, y)
		SetSize(state, 300, 50)

		content.Elements.Add(state)

		y += 60
	End Sub

	Private Shared Sub AddProcessView(content As DocumentContent, ByRef y As Int32)
		Dim view As New ProcessView()
		view.ShowKeys = True
		view.ShowStages = False
		view.ShowVisitedKeys = False
		view.ShowVisitedStages = False
		view.Attributes("ShowCurrentKey") = Boolean.TrueString
		SetAnchor(view, GAP)
		SetLocation(view, GAP, y)
		SetSize(view, 300, 120)

		content.Elements.Add(view)

		y += 130
	End Sub

	Private Shared Sub AddProcessDecisions(content As DocumentContent, ByRef y As Int32)
		Dim decisions As New ProcessDecisions()
		' Like the event history view, this element gets both right and bottom anchors, while the
		' state and view elements above get only a right anchor.
		SetAnchor(decisions, GAP, GAP)
		SetLocation(decisions, GAP, y)
		SetSize(decisions, 300, 150)

		content.Elements.Add(decisions)

		y += 160
	End Sub

	''' <summary>
	''' A Nothing argument writes Nothing into the attribute rather than leaving any earlier value
	''' in place.
	''' </summary>
	Private Shared Sub SetAnchor(e As Element, right As Int32?, Optional bottom As Int32? = Nothing)
		If bottom IsNot Nothing Then
			e.Attributes("AnchorBottom") = bottom?.ToString()
		Else
			e.Attributes("AnchorBottom") = Nothing
		End If

		If right IsNot Nothing Then
			e.Attributes("AnchorRight") = right?.ToString()
		Else
			e.Attributes("AnchorRight") = Nothing
		End If
	End Sub

	Private Shared Sub SetLocation(e As Element, x As Int32, y As Int32)
		e.Attributes("X") = x.ToString()
		e.Attributes("Y") = y.ToString()
	End Sub

	Private Shared Sub SetSize(e As Element, width As Int32, height As Int32)
		e.Attributes("Width") = width.ToString()
		e.Attributes("Height") = height.ToString()
	End Sub
End Class
