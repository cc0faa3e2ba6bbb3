' Stand-in for the payment broker that payConnect's dllConfig.ini names (a billing service, not
' to be had here). CreateObject finds it by its ProgId. It answers every request declined, with a
' reply built from the request's own fields, unless a test's own call sets Approve.
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json.Linq

<ProgId("PayBroker.Broker")>
Public Class Broker

    ''' <summary>Set only by a test's own call; the broker declines otherwise.</summary>
    Public Shared Approve As Boolean = False

    Public Function PerformTransaction(json As String) As String
        Return Reply(json, "PerformTransaction")
    End Function

    Public Function ConfigureDevice(json As String) As String
        Return Reply(json, "ConfigureDevice")
    End Function

    Public Function InitPayConnect(json As String) As String
        Return Reply(json, "InitPayConnect")
    End Function

    Private Function Reply(json As String, operation As String) As String
        Dim request As JObject = JObject.Parse(json)
        Dim answer As New JObject(request)
        answer("status") = If(Approve, "approved", "declined")
        answer("operation") = operation
        Return answer.ToString(Newtonsoft.Json.Formatting.None)
    End Function

End Class
