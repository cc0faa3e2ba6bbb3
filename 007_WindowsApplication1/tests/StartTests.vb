Imports System.IO

''' <summary>The start (RayMediTACC.exe, its hidden RunTimeFrm) run as its own process: it reads
''' TACC_Config.XML, connects, runs DefaultLoad and the subscription check, and the refusing TA server
''' ends it where the code says, with the server's message in the log.</summary>
<Collection("alert client")>
Public Class StartTests
    Private Const Refusal As String = "EvveVo Alert service is not active for this outlet"

    Private Shared Function RunProgram() As Integer
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RayMediTACC.exe") & """") With {
            .UseShellExecute = False, .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(psi)
            Assert.True(p.WaitForExit(90000), "the program did not end")
            Return p.ExitCode
        End Using
    End Function

    <Theory>
    <InlineData("N", "clsProcess.AlertSMSExpiry")>
    <InlineData("Y", "frmRegister.cmdLogin_Click")>
    Public Sub StartEndsAtTheRefusingServer(ByVal isAuto As String, ByVal whereEnded As String)
        AlertEnv.Reset("TA_ORDERNO", "MED_SHOP_MAST", "TA_Active_Sts")
        AlertEnv.Exec("insert into MED_SHOP_MAST (MSM_RAD_LIC_NO, MSM_SHOP_NAME, MSM_PROD_CODE) values ('12-34-56', '', '')")
        AlertEnv.Exec("insert into TA_ORDERNO (TAO_ORDERNO, TAO_SG_USER_NAME, TAO_SG_PASSWORD, TAO_SYSTEMNAME, TAO_ACTIVE, TAO_LAST_UPTIME, TAO_IS_AUTO, TAO_EMAIL_ID) values (7, 'u', 'p', '" & Net.Dns.GetHostName() & "', 0, getdate(), '" & isAuto & "', 'shop@example.com')")
        Dim code As Integer
        Dim log As String = AlertEnv.LogOf(Sub() code = RunProgram())
        Assert.Equal(0, code)
        Assert.Contains(whereEnded & ": " & Refusal, log)
    End Sub
End Class
