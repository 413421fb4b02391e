' Stand-in for the product's persistent classes, written from the tool's callers; mapped to the
' tool's tables in Mappings.hbm.xml.
Imports NHibernate.Criterion
Imports ProspectDirector.Core.Canvas
Imports ProspectDirector.Core.Forms

Namespace ProspectDirector.Core.Canvas
	''' <summary>
	''' A canvas document, stored in [dbo].[Canvas_Document] as its type and XML content.
	''' </summary>
	Public Class CanvasDocument : Inherits PersistableBase(Of CanvasDocument, Guid)
		Public Property Type As CanvasType
		Private Xml As String
		Private _Content As DocumentContent

		Public Sub New()
			ID = Guid.NewGuid()
		End Sub

		Public Property Content As DocumentContent
			Get
				If _Content Is Nothing AndAlso Not String.IsNullOrWhiteSpace(Xml) Then
					_Content = DocumentContent.ToObject(Xml)
				End If
				Return _Content
			End Get
			Set
				_Content = Value
				Xml = If(Value Is Nothing, Nothing, DocumentContent.ToXML(Value))
			End Set
		End Property

		''' <summary>
		''' Replaces the content with the default form of the document's type.
		''' </summary>
		Public Sub ImportDefaultForm()
			Import($"DefaultForm.{Type}.xml")
		End Sub

		Public Sub ImportDefaultForm_File()
			Import("DefaultForm.Form_Data_File.xml")
		End Sub

		Private Sub Import(resource As String)
			Content = DocumentContent.ToObject(Jade.Core.Internals.ResourceLoader.GetContent(GetType(CanvasDocument), resource))
		End Sub

		''' <summary>
		''' Content changed in place is written back before saving.
		''' </summary>
		Public Overrides Sub Persist()
			Content = Content
			MyBase.Persist()
		End Sub
	End Class
End Namespace

Namespace ProspectDirector.Core.Forms
	Public Class FormType : Inherits PersistableBase(Of FormType, Int32)
		Public Property CustomID As String

		Friend Shared Function Find(customID As String) As FormType
			Return CurrentSession.Session.CreateCriteria(Of FormType)().Add(Restrictions.Eq("CustomID", customID)).UniqueResult(Of FormType)()
		End Function
	End Class

	''' <summary>
	''' A form of [dbo].[Form]: its type and, for canvas forms, its document.
	''' </summary>
	Public Class Form : Inherits PersistableBase(Of Form, Int32)
		Public Property FormType As FormType
		Public Property Document As CanvasDocument
	End Class
End Namespace

Namespace ProspectDirector.Core.Explorer
	Public Class EntityType : Inherits PersistableBase(Of EntityType, Int32)
		Public Property Name As String
	End Class

	''' <summary>
	''' An explorer folder of [dbo].[Explorer_Folder] with the form its entities open in.
	''' </summary>
	Public Class ExplorerFolder : Inherits PersistableBase(Of ExplorerFolder, Int32)
		Public Property Name As String
		Public Property EntityType As EntityType
		Public Property Form As Form
	End Class
End Namespace

Namespace ProspectDirector.Services.Canvas
	Public Class CanvasForm : Inherits Form
		''' <summary>
		''' A new form of the canvas form type holding a new, empty form document.
		''' </summary>
		Public Shared Function Create() As CanvasForm
			Return New CanvasForm With {
				.FormType = Core.Forms.FormType.Find("canvas"),
				.Document = New CanvasDocument With {.Type = CanvasType.Form, .Content = New DocumentContent()}
			}
		End Function

		Public Overrides Sub Persist()
			Document.Persist()
			MyBase.Persist()
		End Sub
	End Class
End Namespace
