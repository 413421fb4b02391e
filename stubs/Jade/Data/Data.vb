' Stand-in for the Jade data library, written from the tool's callers: sessions and
' transactions over NHibernate, on the System.Data.SqlClient classes.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports NHibernate
Imports NHibernate.Cfg
Imports NHibernate.Context
Imports NHibernate.Dialect

Namespace Jade.Data
	Public NotInheritable Class SessionManager
		Private Shared Factory As ISessionFactory

		''' <summary>
		''' Maps the persistent classes of every loaded assembly that embeds *.hbm.xml mappings.
		''' </summary>
		Public Shared Sub InitFactory(connectionString As String)
			Dim cfg As New Configuration()
			cfg.SetProperty(NHibernate.Cfg.Environment.Dialect, GetType(MsSql2008Dialect).AssemblyQualifiedName)
			cfg.SetProperty(NHibernate.Cfg.Environment.ConnectionDriver, GetType(SqlClientDriver).AssemblyQualifiedName)
			cfg.SetProperty(NHibernate.Cfg.Environment.ConnectionString, connectionString)
			cfg.SetProperty(NHibernate.Cfg.Environment.Hbm2ddlKeyWords, "none")
			cfg.SetProperty(NHibernate.Cfg.Environment.CurrentSessionContextClass, "thread_static")
			For Each asm In AppDomain.CurrentDomain.GetAssemblies()
				If Not asm.IsDynamic AndAlso asm.GetManifestResourceNames().Any(Function(n) n.EndsWith(".hbm.xml")) Then
					cfg.AddAssembly(asm)
				End If
			Next
			Factory = cfg.BuildSessionFactory()
		End Sub

		Public Shared Sub CloseFactory()
			If Factory IsNot Nothing Then
				Unbind()
				Factory.Close()
				Factory = Nothing
			End If
		End Sub

		''' <summary>
		''' Replaces the current session with a new one, dropping whatever the old one held.
		''' </summary>
		Public Shared Sub RebindSession()
			Unbind()
			Bind()
		End Sub

		Friend Shared Sub Bind()
			CurrentSessionContext.Bind(Factory.OpenSession())
		End Sub

		Friend Shared Sub Unbind()
			CurrentSessionContext.Unbind(Factory)?.Dispose()
		End Sub

		Friend Shared Function GetCurrentSession() As ISession
			Return Factory.GetCurrentSession()
		End Function
	End Class

	''' <summary>
	''' Binds a session as the current one for its block.
	''' </summary>
	Public NotInheritable Class CoreSession : Implements IDisposable
		Public Sub New()
			SessionManager.Bind()
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			SessionManager.Unbind()
		End Sub
	End Class

	''' <summary>
	''' A transaction on the current session: committed when its block ends, rolled back when the
	''' block ends by an exception.
	''' </summary>
	Public NotInheritable Class CoreTransaction : Implements IDisposable
		Private ReadOnly Tx As ITransaction = CurrentSession.Session.BeginTransaction()

		Public Sub Dispose() Implements IDisposable.Dispose
			Using Tx
				If Marshal.GetExceptionPointers() <> IntPtr.Zero Then
					Tx.Rollback()
				Else
					Tx.Commit()
				End If
			End Using
		End Sub
	End Class

	Public NotInheritable Class CurrentSession
		Friend Shared ReadOnly Property Session As ISession
			Get
				Return SessionManager.GetCurrentSession()
			End Get
		End Property

		Public Shared Sub Delete(obj As Object)
			Session.Delete(obj)
		End Sub

		Public Shared Sub Flush()
			Session.Flush()
		End Sub

		Public Shared Function CreateSQLQuery(sql As String, cacheable As Boolean) As IQuery
			Return Session.CreateSQLQuery(sql).SetCacheable(cacheable)
		End Function
	End Class

	Public MustInherit Class PersistableBase(Of T As Class, TId)
		Public Property ID As TId

		Public Shared Function Load(id As TId) As T
			Return CurrentSession.Session.Get(Of T)(id)
		End Function

		''' <summary>
		''' Saves the object as a T, so a subclass is stored in T's table.
		''' </summary>
		Public Overridable Sub Persist()
			CurrentSession.Session.SaveOrUpdate(GetType(T).FullName, Me)
		End Sub
	End Class

	''' <summary>
	''' Hands NHibernate the System.Data.SqlClient connection and command classes.
	''' </summary>
	Public Class SqlClientDriver : Inherits NHibernate.Driver.DriverBase
		Public Overrides Function CreateConnection() As DbConnection
			Return New SqlConnection()
		End Function

		Public Overrides Function CreateCommand() As DbCommand
			Return New SqlCommand()
		End Function

		Public Overrides ReadOnly Property UseNamedPrefixInSql As Boolean
			Get
				Return True
			End Get
		End Property

		Public Overrides ReadOnly Property UseNamedPrefixInParameter As Boolean
			Get
				Return True
			End Get
		End Property

		Public Overrides ReadOnly Property NamedPrefix As String
			Get
				Return "@"
			End Get
		End Property
	End Class
End Namespace
