' Stand-in for the Jade core library, written from the tool's callers.
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization
Imports System.Security.Principal
Imports System.Threading
Imports System.Xml

Namespace Jade.Core.Internals
	Public NotInheritable Class ResourceLoader
		''' <summary>
		''' The embedded resource of the type's assembly named name (or name under the type's
		''' namespace); a missing one throws naming it.
		''' </summary>
		Public Shared Function GetStream(type As Type, name As String) As Stream
			Dim asm = type.Assembly
			Dim s = If(asm.GetManifestResourceStream(name), asm.GetManifestResourceStream(type.Namespace & "." & name))
			If s Is Nothing Then
				Throw New FileNotFoundException($"Resource not found: {name}", name)
			End If
			Return s
		End Function

		Public Shared Function GetContent(type As Type, name As String) As String
			Using r As New StreamReader(GetStream(type, name))
				Return r.ReadToEnd()
			End Using
		End Function
	End Class

	Public NotInheritable Class AssemblyLoader
		''' <summary>
		''' Loads the product's assemblies that lie beside the executable.
		''' </summary>
		Public Shared Sub Init()
			For Each f In Directory.GetFiles(AppContext.BaseDirectory, "ProspectDirector.*.dll")
				Assembly.LoadFrom(f)
			Next
		End Sub
	End Class

	Public NotInheritable Class ContractSerializer
		Public Shared Function ToObject(Of T)(xml As String) As T
			Using r = XmlReader.Create(New StringReader(xml))
				Return DirectCast(New DataContractSerializer(GetType(T)).ReadObject(r), T)
			End Using
		End Function

		Public Shared Function ToXML(obj As Object, indent As Boolean) As String
			Dim sb As New Text.StringBuilder()
			Using w = XmlWriter.Create(sb, New XmlWriterSettings With {.OmitXmlDeclaration = True, .Indent = indent})
				Call New DataContractSerializer(obj.GetType()).WriteObject(w, obj)
			End Using
			Return sb.ToString()
		End Function
	End Class
End Namespace

Namespace Jade.Core.Security
	Public NotInheritable Class CurrentUser
		''' <summary>
		''' The thread acts as the built-in System user.
		''' </summary>
		Public Shared Sub System()
			Thread.CurrentPrincipal = New GenericPrincipal(New GenericIdentity("System"), Array.Empty(Of String)())
		End Sub
	End Class
End Namespace

Namespace Jade.Core.Extensions
	Public Module CoreExtensions
		<Extension>
		Public Function ToEnum(Of T As Structure)(value As String, ignoreCase As Boolean) As T
			Return CType([Enum].Parse(GetType(T), value, ignoreCase), T)
		End Function

		<Extension>
		Public Function Format(doc As XDocument, indent As Boolean) As String
			Return doc.ToString(If(indent, SaveOptions.None, SaveOptions.DisableFormatting))
		End Function
	End Module
End Namespace
