Imports System.IO

Namespace Logger

    ''' <summary>
    ''' Levels rise in declaration order, and sinks compare them with &gt;=. ErrorLevel is the same
    ''' value as Error.
    ''' </summary>
    Public Enum LogLevel
        Debug
        Info
        Warning
        [Error]
        ErrorLevel = [Error]
    End Enum

    ''' <summary>A log sink: writes the lines its level admits.</summary>
    Public MustInherit Class LoggerBase
        ''' <summary>
        ''' This is the lowest level the sink writes, and LogMsgUncond ignores it.
        ''' </summary>
        Public ReadOnly Level As LogLevel

        Protected Sub New(ByVal level As LogLevel)
            Me.Level = level
        End Sub

        Public MustOverride Sub Write(ByVal line As String)
    End Class

    Public Class DebugLogger : Inherits LoggerBase
        Public Sub New(ByVal level As LogLevel)
            MyBase.New(level)
        End Sub

        Public Overrides Sub Write(ByVal line As String)
            System.Diagnostics.Trace.WriteLine(line) ' Trace, unlike Debug, is kept in release builds.
        End Sub
    End Class

    Public Class FileLogger : Inherits LoggerBase
        Private ReadOnly mPath As String

        Public Sub New(ByVal level As LogLevel, ByVal folder As String, ByVal file As String)
            MyBase.New(level)
            ' CreateDirectory also makes missing parent folders and does nothing when the folder
            ' already exists.
            Directory.CreateDirectory(folder)
            mPath = Path.Combine(folder, file)
        End Sub

        Public Overrides Sub Write(ByVal line As String)
            ' Each line opens, appends to and closes the file, and the file is created on the
            ' first write.
            File.AppendAllText(mPath, line & Environment.NewLine)
        End Sub
    End Class

    Public NotInheritable Class AppLogger
        ''' <summary>
        ''' Every access locks this list, so sinks can be added or cleared while other threads log.
        ''' </summary>
        Private Shared ReadOnly mLoggers As New List(Of LoggerBase)

        Public Shared Sub Clear()
            SyncLock mLoggers
                mLoggers.Clear()
            End SyncLock
        End Sub

        Public Shared Sub Add(ByVal logger As LoggerBase)
            SyncLock mLoggers
                mLoggers.Add(logger)
            End SyncLock
        End Sub

        Public Shared Sub LogMsg(ByVal level As LogLevel, ByVal format As String, ByVal ParamArray args() As Object)
            Write(level, False, format, args)
        End Sub

        Public Shared Sub LogMsgUncond(ByVal level As LogLevel, ByVal format As String, ByVal ParamArray args() As Object)
            Write(level, True, format, args)
        End Sub

        ''' <summary>
        ''' With a sink at Warning, LogMsg at Info is skipped and LogMsg at Error is written, while
        ''' LogMsgUncond writes to every sink whatever the level.
        ''' </summary>
        Private Shared Sub Write(ByVal level As LogLevel, ByVal always As Boolean, ByVal format As String, ByVal args() As Object)
            ' A message without arguments is written as it is, braces and all.
            Dim msg As String = If(args Is Nothing OrElse args.Length = 0, format, String.Format(format, args))
            Dim line As String = String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1} {2}", Now, level, msg)
            ' Sinks run inside the lock, one after another. A sink that throws stops the remaining
            ' ones and passes the exception to the caller.
            SyncLock mLoggers
                For Each l As LoggerBase In mLoggers
                    If always OrElse level >= l.Level Then l.Write(line)
                Next
            End SyncLock
        End Sub
    End Class

End Namespace
