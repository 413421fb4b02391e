' Loads database object definitions from embedded XML resources, orders them by type and
' dependency, and installs or upgrades each one. LoadObjects reads Database.xml and then one
' document per listed object, and builds objects that each have an install task and upgrade tasks
' sorted by version. SortObjects then places the System, Schema, Table, Function/View, Procedure
' and Task groups in that order, running repeated passes inside each group until dependencies are
' met. Install runs the install task and records its version in ObjectInfo, while Upgrade runs
' only the upgrade tasks newer than the recorded version.
Imports System.Xml
Imports System.Xml.Linq
Imports Jade.Core
Imports Jade.Core.CLI
Imports Jade.Core.Extensions
Imports Jade.Core.Internals
Imports Jade.Data
Imports Jade.Logging
Imports ProspectDirector.Core
Imports ProspectDirector.Core.Objects

Friend NotInheritable Class DbxObject
	Friend Enum ObjectType
		System
		Schema
		Table
		View
		[Function]
		Procedure
		Task
	End Enum

	Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of DbxObject)()
	Friend ReadOnly Dropped As Boolean
	Friend ReadOnly Name As String
	Friend ReadOnly Type As ObjectType
	Friend ReadOnly Dependencies As HashSet(Of String)
	Friend ReadOnly InstallTask As DbxTask
	Friend ReadOnly UpgradeTasks As List(Of DbxTask)
	Friend ReadOnly Property IsTask As Boolean
		Get
			Return Type = ObjectType.Task
		End Get
	End Property

	Friend Sub New(ByVal e As XElement, ByVal isDropped As Boolean)
		' Case-insensitive, matching the name set that SortObjects checks these dependencies
		' against.
		Me.Dependencies = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
		Me.UpgradeTasks = New List(Of DbxTask)()
		Me.Dropped = isDropped
		Me.Name = e.@name
		Me.Type = e.@<type>.ToEnum(Of ObjectType)(True)
		For Each item In e.Elements("depends").Elements("object")
			Me.Dependencies.Add(item.@name)
		Next
		' First throws if the document has no install element.
		Me.InstallTask = New DbxTask(e.Elements("install").First())
		For Each item In e.Elements("upgrade")
			Me.UpgradeTasks.Add(New DbxTask(item))
		Next
		If (Me.UpgradeTasks.Count > 0) Then
			' After sorting, the highest upgrade version must equal the install version, so that a
			' fresh install and a full upgrade chain end at the same version. For example, install
			' v3 with upgrades v2 and v3 passes, while upgrades v2 alone throws.
			Me.UpgradeTasks = Me.UpgradeTasks.OrderBy(Function(ut) ut.Version).ToList()
			If (Me.InstallTask.Version <> Me.UpgradeTasks.Last().Version) Then
				Throw New InvalidOperationException($"Version mismatch found in {Me.Type} {Me.Name}!")
			End If
		End If
	End Sub

	Friend Sub Install(ByVal dal As DAL, ByVal isUpgrade As Boolean)
		' Non-task objects always run their install task. Task objects run it only when isUpgrade
		' is True, but the install entry below is still recorded either way.
		If (isUpgrade OrElse Not Me.IsTask) Then
			If (Me.IsTask) Then
				Log.InfoFormat("Execute {0}: {1} (v{2})", Me.Type, Me.Name, Me.InstallTask.Version)
			Else
				Log.InfoFormat("Install {0}: {1} (v{2})", Me.Type, Me.Name, Me.InstallTask.Version)
			End If
			Me.InstallTask.Execute(dal, Me.Name)
		End If
		Using New CoreTransaction()
			Dim objInfo = New ObjectInfo(Me.Type.ToString(), Me.Name)
			objInfo.AddInstallEntry(Me.InstallTask.Version)
			objInfo.Persist()
		End Using
	End Sub

	Friend Sub Upgrade(ByVal dal As DAL, ByVal info As ObjectInfo)
		For Each ut In Me.UpgradeTasks
			' Strictly newer versions only. With a recorded version of 1 and tasks 1, 2 and 3,
			' only 2 and 3 run, in ascending order.
			If (ut.Version > info.Version) Then
				If (Me.IsTask) Then
					Log.InfoFormat("Execute {0}: {1} (v{2})", Me.Type, Me.Name, ut.Version)
				Else
					Log.InfoFormat("Upgrade {0}: {1} (v{2})", Me.Type, Me.Name, ut.Version)
				End If
				If (Not String.IsNullOrWhiteSpace(ut.Info)) Then
					Log.InfoFormat("{0} {1}: {2}", Me.Type, Me.Name, ut.Info)
				End If
				ut.Execute(dal, Me.Name)
				' Each upgrade step gets its own transaction right after it executes, so a later
				' failing step does not affect entries added for earlier ones.
				Using New CoreTransaction()
					info.AddUpgradeEntry(ut.Version)
				End Using
			End If
		Next
	End Sub

	Friend Shared Function LoadObjects(ByVal clp As YACLParser) As List(Of DbxObject)
		Dim objects = New List(Of DbxObject)()
		Dim names = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
		Dim root = DbxObject.LoadDocument("Database.xml").Root
		For Each item In root.Elements("objects")
			Dim isDropped = False
			' The dropped flag applies to every object in this group. Boolean.Parse throws on any
			' text that is not a boolean.
			If (item.@dropped IsNot Nothing) Then
				isDropped = Boolean.Parse(item.@dropped)
			End If
			For Each item2 In item.Elements("object")
				Dim doc = DbxObject.LoadDocument(String.Concat(item2.@name, ".xml"))
				Dim obj = New DbxObject(doc.Root, isDropped)
				' The duplicate check uses the name from the object's own document, compared
				' case-insensitively. This uniqueness is what lets SortObjects compare counts.
				If (names.Contains(obj.Name)) Then
					Throw New InvalidOperationException($"Duplicate object: {obj.Name}")
				End If
				objects.Add(obj)
				names.Add(obj.Name)
			Next
		Next
		' The command-line switches choose whether missing origins are logged, whether install
		' tasks are included in that check, and whether sorting is verbose.
		If (clp("mo")) Then
			DbxObject.LogMissingOrigins(objects, clp("io"))
		End If
		Return DbxObject.SortObjects(objects, clp("objects"))
	End Function

	Private Shared Function LoadDocument(ByVal path As String) As XDocument
		Using s = ResourceLoader.GetStream(GetType(DbxObject), path)
			Using r = XmlReader.Create(s)
				Return XDocument.Load(r)
			End Using
		End Using
	End Function

	Private Shared Function SortObjects(ByVal src As List(Of DbxObject), ByVal verbose As Boolean) As List(Of DbxObject)
		Dim dst = New List(Of DbxObject)()
		Dim names = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
		DbxObject.AddObjects(src, dst, names, verbose, {ObjectType.System})
		DbxObject.AddObjects(src, dst, names, verbose, {ObjectType.Schema})
		DbxObject.AddObjects(src, dst, names, verbose, {ObjectType.Table})
		' Functions and views share a group, so either may depend on the other.
		DbxObject.AddObjects(src, dst, names, verbose, {ObjectType.[Function], ObjectType.View})
		DbxObject.AddObjects(src, dst, names, verbose, {ObjectType.Procedure})
		DbxObject.AddObjects(src, dst, names, verbose, {ObjectType.Task})
		' Objects are left out when their dependencies never resolve, for example through a cycle,
		' an unknown name, or a dependency on an object in a later group. Earlier groups are
		' finished before later ones start.
		If (names.Count <> src.Count) Then
			Log.WarnFormat("The following objects were not processed:")
			For Each obj In src
				If Not names.Contains(obj.Name) Then
					Log.WarnFormat("{0} {1}", obj.Type, obj.Name)
				End If
			Next
			Throw New InvalidOperationException("Object dependencies are broken!")
		End If
		Return dst
	End Function

	Private Shared Sub AddObjects(ByVal src As List(Of DbxObject), ByVal dst As List(Of DbxObject), ByVal names As HashSet(Of String), ByVal verbose As Boolean, ByVal types As IEnumerable(Of ObjectType))
		' Ordering by type and then name makes the pass contents and log output deterministic.
		Dim lst = src.Where(Function(obj) types.Contains(obj.Type)).OrderBy(Function(obj) obj.Type).ThenBy(Function(obj) obj.Name).ToList()
		Dim pass = 1
		While (True)
			Dim ready = New List(Of DbxObject)()
			' Each pass collects the objects not yet placed whose dependencies are all already in
			' names, including names from earlier groups. Objects that become ready in the same
			' pass do not count for each other. For example, A with no dependencies goes in pass 1
			' and B, which depends on A, goes in pass 2.
			For Each obj In lst.Where(Function(o) Not names.Contains(o.Name))
				If (names.IsSupersetOf(obj.Dependencies)) Then
					ready.Add(obj)
				End If
			Next
			' No progress ends the loop, leaving any unresolved objects for SortObjects to report.
			If (ready.Count = 0) Then
				Exit While
			End If
			If (verbose) Then
				Console.WriteLine()
				Log.InfoFormat("---- PASS #{0} ({1}) ----", pass, String.Join(", ", types))
			End If
			For Each obj In ready
				dst.Add(obj)
				names.Add(obj.Name)
				If (verbose) Then
					If (obj.Dropped) Then
						Log.InfoFormat("{0} {1} (dropped)", obj.Type, obj.Name)
					Else
						Log.InfoFormat("{0} {1}", obj.Type, obj.Name)
					End If
				End If
			Next
			pass += 1
		End While
	End Sub

	Private Shared Sub LogMissingOrigins(ByVal objs As List(Of DbxObject), ByVal install As Boolean)
		objs = objs.OrderBy(Function(o) o.Type).ThenBy(Function(o) o.Name).ToList()
		For Each obj In objs
			' Install tasks are checked only when requested, while upgrade tasks are always
			' checked.
			If (install AndAlso obj.InstallTask.Origin Is Nothing) Then
				Log.InfoFormat("{0} {1} (install)", obj.Type, obj.Name)
			End If
			For Each task In obj.UpgradeTasks
				If (task.Origin Is Nothing) Then
					Log.InfoFormat("{0} {1} (upgrade v{2})", obj.Type, obj.Name, task.Version)
				End If
			Next
		Next
	End Sub
End Class
