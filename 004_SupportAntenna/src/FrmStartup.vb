Imports System.Text
Imports Newtonsoft.Json
Imports System.Xml
Imports System.Net
Imports System.IO
Imports Infragistics.Win.Misc
''' <summary>
''' Hidden start-up form that drives a tray icon and desktop alerts. Timer1 keeps the status display
''' current and uploads pending post_to_crm rows. Timer2 sends the employee and user-mapping rows.
''' Every network step reads from and writes to the local database through classConnection, and the
''' SAM server answers are turned into status values on those same rows.
''' </summary>
Public Class FrmStartup
    ''' <summary>
    ''' Status table from the last ShowStatus call that stored one. Its "signal" entry is compared
    ''' with the next result to decide whether a change alert is needed. It stays Nothing until the
    ''' first ShowStatus call.
    ''' </summary>
    Dim hshSupportStatus As System.Collections.Hashtable
    ''' <summary>
    ''' Controls whether alerts close by themselves. The first tray-icon click sets it to False, and
    ''' nothing in this class sets it back, so every later alert stays open.
    ''' </summary>
    Dim ISautoclose As Boolean = True
    ''' <summary>
    ''' The order matters here. The instance check runs first, then start-up registration, then
    ''' alert styling before any alert can show, then the timer. The statistics and country lookups
    ''' run only when a connection is available at load. An exception from any step skips the steps
    ''' after it, including starting Timer1.
    ''' </summary>
    Private Sub FrmStartup_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Only the tray icon and the alerts are meant to be seen, so the form itself is hidden
            ' at once.
            Me.Visible = False
            Me.Hide()
            ' A second copy ends here, before it can touch the registry, start timers or post
            ' data.
            CheckForExistingInstance()
            AddToStartUp()
            WriteErrorLog("24 * 7 Support Antenna started")
            Initialize_alert()
            ' A 100 ms first interval makes the first Timer1_Tick run almost right after load.
            ' That tick then replaces the interval with the real refresh period.
            Timer1.Interval = 100
            Timer1.Start()
            If IsConnectionAvailable() Then
                uploadDbstatics()
                getCountryByIp()
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, Me.Name, Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub
    ''' <summary>
    ''' Registers the running executable under the per-user Run key so Windows starts it at logon.
    ''' The path is wrapped in double quotes so a path with spaces stays one command.
    ''' </summary>
    Public Sub AddToStartUp()
        Try
            Dim objReg As Microsoft.Win32.RegistryKey
            ' OpenSubKey with True asks for write access. If the key cannot be opened, the
            ' SetValue call on Nothing throws, and the error is only logged.
            objReg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", True)
            objReg.SetValue("AlreLin24x7", """" + Application.ExecutablePath + """")

        Catch ex As Exception
            WriteErrorLog(ex.Message, True, Me.Name, Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Ends the whole process with End when another process has the same name. It also ends it when
    ''' a mono-sgen process has a command-line argument whose file name without extension matches.
    ''' No error handling here, so a failure while reading /proc propagates to FrmStartup_Load's
    ''' handler.
    ''' </summary>
    Public Sub CheckForExistingInstance()
        Dim name As String = System.Diagnostics.Process.GetCurrentProcess.ProcessName
        ' Under Mono every other Mono program is named mono-sgen: its command line names the program.
        If System.Diagnostics.Process.GetProcessesByName(name).Length > 1 OrElse System.Diagnostics.Process.GetProcessesByName("mono-sgen").Any(Function(p) File.ReadAllText("/proc/" & p.Id & "/cmdline").Split(ChrW(0)).Any(Function(a) Path.GetFileNameWithoutExtension(a) = name)) Then
            End
        End If

    End Sub
    ''' <summary>
    ''' Maps a signal value to a tray icon resource named "t" plus the value. Values above 5 and
    ''' below 100 are clamped to 5. For example, "7" loads "t5", "3" loads "t3", and 100 loads
    ''' "t100". The value 100 also switches alert text to red bold, marking no connection.
    ''' </summary>
    Public Sub LoadIcon(ByVal ImageIndex As String)
        Try
            ' The tooltip text is refreshed on every call, so a caption change in ObjAntenna shows
            ' up at the next status update.
            TrayIcon.Text = ObjAntenna._Caption + "(Click to see status)" ' get the icon 
            If Val(ImageIndex) > 5 And Val(ImageIndex) < 100 Then
                ' Assigning 5 to the string parameter stores "5", so the resource name becomes
                ' "t5".
                ImageIndex = 5
            End If
            TrayIcon.Icon = My.Resources.ResourceManager.GetObject("t" & ImageIndex)
            If Val(ImageIndex) = 100 Then
                Alert.TextAppearance.ForeColor = Color.Red
                Alert.TextAppearance.FontData.Bold = Infragistics.Win.DefaultableBoolean.True
            Else
                Alert.TextAppearance.ForeColor = Color.Black
                Alert.TextAppearance.FontData.Bold = Infragistics.Win.DefaultableBoolean.False

            End If


        Catch ex As Exception
            WriteErrorLog(ex.Message, True, Me.Name, Reflection.MethodBase.GetCurrentMethod().Name)
            ' Rethrown so the calling ShowStatus handler also sees the failure. It is logged there
            ' a second time.
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' A click turns off auto-close for this and all later alerts. It forces a fresh server status
    ''' with the alert shown even if nothing changed, then checks for a new version. Errors appear
    ''' in a message box, since a user has just interacted.
    ''' </summary>
    Private Sub TrayIcon_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TrayIcon.MouseClick
        Try
            ISautoclose = False
            ShowStatus(True, True)
            getVersionNotification()
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, Me.Name, Reflection.MethodBase.GetCurrentMethod().Name)
            MsgBox(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Posts one post_to_crm row to the server. The row's meta data is sent as a "meta_data"
    ''' header. The body is either empty or the given file. The XML reply sets PTC_STATUS to 'S' on
    ''' SUCCESS, or to 'F' with the server's ERROR_MESSAGE on FAILURE. Every exception also marks
    ''' the row 'F' with its message, and the file is deleted afterwards whatever the outcome.
    ''' </summary>
    Public Sub uploadData(ByVal uri As String, _
                          ByVal id As String, _
                          Optional ByVal filepath As String = "", _
                          Optional ByVal sync_purpose As String = "")
        Dim WB As WebClient = Nothing
        Dim connection As classConnection = Nothing
        Dim statusSql As String = ""
        Dim doc As XmlDocument
        Dim responseBytes As Byte()
        Try
            connection = New classConnection(getLocalData("DBName", "LOCAL"))
            ' The meta data travels in a header, so the server receives the row description apart
            ' from the uploaded body.
            Dim meta_data As String = connection.GetValueFromTbl("select ptc_meta_data from post_to_crm where ptc_id = " & id, True).ToString
            WB = New WebClient()
            WB.Headers.Add("Content-Type", "application/octet-stream")
            WB.Headers.Add("meta_data", meta_data)
            If filepath = "" Then
                ' UploadString returns a string. It is turned into bytes so both branches end with
                ' a byte array that is decoded the same way below.
                responseBytes = System.Text.Encoding.Default.GetBytes(WB.UploadString(uri, "POST", ""))
            Else
                responseBytes = WB.UploadFile(uri, "POST", filepath)
            End If
            doc = New XmlDocument()
            doc.LoadXml(System.Text.Encoding.Default.GetString(responseBytes))
            ' A reply without a /POST_POS_RES/STATUS node makes InnerText throw a
            ' NullReferenceException. The general handler then records that exception message as
            ' an 'F' remark.
            If doc.SelectSingleNode("/POST_POS_RES/STATUS").InnerText.ToUpper = "SUCCESS" Then
                statusSql = String.Format("update post_to_crm set PTC_STATUS = 'S' where PTC_ID={0} ", id)
                If sync_purpose = "UserAddonMapping" Then
                    Dim result As String = CStr(connection.GetValueFromTbl("select PTC_META_DATA from POST_TO_CRM where PTC_ID= " & id, True))
                    ' Single quotes are doubled so the stored meta data fits inside the SQL string
                    ' literal.
                    connection.ExecuteQry("update RSM_CONFIG set USER_LIC_MAP_DTL = '" & Replace(result, "'", "''") & "'", True)
                End If
            ElseIf doc.SelectSingleNode("/POST_POS_RES/STATUS").InnerText.ToUpper = "FAILURE" Then
                statusSql = String.Format("update post_to_crm set PTC_STATUS = 'F',PTC_REMARKS = '{0}' where PTC_ID={1}", Replace(doc.SelectSingleNode("/POST_POS_RES/ERROR_MESSAGE").InnerText, "'", "''"), id)
            End If
            connection.ExecuteQry(statusSql, True)
        Catch ex As XmlException
            ' Reached when the server answered with a body that is not well-formed XML.
            statusSql = String.Format("update post_to_crm set PTC_STATUS = 'F',PTC_REMARKS = '{0}' where PTC_ID={1}", Replace(ex.Message, "'", "''"), id)
            connection.ExecuteQry(statusSql, True)
            WriteErrorLog(ex.Message, True, Me.Name, Reflection.MethodBase.GetCurrentMethod().Name)
        Catch ex As WebException
            Dim res As String = ""
            If ex.Response IsNot Nothing Then
                ' The remark is the HTTP status code name followed directly by the exception text,
                ' for example "NotFound" plus the message.
                res = String.Format(CType(ex.Response, HttpWebResponse).StatusCode.ToString + ex.Message)
            Else
                res = ex.Message
            End If
            statusSql = String.Format("update post_to_crm set PTC_STATUS = 'F',PTC_REMARKS = '{0}' where PTC_ID={1}", Replace(res, "'", "''"), id)
            connection.ExecuteQry(statusSql, True)
            WriteErrorLog(ex.Message, True, Me.Name, Reflection.MethodBase.GetCurrentMethod().Name)
        Catch ex As Exception
            statusSql = String.Format("update post_to_crm set PTC_STATUS = 'F',PTC_REMARKS = '{0}' where PTC_ID={1}", Replace(ex.Message, "'", "''"), id)
            connection.ExecuteQry(statusSql, True)
            WriteErrorLog(ex.Message, True, Me.Name, Reflection.MethodBase.GetCurrentMethod().Name)
        Finally
            ' Deleting the file here means a temporary zip written by postPatchLogToSAM is removed
            ' after success and after every handled failure. Deletion errors are swallowed.
            WB = Nothing
            Try
                connection = Nothing
                doc = Nothing
                If filepath.Trim.Length <> 0 Then File.Delete(filepath)
            Catch ex As Exception
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Sends every pending ('P') post_to_crm row except those whose meta data is the employee
    ''' marker, which postAutoSyncToSAM handles. An attachment is first written to a randomly named
    ''' zip under Apppath, and uploadData later deletes it. Any exception ends the loop silently,
    ''' and the remaining rows stay 'P' for the next tick.
    ''' </summary>
    Private Sub postPatchLogToSAM()
        Dim Connection As classConnection = Nothing
        Try
            Connection = New classConnection(getLocalData("DBName", "LOCAL"))
            Dim zip_path As String = ""
            Dim dataTable As DataTable = Connection.GetDataTable("select ptc_id,ptc_purpose,ptc_meta_data,ptc_attachment from post_to_crm where PTC_STATUS = 'P' and ptc_meta_data<>'MySOLBENIAEmp'")

            For Each dataRow As DataRow In dataTable.Rows

                If dataRow.Item("ptc_meta_data") Is DBNull.Value Then Connection.ExecuteQry("update post_to_crm set ptc_status='F',ptc_remarks='Meta data missing' where ptc_id=" & dataRow("ptc_id"), True)
                Dim zip_file As Object = dataRow.Item("ptc_attachment")
                ' A DBNull attachment gives "" from ToString, so no file is written. A byte array
                ' gives its type name, so it goes to the else branch.
                If zip_file.ToString = "" Then
                    zip_path = ""
                Else
                    Dim zip_filebytes As Byte() = zip_file
                    ' Five random characters from a 36-character set give names such as
                    ' "K3Z9A.zip" inside Apppath.
                    zip_path = Apppath + "\" + getRandomString(5) + ".zip"
                    File.WriteAllBytes(zip_path, zip_filebytes)
                End If
                uploadData(SAMserverPath + "/sam_posting.php", _
                           dataRow.Item("ptc_id"), _
                           zip_path)

            Next
        Catch ex As Exception
        Finally
            ' The null-conditional call skips closing when the constructor failed and Connection
            ' is still Nothing.
            Connection?.closeConnection()
            If Connection IsNot Nothing Then Connection = Nothing
            Connection = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Builds a string of size characters, each picked from uppercase letters and digits.
    ''' Random.Next excludes its upper bound, so the index stays within 0 to 35. A size of 0 returns
    ''' an empty string.
    ''' </summary>
    Private Function getRandomString(ByVal size As Integer) As String
        Dim builder As New StringBuilder()
        Dim random As New Random()
        Dim ch As Char
        Dim allowedChars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ1234567890"
        For i As Integer = 0 To size - 1
            ch = allowedChars(random.[Next](0, allowedChars.Length))
            builder.Append(ch)
        Next i
        Return builder.ToString()
    End Function
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Try
            ' After the first tick the period comes from ObjAntenna._RefreshInterval, in
            ' milliseconds. A value of 0 falls back to 300000 ms, which is five minutes.
            Timer1.Interval = If(ObjAntenna._RefreshInterval = 0, 300000, ObjAntenna._RefreshInterval)
            If Timer1.Interval = 0 Then
                Timer1.Interval = 300000
            End If
            ' The status refresh with server ping runs only when online. getVersionNotification
            ' does its own connectivity check, so it is called unconditionally.
            If IsConnectionAvailable() Then ShowStatus(True, True)
            getVersionNotification()
            ' Pending uploads are retried on every tick. Rows that fail become 'F' in uploadData,
            ' so they are not picked up again by the 'P' filter.
            If IsConnectionAvailable() Then postPatchLogToSAM()
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, Me.Name, Reflection.MethodBase.GetCurrentMethod().Name)
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Sends POSTdata as a UTF-8, form-urlencoded body and returns the whole response body as a
    ''' string. A non-success HTTP status or a network failure raises a WebException from
    ''' GetResponse, which reaches the caller unhandled. An empty POSTdata sends a zero-length body.
    ''' </summary>
    Function WRequest(ByVal URL As String, ByVal POSTdata As String) As String
        Dim Request As System.Net.WebRequest = System.Net.WebRequest.Create(URL)
        ' Set the Method property of the request to POST.
        Request.Method = "POST"
        ' Create POST data and convert it to a byte array.
        Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(POSTdata)
        ' Set the ContentType property of the WebRequest.
        Request.ContentType = "application/x-www-form-urlencoded"
        ' Set the ContentLength property of the WebRequest.
        Request.ContentLength = byteArray.Length
        ' Get the request stream.
        Dim dataStream As System.IO.Stream = Request.GetRequestStream()
        ' Write the data to the request stream.
        dataStream.Write(byteArray, 0, byteArray.Length)
        ' Close the Stream object.
        dataStream.Close()
        ' Get the response.
        Dim Response As System.Net.WebResponse = Request.GetResponse()
        ' Get the stream containing content returned by the server.
        dataStream = Response.GetResponseStream()
        ' Open the stream using a StreamReader for easy access.
        Dim reader As System.IO.StreamReader = New System.IO.StreamReader(dataStream)
        ' Read the content.
        Dim responseFromServer As String = reader.ReadToEnd()
        ' Clean up the streams.
        reader.Close()
        dataStream.Close()
        Response.Close()
        Return responseFromServer
    End Function
    ''' <summary>
    ''' Runs only when some employee in the view still has is_mygftrole_synced = 0. It serializes
    ''' those employees with the shop identity and customer id, encrypts the JSON, and posts it. A
    ''' "status" of "1" marks the employees synced and the given post_to_crm row 'S'. Anything else
    ''' marks the row 'F' with the server message. A WebException is swallowed, so the row stays 'P'
    ''' and is tried again on a later Timer2 tick.
    ''' </summary>
    Public Sub send_emp_details(Optional ByVal post_to_CRM_pk As Integer = 0)
        ' Created outside the Try, so a connection failure propagates to the caller instead of
        ' reaching this method's handlers.
        Dim Connection As classConnection = New classConnection(getLocalData("DBName", "LOCAL"))

        Try
            If Connection.GetValueFromTbl("select count(*) from rsm_employee_master,VU_myEvveVo_userlist where is_mygftrole_synced=0 and emp_id=rem_emp_id", False) > 0 Then
                Dim qrystr As String = ""
                Dim emp_details As New emp_details
                Dim dataTable As DataTable
                qrystr &= "SELECT rem_emp_userid,rem_fullname,rem_emp_password,rem_system_access,rem_role_id,rem_emp_id,rem_email,rem_mobile,rem_active,mygf_role_id,rem_role_id,rrm_role_name "
                qrystr &= "FROM rsm_employee_master INNER JOIN VU_myEvveVo_userlist ON emp_id=rem_emp_id "
                qrystr &= "INNER JOIN rsm_role_master ON RRM_Role_Id = REM_ROLE_ID "
                qrystr &= "where is_mygftrole_synced=0 "
                dataTable = Connection.GetDataTable(qrystr)
                Dim emp_detsList As New List(Of emp_det)
                Dim objEmp_det As emp_det
                ' strIdentity combines the default shop's licence number, with dashes removed, and
                ' the decrypted product code. uploadDbstatics also sends this shared value.
                strIdentity = Replace(Connection.GetValueFromTbl("select msm_rad_lic_no from med_shop_mast where msm_default = 1", True) & "", "-", "") & fndecript(CStr(Connection.GetValueFromTbl("select msm_prod_code from med_shop_mast where msm_default = 1", True)), "DECRYPTION_KEY_PLACEHOLDER")
                For i As Integer = 0 To dataTable.Rows.Count - 1
                    objEmp_det = New emp_det
                    objEmp_det.user_name = dataTable.Rows(i).Item("REM_EMP_USERID").ToString
                    objEmp_det.contact_name = dataTable.Rows(i).Item("REM_FULLNAME").ToString
                    objEmp_det.system_access = dataTable.Rows(i).Item("rem_system_access").ToString
                    objEmp_det.user_email = dataTable.Rows(i).Item("rem_email").ToString
                    objEmp_det.user_gf_role = dataTable.Rows(i).Item("mygf_role_id").ToString
                    ' Each user id is prefixed with the shop identity. For example, identity
                    ' "AB12" and employee id 17 give "AB12-17".
                    objEmp_det.user_id = strIdentity + "-" + dataTable.Rows(i).Item("rem_emp_id").ToString
                    objEmp_det.user_mobile = dataTable.Rows(i).Item("rem_mobile").ToString
                    objEmp_det.user_password = dataTable.Rows(i).Item("rem_emp_password").ToString
                    objEmp_det.user_pos_role = dataTable.Rows(i).Item("rrm_role_name").ToString
                    objEmp_det.user_role_id = dataTable.Rows(i).Item("rem_role_id").ToString
                    objEmp_det.user_status = dataTable.Rows(i).Item("rem_active").ToString
                    emp_detsList.Add(objEmp_det)
                Next
                ' Serializing and then deserializing without a target type turns the typed list
                ' into a generic JSON array token before it is stored in items.
                emp_details.items = Newtonsoft.Json.JsonConvert.DeserializeObject(Newtonsoft.Json.JsonConvert.SerializeObject(emp_detsList))

                emp_details.customer_id = Connection.GetValueFromTbl("select top 1 msm_customerid from med_shop_mast", True)
                Dim str As String = Newtonsoft.Json.JsonConvert.SerializeObject(emp_details).ToString
                ' The whole JSON document is passed to getBlowFishValue with "E", and the result
                ' of that call is what gets posted.
                Dim bfstr As String = getBlowFishValue("E", str)
                Dim response As String = WRequest(SAMserverPath + "/post_pos_users_with_encryption.php", bfstr)
                Dim responseJSON As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(response)
                ' A reply without a "status" field gives Nothing here. The Equals call below then
                ' throws, and the general handler logs it.
                Dim status As String = responseJSON.Item("status")
                If status.Equals("1") Then
                    ' The synced flag is set for every employee row matched by the view, not only
                    ' for the rows read above.
                    Connection.ExecuteQry("update rsm_employee_master set is_mygftrole_synced =1 where rem_emp_id in (select emp_id from VU_myEvveVo_userlist)", True)
                    ' With the default post_to_CRM_pk of 0, this update and the failure update
                    ' only match a row whose id is 0.
                    Connection.ExecuteQry("update post_to_crm set PTC_STATUS = 'S' where ptc_meta_data='MySOLBENIAEmp' and ptc_id=" & post_to_CRM_pk, True)
                Else
                    Dim msg As String = responseJSON.Item("message")
                    Connection.ExecuteQry("update post_to_crm set PTC_STATUS = 'F',ptc_remarks = '" & Replace(msg, "'", "''") & "' where ptc_meta_data='MySOLBENIAEmp' and ptc_id=" & post_to_CRM_pk, True)
                    ' A server message mentioning a user is logged as a warning asking for the
                    ' employee details to be corrected.
                    If msg.Contains("for the User") Then
                        WriteErrorLog("Warning..!! System identifies that some Employee Details in POS are incorrect. Please correct them in Security Manager", True, Me.Name, Reflection.MethodBase.GetCurrentMethod().Name)
                    End If
                End If
            End If
        Catch webEx As WebException
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, Me.Name, Reflection.MethodBase.GetCurrentMethod().Name)
        Finally
            Connection.closeConnection()
            Connection = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Connects to the SAM server and reads its version message. Unless "VerUpdStat" is "1", a
    ''' non-empty "NewVersion" is added to the patch history table with status 'P', together with
    ''' its download and release-notes links. A version that is already listed is not inserted
    ''' again.
    ''' </summary>
    Public Sub getVersionNotification()
        Try
            If IsConnectionAvailable() = False Then Exit Sub
            ObjAntenna.ConnectSAM()
            Dim objhash As System.Collections.Hashtable = ObjAntenna.GetVersionMessage
            If objhash("VerUpdStat") = "1" Then Exit Sub
            initializeConnectionObject(ObjAntenna._productName)

            Dim ObjConnection As New classConnection(getLocalData("DBName", "LOCAL"))
            If objhash("NewVersion") <> "" Then
                ' The count check keeps repeated calls, such as every timer tick and every tray
                ' click, from inserting the same version twice.
                If ObjConnection.GetValueFromTbl("select count(*) from  SOLBENIA_patch_history where GPH_VersionNo = '" & Replace(CStr(objhash("NewVersion")), "'", "''") & "'", True) = 0 Then
                    ObjConnection.ExecuteQry("insert into SOLBENIA_patch_history(GPH_VersionNo,GPH_downloadlink,GPH_releasenoteslink,GPH_status) values ('" & Replace(CStr(objhash("NewVersion")), "'", "''") & "','" & Replace(CStr(objhash("DownloadLink")), "'", "''") & "','" & Replace(CStr(objhash("ReleaseNotes")), "'", "''") & "','P')", True)
                    ObjConnection = Nothing
                End If
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, Me.Name, Reflection.MethodBase.GetCurrentMethod().Name)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Reads the latest status table from ObjAntenna, pinging the server first when PingServer is
    ''' set. When "reason" and "signal" are both present, the reason is formatted green for a signal
    ''' above 3 and red otherwise. Once a previous status exists, an alert appears only on a signal
    ''' change or when showAlert is set. An empty table is treated as no internet and alerted once.
    ''' </summary>
    Public Sub ShowStatus(Optional ByVal PingServer As Boolean = False, Optional ByVal showAlert As Boolean = False)
        Try
            If PingServer Then ObjAntenna.GetStatus()

            Dim objhash As System.Collections.Hashtable = ObjAntenna.GetMessage
            Dim Text As String = ""
            If objhash.ContainsKey("reason") Then
                If objhash.ContainsKey("signal") Then
                    ' Val("4") gives 4, so the text is green. A signal of "3" or lower, or a
                    ' non-numeric one, gives red.
                    If Val(objhash("signal")) > 3 Then
                        Text = FormatHTML(objhash("reason"), "Verdana", "Green", True)

                    Else
                        Text = FormatHTML(objhash("reason"), "Verdana", "Red", True)

                    End If
                End If

            Else
                ' The formatted value is not assigned, so Text stays empty when "reason" is
                ' missing.
                FormatHTML(objhash("reason"), "Verdana", "Black", True)
            End If
            If objhash.Count > 0 Then
                LoadIcon(objhash("signal"))
                ' The first call with a ping, or any call without one, goes to the else branch.
                ' That branch stores the table and alerts unconditionally.
                If PingServer And hshSupportStatus IsNot Nothing Then
                    'ShowAlert only when there is a status change
                    If hshSupportStatus("signal") <> objhash("signal") Then
                        showAlertMsg(Text & "<br/>" & objhash("remarks") & Space(20))
                        hshSupportStatus = objhash
                    Else
                        If showAlert Then showAlertMsg(Text & "<br/>" & objhash("remarks") & Space(20))
                    End If

                Else
                    hshSupportStatus = objhash
                    showAlertMsg(Text & "<br/>" & objhash("remarks") & Space(20))

                End If
            Else
                'Shooting this alert once when there is no internet connection
                If ObjAntenna._LastSignalStrength <> 100 Or showAlert Then
                    ' Setting the field to 100 makes later empty results skip this block until
                    ' showAlert is passed.
                    ObjAntenna._LastSignalStrength = 100 ' Setting to the lowest for no internet
                    LoadIcon(100) ' Showing No internet
                    ' The empty table stored here has no "signal" entry. The next real status
                    ' therefore compares unequal and shows an alert.
                    hshSupportStatus = objhash
                    showAlertMsg("No internet connection")
                End If

            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, Me.Name, Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub
    ''' <summary>
    ''' Sets the alert's look once at load. AutoClose is set False here, but showAlertMsg overrides
    ''' it on every call from ISautoclose. The customized empty string blanks the tooltip of the
    ''' alert's link element.
    ''' </summary>
    Public Sub Initialize_alert()
        Alert.Style = Infragistics.Win.Misc.DesktopAlertStyle.Office2007
        Alert.Appearance.Image = My.Resources.ResourceManager.GetObject("support1")
        Alert.ImageSize = New Drawing.Size(64, 64)
        Alert.CaptionAppearance.FontData.SizeInPoints = 10
        Alert.TextAppearance.FontData.SizeInPoints = 10
        Alert.TextAppearance.TextHAlign = Infragistics.Win.HAlign.Left
        Alert.TextAppearance.TextVAlign = Infragistics.Win.VAlign.Middle
        Alert.TreatCaptionAsLink = Infragistics.Win.DefaultableBoolean.False
        Alert.TreatTextAsLink = Infragistics.Win.DefaultableBoolean.False
        Alert.AllowMove = Infragistics.Win.DefaultableBoolean.False
        Alert.AutoClose = Infragistics.Win.DefaultableBoolean.False
        Infragistics.Win.Misc.Resources.Customizer.SetCustomizedString("DesktopAlertLinkUIElement_Text_ToolTipText_Office2007", String.Empty)

    End Sub
    ''' <summary>
    ''' Shows one alert with the caption taken from ObjAntenna. While ISautoclose is True, the alert
    ''' closes after 5000 ms, which is five seconds. Otherwise it stays until the user closes it.
    ''' </summary>
    Public Sub showAlertMsg(ByVal Text As String)

        Dim alertInfo As New Infragistics.Win.Misc.UltraDesktopAlertShowWindowInfo

        alertInfo.Text = Text
        alertInfo.Caption = ObjAntenna._Caption
        If ISautoclose Then
            Alert.AutoClose = Infragistics.Win.DefaultableBoolean.True
            Alert.AutoCloseDelay = 5000
        Else
            Alert.AutoClose = Infragistics.Win.DefaultableBoolean.False

        End If

        Alert.Show(alertInfo)
    End Sub
    ''' <summary>
    ''' Wraps Text in a Font tag for the alert's HTML text, replacing an empty font name or colour
    ''' with Verdana or Black. For example, ("Online", "", "", True) gives "&lt;Font face='Verdana'
    ''' color='Black'&gt;&lt;b&gt;Online&lt;/b&gt;&lt;/Font&gt;".
    ''' </summary>
    Public Function FormatHTML(ByVal Text As String, _
                              ByVal FontName As String, _
                              ByVal FontColor As String, _
                              ByVal ISBold As Boolean) As String
        If FontName = "" Then
            FontName = "Verdana"
        End If
        If FontColor = "" Then
            FontColor = "Black"
        End If
        FormatHTML = "<Font face='" + FontName + "' color='" + FontColor + "'>" & IIf(ISBold, "<b>", "") & Text & IIf(ISBold, "</b>", "") & "</Font>"
    End Function
    ''' <summary>
    ''' Handles the pending rows that Timer2 is responsible for. A row whose meta data is the
    ''' employee marker goes to send_emp_details. A row whose purpose is "UserMappingSync" goes to
    ''' send_user_mapping. Other rows are not touched here. An exception stops the loop without
    ''' logging.
    ''' </summary>
    Private Sub postAutoSyncToSAM()
        Dim Connection As classConnection = Nothing
        Dim dataTable As DataTable = Nothing
        Try
            Connection = New classConnection(getLocalData("DBName", "LOCAL"))
            Dim zip_path As String = ""
            Dim purpose As String
            Dim meta_data As String
            dataTable = Connection.GetDataTable("select ptc_id,ptc_purpose,ptc_meta_data,ptc_attachment from post_to_crm where PTC_STATUS = 'P' ")

            For Each dataRow As DataRow In dataTable.Rows

                meta_data = dataRow.Item("ptc_meta_data").ToString
                If Not String.IsNullOrEmpty(meta_data) AndAlso meta_data = "MySOLBENIAEmp" Then
                    ' The row id is passed on so send_emp_details can set that row's status.
                    send_emp_details(dataRow.Item("ptc_id"))
                Else
                    purpose = dataRow.Item("ptc_purpose").ToString
                    If Not String.IsNullOrEmpty(purpose) AndAlso purpose = "UserMappingSync" Then
                        send_user_mapping(dataRow.Item("ptc_id"))
                    End If
                End If
            Next
        Catch ex As Exception
        Finally
            Connection?.closeConnection()
            dataTable = Nothing
            If Connection IsNot Nothing Then Connection = Nothing
            Connection = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Runs the auto-sync only when a connection is available, so offline ticks leave every row
    ''' 'P'.
    ''' </summary>
    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        If IsConnectionAvailable() Then
            postAutoSyncToSAM()
        End If
    End Sub
    ''' <summary>
    ''' Uploads the given row as a user add-on mapping, but only while at least one
    ''' "UserMappingSync" row is still pending. Errors are swallowed.
    ''' </summary>
    Private Sub send_user_mapping(Optional ByVal pk_id As Integer = 0)
        Dim Connection As classConnection = Nothing
        Try
            Connection = New classConnection(getLocalData("DBName", "LOCAL"))
            If Connection.GetValueFromTbl("select count(*) from post_to_crm where PTC_PURPOSE = 'UserMappingSync' and PTC_STATUS = 'P'", True) > 0 Then
                uploadData_BodyTag(SAMserverPath + "/sam_posting.php", _
                                   pk_id, _
                                   "UserAddonMapping")
            End If

        Catch ex As Exception
        Finally
            Connection?.closeConnection()
            Connection = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Like uploadData, but the row's meta data is posted as a JSON body instead of a header, and
    ''' no file is involved. After the 'S' or 'F' update, the "UserAddonMapping" step runs whichever
    ''' status came back. That step marks the users named in VALID_USERS as synced, copies the meta
    ''' data into RSM_CONFIG, and stores a non-empty STORE_URL on the shop.
    ''' </summary>
    Private Sub uploadData_BodyTag(ByVal uri As String, _
                        ByVal id As String, _
                        Optional ByVal sync_purpose As String = "")

        Dim connection As classConnection = Nothing
        Dim statusSql As String = ""
        Dim doc As New XmlDocument()
        Dim responseBytes As Byte()
        statusSql = ""
        Dim WB As New WebClient()
        Try
            connection = New classConnection(getLocalData("DBName", "LOCAL"))
            Dim meta_data As String = connection.GetValueFromTbl("select ptc_meta_data from post_to_crm where ptc_id = " & id, True).ToString

            WB.Headers.Add("Content-Type", "application/json")

            responseBytes = System.Text.Encoding.Default.GetBytes(WB.UploadString(uri, "POST", meta_data))
            doc = New XmlDocument()
            doc.LoadXml(System.Text.Encoding.Default.GetString(responseBytes))


            If doc.SelectSingleNode("/POST_POS_RES/STATUS").InnerText.ToUpper = "SUCCESS" Then
                statusSql = String.Format("update post_to_crm set PTC_STATUS = 'S' where PTC_ID={0} ", id)

            ElseIf doc.SelectSingleNode("/POST_POS_RES/STATUS").InnerText.ToUpper = "FAILURE" Then
                statusSql = String.Format("update post_to_crm set PTC_STATUS = 'F',PTC_REMARKS = '{0}' where PTC_ID={1}", Replace(doc.SelectSingleNode("/POST_POS_RES/ERROR_MESSAGE").InnerText, "'", "''"), id)
            End If
            connection.ExecuteQry(statusSql, True)
            If sync_purpose = "UserAddonMapping" Then
                ' The null-conditional returns Nothing when VALID_USERS is absent, and appending
                ' "" turns that into an empty string for toSqlInList.
                Dim mapped_users As String = doc.SelectSingleNode("/POST_POS_RES/VALID_USERS")?.InnerText & ""
                Dim mapped_users_list As String = toSqlInList(mapped_users)
                ' An empty list would give "in ()", so the update is skipped when no valid users
                ' came back.
                If Not mapped_users_list = "" Then
                    connection.ExecuteQry("update med_addon_lic_user_dtl set IS_ADDONMAPPING_SYNCED = 1 where user_code in (" & mapped_users_list & ")", True)
                End If
                Dim result As String = connection.GetValueFromTbl("select PTC_META_DATA from POST_TO_CRM where PTC_ID= " & id, True).ToString
                connection.ExecuteQry("update RSM_CONFIG set USER_LIC_MAP_DTL = '" & Replace(result, "'", "''") & "'", True)
                Dim wr_url As String = doc.SelectSingleNode("/POST_POS_RES/STORE_URL")?.InnerText & ""
                If wr_url <> "" Then
                    connection.ExecuteQry("update MED_SHOP_MAST set MSM_WR_URL = '" & Replace(wr_url, "'", "''") & "'", True)
                End If
            End If

        Catch ex As Exception
            ' Every failure marks the row 'F' with the exception text.
            statusSql = String.Format("update post_to_crm set PTC_STATUS = 'F',PTC_REMARKS = '{0}' where PTC_ID={1}", Replace(ex.Message, "'", "''"), id)
            connection.ExecuteQry(statusSql, True)
            ' Unreachable-server failures are logged with the second WriteErrorLog argument False;
            ' all others use True.
            If ex.Message.Contains("Unable to connect to the remote server") Then
                WriteErrorLog(ex.Message, False, Me.Name, Reflection.MethodBase.GetCurrentMethod().Name)
            Else
                WriteErrorLog(ex.Message, True, Me.Name, Reflection.MethodBase.GetCurrentMethod().Name)
            End If

        Finally
            WB = Nothing
            connection = Nothing
            doc = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Turns a comma-separated list into a quoted SQL IN list. One pair of surrounding quotes is
    ''' removed and doubled quotes inside are undone, then every item is re-quoted with its quotes
    ''' doubled. For example, "a, 'b''c' ,,d" gives "'a','b''c','d'". Empty items are dropped, so an
    ''' empty input returns an empty string.
    ''' </summary>
    Private Function toSqlInList(ByVal values As String) As String
        Dim items As New List(Of String)
        For Each item As String In values.Split(","c)
            Dim value As String = item.Trim()
            If value.Length >= 2 AndAlso value.StartsWith("'") AndAlso value.EndsWith("'") Then
                value = value.Substring(1, value.Length - 2).Replace("''", "'")
            End If
            If value <> "" Then items.Add("'" & value.Replace("'", "''") & "'")
        Next
        Return String.Join(",", items.ToArray())
    End Function
    ''' <summary>
    ''' Reports the local database size to the GFTSERVER address once. A "success" reply stores
    ''' "yes" under DBstatussent, and later starts then skip the report. Every error is swallowed,
    ''' so a failed attempt is retried on the next start.
    ''' </summary>
    Private Sub uploadDbstatics()
        Dim Connection As classConnection = Nothing

        Try
            Dim server As String = getLocalData("GFTSERVER", "LOCAL") & "/post_customer_environment_data.php"

            Connection = New classConnection(getLocalData("DBName", "LOCAL"))
            Dim dbname As String = getLocalData("DBName", "LOCAL")
            Dim dbstatussent As String = ""
            dbstatussent = getLocalData("DBstatussent", "LOCAL")
            If dbstatussent = "" Then
                ' sys.master_files reports size in 8 KB pages, so size * 8 gives kilobytes for
                ' each file of the named database.
                Dim dbsizetable As DataTable = Connection.GetDataTable("SELECT DB_NAME(database_id) AS DatabaseName," & _
                                                                       "Name AS Logical_Name," & _
                                                                       "\Physical_Name," & _
                                                                       "(size * 8) Sizekb" & _
                                                                       " FROM sys.master_files WHERE DB_NAME(database_id) ='" & Replace(dbname, "'", "''") & "'")
                ' The first row and the second row are added together, so the total does not
                ' depend on which row is the log file. Fewer than two rows throws and ends the
                ' method silently.
                Dim dbsizeKB As Long = dbsizetable.Rows(0).Item("sizekb")
                Dim logfilesizeKB As Long = dbsizetable.Rows(1).Item("sizekb")
                WriteErrorLog("Db size : " & dbsizeKB + logfilesizeKB)
                Dim request_obj As New Newtonsoft.Json.Linq.JObject
                request_obj.Add("identity", strIdentity)
                request_obj.Add("eidentity", strEidentity)
                ' Kilobytes times 1024 gives bytes. For example, 10240 KB plus 1024 KB gives 11264
                ' KB, which is 11534336 bytes.
                request_obj.Add("db_size_bytes", (dbsizeKB + logfilesizeKB) * 1024)
                Dim request_str As String = request_obj.ToString
                WriteErrorLog("request : " & request_str)
                Dim response_str As String = ""
                response_str = WRequest(server, request_str)
                WriteErrorLog("response : " & response_str)
                Dim json_response As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(response_str)
                Dim status As String = json_response.GetValue("status")
                If status = "success" Then
                    setLocalData("DBstatussent", "yes", "LOCAL")
                End If
            ElseIf dbstatussent = "yes" Then
                Exit Sub
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Looks up the country once per machine. If no CountrybyIp value is stored, it posts an empty
    ''' body to the lookup service and stores a non-empty "country" field from the JSON reply. Any
    ''' failure is ignored, so the lookup runs again on the next start.
    ''' </summary>
    Private Sub getCountryByIp()
        Try
            Dim server As String = "http://iplocator.example/iplocator.php"
            Dim countryByIp As String = ""
            countryByIp = getLocalData("CountrybyIp", "LOCAL")
            If countryByIp = "" Then
                Dim response_str As String = WRequest(server, "")
                WriteErrorLog("response : " & response_str)
                Dim json_response As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(response_str)
                Dim ipcountry As String = json_response.GetValue("country")
                If ipcountry <> "" Then
                    setLocalData("CountrybyIp", ipcountry, "LOCAL")
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
