Imports System.IO

''' <summary>
''' Application log: one line per call (time, level, logger, message) appended to a text file.
''' </summary>
Public Class Log

    ''' <summary>
    ''' String.Format writes an enum by its name, so the level Info appears in the line as "Info",
    ''' not 3.
    ''' </summary>
    Public Enum LevelType
        None = 0
        Trace = 1
        Debug = 2
        Info = 3
        Information = 4
        Audit = 5
    End Enum

    Public Enum LoggerType
        TPDocumenti = 0
        FileLog = 1
        TextFile = 2
        File = 3
        ApplicationLogger = 4
        DataBase = 5
        Info = 6
        LOG_FILE = 7
        PRGWindowsLog = 8
        Desktop = 9
    End Enum

    ''' <summary>File the lines are appended to.</summary>
    Public Shared LogFilePath As String = Path.Combine(AppContext.BaseDirectory, "TPDocumenti.log")

    ''' <summary>
    ''' The lock is shared by all callers in the process, so lines from concurrent threads are
    ''' appended one at a time.
    ''' </summary>
    Private Shared ReadOnly _Lock As New Object

    Public Shared Sub WriteLog(Level As LevelType, Logger As LoggerType, Message As String,
                               Optional Ex As Object = Nothing, Optional Details As Object = Nothing)
        ' Fields are separated by "|": local time to the millisecond, level name, logger name,
        ' then the message.
        Dim Line As String = String.Format("{0:yyyy-MM-dd HH:mm:ss.fff}|{1}|{2}|{3}", Now, Level, Logger, Message)
        ' ToString of an exception includes its type, message and stack trace, all on the same
        ' line.
        If Ex IsNot Nothing Then Line &= "|" & Ex.ToString()
        If Details IsNot Nothing Then Line &= "|" & Details.ToString()
        SyncLock _Lock
            ' AppendAllText creates the file if it is missing, then opens and closes it on each
            ' call.
            IO.File.AppendAllText(LogFilePath, Line & Environment.NewLine)
        End SyncLock
    End Sub

End Class
