' Routes a JSON payment request to a late-bound COM object chosen by configuration. selectOpr
' reads ProductName to pick an install folder from the current user's registry, then reads the
' ProgID in that folder's dllConfig.ini under the IntegrationType section. It then creates the
' object and dispatches on TxnType, returning the object's reply string. Missing registry data or
' an unknown TxnType yields a fixed failure JSON.
Imports Newtonsoft.Json.Linq
Imports Microsoft.Win32

Public Class payConnectClass

    Public Const ClassId As String = ""
    Public Const InterfaceId As String = ""
    Public Const EventsId As String = ""


    Public Function selectOpr(jsonIp As String) As String
        Dim classPath As String
        Dim selectedBroker As String
        Dim dllObject

        Dim jsonObject As JObject = JObject.Parse(jsonIp)
        Dim ProductName As String = CStr(jsonObject.SelectToken("ProductName"))
        Dim IntegrationType As String = CStr(jsonObject.SelectToken("IntegrationType"))
        Dim regkey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Evvevo")
        If regkey Is Nothing Then Return ("{""status"":""failed"",""message"":""Invalid Operation""}")

        Dim productPath As String = Nothing

        ' RPOS6 and RPOS6.5 share one registry value, as do DE and DE6.
        If ProductName = "RPOS7" Then
            productPath = CStr(regkey.GetValue("RPOS7PATH"))
        ElseIf ProductName = "RPOS6" Or ProductName = "RPOS6.5" Then
            productPath = CStr(regkey.GetValue("RPOSPATH"))
        ElseIf ProductName = "DE" Or ProductName = "DE6" Then
            productPath = CStr(regkey.GetValue("DEPATH"))
        End If
        regkey.Close()
        ' An unlisted product, or one whose folder value is missing, gets the failure reply.
        If productPath Is Nothing Then Return ("{""status"":""failed"",""message"":""Invalid Operation""}")

        classPath = readIniValue(productPath & "\Binn\PayConnect\dllConfig.ini", IntegrationType, "DllClass")

        ' dllObject is untyped, so the method calls below are resolved at run time against
        ' whatever class the INI names.
        dllObject = CreateObject(classPath)

        Dim TxnType As String = CStr(jsonObject.SelectToken("TxnType"))
        ' Matching uses lowercase, so "Card" and "CARD" both reach PerformTransaction; refund and
        ' refundwoi take the same path.
        If TxnType.ToLower = "card" Or TxnType.ToLower = "wallet" Or TxnType.ToLower = "refund" Or TxnType.ToLower = "refundwoi" Then
            selectOpr = dllObject.PerformTransaction(jsonIp)
        ElseIf TxnType.ToLower = "mapmydevice" Then
            selectOpr = dllObject.ConfigureDevice(jsonIp)
        ElseIf TxnType.ToLower = "init" Then
            selectOpr = dllObject.InitPayConnect(jsonIp)
        Else
            selectOpr = ("{""status"":""failed"",""message"":""Invalid Operation""}")
        End If
        Return selectOpr

 End Function

End Class
