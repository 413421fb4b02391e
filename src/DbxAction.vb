' Represents one step of a task, either literal SQL taken from the element's text or an instance
' of the class named in its class attribute. Execute prefers the class instance, otherwise runs
' the SQL through the DAL, and does nothing when neither is present.
Imports Jade.Data
Imports ProspectDirector.Core.Objects

Friend Interface IDbxAction
	Sub Execute(ByVal dal As DAL, ByVal name As String)
End Interface

Friend NotInheritable Class DbxAction
	Private ReadOnly Action As IDbxAction
	Private ReadOnly SQL As String

	Friend Sub New(ByVal e As XElement)
		If (String.IsNullOrWhiteSpace(e.@<class>)) Then
			SQL = e.Value
		Else
			' Unknown class names throw here. The type needs a parameterless instance constructor,
			' which may be public or non-public.
			Dim c = Type.GetType(e.@<class>.Trim(), throwOnError:=True).GetConstructor(System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance, Nothing, Type.EmptyTypes, Nothing)
			Action = CType(c.Invoke(New Object() {}), IDbxAction)
		End If
	End Sub

	Friend Sub Execute(ByVal dal As DAL, ByVal name As String)
		If (Action IsNot Nothing) Then
			Action.Execute(dal, name)
		ElseIf Not String.IsNullOrWhiteSpace(SQL) Then
			dal.ExecuteScript(name, SQL)
		End If
	End Sub
End Class
