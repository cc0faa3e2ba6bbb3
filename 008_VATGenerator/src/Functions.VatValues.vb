' Looks up VAT figures in DT_vat_value with DataTable.Select filter strings, giving the first
' match or a two-decimal sum; both functions reuse the shared TMPROW field and log errors through
' WriteErrorLog rather than throwing.
Imports System.Data
Imports System.Data.SqlClient
Imports VATGenerator.classConnection
Imports Excel = Microsoft.Office.Interop.Excel
Partial Public Class Functions
    Inherits classConnection

    Function GETVAT_VALUES(ByVal CONDITION As String, ByVal Colname As String)
        Try
            TMPROW = DT_vat_value.Select(CONDITION)
            Select Case TMPROW.GetLength(0)
                Case Is = 0
                    ' When no row matches, the untyped result stays Nothing rather than zero.
                    Exit Function
                Case Else
                    ' Only the first matching row counts.
                    GETVAT_VALUES = Format(TMPROW(0).Item(Colname), "0.00")
            End Select

        Catch ex As Exception
            WriteErrorLog("Function method", "getVat_Values", ex.Message, True)
        End Try
    End Function
    Function GET_Sum_VAT_VALUES(ByVal CONDITION As String, ByVal Colname As String) As Double
        Try
            Dim Sumvalue As Double
            Dim x As Integer
            TMPROW = DT_vat_value.Select(CONDITION)
            Select Case TMPROW.GetLength(0)
                Case Is = 0
                Case Else
                    For x = 0 To TMPROW.GetUpperBound(0)
                        Sumvalue += TMPROW(x).Item(Colname)
                    Next
            End Select
            ' Rounding goes through a string, so 1.234 + 2 = 3.234 formats as "3.23" and returns
            ' 3.23.
            GET_Sum_VAT_VALUES = Format(Sumvalue, "0.00")
        Catch ex As Exception
            ' After a failure the function returns Double's default, 0.
            WriteErrorLog("Function method", "GET_Sum_VAT_VALUES", ex.Message, True)
        End Try
    End Function
End Class
