Imports System.Web

''' <summary>
''' SAX content handler that turns parsed alert XML into notifications. Element text fills
''' parm1..parm6; closing an element runs that tag's configured message query with those values to
''' build alertsxmlstr. A closing BILLSAVE element also queues stock and loyalty rows in
''' alert_product_notify.
''' </summary>
Public Class clsCommonparser
    Implements MSXML2.IVBSAXContentHandler
    Public ReaderCtrl As MSXML2.IMXReaderControl
    Dim i As Integer
    Dim j As Integer
    Dim alerttype As Integer
    Dim strSendSMS As String
    Dim strSendEmail As String
    Dim aconf As Integer
    Dim Qry As String
    Dim Clsvalue As String
    Dim parmqvalue As String
    ''' <summary>
    ''' Splits the text on "~~" into parm1..parm6 by position. For example, "101~~A~~5" sets
    ''' parm1="101", parm2="A" and parm3="5", while parm4..parm6 keep whatever earlier calls stored.
    ''' Pieces past the sixth are ignored.
    ''' </summary>
    Public Sub characters(ByRef strChars As String) Implements MSXML2.IVBSAXContentHandler.characters
        Dim y As Integer = 1
        Try
            '*****Reading the values from xml tag* 
            Clsvalue = strChars
            Dim strval = Split(Clsvalue, "~~")
            Dim tot_items = UBound(strval)
            For y = 0 To tot_items
                If y = 0 Then
                    parm1 = strval(y)
                ElseIf y = 1 Then
                    parm2 = strval(y)
                ElseIf y = 2 Then
                    parm3 = strval(y)
                ElseIf y = 3 Then
                    parm4 = strval(y)
                ElseIf y = 4 Then
                    parm5 = strval(y)
                ElseIf y = 5 Then
                    parm6 = strval(y)
                End If
            Next
        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "clsCommonParrser", "characters", True)
        End Try
    End Sub
    Public WriteOnly Property documentLocator() As MSXML2.IVBSAXLocator Implements MSXML2.IVBSAXContentHandler.documentLocator
        Set(ByVal RHS As MSXML2.IVBSAXLocator)
        End Set
    End Property
    ''' <summary>
    ''' These values are shared by characters, endElement and generatermsg and are never reset, so
    ''' each one survives until later text replaces it.
    ''' </summary>
    Dim parm1 As String
    Dim parm2 As String
    Dim parm3 As String
    Dim parm4 As String
    Dim parm5 As String
    Dim parm6 As String
    Dim finmsg As String
    Public Sub endDocument() Implements MSXML2.IVBSAXContentHandler.endDocument
    End Sub
    ''' <summary>
    ''' Runs whenever any element closes, with strQName used as the alert tag. Only the first
    ''' alert_message_config row for that tag and PRODUCTCODE is used. Its query is rewritten by
    ''' Getparm, and generatermsg runs only when the rewritten query is non-empty.
    ''' </summary>
    Public Sub endElement(ByRef strNamespaceURI As String, ByRef strLocalName As String, ByRef strQName As String) Implements MSXML2.IVBSAXContentHandler.endElement
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Try
            ' Single quotes in the tag name are doubled before the name is placed in the SQL text.
            Dim strdet As String = "select amc_msg_content,AMC_MSG_QRY,amc_alert_acd_fk from alert_message_config where  AMC_ALERT_ACD_FK =(select acd_id from alert_config_dtl where acd_tag='" & Replace(strQName, "'", "''") & "')AND AMC_PRODUCT_ID=" & PRODUCTCODE
            dt = SQLCONN.GetDataTable(strdet, Nothing)
            If dt.Rows.Count > 0 Then
                Getparm(dt.Rows(0).Item("AMC_MSG_QRY") & "")
                Dim Qrystr As String = parmqvalue
                If Qrystr <> "" Then
                    generatermsg("", dt.Rows(0).Item("amc_alert_acd_fk"), Qrystr, strQName)
                End If
            End If
            ' For a bill save, parm1 is the bill or sequence number both checks filter on. Stock
            ' alerts run only for product codes 3 and 5; loyalty alerts run for every product
            ' code.
            If strQName = "BILLSAVE" Then
                If PRODUCTCODE = 3 Or PRODUCTCODE = 5 Then
                    StockAlert(parm1)
                End If
                LoyaltyAlert(parm1)
            End If
        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "clsCommonParrser", "endElement", True)
        Finally
            dt = Nothing
            dt1 = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Reads current stock, minimum and maximum for each item on bill seqno, reading columns by
    ''' position (code, stock, min, max). It queues one alert_product_notify row with status 'P' for
    ''' each triggered condition.
    ''' </summary>
    Public Sub StockAlert(ByVal seqno As String)

        Dim chkmsg As String
        Dim intmaxlimit As Integer
        Dim intminlimit As Integer
        Dim stockQuery As String = ""
        Dim stockvalue As Integer
        Dim dt As DataTable
        Try
            ' Codes 3 and 5 share one query. Any other code besides TAC leaves the query empty,
            ' and the resulting command error is caught and logged.
            If PRODUCTCODE = 5 Then
                stockQuery = "SELECT MIH_ITEM_CODE ,MIH_ITEM_TOT_STOCK,ISNULL(MIH_ITEM_MIN_QTY,0),ISNULL(MIH_ITEM_MAX_QTY,0) FROM MED_ITEM_HDR WHERE MIH_ITEM_CODE IN(select mbd_item_code from med_bill_dtl where mbd_bill_no in(@PARM1) group by mbd_item_code) "
            ElseIf PRODUCTCODE = 3 Then
                stockQuery = "SELECT MIH_ITEM_CODE ,MIH_ITEM_TOT_STOCK,ISNULL(MIH_ITEM_MIN_QTY,0),ISNULL(MIH_ITEM_MAX_QTY,0) FROM MED_ITEM_HDR WHERE MIH_ITEM_CODE IN(select mbd_item_code from med_bill_dtl where mbd_bill_no in(@PARM1) group by mbd_item_code) "
            ElseIf PRODUCTCODE = products.TAC Then
                ' For TAC, stock is the sum of Qty+Fqty in the database named by fetchDBName,
                ' limited to product codes sold (itype 'S') under the sequence number.
                stockQuery = "select a.pcode,Sum(Qty+Fqty) as Stock," & _
                    "a.mqty MinQty," & _
                    "A.MaxQty MaxQty " & _
                 "from " & fetchDBName & "..Product Product  with (nolock)," & fetchDBName & "..Promas  a with (nolock)" & _
                 " where product.pcode=a.pcode and product.pcode in(Select pcode from " & fetchDBName & "..sales where itype='S' and Seqno=@PARM1" & _
                  " group by pcode) and a.pcode in(Select pcode from " & fetchDBName & "..sales where itype='S' and Seqno=@PARM1" & _
                  " group by pcode) group by a.pcode,a.mqty ,A.MaxQty"
            End If

            dt = GetParmTable(stockQuery, seqno)
            For i As Integer = 0 To dt.Rows.Count - 1
                'the default value is zero for min and maxlimit
                stockvalue = dt.Rows(i).Item(1)
                intminlimit = dt.Rows(i).Item(2)
                intmaxlimit = dt.Rows(i).Item(3)
                Dim fields As String = ""
                Dim fieldvalues As String = ""
                ' Only TAC rows also record the database name in APN_DB_NAME.
                If PRODUCTCODE = products.TAC Then
                    fields = ",APN_DB_NAME"
                    fieldvalues = ",'" & fetchDBName & "'"
                End If
                ' Each check fires only when get_SMSTYPEID returns a non-zero id for its alert
                ' type. For example, stock 3 with min 5 and max 0 queues only MINSTOCK. Stock 0
                ' queues only ZEROSTOCK, because the minimum check needs non-zero stock.
                If stockvalue = 0 And (Not (get_SMSTYPEID("ZEROSTOCK") = 0)) Then
                    chkmsg = "<ALERTS><STOCK><ZEROSTOCK>" & dt.Rows(i).Item(0) & "</ZEROSTOCK></STOCK></ALERTS>"
                    SQLCONN.ExecuteQry("insert into alert_product_notify(apn_message,apn_submit_time,apn_status" & fields & ") values('" & chkmsg & "',getdate(),'P'" & fieldvalues & ")", True, Nothing, 30)
                End If
                If stockvalue <> 0 And stockvalue < intminlimit And (Not (get_SMSTYPEID("MINSTOCK") = 0)) Then
                    chkmsg = "<ALERTS><STOCK><MINSTOCK>" & dt.Rows(i).Item(0) & "</MINSTOCK></STOCK></ALERTS>"
                    SQLCONN.ExecuteQry("insert into alert_product_notify(apn_message,apn_submit_time,apn_status" & fields & ") values('" & chkmsg & "',getdate(),'P'" & fieldvalues & ")", True, Nothing, 30)
                End If
                ' A maximum of 0 means no upper limit, so no MAXSTOCK row is queued for that item.
                If intmaxlimit <> 0 And stockvalue > intmaxlimit And (Not (get_SMSTYPEID("MAXSTOCK") = 0)) Then
                    chkmsg = "<ALERTS><STOCK><MAXSTOCK>" & dt.Rows(i).Item(0) & "</MAXSTOCK></STOCK></ALERTS>"
                    SQLCONN.ExecuteQry("insert into alert_product_notify(apn_message,apn_submit_time,apn_status" & fields & ") values('" & chkmsg & "',getdate(),'P'" & fieldvalues & ")", True, Nothing, 30)
                End If
            Next i
        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "clsCommonParrser", "StockAlert", True)
        Finally
            dt = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Queues a LOYALTY row for each customer on bill seqno whose code is not 0. For codes 3 and 5,
    ''' only customers flagged for loyalty are returned. Unlike StockAlert, no database name is
    ''' stored for TAC.
    ''' </summary>
    Public Sub LoyaltyAlert(ByVal seqno As String)
        Dim Alertmsg As String
        Dim loyaltyQuery As String = ""
        Dim dt As DataTable
        Try
            If PRODUCTCODE = 5 Then
                loyaltyQuery = "select mcm_cust_code from med_bill_hdr inner join med_customer_mast on mbh_Bill_cust_code=mcm_cust_code where mbh_bill_no in(@PARM1) and MCM_ALLOW_LOYALTY=1"
            ElseIf PRODUCTCODE = 3 Then
                loyaltyQuery = "select mcm_cust_code from med_bill_hdr inner join med_customer_mast on mbh_Bill_cust_code=mcm_cust_code where mbh_bill_no in(@PARM1) and mcm_loyalty_allowed=1"
            ElseIf PRODUCTCODE = products.TAC Then
                loyaltyQuery = "select ccode from outstand  inner join acmas on code=ccode  where seqno=@PARM1"
            End If
            dt = GetParmTable(loyaltyQuery, seqno)
            For i As Integer = 0 To dt.Rows.Count - 1
                If (dt.Rows(i).Item(0) <> 0) And (Not (get_SMSTYPEID("LOYALTY") = 0)) Then
                    Alertmsg = "<ALERTS><SALESALERTS><LOYALTY>" & dt.Rows(i).Item(0) & "</LOYALTY></SALESALERTS></ALERTS>"
                    SQLCONN.ExecuteQry("insert into alert_product_notify(apn_message,apn_submit_time,apn_status) values('" & Alertmsg & "',getdate(),'P')", True, Nothing, 30)
                End If
            Next i
        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "clsCommonParrser", "LoyaltyAlert", True)
        Finally
            dt = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' This and the following callbacks do nothing; alerts are driven only by characters and
    ''' endElement.
    ''' </summary>
    Public Sub endPrefixMapping(ByRef strPrefix As String) Implements MSXML2.IVBSAXContentHandler.endPrefixMapping
    End Sub
    Public Sub ignorableWhitespace(ByRef strChars As String) Implements MSXML2.IVBSAXContentHandler.ignorableWhitespace
    End Sub
    Public Sub processingInstruction(ByRef strTarget As String, ByRef strData As String) Implements MSXML2.IVBSAXContentHandler.processingInstruction
    End Sub
    Public Sub skippedEntity(ByRef strName As String) Implements MSXML2.IVBSAXContentHandler.skippedEntity
    End Sub
    Public Sub startDocument() Implements MSXML2.IVBSAXContentHandler.startDocument
    End Sub
    Public Sub startElement(ByRef strNamespaceURI As String, ByRef strLocalName As String, ByRef strQName As String, ByVal oAttributes As MSXML2.IVBSAXAttributes) Implements MSXML2.IVBSAXContentHandler.startElement
    End Sub
    Public Sub startPrefixMapping(ByRef strPrefix As String, ByRef strURI As String) Implements MSXML2.IVBSAXContentHandler.startPrefixMapping
    End Sub
    ''' <summary>
    ''' Case-insensitive, trimmed match of ColName against the column captions. For a table loaded
    ''' from a reader, the captions are the column names.
    ''' </summary>
    Public Function checkCol(ByVal dt As DataTable, ByVal ColName As String) As Boolean
        For i = 0 To dt.Columns.Count - 1
            If UCase(Trim(dt.Columns(i).Caption)) = UCase(Trim(ColName)) Then
                Return True
            End If
        Next i
        Return False
    End Function
    ''' <summary>
    ''' Builds the alert body: the query runs with parm1..parm6, and each configured field of the
    ''' first result row becomes an entry keyed by its HQ tag. The result is stored in alertsxmlstr
    ''' only when the query returns rows and Stype has a type id.
    ''' </summary>
    Private Sub generatermsg(ByVal msgcont As String, ByVal AlertId As Integer, ByVal msgqry As String, ByVal Stype As String)
        ' Palertid is set even when no message ends up being built.
        Palertid = AlertId
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Dim a As String
        ' For product codes other than 5, 3 and TAC, STRCONDB stays in the query text unchanged.
        If PRODUCTCODE = 5 Then 'for Rpos7 DB
            msgqry = Replace(msgqry, "STRCONDB", "RPOS7" & ".")
        ElseIf PRODUCTCODE = 3 Then
            msgqry = Replace(msgqry, "STRCONDB", "medishopdb" & ".")
        ElseIf PRODUCTCODE = products.TAC Then 'for Rpos6.1 DB
            msgqry = Replace(msgqry, "STRCONDB", fetchDBName & ".")
        End If
        Try
            ' All six values are always passed; the query may use any subset of @PARM1..@PARM6.
            dt1 = GetParmTable(msgqry, parm1, parm2, parm3, parm4, parm5, parm6)
            If dt1.Rows.Count > 0 Then
                'For total no of tags in messageconf table
                If (Not (get_SMSTYPEID(Stype) = 0)) Then
                    Dim Identifierid As String
                    Dim qry1 As String = "SELECT ami_var_name,ami_identifier,amf_field_name,AMI_HQ_TAG FROM ALERT_MESSAGE_IDENTIFIER,ALERT_MESSAGE_FIELDNAME" _
                     & "  Where AMI_FIELD_ID = AMF_ID And AMF_PRODUCT_ID = " & PRODUCTCODE & " AND ami_alert_id =" & AlertId
                    dt = SQLCONN.GetDataTable(qry1, Nothing)
                    ' The output shape is
                    ' <type>id</type><attributeValue><entry><key>tag</key><value>v</value></entry>...</attributeValue>,
                    ' placed after msgcont's initial text.
                    msgcont &= "<type>" & get_SMSTYPEID(Stype) & "</type>"
                    msgcont &= "<attributeValue>"
                    For i As Integer = 0 To dt.Rows.Count - 1
                        msgcont &= "<entry>"
                        a = UCase(dt.Rows(i)("amf_field_name"))
                        ' Field names containing GFTENCRIPT are read from the same-named column,
                        ' decrypted by fndecript and HTML-encoded. These columns skip checkCol, so
                        ' a missing column raises an error that is logged and leaves alertsxmlstr
                        ' unchanged.
                        If InStr(1, a, "GFTENCRIPT") > 0 Then
                            a = Trim(dt1.Rows(0)(a) & "")
                            a = fndecript(a, "ENCRYPTION_KEY_PLACEHOLDER")
                            msgcont &= "<key>" & dt.Rows(i)("AMI_HQ_TAG") & "</key>"
                            msgcont &= "<value>" & HttpUtility.HtmlEncode(a) & "</value>"
                        Else
                            ' A field with no matching column still produces an empty
                            ' <entry></entry>.
                            If checkCol(dt1, a) Then
                                msgcont &= "<key>" & dt.Rows(i)("AMI_HQ_TAG") & "</key>"
                                ' Whole numbers lose their decimals and other numbers are rounded,
                                ' so 12.0 is written as 12 and 12.456 as 12.46. Non-numeric values
                                ' are HTML-encoded, with DBNull written as empty text.
                                If IsNumeric(dt1.Rows(0)(a)) Then
                                    If dt1.Rows(0)(a) = Int(dt1.Rows(0)(a)) Then
                                        msgcont &= "<value>" & Int(dt1.Rows(0)(a)) & "</value>"
                                    Else
                                        msgcont &= "<value>" & Math.Round(CDbl(dt1.Rows(0)(a)), 2) & "</value>"
                                    End If
                                Else
                                    msgcont &= "<value>" & HttpUtility.HtmlEncode(IIf(IsDBNull(dt1.Rows(0)(a)), "", dt1.Rows(0)(a))) & "</value>"
                                End If
                            End If
                        End If
                        msgcont &= "</entry>"
                    Next i
                    msgcont &= "</attributeValue>"
                    alertsxmlstr = msgcont
                End If
            End If
        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "clsCommonParrser", "generatormsg", True)
        Finally
            dt = Nothing
            dt1 = Nothing
        End Try
    End Sub
    ' *****************************  function for getting SMS and EMAIL TYPE ID *******************************SMSSS
    Public Function get_SMSTYPEID(ByVal CONDITION As String) As Integer
        ' Returns the TAS_ID of the first DT_GetValues row whose TAS_NAME equals CONDITION. It
        ' returns 0 when nothing matches or the lookup fails, and callers read 0 as the alert type
        ' not being configured.
        Try
            TMPROW = DT_GetValues.Select("TAS_NAME='" & CONDITION & "'")
            If TMPROW.GetLength(0) <> 0 Then
                get_SMSTYPEID = TMPROW(0).Item("TAS_ID")
            End If
        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "clsCommonParrser", "get_SMSTYPEID", True)
        End Try
    End Function
    ' The placeholders PARM1..PARM6 (bare or quoted) become the parameters @PARM1..@PARM6, whose
    ' values generatermsg passes with the query.
    Public Sub Getparm(ByVal parmvalue As String)
        ' The whole query is upper-cased first, literals included, and the result is stored in
        ' parmqvalue for endElement. For example, "select a from t where b='parm1' and c=PARM2"
        ' becomes "SELECT A FROM T WHERE B=@PARM1 AND C=@PARM2".
        parmvalue = Replace(Replace(UCase(parmvalue), "'PARM1'", "PARM1"), "PARM1", "@PARM1")
        parmvalue = Replace(Replace(UCase(parmvalue), "'PARM2'", "PARM2"), "PARM2", "@PARM2")
        parmvalue = Replace(Replace(UCase(parmvalue), "'PARM3'", "PARM3"), "PARM3", "@PARM3")
        parmvalue = Replace(Replace(UCase(parmvalue), "'PARM4'", "PARM4"), "PARM4", "@PARM4")
        parmvalue = Replace(Replace(UCase(parmvalue), "'PARM5'", "PARM5"), "PARM5", "@PARM5")
        parmvalue = Replace(Replace(UCase(parmvalue), "'PARM6'", "PARM6"), "PARM6", "@PARM6")
        parmqvalue = parmvalue
    End Sub
    ' The rows of sql with the values as the parameters @PARM1, @PARM2, ... (in that order).
    Private Function GetParmTable(ByVal sql As String, ByVal ParamArray values() As String) As DataTable
        ' Opens its own connection using SQLCONN's connection string. The table is fully loaded
        ' before the command and connection are disposed.
        Using cn As New SqlClient.SqlConnection(SQLCONN.ConnectionString), cmd As New SqlClient.SqlCommand(sql, cn)
            For k As Integer = 0 To values.Length - 1
                ' A Nothing value is sent as an empty string, and every value is added as a
                ' string.
                cmd.Parameters.AddWithValue("@PARM" & (k + 1), If(values(k), ""))
            Next
            cn.Open()
            GetParmTable = New DataTable
            GetParmTable.Load(cmd.ExecuteReader())
        End Using
    End Function
End Class
