Imports Microsoft.Win32

''' <summary>
''' The machine's local settings (registry HKCU\Software\Evvevo\&lt;section&gt;) and the product's
''' SQL Server settings that classConnection connects with.
''' </summary>
Public Module common_connection
    Private strServer As String = ""
    Private strOwnServer As String = ""
    Private strPassword As String = ""
    Private strProduct As String = ""

    ''' <summary>A local setting; "" when the section or value is absent.</summary>
    Public Function getLocalData(ByVal key As String, ByVal section As String) As String
        Using rk = Registry.CurrentUser.OpenSubKey("Software\Evvevo\" & section)
            If rk Is Nothing Then Return ""
            Return CStr(rk.GetValue(key, ""))
        End Using
    End Function

    Public Sub setLocalData(ByVal key As String, ByVal value As String, ByVal section As String)
        Using rk = Registry.CurrentUser.CreateSubKey("Software\Evvevo\" & section)
            rk.SetValue(key, value)
        End Using
    End Sub

    ''' <summary>
    ''' Reads the product's server instance (and the value Pwd, the sa password) from the product's
    ''' registry key: RPOS7 HKCU\Software\AlreLinRPOS7 ServerName, RPOS6 HKCU\Software\AlreLin_RPOS6
    ''' DataSourceConnectInstanceName, DE HKCU\Software\AlreLin5DE ServerName. On a client install
    ''' (the encrypted "product" of Software\immaculate7 resp. Software\Syclier is "client") the main
    ''' server is the encrypted ServerPath of Software\harmonious7 resp. Software\Rasthasvr, and the
    ''' product key's server stays the client's own. False for an unknown product or a missing key.
    ''' </summary>
    Public Function initializeConnectionObject(ByVal productName As String) As Boolean
        Dim keyName, valueName As String, clientKey As String = "", serverPathKey As String = ""
        Select Case productName
            Case "RPOS7"
                keyName = "Software\AlreLinRPOS7" : valueName = "ServerName"
                clientKey = "Software\immaculate7" : serverPathKey = "Software\harmonious7"
            Case "RPOS6"
                keyName = "Software\AlreLin_RPOS6" : valueName = "DataSourceConnectInstanceName"
            Case "DE"
                keyName = "Software\AlreLin5DE" : valueName = "ServerName"
                clientKey = "Software\Syclier" : serverPathKey = "Software\Rasthasvr"
            Case Else
                Return False
        End Select
        Using rk = Registry.CurrentUser.OpenSubKey(keyName)
            If rk Is Nothing Then Return False
            strServer = CStr(rk.GetValue(valueName, ""))
            strPassword = CStr(rk.GetValue("Pwd", ""))
        End Using
        strOwnServer = strServer
        If clientKey <> "" Then
            Using rk = Registry.CurrentUser.OpenSubKey(clientKey)
                If rk IsNot Nothing AndAlso LCase(fndecript(rk.GetValue("product"), "<decrypt-key>")) = "client" Then
                    Using rs = Registry.CurrentUser.OpenSubKey(serverPathKey)
                        If rs IsNot Nothing Then strServer = fndecript(rs.GetValue("ServerPath"), "<decrypt-key>")
                    End Using
                End If
            End Using
        End If
        strProduct = productName
        Return True
    End Function

    ''' <summary>A SqlClient connection string: the product's server, login sa, catalog db, Application Name app.</summary>
    Public Function getConnectionString(ByVal db As String, ByVal app As String, Optional ByVal isClient As Boolean = False) As String
        Dim b As New SqlClient.SqlConnectionStringBuilder
        b.DataSource = If(isClient, strOwnServer, strServer)
        If db <> "" Then b.InitialCatalog = db
        b.UserID = "sa"
        b.Password = strPassword
        If app <> "" Then b.ApplicationName = app
        Return b.ConnectionString
    End Function
End Module
