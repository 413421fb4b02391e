' Holds one versioned unit of work read from an install or upgrade element: its version, an
' optional origin, info and warn text, and its actions. Execute runs the actions in document
' order, passing along the owning object's name.
Imports System.Xml.Linq
Imports Jade.Core.Extensions
Imports Jade.Data

Friend NotInheritable Class DbxTask
	Friend ReadOnly Version As Integer
	Friend ReadOnly Origin As System.Version
	Friend ReadOnly Info As String
	Friend ReadOnly Warn As String
	Private ReadOnly Actions As List(Of DbxAction)

	Friend Sub New(ByVal e As XElement)
		Me.Actions = New List(Of DbxAction)()
		Me.Version = CInt(e.@version)
		If (Not String.IsNullOrWhiteSpace(e.@origin)) Then
			' When the attribute is blank, Origin stays Nothing, which LogMissingOrigins reports.
			Me.Origin = Main.ToVersion(e.@origin)
		End If
		Me.Info = e.@info
		Me.Warn = e.@warn
		For Each item In e.Elements("action")
			Me.Actions.Add(New DbxAction(item))
		Next
	End Sub

	Friend Sub Execute(ByVal dal As DAL, ByVal name As String)
		For Each a In Me.Actions
			a.Execute(dal, name)
		Next
	End Sub
End Class
