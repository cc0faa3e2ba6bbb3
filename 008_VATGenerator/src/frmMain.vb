' Designer-generated part of the main form class, holding the form's disposal logic, its
' WithEvents control fields (grids, buttons, date pickers, progress bars, an Excel exporter) and
' form-level fields for Excel interop objects, XML nodes, a hashtable, a stream writer and a data
' row. Dispose releases the designer's component container before the base form cleans up.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.IO
Imports Microsoft.Office.Interop
Imports Infragistics.Excel
Imports Infragistics.Win
Imports Infragistics.Win.UltraWinGrid
Imports System.Drawing.Printing
Imports System.Net.Mail
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally guarantees the base form is disposed even if disposing the component
        ' container throws.
        Try
            ' The container is released only on an explicit Dispose call, not during finalization,
            ' and is skipped when it was never assigned.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents PANEL As System.Windows.Forms.Panel
    Friend WithEvents cmdVatSettings As Infragistics.Win.Misc.UltraButton
    Friend WithEvents PgAnneX As System.Windows.Forms.ProgressBar
    Friend WithEvents DtGrid As Infragistics.Win.UltraWinGrid.UltraGrid
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cmdClose As Infragistics.Win.Misc.UltraButton
    Friend WithEvents dtpTo As System.Windows.Forms.DateTimePicker
    Friend WithEvents dtpFrom As System.Windows.Forms.DateTimePicker
    Friend WithEvents cmdExport As Infragistics.Win.Misc.UltraButton
    Friend WithEvents pbMain As System.Windows.Forms.ProgressBar
    Friend WithEvents UGExcelExporter As Infragistics.Win.UltraWinGrid.ExcelExport.UltraGridExcelExporter
    Friend WithEvents picVat As System.Windows.Forms.PictureBox
    Friend WithEvents picWebSite As System.Windows.Forms.PictureBox
    Friend WithEvents cmbMonth As System.Windows.Forms.ComboBox
    Friend WithEvents grd As Infragistics.Win.UltraWinGrid.UltraGrid
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents toolTip As System.Windows.Forms.ToolTip
    Friend WithEvents CmdConsolidate As Infragistics.Win.Misc.UltraButton
    Friend WithEvents cmdVatsummary As Infragistics.Win.Misc.UltraButton

    ''' <summary>
    ''' Unsized arrays stay Nothing until ReDim gives them bounds, so indexing them before that
    ''' throws.
    ''' </summary>
    Dim oWBcon() As Microsoft.Office.Interop.Excel.Workbook
    Dim EXSheetcon() As Microsoft.Office.Interop.Excel.Worksheet

    ''''''''''''''' Added 02-sep-2012 '''''''''''''''''''''''
    Dim Excelobj() As Microsoft.Office.Interop.Excel.Application
    ''' <summary>
    ''' Declared As Object, so calls on it are late bound and resolved at run time.
    ''' </summary>
    Dim Excel As Object
    '''''''''''''''''''''''''''''''''''''''''''''''''
    Public flgselect As Boolean
    Dim oDoc As Object 'Added 14-may-2010

    Dim cmn_nodlst As XmlNodeList
    Dim cmn_nod As XmlNode
    ''' <summary>
    ''' Non-generic Hashtable, so keys and values are stored as Object and need casting when read.
    ''' </summary>
    Dim m_Primatives As Hashtable
    Dim objWriter As System.IO.StreamWriter
    Dim Dtrw As DataRow
End Class
