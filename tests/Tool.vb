Imports System.Diagnostics
Imports <xmlns:c="http://schemas.vendor.example/v6.0.0/canvas">

''' <summary>
''' Runs the built tool as a user does, against a fresh SQL Server stand-in folder for this test
''' run; every test takes servers of its own in it.
''' </summary>
Friend Module Tool
	Friend ReadOnly StandInDir As String = CreateStandInDir()
	Friend ReadOnly ToolDir As String = FindToolDir()
	Private ReadOnly Template As New Lazy(Of String)(AddressOf InstallTemplate)

	Private Function CreateStandInDir() As String
		Dim dir = Path.Combine(Path.GetTempPath(), "pddbx-tests", Guid.NewGuid().ToString("N"))
		Directory.CreateDirectory(dir)
		Environment.SetEnvironmentVariable("SQLSERVER_STANDIN_DIR", dir)
		Return dir
	End Function

	''' <summary>
	''' The tool's output folder of the same configuration: tests/bin/C/F becomes src/bin/C/F.
	''' </summary>
	Private Function FindToolDir() As String
		Dim dir = AppContext.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)
		Dim tfm = Path.GetFileName(dir)
		Dim config = Path.GetFileName(Path.GetDirectoryName(dir))
		Return Path.GetFullPath(Path.Combine(dir, "..", "..", "..", "..", "src", "bin", config, tfm))
	End Function

	Friend Function Run(args As String, Optional input As String = "", Optional toolDir As String = Nothing, Optional workDir As String = Nothing) As (Code As Integer, Output As String)
		Dim dll = Path.Combine(If(toolDir, Tool.ToolDir), "ProspectDirectorToolsPDDBX.dll")
		Dim psi As New ProcessStartInfo("dotnet", $"""{dll}"" {args}") With {
			.RedirectStandardInput = True,
			.RedirectStandardOutput = True,
			.RedirectStandardError = True,
			.WorkingDirectory = If(workDir, StandInDir)
		}
		psi.Environment("SQLSERVER_STANDIN_DIR") = StandInDir
		Using p = Process.Start(psi)
			p.StandardInput.Write(input)
			p.StandardInput.Close()
			Dim err = p.StandardError.ReadToEndAsync()
			Dim out = p.StandardOutput.ReadToEnd()
			p.WaitForExit()
			Return (p.ExitCode, out & err.Result)
		End Using
	End Function

	Friend Function NewServer() As String
		Return "s" & Guid.NewGuid().ToString("N").Substring(0, 10)
	End Function

	Private Function InstallTemplate() As String
		Dim server = NewServer()
		Dim r = Run($"/q /server:{server} /db:demo")
		Assert.True(r.Code = 0, r.Output)
		Return server
	End Function

	''' <summary>
	''' A new server holding an installed database [demo] (a copy of one installed by the tool).
	''' </summary>
	Friend Function Installed() As String
		Dim server = NewServer()
		CopyFolder(Path.Combine(StandInDir, Template.Value), Path.Combine(StandInDir, server))
		Return server
	End Function

	Friend Sub CopyFolder(source As String, target As String)
		For Each f In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
			Dim t = Path.Combine(target, Path.GetRelativePath(source, f))
			Directory.CreateDirectory(Path.GetDirectoryName(t))
			File.Copy(f, t)
		Next
	End Sub

	Friend Sub AssertInOrder(output As String, ParamArray texts() As String)
		Dim at = 0
		For Each t In texts
			Dim i = output.IndexOf(t, at, StringComparison.Ordinal)
			Assert.True(i >= 0, $"'{t}' missing or out of order in:{vbLf}{output}")
			at = i + t.Length
		Next
	End Sub

	''' <summary>
	''' Runs a batch on the stand-in and returns its first value.
	''' </summary>
	Friend Function Sql(server As String, sqlText As String, ParamArray args() As Object) As Object
		Using con As New SqlConnection($"Data Source={server};Initial Catalog=demo")
			con.Open()
			Using cmd As New SqlCommand(sqlText, con)
				For i = 0 To args.Length - 1
					cmd.Parameters.Add(New SqlParameter($"@p{i}", args(i)))
				Next
				Return cmd.ExecuteScalar()
			End Using
		End Using
	End Function

	Friend Function Document(server As String, documentId As Object) As XElement
		Return XElement.Parse(CStr(Sql(server, "SELECT [Content] FROM [dbo].[Canvas_Document] WHERE [DocumentID] = @p0", documentId)))
	End Function

	''' <summary>
	''' The value of a canvas element's attribute entry.
	''' </summary>
	Friend Function Attr(e As XElement, key As String) As String
		Return e.<c:Attributes>.<c:Attribute>.Single(Function(a) a.<c:Key>.Value = key).<c:Value>.Value
	End Function

	''' <summary>
	''' Sets the database back to the oldest version the tool upgrades, with one object's recorded
	''' version lowered.
	''' </summary>
	Friend Sub SetBack(server As String, name As String, version As Integer)
		Sql(server, "UPDATE [dbo].[System_Setting] SET [CurrentValue] = NULL, [DefaultValue] = '5.3.0.80' WHERE [SettingID] = 'database.version';
UPDATE [dbo].[Object] SET [Version] = @p1 WHERE [Name] = @p0;", name, version)
	End Sub
End Module
