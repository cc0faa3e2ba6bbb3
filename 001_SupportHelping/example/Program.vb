' Example of the 001 SupportHelping library: points the RPOS6 product at a SQL Server (the stand-in),
' then runs 001's jobs GetInstanceName, ExecuteQry and GetValueFromTbl on Con (medishopdb).
'   mono SupportHelpingExample.exe [server] [sa password]     (default 127.0.0.1,1433 and sa)
Module Program
    Function Main(ByVal args As String()) As Integer
        Dim server As String = If(args.Length > 0, args(0), "127.0.0.1,1433")
        Using k = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\AlreLin_RPOS6")
            k.SetValue("DataSourceConnectInstanceName", server)
            k.SetValue("Pwd", If(args.Length > 1, args(1), "sa"))
        End Using
        setLocalData("datasourcename", server, "LOCAL")
        If Not initializeConnectionObject("RPOS6") Then Return 1

        Console.WriteLine("GetInstanceName: " & GetInstanceName())
        Dim table As String = "sh_example_" & Process.GetCurrentProcess().Id
        Console.WriteLine("ExecuteQry create table: " & ExecuteQry("CREATE TABLE " & table & " (item varchar(30), qty int)"))
        Console.WriteLine("ExecuteQry insert: " & ExecuteQry("INSERT INTO " & table & " (item, qty) VALUES ('Paracetamol 500', 12)"))
        Dim qty As Object = GetValueFromTbl("SELECT qty FROM " & table & " WHERE item = 'Paracetamol 500'")
        Console.WriteLine("GetValueFromTbl qty of Paracetamol 500: " & If(qty Is Nothing, "(nothing)", qty.ToString()))
        Console.WriteLine("ExecuteQry drop table: " & ExecuteQry("DROP TABLE " & table))
        Return If(qty Is Nothing, 1, 0)
    End Function
End Module
