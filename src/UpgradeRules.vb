Imports ProspectDirector.Core.Rules

''' <summary>
''' Upgrades stored rule scripts by running each one's text through a RulesUpdater whose renames and
''' default attribute are registered once in the constructor. Execute walks each script from
''' RuleScript.List inside a single CoreTransaction, rewriting its content in place.
''' </summary>
Friend NotInheritable Class UpgradeRules : Implements IDbxAction
	Private ReadOnly Updater As New RulesUpdater()

	''' <summary>
	''' All renames are registered once here and applied to every rule script.
	''' </summary>
	Friend Sub New()
		Updater.Rename("assign", "set")
		Updater.Rename("assign-process", "set-process")
		Updater.Rename("include", "execute")
		Updater.Rename("select", "switch")

		Updater.RenameLocal("send-mail", "subj", "subject")

		Updater.RenameAttribute("alert", "msg", "text")
		Updater.RenameAttribute("error", "msg", "text")
		Updater.RenameAttribute("format", "msg", "text")
		Updater.RenameAttribute("log", "msg", "text")
		Updater.RenameAttribute("validation-error", "msg", "text")

		Updater.AddMissingAttribute("for-each-entity", "active", "false")
	End Sub

	Public Sub Execute(dal As DAL, name As String) Implements IDbxAction.Execute
		' One transaction spans the whole loop, so the scripts are upgraded within a single
		' transaction scope.
		Using New Jade.Data.CoreTransaction()
			For Each s In RuleScript.List()
				UpgradeScript(s)
			Next
		End Using
	End Sub

	Private Sub UpgradeScript(script As RuleScript)
		Dim str As String = script.GetStringContent()
		' Empty or blank scripts are left unchanged.
		If String.IsNullOrWhiteSpace(str) Then
			Return
		End If

		Try
			str = Updater.Update(str)

			script.SetStringContent(str)
		Catch ex As Exception
			' The exception is logged rather than rethrown, so the loop moves on to the remaining
			' scripts. The failing script keeps its old content because SetStringContent is never
			' reached.
			Main.Log.WarnFormat("Unable to upgrade: {0}", script.Name)
		End Try
	End Sub
End Class
