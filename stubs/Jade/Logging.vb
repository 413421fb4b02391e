' Stand-in for the Jade logging library, written from the tool's callers: hands every call on
' to log4net, configured by the tool's own log4net.config beside the executable.
Imports log4net.Config

Namespace Jade.Logging
	Public Interface ILog
		ReadOnly Property IsDebugEnabled As Boolean
		Sub Info(message As Object)
		Sub InfoFormat(format As String, ParamArray args() As Object)
		Sub Warn(message As Object)
		Sub Warn(message As Object, ex As Exception)
		Sub WarnFormat(format As String, ParamArray args() As Object)
		Sub [Error](message As Object)
		Sub [Error](message As Object, ex As Exception)
		Sub ErrorFormat(format As String, ParamArray args() As Object)
		Sub DebugFormat(format As String, ParamArray args() As Object)
	End Interface

	Public NotInheritable Class LogManager
		Public Shared Function GetLogger(Of T)() As ILog
			Return New Logger(log4net.LogManager.GetLogger(GetType(T)))
		End Function

		Public Shared Function GetLogger(name As String) As ILog
			Return New Logger(log4net.LogManager.GetLogger(GetType(LogManager).Assembly, name))
		End Function

		Private NotInheritable Class Logger : Implements ILog
			Private ReadOnly Log As log4net.ILog

			Friend Sub New(log As log4net.ILog)
				Me.Log = log
			End Sub

			Public ReadOnly Property IsDebugEnabled As Boolean Implements ILog.IsDebugEnabled
				Get
					Return Log.IsDebugEnabled
				End Get
			End Property

			Public Sub Info(message As Object) Implements ILog.Info
				Log.Info(message)
			End Sub

			Public Sub InfoFormat(format As String, ParamArray args() As Object) Implements ILog.InfoFormat
				Log.InfoFormat(format, args)
			End Sub

			Public Sub Warn(message As Object) Implements ILog.Warn
				Log.Warn(message)
			End Sub

			Public Sub Warn(message As Object, ex As Exception) Implements ILog.Warn
				Log.Warn(message, ex)
			End Sub

			Public Sub WarnFormat(format As String, ParamArray args() As Object) Implements ILog.WarnFormat
				Log.WarnFormat(format, args)
			End Sub

			Public Sub [Error](message As Object) Implements ILog.Error
				Log.Error(message)
			End Sub

			Public Sub [Error](message As Object, ex As Exception) Implements ILog.Error
				Log.Error(message, ex)
			End Sub

			Public Sub ErrorFormat(format As String, ParamArray args() As Object) Implements ILog.ErrorFormat
				Log.ErrorFormat(format, args)
			End Sub

			Public Sub DebugFormat(format As String, ParamArray args() As Object) Implements ILog.DebugFormat
				Log.DebugFormat(format, args)
			End Sub
		End Class
	End Class

	Public NotInheritable Class LogConfigurator
		Private Const LOG_FILE As String = "LogFile"

		Public Shared Sub SetProperty(name As String, value As Object)
			log4net.GlobalContext.Properties(name) = value
		End Sub

		''' <summary>
		''' Reads log4net.config beside the executable. The LogFile property is a path that may
		''' use either separator and is taken relative to the current folder.
		''' </summary>
		Public Shared Sub Configure()
			Dim file = TryCast(log4net.GlobalContext.Properties(LOG_FILE), String)
			If file IsNot Nothing Then
				SetProperty(LOG_FILE, Path.GetFullPath(file.Replace("\"c, Path.DirectorySeparatorChar)))
			End If
			Dim repository = log4net.LogManager.GetRepository(GetType(LogConfigurator).Assembly)
			XmlConfigurator.Configure(repository, New FileInfo(Path.Combine(AppContext.BaseDirectory, "log4net.config")))
		End Sub
	End Class
End Namespace
