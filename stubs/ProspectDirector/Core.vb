' Stand-in for the product's core library, written from the tool's callers.
Imports System.Runtime.CompilerServices
Imports NHibernate.Criterion

Namespace ProspectDirector.Core
	''' <summary>
	''' Product name and versions, read from the entry assembly: its product, its file version
	''' and its assembly version (the base version).
	''' </summary>
	Public NotInheritable Class Application
		Private Shared ReadOnly Entry As Assembly = Assembly.GetEntryAssembly()

		Public Shared Function GetProductName() As String
			Return Entry.GetCustomAttribute(Of AssemblyProductAttribute)().Product
		End Function

		Public Shared Function GetVersion() As Version
			Return New Version(Entry.GetCustomAttribute(Of AssemblyFileVersionAttribute)().Version)
		End Function

		Public Shared Function GetBaseVersion() As Version
			Return Entry.GetName().Version
		End Function
	End Class
End Namespace

Namespace ProspectDirector.Core.Reports
	Public Class ReportException : Inherits Exception
		Public Sub New(message As String)
			MyBase.New(message)
		End Sub
	End Class
End Namespace

Namespace ProspectDirector.Core.Queries
	Public NotInheritable Class QueryConfiguration
		''' <summary>
		''' The query engine is not part of this stand-in: the tool runs no product query, so
		''' there is nothing to configure.
		''' </summary>
		Public Shared Sub Init()
		End Sub
	End Class
End Namespace

Namespace ProspectDirector.Core.Extensions
	Public Module ExtensionMethods
		''' <summary>
		''' The extension's data table, e.g. [dbo].[PDE_Project], or dbo.PDE_Project unquoted.
		''' </summary>
		<Extension>
		Public Function GetTableName(x As Jade.Data.Entities.Extension, quoted As Boolean) As String
			Return If(quoted, $"[dbo].[PDE_{x.Name}]", $"dbo.PDE_{x.Name}")
		End Function
	End Module
End Namespace

Namespace ProspectDirector.Core.Objects
	''' <summary>
	''' The recorded version and history of one database object, stored in [dbo].[Object].
	''' </summary>
	Public Class ObjectInfo : Inherits PersistableBase(Of ObjectInfo, Int32)
		Public Property Type As String
		Public Property Name As String
		Public Property Version As Int32
		Private History As String

		Protected Sub New()
		End Sub

		Public Sub New(type As String, name As String)
			Me.Type = type
			Me.Name = name
		End Sub

		Public Sub AddInstallEntry(version As Int32)
			Me.Version = version
			AddEntry(<Install version=<%= version %>/>)
		End Sub

		Public Sub AddUpgradeEntry(version As Int32)
			Me.Version = version
			AddEntry(<Upgrade version=<%= version %>/>)
		End Sub

		Public Sub AddRenameEntry()
			AddEntry(<Rename name=<%= Name %>/>)
		End Sub

		Private Sub AddEntry(entry As XElement)
			Dim doc = If(History Is Nothing, <History/>, XElement.Parse(History))
			entry.SetAttributeValue("date", DateTime.Now.ToString("s"))
			doc.Add(entry)
			History = doc.ToString(SaveOptions.DisableFormatting)
			' Also attaches a record that an earlier session loaded, so the change is saved when
			' the current transaction commits.
			Persist()
		End Sub

		''' <summary>
		''' Nothing when no object of that name is recorded.
		''' </summary>
		Public Overloads Shared Function Load(name As String) As ObjectInfo
			Return CurrentSession.Session.CreateCriteria(Of ObjectInfo)().Add(Restrictions.Eq("Name", name)).UniqueResult(Of ObjectInfo)()
		End Function

		Public Shared Function LoadInfoMap() As ObjectInfoMap
			Dim map As New ObjectInfoMap()
			For Each info In CurrentSession.Session.CreateCriteria(Of ObjectInfo)().List(Of ObjectInfo)()
				map(info.Name) = info
			Next
			Return map
		End Function
	End Class

	Public Class ObjectInfoMap : Inherits Dictionary(Of String, ObjectInfo)
		Public Sub New()
			MyBase.New(StringComparer.OrdinalIgnoreCase)
		End Sub
	End Class
End Namespace

Namespace ProspectDirector.Core.Rules
	''' <summary>
	''' Registered renames and additions, applied in order to every element of a rule script.
	''' </summary>
	Public Class RulesUpdater
		Private ReadOnly Changes As New List(Of Action(Of XElement))

		Public Sub Rename(element As String, newName As String)
			Changes.Add(Sub(e)
							If e.Name.LocalName = element Then e.Name = e.Name.Namespace + newName
						End Sub)
		End Sub

		Public Sub RenameLocal(element As String, oldChild As String, newChild As String)
			Changes.Add(Sub(e)
							If e.Name.LocalName <> element Then Return
							For Each c In e.Elements().Where(Function(x) x.Name.LocalName = oldChild)
								c.Name = c.Name.Namespace + newChild
							Next
						End Sub)
		End Sub

		Public Sub RenameAttribute(element As String, oldName As String, newName As String)
			Changes.Add(Sub(e)
							Dim a = e.Attribute(oldName)
							If e.Name.LocalName = element AndAlso a IsNot Nothing Then
								a.Remove()
								e.SetAttributeValue(newName, a.Value)
							End If
						End Sub)
		End Sub

		Public Sub AddMissingAttribute(element As String, attribute As String, value As String)
			Changes.Add(Sub(e)
							If e.Name.LocalName = element AndAlso e.Attribute(attribute) Is Nothing Then e.SetAttributeValue(attribute, value)
						End Sub)
		End Sub

		''' <summary>
		''' Text that is not XML throws.
		''' </summary>
		Public Function Update(xml As String) As String
			Dim doc = XDocument.Parse(xml)
			For Each change In Changes
				For Each e In doc.Descendants().ToList()
					change(e)
				Next
			Next
			Return doc.ToString()
		End Function
	End Class

	''' <summary>
	''' A rule script, stored in [dbo].[Rule_Script].
	''' </summary>
	Public Class RuleScript : Inherits PersistableBase(Of RuleScript, Guid)
		Public Property Name As String
		Private Content As String

		Public Function GetStringContent() As String
			Return Content
		End Function

		Public Sub SetStringContent(text As String)
			Content = text
		End Sub

		Public Shared Function List() As IList(Of RuleScript)
			Return CurrentSession.Session.CreateCriteria(Of RuleScript)().List(Of RuleScript)()
		End Function
	End Class
End Namespace

Namespace ProspectDirector.Core.Settings
	Public NotInheritable Class AppSettings
		''' <summary>
		''' An integer of the appSettings in the executable's .config file, or defaultValue.
		''' </summary>
		Public Shared Function GetInteger(key As String, defaultValue As Integer) As Integer
			Dim file = Path.Combine(AppContext.BaseDirectory, Assembly.GetEntryAssembly().GetName().Name & ".dll.config")
			Dim value As Integer
			If IO.File.Exists(file) AndAlso Integer.TryParse(XDocument.Load(file).Descendants("add").FirstOrDefault(Function(e) e.@key = key)?.@value, value) Then
				Return value
			End If
			Return defaultValue
		End Function
	End Class

	Public NotInheritable Class SystemSetting
		Private Shared ReadOnly Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

		''' <summary>
		''' Loads the settings of [dbo].[System_Setting].
		''' </summary>
		Public Shared Sub Init()
			Values.Clear()
			For Each row As Object() In CurrentSession.Session.CreateSQLQuery("SELECT [SettingID], COALESCE([CurrentValue], [DefaultValue]) FROM [dbo].[System_Setting]").List()
				Values(CStr(row(0))) = TryCast(row(1), String)
			Next
		End Sub
	End Class

	<DataContract(Namespace:="http://schemas.vendor.example/v5.2/Core", Name:="LoginTheme")>
	Public NotInheritable Class LoginTheme
		<DataMember(Order:=1)>
		Public Property BackgroundColor As String = "#FFFFFF"
		<DataMember(Order:=2)>
		Public Property BackgroundImage As String
		<DataMember(Order:=3)>
		Public Property TextColor As String = "#000000"
	End Class
End Namespace
