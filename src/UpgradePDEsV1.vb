' Reports, for each property data extension table, every entity that has more than one row. It
' changes nothing. Execute lists the extensions inside a transaction. For each extension table,
' GetEntityInfo groups rows by EntityID and keeps groups above one row, and GetEntityName looks up
' the entity's name for the log line.
Imports System.Text
Imports Jade.Data
Imports Jade.Data.Entities
Imports ProspectDirector.Core.Extensions

Friend NotInheritable Class UpgradePDEsV1 : Implements IDbxAction
	Public Sub Execute(dal As DAL, objName As String) Implements IDbxAction.Execute
		Main.Log.Info("Upgrading property data extensions ...")

		Using New CoreTransaction()
			Dim xs As IEnumerable(Of [Extension]) = [Extension].List(False)

			For Each x In xs
				' The table name from the extension is placed directly into the SQL text in
				' GetEntityInfo.
				Dim tableName As String = x.GetTableName(False)

				Dim infos = GetEntityInfo(dal, tableName)

				For Each info In infos
					Dim name = GetEntityName(dal, info.EntityID)

					Main.Log.InfoFormat("Found {0} rows in {1} for {2} (ID={3})", info.RowCount, x.Name, name, info.EntityID)
				Next
			Next
		End Using
	End Sub

	Private Function GetEntityInfo(dal As DAL, tableName As String) As List(Of EntityInfo)
		Dim infos As New List(Of EntityInfo)

		Dim sql As New StringBuilder()

		sql.AppendLine("SELECT [EntityID], COUNT(*)")
		sql.Append("FROM ").AppendLine(tableName)
		sql.AppendLine("GROUP BY [EntityID]")
		' Only entities with two or more rows are returned. A table with one row per entity yields
		' an empty list and logs nothing.
		sql.AppendLine("HAVING COUNT(*) > 1")

		Using conn = dal.CreateConnection()
			conn.Open()

			Using cmd = dal.CreateCommand(conn, sql.ToString())
				Using reader = cmd.ExecuteReader()
					While reader.Read()
						Dim info As New EntityInfo()
						info.EntityID = reader.GetInt32(0)
						info.RowCount = reader.GetInt32(1)
						infos.Add(info)
					End While
				End Using
			End Using

			conn.Close()
		End Using

		Return infos
	End Function

	Private Function GetEntityName(dal As DAL, entID As Int32) As String
		Const SQL As String = "
SELECT [Name] FROM [dbo].[Entity] WHERE [EntityID] = @entID
"

		' When no entity matches, the scalar result is converted with CStr, so no name is found.
		Return CStr(dal.ExecuteScalar(SQL, New SqlClient.SqlParameter With {
			.ParameterName = "@entID",
			.Value = entID
		}))
	End Function

	Private NotInheritable Class EntityInfo
		Friend EntityID As Int32
		Friend RowCount As Int32
	End Class
End Class
