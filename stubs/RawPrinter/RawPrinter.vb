' Stand-in for the RawPrinter library: sending raw text to a printer is a device. A printer is one of the
' names listed (separated by ";") in the environment setting VB6_PRINTERS, as for the PowerPacks stand-in;
' each job's text is appended, as the printer would receive it, to the file <printer name>.prn in
' VB6_PRINTER_DIR (default: <temp>/printers).
Imports System.IO

Public Class RawPrinter

    Public Shared Function rawPrinter_SendToPrinter(printerJobName As String, rawStringToSendToThePrinter As String, printerNameAsDescribedByPrintManager As String) As Boolean
        Dim names = If(Environment.GetEnvironmentVariable("VB6_PRINTERS"), "").Split(";"c)
        If Array.IndexOf(Array.ConvertAll(names, Function(n) n.Trim), printerNameAsDescribedByPrintManager) < 0 Then
            Throw New IOException("Printer """ & printerNameAsDescribedByPrintManager & """ not found (job " & printerJobName & ").")
        End If
        Dim root = Environment.GetEnvironmentVariable("VB6_PRINTER_DIR")
        If String.IsNullOrEmpty(root) Then root = Path.Combine(Path.GetTempPath(), "printers")
        Directory.CreateDirectory(root)
        File.AppendAllText(Path.Combine(root, printerNameAsDescribedByPrintManager & ".prn"), rawStringToSendToThePrinter, System.Text.Encoding.Default)
        Return True
    End Function

End Class
