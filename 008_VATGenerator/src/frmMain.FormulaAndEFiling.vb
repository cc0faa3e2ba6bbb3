' Evaluates typed arithmetic by compiling it in memory as a VB function, and builds a VAT annexure
' by reading a query and sheet name from a settings file, inserting the chosen date range, binding
' the result to the grid and exporting it to Excel. The annexure steps share the date pickers and
' the grid, while the evaluator stands alone.
Imports System
Imports System.Data.OleDb
Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Win.UltraWinGrid.ExcelExport
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.CodeDom.Compiler
Imports Microsoft.VisualBasic
Imports System.Reflection

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "formula"


    ''' <summary>
    ''' Compiles the typed text as the body of a Return statement and runs it. Only plain arithmetic
    ''' (numbers, + - * / \ ^ and brackets) is accepted, such as "2 * (3 + 4)" giving 14.
    ''' </summary>
    Private Function ProcessCommand(ByVal command As String) As Double
        ' Only digits, dots, E for exponents, whitespace, operators and brackets pass, so no other
        ' identifier can reach the generated source.
        If Not System.Text.RegularExpressions.Regex.IsMatch(command, "^[0-9.E\s+\-*/\\^()]*$") Then
            Throw New ArgumentOutOfRangeException("Invalid Expression - please use something VB could evaluate")
        End If
        Dim vbc As New VBCodeProvider
        Dim parms As New CompilerParameters
        parms.GenerateExecutable = False
        parms.GenerateInMemory = True
        Dim source As String = "Imports System" & Environment.NewLine & _
                 "Namespace ns " & Environment.NewLine & _
                 "Public Class class1" & Environment.NewLine & _
                 "Public Shared Function Evaluate()" & Environment.NewLine & _
                 "Return " & command & Environment.NewLine & _
                 "End Function" & Environment.NewLine & _
        "End Class" & Environment.NewLine & _
        "End Namespace"

        ' Syntax errors such as "2 +" surface here and get the same message as rejected
        ' characters.
        Dim results As CompilerResults = vbc.CompileAssemblyFromSource(parms, source)
        If results.Errors.Count > 0 Then
            Throw New ArgumentOutOfRangeException("Invalid Expression - please use something VB could evaluate")
        End If


        Dim method As MethodInfo = results.CompiledAssembly.GetType("ns.class1").GetMethod("Evaluate")
        ' Evaluate has no declared return type, so it returns Object; "7 \ 2" yields 3, converted
        ' to 3.0.
        Return Convert.ToDouble(method.Invoke(Nothing, Nothing))
    End Function
#End Region

#Region "commonvat"
    Public Sub VatAnnexure(ByVal path As String, ByVal iniPath As String, _
                 ByVal shname As String)
        Dim sSQl As String = ""
        Dim spytext(100) As String
        Dim esplittext(100) As String
        Dim STline As String
        Dim dtgroup As New DataTable
        Try
            Dim FileStream As New IO.StreamReader(iniPath)
            ' ReadLine returns Nothing at end of file, and Trim turns that into "", so the last
            ' pass does nothing. If several lines carry the same tag, the last one wins.
            Do
                STline = FileStream.ReadLine
                If Not Trim(STline) = "" Then
                    If InStr(STline, "<QUERY>") Then
                        sSQl = Replace(STline, ("<QUERY>"), "")
                    End If
                    If InStr(STline, "<SNAME>") Then
                        StName = Replace(STline, ("<SNAME>"), "")
                    End If


                End If
            Loop Until STline Is Nothing
            FileStream.Close()
            'Change Query
            sSQl = Replace(sSQl, "<<FROMDATE>>", sDateSpliter & Format(dtpFrom.Value, dteFormat) & sDateSpliter)
            sSQl = Replace(sSQl, "<<TODATE>>", sDateSpliter & Format(dtpTo.Value, dteFormat) & sDateSpliter)
            dtgroup = Cnobj.GetDataTable(sSQl, SQLCONN)
            grd.DataSource = dtgroup
            ' Pending messages are processed so the grid is filled before export.
            Application.DoEvents()
            ExportXls(path & "\" & shname)
        Catch ex As Exception
            ' Any failure, such as a missing file or failed query, is logged rather than raised,
            ' and nothing is exported.
            WriteErrorLog("Function method", "CommonVAtAnnexure", ex.Message, True)
        End Try

    End Sub
#End Region
End Class
