' Stand-in for AP_Pur_imp.exe, another program of the suite (not in this repository) that 008's
' consolidated e-filing report runs as
'     AP_Pur_imp.exe <server> <database> "<file.xls>" <sheet> <table>
' It loads the named sheet of the file into a new table of that database (through SqlClient, so
' through the SQL Server stand-in): a serial_no column, then one text column per heading of the
' sheet's first row, one row per following row. Exit code 0 when loaded, 1 on error.
Imports System.Data.SqlClient
Imports System.IO
Imports NPOI.SS.UserModel

Module Program
    Function Main(ByVal args() As String) As Integer
        ' Run as "<folder>\AP_Pur_imp.exe" (Shell with a Windows path), Mono takes the folder above
        ' for the application base: NPOI is then looked up beside this file.
        Dim here As String = Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly().Location.Replace("\"c, "/"c))
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, Function(s, e) If(File.Exists(Path.Combine(here, New Reflection.AssemblyName(e.Name).Name & ".dll")), Reflection.Assembly.LoadFrom(Path.Combine(here, New Reflection.AssemblyName(e.Name).Name & ".dll")), Nothing)
        Return Import(args)
    End Function

    Function Import(ByVal args() As String) As Integer
        Try
            If args.Length <> 5 Then Throw New ArgumentException("usage: AP_Pur_imp <server> <database> <file> <sheet> <table>")
            Dim book As IWorkbook
            Using fs As New FileStream(args(2), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                book = WorkbookFactory.Create(fs)
            End Using
            Dim sheet As ISheet = If(book.GetSheet(args(3)), book.GetSheetAt(0))
            Dim fmt As New DataFormatter()
            Dim head As IRow = sheet.GetRow(sheet.FirstRowNum)
            Dim cols As New List(Of String)
            For c = 0 To head.LastCellNum - 1
                Dim name As String = fmt.FormatCellValue(head.GetCell(c)).Trim()
                If name = "" Then Exit For
                cols.Add(name)
            Next
            Using cn As New SqlConnection("Data Source=" & args(0) & ";Initial Catalog=" & args(1) & ";User Id=sa;Password=" & If(Environment.GetEnvironmentVariable("SQLSERVER_PASSWORD"), "<db-password>") & ";")
                cn.Open()
                Dim colList As String = String.Join(", ", cols.ConvertAll(Function(n) "[" & n.Replace("]", "]]") & "]"))
                Using cmd As New SqlCommand("CREATE TABLE [" & args(4) & "] (serial_no int, " & String.Join(", ", cols.ConvertAll(Function(n) "[" & n.Replace("]", "]]") & "] varchar(255)")) & ")", cn)
                    cmd.ExecuteNonQuery()
                End Using
                Dim serial As Integer = 0
                For r = sheet.FirstRowNum + 1 To sheet.LastRowNum
                    Dim row As IRow = sheet.GetRow(r)
                    If row Is Nothing Then Continue For
                    serial += 1
                    Using cmd As New SqlCommand("INSERT INTO [" & args(4) & "] (serial_no, " & colList & ") VALUES (@p0" & String.Concat(Enumerable.Range(1, cols.Count).Select(Function(i) ", @p" & i)) & ")", cn)
                        cmd.Parameters.AddWithValue("@p0", serial)
                        For c = 0 To cols.Count - 1
                            cmd.Parameters.AddWithValue("@p" & (c + 1), fmt.FormatCellValue(row.GetCell(c)))
                        Next
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            End Using
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine("AP_Pur_imp: " & ex.Message)
            Return 1
        End Try
    End Function
End Module
