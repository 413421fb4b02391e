' Applies the old-to-new name pairs listed in the embedded Renames.xml to stored ObjectInfo
' records. RenameObjects loads every pair and, inside a single CoreTransaction, renames each
' record found under its old name and adds a rename entry. Old names with no stored record are
' skipped.
Imports System.Xml
Imports System.Xml.Linq
Imports Jade.Core
Imports Jade.Core.Internals
Imports Jade.Data
Imports ProspectDirector.Core.Objects

Friend NotInheritable Class DbxRename
	Friend ReadOnly NewName As String
	Friend ReadOnly OldName As String

	Friend Sub New(ByVal e As XElement)
		Me.NewName = e.@<new>
		Me.OldName = e.@old
	End Sub

	Friend Shared Sub RenameObjects()
		Dim renames = DbxRename.LoadRenames()
		' No transaction is opened when there are no renames.
		If (renames.Count > 0) Then
			Using New CoreTransaction()
				For Each r In renames
					Dim objInfo = ObjectInfo.Load(r.OldName)
					If (objInfo IsNot Nothing) Then
						objInfo.Name = r.NewName
						objInfo.AddRenameEntry()
					End If
				Next
			End Using
		End If
	End Sub

	Private Shared Function LoadRenames() As List(Of DbxRename)
		Dim renames = New List(Of DbxRename)()
		Dim root = LoadDocument("Renames.xml").Root
		For Each item In root.Elements("renames").Elements("rename")
			renames.Add(New DbxRename(item))
		Next
		Return renames
	End Function

	Private Shared Function LoadDocument(ByVal path As String) As XDocument
		' Resources are resolved relative to DbxRename, in the same way DbxObject resolves its own
		' documents.
		Using s = ResourceLoader.GetStream(GetType(DbxRename), path)
			Using r = XmlReader.Create(s)
				Return XDocument.Load(r)
			End Using
		End Using
	End Function
End Class
