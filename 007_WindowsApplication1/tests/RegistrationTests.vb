''' <summary>Registration: the window DefaultLoad opens when no TA_ORDERNO row exists, the refusing
''' SAM sign-in, and (behind the refusals) StoreServiceUserID storing the service user.</summary>
<Collection("alert client")>
Public Class RegistrationTests

    <Fact>
    Public Sub WithoutOrderRowTheRegistrationWindowOpensAndTheSignInRefuses()
        ' With no TA_ORDERNO row, DefaultLoad has to open the registration window.
        AlertEnv.Reset("TA_ORDERNO", "MED_SHOP_MAST")
        AlertEnv.Exec("insert into MED_SHOP_MAST (MSM_RAD_LIC_NO, MSM_SHOP_NAME, MSM_PROD_CODE) values ('12-34-56', '', '')")
        CommonVariable.RunMode = "" : CommonVariable.checkmode = ""
        ' WithWindows runs DefaultLoad and passes each window to the callback. It returns what
        ' appeared, in order, as "window:" or "box:" entries.
        Dim seen = AlertEnv.WithWindows(
            Sub() CommonVariable.clsprs.DefaultLoad(),
            Sub(f As Form)
                Dim reg = DirectCast(f, frmRegister)
                reg.txtOrderNo.Text = "ORD-1" : reg.txtEmail.Text = "shop@example.com"
                reg.txtUserName.Text = "shop" : reg.txtPassword.Text = "secret"
                ' BeginInvoke queues the click and the close on the form's message loop, so they
                ' run once the window is shown rather than inside the callback.
                reg.BeginInvoke(Sub()
                                    reg.cmdLogin.PerformClick()
                                    reg.Close()
                                End Sub)
            End Sub)
        Assert.Equal("window:frmRegister", seen(0))
        Assert.StartsWith("box:", seen(1))
        ' The refused sign-in leaves checkmode empty and stores no order row, though OrdNo still
        ' ends up set.
        Assert.Equal("", CommonVariable.checkmode)
        Assert.Equal(0, CInt(AlertEnv.Value("select count(*) from TA_ORDERNO")))
        Assert.Equal("123456", CommonVariable.OrdNo)
    End Sub

    <Fact>
    Public Sub StoreServiceUserIdStoresTheServiceUserInBothCatalogs()
        AlertEnv.Reset("TA_ORDERNO", "med_seq_mast", "TA_Active_Sts")
        ' Both catalogs start the ALERTINST counter at '0', so the different final values below
        ' show how many times each one was advanced.
        AlertEnv.Exec("insert into med_seq_mast values ('ALERTINST', '0')")
        AlertEnv.Exec("insert into TA_Active_Sts (TAS_SMS_STS, TAS_EMAIL_STS) values (0, 0)")
        CommonVariable.TRAN_SQLCONN.ExecuteQry("delete from med_seq_mast", True, Nothing, 30)
        CommonVariable.TRAN_SQLCONN.ExecuteQry("insert into med_seq_mast values ('ALERTINST', '0')", True, Nothing, 30)

        ' The password contains an apostrophe and must be stored unchanged.
        CommonVariable.clsprs.StoreServiceUserID(4321, "shop@example.com", "pass'1")

        Dim row As DataRow = AlertEnv.Rows("select * from TA_ORDERNO").Rows(0)
        Assert.Equal(4321, CInt(row("TAO_ORDERNO")))
        Assert.Equal("pass'1", row("TAO_SG_PASSWORD"))
        Assert.Equal(Net.Dns.GetHostName(), row("TAO_SYSTEMNAME"))
        Assert.Equal(1, CInt(row("TAO_ACTIVE")))
        ' From the same '0', the main catalog's counter ends at "3" and the TRAN catalog's at "2".
        Assert.Equal("3", AlertEnv.Value("select msqm_tran_slno from med_seq_mast where msqm_tran_type='ALERTINST'"))
        Assert.Equal("2", CommonVariable.TRAN_SQLCONN.GetValueFromTbl("select msqm_tran_slno from med_seq_mast where msqm_tran_type='ALERTINST'", True, Nothing, 30))
        ' Storing the service user also switches SMS on in TA_ACTIVE_STS and sets CustId and
        ' ISSMSEnabled.
        Assert.Equal(1, CInt(AlertEnv.Value("select TAS_SMS_STS from TA_ACTIVE_STS")))
        Assert.Equal(4321, CommonVariable.CustId)
        Assert.Equal(1, CommonVariable.ISSMSEnabled)
    End Sub
End Class
