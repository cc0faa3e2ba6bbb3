''' <summary>
''' The alert client's hidden main form. Its Load reads the settings, opens the connections, runs the
''' start-up checks (DefaultLoad, the registration poll when RunMode is CHECK, the subscription check);
''' its timer runs the periodic rounds, and once a day the purge and the daily reminders.
''' </summary>
Public Class RunTimeFrm
    Inherits Form

    Friend WithEvents tmrRounds As New Timer With {.Interval = 30000}
    Friend WithEvents trayIcon As New NotifyIcon With {.Text = "EvveVo Alert Client", .Icon = SystemIcons.Information}
    Private ReadOnly trayMenu As New ContextMenuStrip
    Private lastDailyRun As Date = Date.MinValue

    Public Sub New()
        Me.Text = CommonVariable.AppTitle
        Me.ShowInTaskbar = False
        Me.WindowState = FormWindowState.Minimized
        Me.FormBorderStyle = FormBorderStyle.FixedToolWindow
        Me.Opacity = 0
        trayMenu.Items.Add("Deactivate", Nothing, Sub() CommonVariable.clsprs.deactivate())
        trayIcon.ContextMenuStrip = trayMenu
    End Sub

    Private Sub RunTimeFrm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        CommonVariable.runfrm = Me
        CommonVariable.STR_MYAPP_PATH = Application.StartupPath
        CommonVariable.clsprs.LoadFromXML()
        CommonVariable.clsprs.LoadServerPath()
        CommonVariable.clsprs.createconnection()
        CommonVariable.clsprs.Initialize_alert()
        CommonVariable.DT_GetValues = CommonVariable.SQLCONN.GetDataTable("select * from Ta_settingslist ", Nothing)
        CommonVariable.clsprs.DefaultLoad()
        If CommonVariable.RunMode = "CHECK" Then CommonVariable.clsprs.CheckVerification()
        CommonVariable.clsprs.AlertSMSExpiry()
        trayIcon.Visible = True
        tmrRounds.Start()
    End Sub

    Private Sub RunTimeFrm_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Me.Hide()
    End Sub

    ''' <summary>One round; the timer is held while it runs, since the alerts pump messages.</summary>
    Private Sub tmrRounds_Tick(sender As Object, e As EventArgs) Handles tmrRounds.Tick
        tmrRounds.Stop()
        Try
            RunRound()
        Finally
            tmrRounds.Start()
        End Try
    End Sub

    Friend Sub RunRound()
        Dim p As clsProcess = CommonVariable.clsprs
        If CommonVariable.RunMode = "CHECK" Then
            p.CheckVerification()
            Exit Sub
        End If
        p.Active_Status_Update(1)
        p.notify(CommonVariable.SQLCONN)
        If CommonVariable.IsDETracPresent Then p.notify(CommonVariable.TRAN_SQLCONN)
        p.SchedulerTrigger()
        p.ScheduledReport()
        p.hardcoded_schdules()
        p.CheckNewupadte()
        p.UploadMasters("PERIODIC")
        If lastDailyRun <> Now.Date Then
            lastDailyRun = Now.Date
            p.PurgeNotificationTable()
            p.DailyAlertRemainder()
        End If
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then trayIcon.Dispose() : tmrRounds.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
