''' <summary>The application properties of the running product (objAP).</summary>
Public Module modApplicationPropertyInit_dotNet
    Public objAP As DummyAppProp

    ''' <summary>Fills objAP for the product; its compile type is the product name (e.g. RPOS6).</summary>
    Public Sub InitApplicationPrep(ByVal productName As String)
        objAP = New DummyAppProp()
        objAP.pAPP_CompileType = productName
    End Sub
End Module

''' <summary>Application properties without a product: the compile type stays "".</summary>
Public Class DummyAppProp
    ''' <summary>The product's compile type; part of the licence component's ProgID (Ray_Subscrib&lt;type&gt;.clsLicence).</summary>
    Public pAPP_CompileType As String = ""
End Class
