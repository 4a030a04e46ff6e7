Imports System.IO
Imports System.Threading

Namespace RenleTro
''' <summary>
''' The application's log. Log hands each line to GlobalApplicationLog once EnableLogger has
''' been called; before that, logging does nothing.
''' </summary>
Public Class Logger
	''' <summary> Sinks keep the lines at or above their own level, so the order matters. </summary>
	Public Enum LogLevel
		Debug
		Info
		Warning
		[Error]
		ErrCode
		Fatal
	End Enum

	Friend Shared mEnabled As Boolean
	<ThreadStatic> Private Shared mThreadName As String

	''' <summary> Formats only when arguments are given, so ready-made text may hold braces. </summary>
	Public Shared Sub Log(Level As LogLevel, Format As String, ParamArray Args() As Object)
		If Not mEnabled Then Exit Sub
		Dim Message As String = If(Args IsNot Nothing AndAlso Args.Length > 0, String.Format(Format, Args), Format)
		GlobalApplicationLog.Log(Level, Message)
	End Sub

	''' <summary> Marks the start of a thread run by Owner; its lines carry the owner's Name. </summary>
	Public Shared Sub InitThread(Owner As Object)
		mThreadName = Owner.Name
		Log(LogLevel.Debug, "Thread {0} started.", mThreadName)
	End Sub

	Public Shared Sub ExitThread(Owner As Object)
		Log(LogLevel.Debug, "Thread {0} ended.", mThreadName)
		mThreadName = Nothing
	End Sub

	Friend Shared Function FormatLine(Level As LogLevel, Message As String) As String
		Return String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} [{1}] [{2}] {3}", Date.Now, Level,
		 If(mThreadName, Thread.CurrentThread.ManagedThreadId.ToString()), Message)
	End Function
End Class

Public Module Logging
	Public ReadOnly Property GlobalApplicationLog As New ApplicationLog()

	Public Sub EnableLogger()
		Logger.mEnabled = True
	End Sub
End Module

''' <summary> The list of sinks every log line goes to. </summary>
Public Class ApplicationLog
	Protected ReadOnly mLogs As New List(Of LogSink)

	Public Sub AddLog(Sink As LogSink)
		SyncLock mLogs
			mLogs.Add(Sink)
		End SyncLock
	End Sub

	Public Sub Log(Level As Logger.LogLevel, Message As String)
		SyncLock mLogs
			For Each Sink As LogSink In mLogs
				If Level >= Sink.Level Then Sink.Write(Level, Message)
			Next
		End SyncLock
	End Sub
End Class

Public MustInherit Class LogSink
	Public ReadOnly Property Level As Logger.LogLevel

	Protected Sub New(Level As Logger.LogLevel)
		Me.Level = Level
	End Sub

	Public MustOverride Sub Write(Level As Logger.LogLevel, Message As String)
End Class

''' <summary> Appends lines to a file beside the program, named as it is with ".log". </summary>
Public Class DiskLog : Inherits LogSink
	Public ReadOnly Property FileName As String

	Public Sub New(Level As Logger.LogLevel)
		MyBase.New(Level)
		Dim Entry As Reflection.Assembly = Reflection.Assembly.GetEntryAssembly()
		FileName = If(Entry Is Nothing, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RenleTro.log"), Path.ChangeExtension(Entry.Location, ".log"))
	End Sub

	Public Overrides Sub Write(Level As Logger.LogLevel, Message As String)
		File.AppendAllText(FileName, Logger.FormatLine(Level, Message) & Environment.NewLine)
	End Sub
End Class

Public Class ConsoleLog : Inherits LogSink
	Public Sub New(Level As Logger.LogLevel)
		MyBase.New(Level)
	End Sub

	Public Overrides Sub Write(Level As Logger.LogLevel, Message As String)
		Console.WriteLine(Logger.FormatLine(Level, Message))
	End Sub
End Class

''' <summary> Writes to the system event log under Source (Mono discards these entries). </summary>
Public Class EventLogLog : Inherits LogSink
	Protected ReadOnly mEventLog As EventLog

	Public Sub New(Level As Logger.LogLevel, Source As String, LogName As String)
		MyBase.New(Level)
		mEventLog = New EventLog(LogName) With {.Source = Source}
	End Sub

	Public Overrides Sub Write(Level As Logger.LogLevel, Message As String)
		mEventLog.WriteEntry(Message, If(Level >= Logger.LogLevel.Error, EventLogEntryType.Error,
		 If(Level = Logger.LogLevel.Warning, EventLogEntryType.Warning, EventLogEntryType.Information)))
	End Sub
End Class
End Namespace
