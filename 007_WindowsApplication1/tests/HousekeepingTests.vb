''' <summary>Housekeeping: the heartbeat and its other-machine rule, the start-up registration and
''' the desktop alert.</summary>
<Collection("alert client")>
Public Class HousekeepingTests

    <Fact>
    Public Sub AStaleHeartbeatOfAnotherMachineDoesNotHoldTheStartAndTheHeartbeatIsThisMachines()
        AlertEnv.Reset("TA_ORDERNO", "MED_SHOP_MAST", "TA_Active_Sts")
        AlertEnv.Exec("insert into MED_SHOP_MAST (MSM_RAD_LIC_NO, MSM_SHOP_NAME, MSM_PROD_CODE) values ('12-34-56', '', '')")
        ' The other machine's row is active, with a heartbeat five minutes old; the test expects
        ' DefaultLoad to clear its TAO_ACTIVE rather than be held by it.
        AlertEnv.Exec("insert into TA_ORDERNO (TAO_ORDERNO, TAO_SG_USER_NAME, TAO_SG_PASSWORD, TAO_SYSTEMNAME, TAO_ACTIVE, TAO_LAST_UPTIME) values (9, 'other', 'x', 'OTHER-PC', 1, dateadd(minute, -5, getdate()))")
        ' This machine's row is found by DNS host name and starts inactive with a day-old uptime,
        ' so the last asserts show that DefaultLoad refreshed it.
        AlertEnv.Exec("insert into TA_ORDERNO (TAO_ORDERNO, TAO_SG_USER_NAME, TAO_SG_PASSWORD, TAO_SYSTEMNAME, TAO_ACTIVE, TAO_LAST_UPTIME) values (7, 'me', 'pw', '" & Net.Dns.GetHostName() & "', 0, dateadd(day, -1, getdate()))")
        CommonVariable.RunMode = ""

        CommonVariable.clsprs.DefaultLoad()

        Assert.Equal(7, CommonVariable.CustId)
        Assert.Equal("pw", CommonVariable.PassCode)
        Assert.Equal(0, CInt(AlertEnv.Value("select TAO_ACTIVE from TA_ORDERNO where TAO_SYSTEMNAME='OTHER-PC'")))
        Assert.Equal(1, CInt(AlertEnv.Value("select TAO_ACTIVE from TA_ORDERNO where TAO_ORDERNO=7")))
        ' A DATEDIFF of 0 minutes means the heartbeat was written within the current minute.
        Assert.Equal(0, CInt(AlertEnv.Value("select DATEDIFF(minute,TAO_LAST_UPTIME,GETDATE()) from TA_ORDERNO where TAO_ORDERNO=7")))
        Assert.Equal(1, CInt(AlertEnv.Value("select count(*) from TA_Active_Sts")))
    End Sub

    <Fact>
    Public Sub AddToStartUpRegistersTheProgramAndShowAlertOpensTheDesktopAlert()
        Using run = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Run")
            ' With False, DeleteValue does not throw when the value is absent, so the assert below
            ' shows that AddToStartUp wrote it.
            run.DeleteValue("RayMediTACC", False)
        End Using
        CommonVariable.clsprs.AddToStartUp()
        Using run = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run")
            Assert.Equal(CommonVariable.STR_MYAPP_PATH & "\RayMediTACC.exe", run.GetValue("RayMediTACC"))
        End Using

        ' This snapshot lets the assert match only a window that ShowAlert opened.
        Dim before = Application.OpenForms.Cast(Of Form).ToList()
        CommonVariable.clsprs.ShowAlert("Housekeeping test alert", "Housekeeping caption", Infragistics.Win.DefaultableBoolean.False)
        Assert.Contains(Application.OpenForms.Cast(Of Form), Function(f) f.Text = "Housekeeping caption" AndAlso Not before.Contains(f))
    End Sub
End Class
