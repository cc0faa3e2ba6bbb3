' Stand-in for the suite's accounts component, another program (a COM object created late-bound as
' "<product>.clsGFTAccounts"), which is not rebuilt here. It keeps the members 007's schedulers call
' and computes them from the accounts tables (Accounts.sql: ACC_LEDGER, ACC_VOUCHER) of the trac
' catalog it is pointed at with tracdbconnection, through the suite's connection settings (001).
' Mono's CreateObject finds these classes by their ProgId attribute in the DLLs beside the program.
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports SupportHelping

Public MustInherit Class GFTAccountsBase
    Private catalog As String = ""

    ''' <summary>Points the component at the product's trac catalog: RPOS (RPOS6), RPOS7, DE, RE.</summary>
    Public Sub tracdbconnection(ByVal product As String)
        Select Case UCase(product)
            Case "RPOS" : catalog = "RPOSTracDB"
            Case "RPOS7" : catalog = "RPOS7TracDB"
            Case "DE" : catalog = "DETracDB"
            Case Else : catalog = "RETracDB"
        End Select
    End Sub

    ''' <summary>Total of the day's vouchers of one kind: R received, P paid, E expenses.</summary>
    Public Function GetRecdPaidAmount(ByVal companyCode As Integer, ByVal onDate As Date, ByVal kind As String, ByVal fromLedger As String, ByVal toLedger As String, ByVal flag As Integer) As Double
        Return CDbl(Scalar("select isnull(sum(abs(VCH_AMOUNT)),0) from ACC_VOUCHER where VCH_TYPE=@kind and VCH_DATE>=@d and VCH_DATE<dateadd(day,1,@d)",
                           New SqlParameter("@kind", kind), New SqlParameter("@d", onDate.Date)))
    End Function

    ''' <summary>Balance (debit positive) of the ledgers of one group up to a date.</summary>
    Public Function GetGroupBalance(ByVal groupId As Integer, ByVal onDate As Date) As Double
        Return CDbl(Scalar("select isnull(sum(VCH_AMOUNT),0) from ACC_VOUCHER inner join ACC_LEDGER on LED_CODE=VCH_LED_CODE where LED_GROUP_ID=@g and VCH_DATE<dateadd(day,1,@d)",
                           New SqlParameter("@g", groupId), New SqlParameter("@d", onDate.Date)))
    End Function

    ''' <summary>Every party with a due at least the given number of days overdue and a debit balance:
    ''' records "code!@#$%name!@#$%amount!@#$%phone" joined by "^&amp;*()".</summary>
    Public Function GetOverDueOutstandingToAllParty(ByVal daysOverdue As Integer) As String
        Dim parts As New List(Of String)
        Using con As New SqlConnection(getConnectionString(catalog, "AccountsGFT"))
            con.Open()
            Using cmd As New SqlCommand("select LED_CODE, LED_NAME, sum(VCH_AMOUNT), isnull(LED_PHONE,'') from ACC_LEDGER inner join ACC_VOUCHER on VCH_LED_CODE=LED_CODE " &
                                        "group by LED_CODE, LED_NAME, LED_PHONE having sum(VCH_AMOUNT)>0 and max(case when VCH_DUE_DATE<=dateadd(day,-@n,getdate()) then 1 else 0 end)=1 order by LED_CODE", con)
                cmd.Parameters.AddWithValue("@n", daysOverdue)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        parts.Add(r(0).ToString() & "!@#$%" & r(1).ToString() & "!@#$%" & CDbl(r(2)).ToString() & "!@#$%" & r(3).ToString())
                    End While
                End Using
            End Using
        End Using
        Return String.Join("^&*()", parts)
    End Function

    Private Function Scalar(ByVal sql As String, ParamArray ps() As SqlParameter) As Object
        Using con As New SqlConnection(getConnectionString(catalog, "AccountsGFT"))
            con.Open()
            Using cmd As New SqlCommand(sql, con)
                cmd.Parameters.AddRange(ps)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function
End Class

Namespace RayAccounts
    <ProgId("RayAccounts.clsGFTAccounts")> Public Class clsGFTAccounts
        Inherits GFTAccountsBase
    End Class
End Namespace

Namespace AccountsFNBGFT
    <ProgId("AccountsFNBGFT.clsGFTAccounts")> Public Class clsGFTAccounts
        Inherits GFTAccountsBase
    End Class
End Namespace

Namespace AccountsRetailGFT
    <ProgId("AccountsRetailGFT.clsGFTAccounts")> Public Class clsGFTAccounts
        Inherits GFTAccountsBase
    End Class
End Namespace

Namespace AccountsDistGFT
    <ProgId("AccountsDistGFT.clsGFTAccounts")> Public Class clsGFTAccounts
        Inherits GFTAccountsBase
    End Class
End Namespace
