' Console entry point. It parses the command line and, unless nocd is given, sets the working
' directory to the executable's folder. It then configures logging with the chosen log file and
' either shows the embedded usage text or runs DBX.Execute, followed by an optional pause. It also
' exposes version helpers for the other classes.
Imports System.IO
Imports System.Reflection
Imports Jade.Core.CLI
Imports Jade.Core.Internals
Imports Jade.Logging

Friend Module Main
	Friend ReadOnly Log As ILog = LogManager.GetLogger(Of DBX)()
	Friend ReadOnly LogConsole As ILog = LogManager.GetLogger("Console")
	Friend ReadOnly LogFile As ILog = LogManager.GetLogger(NameOf(LogFile))

	Public Sub Main()
		Dim p As New YACLParser()

		If Not p("nocd") Then
			Dim f = Assembly.GetExecutingAssembly().Location
			' Changing to the executable's folder makes relative paths, such as the default log
			' path, resolve there.
			Dim dir = Path.GetDirectoryName(Path.GetFullPath(f))
			Environment.CurrentDirectory = dir
		End If

		' The property is set before Configure so the logging configuration can use it. The
		' default is logs\log.txt.
		LogConfigurator.SetProperty(NameOf(LogFile), p.GetString("log", "logs\log.txt"))
		LogConfigurator.Configure()

		If Not p("nologo") Then
			Console.WriteLine()
			Log.InfoFormat("{0} Database Tool v{1}", GetProductName(), GetVersion())
		End If

		If p("?") OrElse p("help") Then
			ShowUsage()
		Else
			DBX.Execute(p)

			Dim q As Boolean = p("q")
			' The pause happens only when neither q nor np is given.
			Dim pause As Boolean = Not p("np")

			If Not q AndAlso pause Then
				Command.Pause(Nothing)
			End If
		End If
	End Sub

	Friend Function GetProductName() As String
		Return Core.Application.GetProductName()
	End Function

	Friend Function GetVersion() As Version
		Return Core.Application.GetVersion()
	End Function

	Friend Function GetBaseVersion() As Version
		Return Core.Application.GetBaseVersion()
	End Function

	Friend Function GetMaxVersion() As Version
		Dim ver = GetVersion()
		Return New Version(ver.Major, ver.Minor, ver.Build + 1, 0)
	End Function

	Friend Function ToVersion(str As String) As Version
		' Parts missing from the string come back as -1 and are clamped to 0, so "5.2" gives
		' 5.2.0.0.
		Dim ver = New Version(str)

		Dim build As Int32 = If(ver.Build < 0, 0, ver.Build)
		Dim revision As Int32 = If(ver.Revision < 0, 0, ver.Revision)

		Return New Version(ver.Major, ver.Minor, build, revision)
	End Function

	Private Sub ShowUsage()
		Dim usage As String = ResourceLoader.GetContent(GetType(Main), "Usage.txt")

		Console.WriteLine()
		Console.WriteLine(usage.Trim())
	End Sub

	Private Sub References()
		Dim re = New Core.Reports.ReportException(String.Empty)
	End Sub
End Module
