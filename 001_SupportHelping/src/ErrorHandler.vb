''' <summary>Appends errors and notes to ErrorLog.txt beside the program; it never ends the program or shows a box.</summary>
Public Module ErrorHandler
    ''' <param name="isError">True writes an ERROR line, False an INFO line.</param>
    ''' <param name="stopRun">Kept for the callers; the log never stops the program.</param>
    Public Sub WriteErrorLog(ByVal msg As String, Optional ByVal isError As Boolean = False, Optional ByVal formName As String = "", Optional ByVal methodName As String = "", Optional ByVal stopRun As Boolean = False)
        AppendLine(If(isError, "ERROR", "INFO"), formName, methodName, msg)
    End Sub

    Public Sub WriteErrorLog(ByVal formName As String, ByVal methodName As String, ByVal msg As String, ByVal detail As String, ByVal stopRun As Boolean)
        AppendLine("ERROR", formName, methodName, msg & If(detail <> "", " " & detail, ""))
    End Sub

    ''' <summary>The log file: ErrorLog.txt in the program's folder.</summary>
    Private ReadOnly Property LogFile As String
        Get
            Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ErrorLog.txt")
        End Get
    End Property

    Private Sub AppendLine(ByVal kind As String, ByVal formName As String, ByVal methodName As String, ByVal msg As String)
        Try
            SyncLock GetType(ErrorHandler)
                IO.File.AppendAllText(LogFile, Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & kind & " " & formName & "." & methodName & ": " & msg & Environment.NewLine)
            End SyncLock
        Catch
            ' A log that cannot be written must not stop the caller.
        End Try
    End Sub
End Module
