' The POS host's part: create payConnect by its ProgID and ask it for a card payment and for an
' operation that it does not know.
Module Program
    Sub Main()
        Dim payConnect As Object = CreateObject("payConnect.payConnectClass")
        Console.WriteLine(payConnect.selectOpr("{""ProductName"":""RPOS6"",""IntegrationType"":""PINELABS"",""TxnType"":""Card"",""Amount"":""150.00"",""BillNo"":""B1001""}"))
        Console.WriteLine(payConnect.selectOpr("{""ProductName"":""RPOS6"",""IntegrationType"":""PINELABS"",""TxnType"":""Void""}"))
    End Sub
End Module
