Imports System.Text.RegularExpressions

''' <summary>Master upload: the masters of TA_MASTERS_LIST changed since the last @@dbts watermark go to
''' the TA server in batches; the watermark (TA_TIMPSTAMP_HDR) and TML_MAX_SLNO move on.</summary>
<Collection("alert client")>
Public Class MasterUploadTests

    ''' <summary>
    ''' Adds `count` customers with consecutive codes in one multi-row insert, named "Cust " plus
    ''' the code. For example, Customers(3, 1) adds only code 3, "Cust 3".
    ''' </summary>
    Private Shared Sub Customers(ByVal first As Integer, ByVal count As Integer)
        AlertEnv.Exec("insert into med_customer_mast (MCM_CUST_CODE, MCM_CUST_NAME) values " &
                      String.Join(",", Enumerable.Range(first, count).Select(Function(i) "(" & i & ",'Cust " & i & "')")))
    End Sub

    ''' <summary>
    ''' Returns one number per logged customer upload, in posting order: how many `&lt;customer&gt;`
    ''' elements that post carried. {301, 300, 1} means three posts of those sizes.
    ''' </summary>
    Private Shared Function Uploads() As Integer()
        Return AlertEnv.Posted().Where(Function(l) l.Contains("/upload/master/customer?")).
            Select(Function(l) Regex.Matches(l, "<customer>").Count).ToArray()
    End Function

    Private Shared Sub Prepare()
        ' Registers one master whose serial column is MCM_CUST_CODE, with TML_MAX_SLNO starting at
        ' '0'. The later TML_MAX_SLNO checks therefore follow the highest customer code sent.
        AlertEnv.Reset("TA_MASTERS_LIST", "TA_TIMPSTAMP_HDR", "med_customer_mast")
        AlertEnv.Exec("insert into TA_MASTERS_LIST (TML_ID, TML_CAPTION, TML_COLUMN_LIST, TML_COLUMN_QUERY, TML_SLNO_COLUMNNAME, TML_MAX_SLNO, TML_MASTER_NAME) values " &
                      "(1, 'Customer', 'MCM_CUST_CODE~~MCM_CUST_NAME', 'select MCM_CUST_CODE, MCM_CUST_NAME from med_customer_mast', 'MCM_CUST_CODE', '0', 'med_customer_mast')")
    End Sub

    <Fact>
    Public Sub FullThenPeriodicUploadSendsWhatChangedSinceTheWatermark()
        Prepare()
        Customers(1, 2)
        CommonVariable.clsprs.UploadMasters("FULL")
        Assert.Equal({2}, Uploads())
        ' The expected element text is lower case ("cust 1" for the stored "Cust 1"), so this
        ' match depends on the body as it appears in the posted log.
        Assert.Contains("<customers><customer><mcm_cust_code>1</mcm_cust_code><mcm_cust_name>cust 1</mcm_cust_name></customer>", AlertEnv.Posted()(0))
        ' Right after a FULL upload the last and new timestamps must be equal. This value becomes
        ' the mark that the periodic run has to pass.
        Dim mark As Long = CLng(AlertEnv.Value("select TTH_LAST_TIMESTAMP from TA_TIMPSTAMP_HDR"))
        Assert.Equal(mark, CLng(AlertEnv.Value("select TTH_NEW_TIMESTAMP from TA_TIMPSTAMP_HDR")))
        Assert.Equal("2", AlertEnv.Value("select TML_MAX_SLNO from TA_MASTERS_LIST"))

        Customers(3, 1)
        ' Only customer 3 was added after the watermark, so the second post holds one row and the
        ' max serial rises from 2 to 3.
        CommonVariable.clsprs.UploadMasters("PERIODIC")
        Assert.Equal({2, 1}, Uploads())
        Assert.Contains("<mcm_cust_code>3</mcm_cust_code>", AlertEnv.Posted()(1))
        Assert.True(CLng(AlertEnv.Value("select TTH_LAST_TIMESTAMP from TA_TIMPSTAMP_HDR")) > mark)
        Assert.Equal("3", AlertEnv.Value("select TML_MAX_SLNO from TA_MASTERS_LIST"))
    End Sub

    <Fact>
    Public Sub RowsGoInBatchesOfThreeHundredAfterTheFirstRow()
        Prepare()
        Customers(1, 602)
        CommonVariable.clsprs.UploadMasters("FULL")
        ' 602 rows split as 301 + 300 + 1. The first post carries one row more than the 300 in
        ' each later batch.
        Assert.Equal({301, 300, 1}, Uploads())
    End Sub

    <Fact>
    Public Sub AFullUploadThatFailsLeavesItsRowsToThePeriodicUpload()
        Prepare()
        Customers(1, 2)
        Dim server As String = CommonVariable.TAserverPath
        ' Sends the FULL upload to an address it cannot reach, so that run fails. The Finally
        ' block restores the real server path for the periodic run and for later tests.
        CommonVariable.TAserverPath = "http://127.0.0.1:1"
        Try
            CommonVariable.clsprs.UploadMasters("FULL")
        Finally
            CommonVariable.TAserverPath = server
        End Try
        CommonVariable.clsprs.UploadMasters("PERIODIC")
        ' The only logged upload holds both customers. The failed FULL run must not have moved
        ' past its rows, and it left nothing among the successful posts.
        Assert.Equal({2}, Uploads())
    End Sub
End Class
