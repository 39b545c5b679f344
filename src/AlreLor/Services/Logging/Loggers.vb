' Every logger here funnels through a single Write(type, message, exception): LoggerBase turns
' each level-specific call into that Write, and subclasses override only it. The console and trace
' loggers filter through PrepareMessage before formatting a line. The multi, thread-safe and
' log4net loggers pass the call on without applying their own MinimumLevel. A MultiLogger fans
' each message out to its loggers, and ThreadSafeLogger lets only one Write reach the wrapped
' logger at a time.
Imports System.Text

Namespace Services.Logging
''' <summary>
''' ILogger over one Write method: every overload goes to Write(type, message, exception).
''' </summary>
Public MustInherit Class LoggerBase
    Implements ILogger

    ''' <summary>
    ''' Messages below this level are dropped by PrepareMessage.
    ''' </summary>
    Public Property MinimumLevel As ILogger.MessageType = ILogger.MessageType.ReportProgress

    Public MustOverride Sub Write(type As ILogger.MessageType, Message As String, Optional Exception As Exception = Nothing) Implements ILogger.Write

    ''' <summary>
    ''' Returns the text to write, or Nothing when the level is below MinimumLevel. The exception,
    ''' when given, follows on new lines.
    ''' </summary>
    Protected Overridable Function PrepareMessage(type As ILogger.MessageType, Message As String, Exception As Exception) As String
        ' Levels are compared by their enum order, so everything below MinimumLevel is dropped.
        ' Alert passes whatever the level.
        If type < MinimumLevel AndAlso type <> ILogger.MessageType.Alert Then Return Nothing
        If Exception Is Nothing Then Return Message
        Return Message & Environment.NewLine & Exception.ToString()
    End Function

    Public Overridable Sub Write(Message As String, Optional Exception As Exception = Nothing) Implements ILogger.Write
        ' Without an exception the message is logged as Info; with one it is logged as Error.
        Write(If(Exception Is Nothing, ILogger.MessageType.Info, ILogger.MessageType.Error), Message, Exception)
    End Sub

    Public Sub ReportProgress(Message As String, Optional Exception As Exception = Nothing) Implements ILogger.ReportProgress
        Write(ILogger.MessageType.ReportProgress, Message, Exception)
    End Sub
    Public Sub ReportProgress(Exception As Exception) Implements ILogger.ReportProgress
        ' A null exception gives a null message. The console and trace loggers then write nothing,
        ' because PrepareMessage returns Nothing for it.
        Write(ILogger.MessageType.ReportProgress, Exception?.Message, Exception)
    End Sub
    Public Sub Debug(Message As String, Optional Exception As Exception = Nothing) Implements ILogger.Debug
        Write(ILogger.MessageType.Debug, Message, Exception)
    End Sub
    Public Sub Debug(Exception As Exception) Implements ILogger.Debug
        Write(ILogger.MessageType.Debug, Exception?.Message, Exception)
    End Sub
    Public Sub Info(Message As String, Optional Exception As Exception = Nothing) Implements ILogger.Info
        Write(ILogger.MessageType.Info, Message, Exception)
    End Sub
    Public Sub Info(Exception As Exception) Implements ILogger.Info
        Write(ILogger.MessageType.Info, Exception?.Message, Exception)
    End Sub
    Public Sub Warning(Message As String, Optional Exception As Exception = Nothing) Implements ILogger.Warning
        Write(ILogger.MessageType.Warning, Message, Exception)
    End Sub
    Public Sub Warning(Exception As Exception) Implements ILogger.Warning
        Write(ILogger.MessageType.Warning, Exception?.Message, Exception)
    End Sub
    Public Sub [Error](Message As String, Optional Exception As Exception = Nothing) Implements ILogger.Error
        Write(ILogger.MessageType.Error, Message, Exception)
    End Sub
    Public Sub [Error](Exception As Exception) Implements ILogger.Error
        Write(ILogger.MessageType.Error, Exception?.Message, Exception)
    End Sub
    Public Sub Fatal(Message As String, Optional Exception As Exception = Nothing) Implements ILogger.Fatal
        Write(ILogger.MessageType.Fatal, Message, Exception)
    End Sub
    Public Sub Fatal(Exception As Exception) Implements ILogger.Fatal
        Write(ILogger.MessageType.Fatal, Exception?.Message, Exception)
    End Sub
End Class

''' <summary>
''' Writes "LEVEL: time message" lines to the console (errors and worse to standard error).
''' </summary>
Public Class ConsoleLogger
    Inherits LoggerBase

    Public Overrides Sub Write(type As ILogger.MessageType, Message As String, Optional Exception As Exception = Nothing)
        Dim text = PrepareMessage(type, Message, Exception)
        ' Nothing from PrepareMessage means the message was filtered out. The None level is never
        ' written.
        If text Is Nothing OrElse type = ILogger.MessageType.None Then Return
        Dim line = $"{type.ToString().ToUpper()}: {Date.Now:yyyy-MM-dd HH:mm:ss} {text}"
        ' Error, Fatal and any level ordered between them go to standard error; the rest go to
        ' standard output.
        If type >= ILogger.MessageType.Error AndAlso type <= ILogger.MessageType.Fatal Then
            Console.Error.WriteLine(line)
        Else
            Console.WriteLine(line)
        End If
    End Sub
End Class

''' <summary>
''' Writes to System.Diagnostics.Trace with the level as category.
''' </summary>
Public Class TraceLogger
    Inherits LoggerBase

    Public Overrides Sub Write(type As ILogger.MessageType, Message As String, Optional Exception As Exception = Nothing)
        Dim text = PrepareMessage(type, Message, Exception)
        If text Is Nothing OrElse type = ILogger.MessageType.None Then Return
        ' The upper-case level name is the Trace category. The text itself carries the timestamp
        ' but not the level.
        Trace.WriteLine($"{Date.Now:yyyy-MM-dd HH:mm:ss} {text}", type.ToString().ToUpper())
    End Sub
End Class

''' <summary>
''' Hands every message to each added logger; a failing logger does not stop the others. The last
''' one created is the current one, which the program adds its output window to.
''' </summary>
Public Class MultiLogger
    Inherits LoggerBase
    Implements IDisposable

    ''' <summary>
    ''' Every constructor sets this, so the most recently created MultiLogger is current until it is
    ''' disposed.
    ''' </summary>
    Private Shared m_Current As MultiLogger
    Private ReadOnly m_Loggers As New List(Of ILogger)

    Public Sub New()
        m_Current = Me
    End Sub

    Public Shared Function GetCurrentMultiLogger() As MultiLogger
        Return m_Current
    End Function

    Public Sub AddLogger(logger As ILogger)
        SyncLock m_Loggers
            m_Loggers.Add(logger)
        End SyncLock
    End Sub

    Public Sub RemoveLogger(logger As ILogger)
        SyncLock m_Loggers
            m_Loggers.Remove(logger)
        End SyncLock
    End Sub

    Public ReadOnly Property Loggers As IList(Of ILogger)
        Get
            SyncLock m_Loggers
                ' Returns a copy, so Write and Dispose loop over a snapshot without holding the
                ' lock, and loggers may be added or removed meanwhile.
                Return m_Loggers.ToList()
            End SyncLock
        End Get
    End Property

    Public Overrides Sub Write(type As ILogger.MessageType, Message As String, Optional Exception As Exception = Nothing)
        ' This logger's MinimumLevel is not applied; each inner logger filters by its own rules.
        For Each l In Loggers
            Try
                l.Write(type, Message, Exception)
            Catch ex As Exception
                ' The failure is written only to Trace, so the other loggers never see it.
                Trace.WriteLine("Logger failed: " & ex.Message)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each l In Loggers
            ' Inner loggers are disposed but stay in the list. The static current reference is
            ' cleared only if it still points to this instance.
            TryCast(l, IDisposable)?.Dispose()
        Next
        If m_Current Is Me Then m_Current = Nothing
    End Sub
End Class

''' <summary>
''' Serializes calls to the wrapped logger, one message at a time.
''' </summary>
Public Class ThreadSafeLogger
    Inherits LoggerBase
    Implements IDisposable

    Private ReadOnly m_Logger As ILogger
    ''' <summary>
    ''' Each instance has its own lock object, so two ThreadSafeLoggers over the same inner logger
    ''' don't serialize against each other.
    ''' </summary>
    Private ReadOnly m_Lock As New Object

    Public Sub New(logger As ILogger)
        m_Logger = logger
    End Sub

    Public ReadOnly Property InnerLogger As ILogger
        Get
            Return m_Logger
        End Get
    End Property

    Public Overrides Sub Write(type As ILogger.MessageType, Message As String, Optional Exception As Exception = Nothing)
        SyncLock m_Lock
            ' A null inner logger silently drops every message.
            m_Logger?.Write(type, Message, Exception)
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Disposes the wrapped logger when it is disposable; this wrapper holds nothing else to
        ' release.
        TryCast(m_Logger, IDisposable)?.Dispose()
    End Sub
End Class

''' <summary>
''' Writes through a log4net logger (default name "AlreLor"); log4net's own configuration decides
''' where the lines go.
''' </summary>
Public Class Log4NetLogger
    Inherits LoggerBase

    Private ReadOnly m_Log As log4net.ILog

    Public Sub New()
        Me.New("AlreLor")
    End Sub

    Public Sub New(loggerName As String)
        ' The logger comes from log4net's repository for this assembly, under the given name.
        m_Log = log4net.LogManager.GetLogger(GetType(Log4NetLogger).Assembly, loggerName)
    End Sub

    Public Overrides Sub Write(type As ILogger.MessageType, Message As String, Optional Exception As Exception = Nothing)
        ' PrepareMessage isn't called, so MinimumLevel has no effect here. ReportProgress maps to
        ' Debug and Alert to Info, while None or any unlisted type writes nothing.
        Select Case type
            Case ILogger.MessageType.ReportProgress, ILogger.MessageType.Debug
                m_Log.Debug(Message, Exception)
            Case ILogger.MessageType.Info, ILogger.MessageType.Alert
                m_Log.Info(Message, Exception)
            Case ILogger.MessageType.Warning
                m_Log.Warn(Message, Exception)
            Case ILogger.MessageType.Error
                m_Log.Error(Message, Exception)
            Case ILogger.MessageType.Fatal
                m_Log.Fatal(Message, Exception)
        End Select
    End Sub
End Class
End Namespace
