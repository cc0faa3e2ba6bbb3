' Writes an error record to log.txt in the executable directory, shows the same details in a
' critical message box and then ends the whole application. Every caught error in classConnection
' is routed here, so a failure never returns to its caller.
Imports System.IO
Module ErrorHandler

    Dim IsSysError As Boolean
    Dim errStreamWtr As IO.StreamWriter

    Sub WriteErrorLog(ByVal Formname As String, ByVal methodname As String, ByVal errMsg As String, Optional ByVal stoprun As Boolean = True)

        ' Lets pending window messages run before the message box appears.
        My.Application.DoEvents()
        STR_MYAPP_PATH = My.Application.Info.DirectoryPath()
        ' Creates an empty log file on first use and closes the handle at once, so the appending
        ' writer below can open the file.
        If File.Exists(STR_MYAPP_PATH & "\" & "log.txt") = False Then
            File.Create(STR_MYAPP_PATH & "\" & "log.txt").Close()
        End If
        errStreamWtr = New StreamWriter(STR_MYAPP_PATH & "\" & "log.txt", True)
        errStreamWtr.WriteLine("Date : " & My.Computer.Clock.LocalTime.ToString)
        errStreamWtr.WriteLine("Form/Module :" & Formname)
        errStreamWtr.WriteLine("Procedure/Function :" & methodname)
        errStreamWtr.WriteLine("Error Msg :" & errMsg)
        errStreamWtr.WriteLine("********************************************************")
        errStreamWtr.Close()
        Dim ErrorMessage As String = "Form/Module :" & Formname & vbCrLf
        ErrorMessage = ErrorMessage & "Procedure/Function :" & methodname & vbCrLf
        ErrorMessage = ErrorMessage & "Error Msg :" & errMsg
        MsgBox(ErrorMessage, MsgBoxStyle.Critical)
        End
    End Sub
End Module
