' Stand-in for the Jade data entities, written from the tool's callers.
Namespace Jade.Data.Entities
	''' <summary>
	''' A property data extension, stored in [dbo].[Extension].
	''' </summary>
	Public Class Extension : Inherits PersistableBase(Of Extension, Int32)
		Public Property Name As String

		Public Shared Function List(cacheable As Boolean) As IList(Of Extension)
			Return CurrentSession.Session.CreateCriteria(Of Extension)().SetCacheable(cacheable).List(Of Extension)()
		End Function
	End Class
End Namespace
