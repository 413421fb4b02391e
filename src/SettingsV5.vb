' Copies the login colors and image stored inside the framework theme setting into the separate
' login theme setting. LoadFrameworkTheme reads the framework theme XML and deserializes it
' through the nested data contract classes. Execute copies the three login fields into a new
' LoginTheme, and SaveLoginTheme serializes it and overwrites the login theme row. When no usable
' framework theme is stored, nothing is written.
Imports System.Runtime.Serialization
Imports Jade.Core.Internals
Imports Jade.Logging
Imports ProspectDirector.Core.Settings

Friend NotInheritable Class SettingsV5 : Implements IDbxAction
	''' <summary>
	''' The contract namespace and names below must match the XML stored in the setting for it to
	''' map onto these classes.
	''' </summary>
	Private Const CoreNamespace As String = "http://schemas.vendor.example/v5.2/Core"
	Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of SettingsV5)()

	Public Sub Execute(dal As DAL, name As String) Implements IDbxAction.Execute
		Dim frameworkTheme = LoadFrameworkTheme(dal)
		If frameworkTheme Is Nothing Then
			Return
		End If

		Dim loginTheme As New LoginTheme()
		loginTheme.BackgroundColor = frameworkTheme.Login.BackgroundColor
		loginTheme.BackgroundImage = frameworkTheme.Login.BackgroundImage
		loginTheme.TextColor = frameworkTheme.Login.TextColor
		SaveLoginTheme(dal, loginTheme)
	End Sub

	Private Function LoadFrameworkTheme(dal As DAL) As FrameworkTheme
		Const SQL As String = "
SELECT [CurrentValue]
FROM [dbo].[System_Setting]
WHERE [SettingID] = 'web.ui.framework.theme';
"

		Dim obj As FrameworkTheme = Nothing

		Using conn = dal.CreateConnection()
			conn.Open()

			Using cmd = dal.CreateCommand(conn, SQL.Trim())
				Using reader = cmd.ExecuteReader()
					' Null and whitespace-only values are skipped. If several rows qualify, the
					' last one read wins.
					While reader.Read()
						If reader.IsDBNull(0) Then
							Continue While
						End If

						Dim str As String = reader.GetString(0)

						If String.IsNullOrWhiteSpace(str) Then
							Continue While
						End If

						obj = ContractSerializer.ToObject(Of FrameworkTheme)(str)
					End While
				End Using
			End Using

			conn.Close()
		End Using

		Return obj
	End Function

	Private Sub SaveLoginTheme(dal As DAL, obj As LoginTheme)
		Const UPDATE As String = "
UPDATE [dbo].[System_Setting]
SET [CurrentValue] = @xml
WHERE [SettingID] = 'web.ui.login.theme';
"

		' The UPDATE affects zero rows when the login theme setting row does not exist; no row is
		' inserted.
		Dim xml As String = ContractSerializer.ToXML(obj, False)

		Using conn = dal.CreateConnection()
			conn.Open()
			dal.ExecuteNonQuery(conn, UPDATE.Trim(), New SqlClient.SqlParameter("@xml", xml))
			conn.Close()
		End Using
	End Sub

	''' <summary>
	''' This contract describes only the shape of the stored framework theme. The UI part is
	''' deserialized but not used by this action.
	''' </summary>
	<DataContract(Namespace:=CoreNamespace, Name:="FrameworkTheme")>
	Public NotInheritable Class FrameworkTheme
		<DataMember(Order:=1)>
		Public Property Login As New LoginTheme()

		<DataMember(Order:=2)>
		Public Property UI As New UITheme()

		<DataContract(Namespace:=CoreNamespace)>
		Public NotInheritable Class LoginTheme
			<DataMember(Order:=1)>
			Public Property BackgroundColor As String = "#FFFFFF"

			<DataMember(Order:=2)>
			Public Property BackgroundImage As String

			<DataMember(Order:=3)>
			Public Property TextColor As String = "#000000"
		End Class

		<DataContract(Namespace:=CoreNamespace)>
		Public NotInheritable Class UITheme
			<DataMember(Order:=1)>
			Public Property BackgroundColor As String = "#007ACC"

			<DataMember(Order:=2)>
			Public Property TextColor As String = "#FFFFFF"
		End Class
	End Class
End Class
