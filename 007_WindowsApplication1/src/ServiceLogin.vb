Imports System.Text
Imports System.Web
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Posts a login request to the server and reports the outcome as a Boolean. All request values are
''' fixed at construction, so a caller builds one instance and then calls getServiceLogin.
''' </summary>
Public Class ServiceLogin
    Public Const serviceLoginAPI As String = "/website/auth_service_login.php" ' service login API path in server

    Private SAMServerPath As String ' server path for API endpoint
    Private username As String
    Private password As String
    Private productCode As Integer
    Private orderNumber As String
    Private fulfilmentNumber As String

    'Poducts for billing integration
    Public Enum ProductNames
        ''' <summary>
        ''' Only DE changes the request; RPOS7, RPOS6 and any other number all send product code
        ''' 500.
        ''' </summary>
        RPOS7 = 1
        RPOS6 = 2
        DE = 3
    End Enum

    Sub New(ByVal SAMServerPAth As String, ByVal username As String, ByVal password As String, ByVal productCode As Integer, ByVal orderNumber As String, ByVal fulfilmentNumber As String)
        Me.SAMServerPath = SAMServerPAth
        Me.username = username
        Me.password = password
        Me.productCode = productCode
        Me.orderNumber = orderNumber
        Me.fulfilmentNumber = fulfilmentNumber
    End Sub

    ''' <summary>
    ''' Returns True only when the reply's status, lowercased, equals "sucess". Any other status
    ''' shows error_message in a message box and gives False. A failed request, unparsable reply or
    ''' missing key is logged and also gives False.
    ''' </summary>
    Public Function getServiceLogin() As Boolean

        Try
            Dim JresponseObj As JObject
            Dim ResponseStr As String
            Dim servicePassword As String = ""
            Dim objMD5 As New MD5
            Dim sb_JsonParams As New StringBuilder
            Dim jsonList As List(Of KeyValuePair(Of String, String))

            ' generae json params array
            jsonList = New List(Of KeyValuePair(Of String, String))
            jsonList.Add(New KeyValuePair(Of String, String)("username", Me.username))
            jsonList.Add(New KeyValuePair(Of String, String)("password", objMD5.DigestStrToHexStr(Me.password))) 'Md5 encryption of password
            jsonList.Add(New KeyValuePair(Of String, String)("order_no", Me.orderNumber))

            ' A productCode of 3 (DE) sends "200"; every other value, such as 1 or 2, sends "500".
            If Me.productCode = ProductNames.DE Then
                jsonList.Add(New KeyValuePair(Of String, String)("product_code", "200"))
            Else
                jsonList.Add(New KeyValuePair(Of String, String)("product_code", "500")) ' syspro products product code must be 500
            End If


            jsonList.Add(New KeyValuePair(Of String, String)("fullfillment_no", Me.fulfilmentNumber))
            ' The version value is always sent as an empty string.
            jsonList.Add(New KeyValuePair(Of String, String)("version", ""))

            ' The object is assembled by hand, with each value written as given between double
            ' quotes. For example, username a gives {"username" : "a","password" : ...} with the
            ' remaining pairs in insertion order.
            sb_JsonParams.Append("{")
            For Each param As KeyValuePair(Of String, String) In jsonList
                sb_JsonParams.Append("""")
                sb_JsonParams.Append(param.Key)
                sb_JsonParams.Append("""")
                sb_JsonParams.Append(" : ")
                sb_JsonParams.Append("""")
                sb_JsonParams.Append(param.Value)
                sb_JsonParams.Append("""")
                ' A comma follows every pair except the last. IndexOf compares pairs by key and
                ' value, which locates each pair correctly here because every key is added once.
                If jsonList.IndexOf(param) <> (jsonList.Count() - 1) Then
                    sb_JsonParams.Append(",")
                End If
            Next
            sb_JsonParams.Append("}")

            ' request service login from server
            ResponseStr = requestServiceLogin(sb_JsonParams.ToString())

            ' return has been not null, then check status
            JresponseObj = DirectCast(Newtonsoft.Json.JsonConvert.DeserializeObject(ResponseStr), JObject)
            If JresponseObj.Item("status").ToString().ToLower() = "sucess" Then
                Return True
            Else
                ' if response Json error, then show error message
                MsgBox(JresponseObj.Item("error_message").ToString())
                Return False
            End If
        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "ServiceLogin", "getServiceLogin", False)
            Return False
        End Try


    End Function


    ''' <summary>
    ''' Sends the JSON as the auth query-string value of a POST with an empty body and returns the
    ''' reply text. Any exception is passed back to getServiceLogin's handler.
    ''' </summary>
    Private Function requestServiceLogin(jsonParams As String) As String

        Try
            ' The JSON text is appended without URL encoding: server path, then API path, then
            ' "?auth=", then the raw object.
            Dim jsonEndpoint As String = SAMServerPath & serviceLoginAPI & "?auth=" & jsonParams
            Dim responseData As String
            Dim responseBytes() As Byte

            Using wClient As New Net.WebClient
                wClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                ' The returned string is converted to bytes and back through the system default
                ' encoding before it is returned.
                responseBytes = System.Text.Encoding.Default.GetBytes(wClient.UploadString(jsonEndpoint, "POST", ""))
                responseData = System.Text.Encoding.Default.GetString(responseBytes)
                Return responseData ' return response JSON from server
            End Using
        Catch wex As Exception
            Throw wex
        End Try
    End Function

End Class
