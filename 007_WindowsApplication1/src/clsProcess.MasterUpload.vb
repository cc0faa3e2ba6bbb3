' Pushes master tables to a remote server as XML and handles pending product notifications.
' UploadMasters walks TA_MASTERS_LIST and builds a query for each master, bounded by database
' timestamp marks kept in TA_TIMPSTAMP_HDR. It turns the rows into XML batches and hands each
' batch to sendXML, which POSTs it and reads the status from the reply. notify reads pending rows
' from alert_product_notify and routes each one to sendmygst, receivecustomergst or SendBillAck by
' its message text. sendXML and sendmygst each load text into the shared cmn_xd and then read
' values with getXMLValue.
Imports System.Text
Imports System.Xml

Partial Friend Class clsProcess
 
    ''' <summary>
    ''' up_type selects the window: FULL sends rows up to the mark read now, and PERIODIC sends rows
    ''' changed since the last completed run. Any other value adds no timestamp filter and leaves
    ''' New_timestamp at 0. The last mark moves forward only after every master has been sent, so
    ''' any failure makes the next PERIODIC run resend from the old mark.
    ''' </summary>
    Sub UploadMasters(ByVal up_type As String)
        Dim dtMaster As New DataTable, strQry As String, uptojobid As String = ""
        Dim dtJOB As New DataTable
        Dim colNames() As String, TableName As String
        Dim New_timestamp As Double
        Dim EdColtype As String = ""
        Dim SlNoCol As String = ""
        Try
            If up_type = "FULL" Then
                ' FULL restarts change tracking. The current @@dbts is the upper bound for this
                ' run and is stored as the new mark. The last mark starts at 0 and takes the new
                ' mark only at the end of the run, so a failed run leaves every row to PERIODIC.
                SQLCONN.ExecuteQry("truncate table TA_TIMPSTAMP_HDR", True, Nothing, 30)
                New_timestamp = SQLCONN.GetValueFromTbl("select @@dbts+0", True, Nothing, 30)
                SQLCONN.ExecuteQry("insert into TA_TIMPSTAMP_HDR(TTH_LAST_TIMESTAMP,TTH_NEW_TIMESTAMP) values(0,@@dbts+0)", True, Nothing, 30)
            ElseIf up_type = "PERIODIC" Then
                ' In PERIODIC, New_timestamp is the lower bound, not the new mark: it takes the
                ' last completed mark. The current @@dbts is saved as TTH_NEW_TIMESTAMP and
                ' becomes the next lower bound when this run ends.
                New_timestamp = SQLCONN.GetValueFromTbl("select TTH_LAST_TIMESTAMP FROM TA_TIMPSTAMP_HDR ", True, Nothing, 30)
                SQLCONN.ExecuteQry("UPDATE TA_TIMPSTAMP_HDR SET TTH_NEW_TIMESTAMP=@@dbts+0  ", True, Nothing, 30)
            End If
            ' With Migration_sts set, migration masters are kept, only TML_ID 105 is left out, and
            ' the masters are sent in TML_ID order. Otherwise every master whose caption starts
            ' with MIGRATION is skipped.
            If Migration_sts = True Then
                strQry = "select * from TA_MASTERS_LIST where TML_ID <>105 order by TML_ID"
            Else
                strQry = "select * from TA_MASTERS_LIST where TML_CAPTION not like('MIGRATION%')"
            End If

            dtMaster = SQLCONN.GetDataTable(strQry, Nothing)
            For m As Integer = 0 To dtMaster.Rows.Count - 1
                EdColtype = ""
                SlNoCol = ""
                TableName = dtMaster.Rows(m)("TML_CAPTION").ToString.ToLower
                ' TML_COLUMN_LIST holds the column names joined by ~~. The same names are used to
                ' read the query result and, upper-cased, as the XML tags.
                colNames = Split(dtMaster.Rows(m)("TML_COLUMN_LIST"), "~~")
                strQry = dtMaster.Rows(m)("TML_COLUMN_QUERY")
                If up_type = "PERIODIC" Then
                    If Not IsDBNull(dtMaster.Rows(m)("TML_EDIT_COLNAME")) Then
                        ' Only rows whose edit column is null or equal to 19000101 pass this
                        ' filter.
                        If Trim(dtMaster.Rows(m)("TML_EDIT_COLNAME")) <> "" Then EdColtype = " and  isnull(" & dtMaster.Rows(m)("TML_EDIT_COLNAME") & ",'19000101')='19000101'"
                    End If
                    If Not IsDBNull(dtMaster.Rows(m)("TML_SLNO_COLUMNNAME")) Then
                        ' Rows must also have a serial above the TML_MAX_SLNO saved by the
                        ' previous run. The value is compared as quoted text, e.g. SLNO > '120'.
                        SlNoCol = " and " & dtMaster.Rows(m)("TML_SLNO_COLUMNNAME") & ">'" & dtMaster.Rows(m)("TML_MAX_SLNO") & "'"
                    End If
                End If
                ' A FULL run with Migration_sts sends migration masters with their query
                ' unchanged, with no timestamp bound.
                If up_type = "FULL" And InStr(UCase(dtMaster.Rows(m)("TML_CAPTION")), "MIGRATION") <> 0 And Migration_sts = True Then
                    strQry = strQry
                ElseIf up_type = "FULL" Then
                    ' The filter is joined with and when the query text contains where anywhere;
                    ' otherwise a where is added. EdColtype and SlNoCol are always empty here,
                    ' since only PERIODIC fills them.
                    strQry = strQry & IIf(InStr(LCase(strQry), "where") <> 0, " and ", "  where ") + "  timestamp < = " & New_timestamp & EdColtype & SlNoCol
                ElseIf up_type = "PERIODIC" Then
                    strQry = strQry & IIf(InStr(LCase(strQry), "where") <> 0, " and ", "  where ") + "  timestamp > " & New_timestamp & EdColtype & SlNoCol
                End If
                Dim is_migration_sts As Boolean = False
                dtJOB = SQLCONN.GetDataTable(strQry, Nothing)
                ' Rows are wrapped in a root element named after the lower-cased caption plus s,
                ' e.g. caption Item gives <items><item>...</item></items>.
                Dim tablexml As String = "<" + Trim(TableName) + "s>"
                For j As Integer = 0 To dtJOB.Rows.Count - 1
                    tablexml = tablexml + "<" + Trim(TableName) + ">" ''added a tag 
                    For i As Integer = 0 To colNames.Length - 1

                        ' A null value becomes an empty element, so each row carries one element
                        ' for every listed column.
                        If Not IsDBNull(dtJOB.Rows(j)(colNames(i).ToString)) Then

                            tablexml = tablexml + "<" + UCase(colNames(i).ToString) + ">" +
                                XMlEncode(dtJOB.Rows(j)(colNames(i).ToString)) + "</" + UCase(colNames(i).ToString) + ">"

                        Else
                            tablexml = tablexml + "<" + UCase(colNames(i).ToString) + "></" + UCase(colNames(i).ToString) + ">"
                        End If
                    Next

                    tablexml = tablexml + "</" + Trim(TableName) + ">"

                    ' A batch is sent after rows 300, 600 and so on, checked after that row is
                    ' added. The first batch therefore holds 301 rows and later batches 300. With
                    ' 650 rows, the sends carry rows 0-300, 301-600 and, after the loop, 601-649.
                    If j <> 0 Then
                        If j Mod 300 = 0 Then
                            tablexml = tablexml + "</" + Trim(TableName) + "s>"
                            If tablexml <> "" Then
                                ' The whole document, values included, is lower-cased before
                                ' sending. A failed send alerts the user and leaves the method at
                                ' once, so later masters are skipped and the last mark is not
                                ' moved.
                                If Not sendXML(LCase(tablexml), dtMaster.Rows(m)("TML_ID"), up_type, "NEW", TableName) Then ShowAlert("Issue occured in master sinc. Please verify the" +
                "Error log", "DradeRa service", Infragistics.Win.DefaultableBoolean.Default, False) : Exit Sub
                                tablexml = ""
                                tablexml = "<" + Trim(TableName) + "s>"
                            End If
                        End If
                    End If
                Next

                ' This closing send always happens. A master with no matching rows still sends an
                ' empty root element, and a batch that ended exactly on the last row is followed
                ' by an empty one.
                tablexml = tablexml + "</" + Trim(TableName) + "s>"
                If tablexml <> "" Then
                    If Not sendXML(LCase(tablexml), dtMaster.Rows(m)("TML_ID"), up_type, "NEW", TableName) Then ShowAlert("Issue occured in master sinc. Please verify the" +
                "Error log", "DradeRa service", Infragistics.Win.DefaultableBoolean.Default, False) : Exit Sub
                    tablexml = ""
                End If
                ' For masters with a serial column, TML_MAX_SLNO is set to the highest serial now
                ' in TML_MASTER_NAME, which the next PERIODIC run uses as its lower bound. TML_ID
                ' 8 is left out.
                If Not IsDBNull(dtMaster.Rows(m)("TML_SLNO_COLUMNNAME")) Then
                    If UCase(dtMaster.Rows(m)("TML_ID")) <> 8 And Not is_migration_sts Then
                        SQLCONN.ExecuteQry("UPDATE TA_MASTERS_LIST set TML_MAX_SLNO = (select max(" & dtMaster.Rows(m)("TML_SLNO_COLUMNNAME") & ") from " & dtMaster.Rows(m)("TML_MASTER_NAME") & ") where TML_ID=" & dtMaster.Rows(m)("TML_ID") & "", True, Nothing, 30)
                    End If
                End If
            Next
            ' Reached only when every master was sent. The mark read at the start becomes the next
            ' PERIODIC lower bound, so rows changed while this run was working are picked up then.
            SQLCONN.ExecuteQry("UPDATE TA_TIMPSTAMP_HDR SET TTH_LAST_TIMESTAMP = TTH_NEW_TIMESTAMP", True, Nothing, 30)
            Call ShowAlert("Masters uploaded to EvveVo Alert successfully", "DradeRa service", Infragistics.Win.DefaultableBoolean.Default, False)
        Catch Exe As Exception
            ' On an exception the error is logged, no success alert is shown and the mark stays,
            ' so the next PERIODIC run covers these rows again.
            Call ErrorHandler.WriteErrorLog(Exe.Message, True, "clsProcess", "uploadmasters", False)
        Finally
            dtMaster = Nothing
            dtJOB = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the reply's status is success. A reply starting with error, a thrown
    ''' exception or any other status gives False. IsserverActive is set from the reply text
    ''' whenever a reply arrives.
    ''' </summary>
    Function sendXML(ByVal xml As String, ByVal mstcode As Integer, ByVal up_type As String, ByVal TYPE As String, ByVal tableName As String) As Boolean
        Dim Results As String
        Try
            Results = WRequest(TAserverPath & "/rest/trans/upload/master/" & tableName & "?service_user_id=" & CustId & "&passcode=" & PassCode & "&orderno=" & OrdNo, "POST", xml, "*/*")
            If Results.ToString.StartsWith("error") Then
                IsserverActive = False
                ErrorHandler.WriteErrorLog(Results.ToString.ToLower, False, "clsProcess", "sendXML", False)
                Exit Function
            ElseIf Results.ToString.Contains("not active") Then
                IsserverActive = False
                cmn_xd.LoadXml(Results)
                Dim msg As String = clsprs.getXMLValue("message")
                Call ErrorHandler.WriteErrorLog(msg, True, "clsProcess", "sendXML", True)
            Else
                IsserverActive = True
            End If
            ' The reply is loaded into the shared cmn_xd before getXMLValue reads status and
            ' message.
            cmn_xd.LoadXml(Results)
            If getXMLValue("status") = "success" Then
                sendXML = True
            Else
                Call ErrorHandler.WriteErrorLog(getXMLValue("message").ToString, False, "clsProcess", "sendXML", False)
                sendXML = False
            End If
        Catch ex As Exception
            Call ErrorHandler.WriteErrorLog(ex.Message, False, "clsProcess", "sendXML", False)
        Finally
            Results = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the UTF-8 bytes of str.
    ''' </summary>
    Shared Function StrToByteArray(ByVal str As String) As Byte()
        Dim encoding As New System.Text.UTF8Encoding
        Return encoding.GetBytes(str)
    End Function

    Sub Active_Status_Update(ByVal sts As Integer)
        Try

            ' Sets this machine's TA_orderno row to sts and the database server's current time.
            ' Single quotes in the system name are doubled so the name stays a literal.
            SQLCONN.ExecuteQry("update TA_orderno set TAO_ACTIVE =" & sts & ",TAO_LAST_UPTIME=getdate() where TAO_SYSTEMNAME='" & Replace(SG_sytemName, "'", "''") & "'", True, Nothing, 30)
        Catch ex As Exception
            Call ErrorHandler.WriteErrorLog(ex.Message, True, "clsProcess", "Activestatusupdate", False)
        End Try
    End Sub

    ''' <summary>
    ''' Handles every pending P row in alert_product_notify on the given connection, choosing the
    ''' handler by message text. SENDMYGST is tested before RECEIVECUSTOMERGST, and anything else
    ''' goes to SendBillAck. An exception stops the loop, and rows not yet reached stay pending.
    ''' </summary>
    Sub notify(ByVal CON As classConnection)
        Dim alertType As Integer
        Dim dtNotify As New DataTable, dbName As String = ""
        ' For TAC products on a database whose name lacks TRAC, each row also carries APN_DB_NAME,
        ' which is copied into fetchDBName before that row is handled.
        If PRODUCTCODE = products.TAC And InStr(UCase(CON.DB), "TRAC") = 0 Then dbName = ",APN_DB_NAME" Else dbName = ""
        Try
            dtNotify = CON.GetDataTable("Select aid, apn_message, apn_retail_outletid, apn_tran_year" + dbName + " from alert_product_notify where apn_status='P'", Nothing)
            For s As Integer = 0 To dtNotify.Rows.Count - 1
                alertType = 1
                Dim issendmygst As Boolean = False
                If PRODUCTCODE = products.TAC And InStr(UCase(CON.DB), "TRAC") = 0 Then fetchDBName = dtNotify.Rows(s)("APN_DB_NAME")
                If dtNotify.Rows(s)("apn_message").ToString.ToUpper.Contains("SENDMYGST") Then
                    sendmygst(dtNotify.Rows(s)("apn_message") & "", Val(dtNotify.Rows(s)("aid") & ""), dtNotify.Rows(s)("apn_tran_year") & "", CON)
                ElseIf dtNotify.Rows(s)("apn_message").ToString.ToUpper.Contains("RECEIVECUSTOMERGST") Then
                    receivecustomergst(dtNotify.Rows(s)("apn_message") & "", Val(dtNotify.Rows(s)("aid") & ""), dtNotify.Rows(s)("apn_tran_year") & "", CON)
                Else
                    issendmygst = SendBillAck(dtNotify.Rows(s)("apn_message") & "", Val(dtNotify.Rows(s)("aid") & ""), dtNotify.Rows(s)("apn_tran_year") & "", Val(dtNotify.Rows(s)("Aid")), CON)
                End If
            Next
        Catch Exe As Exception
            ErrorHandler.WriteErrorLog(Exe.Message, True, "clsProcess", "notify", True)
        Finally
            dtNotify = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Sends the company GST details named in a notification message and records the outcome on
    ''' that alert_product_notify row. Returns True only on success. A failed or error reply marks
    ''' the row F, while any other reply or an exception only logs and leaves the row pending for
    ''' the next notify pass.
    ''' </summary>
    Function sendmygst(ByVal apn_message As String, ByVal aid As Integer, ByVal apn_tran_year As String, ByVal con As classConnection) As Boolean
        Dim strGstInfo As String, Results As String, companyName As String = "", companyAddress As String = "", tinno As String = ""
        Try
            PalertId = 0
            cmn_xd.LoadXml(apn_message)
            Dim companyInfo As New DataTable, CCode As String = getXMLValue("COMPANYCODE")
            ' Company details come from COMPANYMAST for DE, with the code prefixed by C, or from
            ' med_shop_mast for RPOS7 and RPOS6. Any other product, or no matching row, leaves
            ' name, address and tin empty.
            If PRODUCT_NAME = "DE" Then
                companyInfo = SQLCONN.GetDataTable("SELECT CNAME as companyName,ADDRESS as address,GIRNO as Tinno FROM ALRELIN..COMPANYMAST WHERE CMPCODE = 'C" + Replace(CCode, "'", "''") + "'", Nothing)
            ElseIf PRODUCT_NAME = "RPOS7" Or PRODUCT_NAME = "RPOS6" Then
                companyInfo = SQLCONN.GetDataTable("SELECT MSM_SHOP_DEC_NAME as companyName,(msm_SHOP_ADDR1+ ' ' + " _
                        + "MSM_SHOP_ADDR2+ ' ' + MSM_SHOP_ADDR3)  as address,MSM_VAT_TIN as Tinno FROM med_shop_mast  WHERE MSM_COMP_ID = '" + Replace(CCode, "'", "''") + "'", Nothing)
            End If
            If companyInfo.Rows.Count <> 0 Then
                companyName = companyInfo.Rows(0)("companyName").ToString
                companyAddress = companyInfo.Rows(0)("address").ToString
                tinno = companyInfo.Rows(0)("Tinno").ToString
            End If
            ' GSTNO and STATECODE are read here, while cmn_xd still holds the notification
            ' message; the reply is loaded into cmn_xd only after this step.
            strGstInfo = "<gstinfo><ccode>" + XMlEncode(CCode) + "</ccode><companyName>" + XMlEncode(companyName) + "</companyName><companyAddress>" _
                + XMlEncode(companyAddress) + "</companyAddress><tin>" + XMlEncode(tinno) + "</tin><gstin>" & XMlEncode(getXMLValue("GSTNO") & "") & "</gstin><gststatecode>" & XMlEncode(getXMLValue("STATECODE") & "") & "</gststatecode></gstinfo>"
            Results = WRequest(TAserverPath & "/rest/trans/send/gst/smsrequest?sid=" & CustId & "&passcode=" & PassCode & "&orderno=" & OrdNo, "POST", strGstInfo, "*/*")
            cmn_xd.LoadXml(Results)
            If getXMLValue("status") = "success" Then
                con.ExecuteQry("update alert_product_notify set apn_status='C',apn_complete_time=getdate(),APN_ALERT_ID=" & PalertId & ",APN_DELIVERY_DESC='Success' where aid=" & aid & "", True, Nothing, 30)
                sendmygst = True
            ElseIf getXMLValue("status") = "failed" Or getXMLValue("status") = "error" Then
                ' The server's message is stored as the delivery description with single quotes
                ' doubled.
                con.ExecuteQry("update alert_product_notify set apn_status='F',apn_complete_time=getdate(),APN_ALERT_ID=" & PalertId & ",APN_DELIVERY_DESC='" & Replace(getXMLValue("message") & "", "'", "''") & "' where aid=" & aid & "", True, Nothing, 30)
            Else
                Call ErrorHandler.WriteErrorLog(getXMLValue("message").ToString, False, "clsProcess", "sendmygst", False)
            End If
        Catch ex As Exception
            Call ErrorHandler.WriteErrorLog(ex.Message, False, "clsProcess", "sendmygst", False)
        Finally
            Results = Nothing
        End Try
    End Function


End Class
