' Stand-in for the Jade command-line library, written from the tool's callers.
Imports System.Data.Common
Imports Jade.Logging

Namespace Jade.Core.CLI
	''' <summary>
	''' Reads the process's command line: switches are /name or /name:value, names ignore case.
	''' </summary>
	Public Class YACLParser
		Private ReadOnly Switches As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

		Public Sub New()
			For Each arg In Environment.GetCommandLineArgs().Skip(1)
				If arg.Length > 1 AndAlso arg(0) = "/"c Then
					Dim i = arg.IndexOf(":"c)
					If i < 0 Then
						Switches(arg.Substring(1)) = Nothing
					Else
						Switches(arg.Substring(1, i - 1)) = arg.Substring(i + 1)
					End If
				End If
			Next
		End Sub

		Default Public ReadOnly Property Item(name As String) As Boolean
			Get
				Return Switches.ContainsKey(name)
			End Get
		End Property

		Public Function GetString(name As String, defaultValue As String) As String
			Dim value As String = Nothing
			If Switches.TryGetValue(name, value) AndAlso value IsNot Nothing Then
				Return value
			End If
			Return defaultValue
		End Function
	End Class

	''' <summary>
	''' Console questions; answers may be typed or piped, and the end of input counts as no.
	''' </summary>
	Public NotInheritable Class Command
		Public Shared Sub Pause(message As String)
			Console.WriteLine()
			Console.Write(If(message, "Press any key to continue . . . "))
			If Console.IsInputRedirected Then
				Console.In.ReadLine()
			Else
				Console.ReadKey(True)
			End If
			Console.WriteLine()
		End Sub

		Public Shared Function Confirm() As Boolean
			Dim answer = Console.In.ReadLine()
			If answer Is Nothing Then
				Console.WriteLine()
				Return False
			End If
			answer = answer.Trim()
			Return answer.Equals("y", StringComparison.OrdinalIgnoreCase) OrElse answer.Equals("yes", StringComparison.OrdinalIgnoreCase)
		End Function
	End Class

	''' <summary>
	''' Builds SQL Server connection strings from /server:, /db:, /user: and /pwd:. Without
	''' /user: the connection uses Windows authentication.
	''' </summary>
	Public Class ConnectionStringBuilder
		Private ReadOnly ApplicationName As String
		Private Server As String
		Private Password As String
		Public Property DatabaseName As String
		Public Property UserName As String

		Public ReadOnly Property WindowsAuth As Boolean
			Get
				Return UserName Is Nothing
			End Get
		End Property

		Public Sub New(name As String)
			ApplicationName = name
		End Sub

		Public Sub Init(clp As YACLParser, defaultDatabase As String)
			Server = clp.GetString("server", "localhost")
			DatabaseName = clp.GetString("db", defaultDatabase)
			UserName = clp.GetString("user", Nothing)
			Password = clp.GetString("pwd", Nothing)
		End Sub

		Public Sub Prompt()
			Console.WriteLine()
			Server = Ask("Server", Server)
			DatabaseName = Ask("Database", DatabaseName)
		End Sub

		Private Shared Function Ask(label As String, value As String) As String
			Console.Write("{0} [{1}]: ", label, value)
			Dim answer = Console.In.ReadLine()
			Return If(String.IsNullOrWhiteSpace(answer), value, answer.Trim())
		End Function

		Public Sub LogInfo(log As ILog)
			Console.WriteLine()
			log.InfoFormat("Server: {0}", Server)
			log.InfoFormat("Database: {0}", DatabaseName)
			log.InfoFormat("Login: {0}", If(WindowsAuth, "Windows Authentication", UserName))
		End Sub

		''' <summary>
		''' Nothing gives the chosen database; any other name, such as "master", that database.
		''' </summary>
		Public Function GetConnectionString(database As String) As String
			Dim b As New DbConnectionStringBuilder()
			b("Data Source") = Server
			b("Initial Catalog") = If(database, DatabaseName)
			b("Application Name") = ApplicationName
			If WindowsAuth Then
				b("Integrated Security") = True
			Else
				b("User ID") = UserName
				b("Password") = Password
			End If
			Return b.ConnectionString
		End Function
	End Class
End Namespace
