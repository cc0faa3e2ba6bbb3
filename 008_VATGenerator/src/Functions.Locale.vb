Imports System.Globalization
Imports System.Threading

Partial Public Class Functions
    Inherits classConnection

    ''' <summary>
    ''' Sets the short date format the program works with (dd/MM/yyyy) and keeps the one it found in
    ''' DateFormat_Before_Load. On this platform it is set on the current culture of the running
    ''' program, not in the system's locale (SetLocaleInfo above is Windows-only).
    ''' </summary>
    Public Sub set_Locale()
        Dim ci As CultureInfo = CType(Thread.CurrentThread.CurrentCulture.Clone(), CultureInfo)
        DateFormat_Before_Load = ci.DateTimeFormat.ShortDatePattern
        ci.DateTimeFormat.ShortDatePattern = "dd/MM/yyyy"
        Thread.CurrentThread.CurrentCulture = ci
    End Sub
End Class
