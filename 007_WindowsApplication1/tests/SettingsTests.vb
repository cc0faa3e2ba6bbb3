''' <summary>Settings: LoadFromXML's product codes, the settings download and the change poll, and
''' the rules turning the server's settings and trigger XML into TA_SETTINGSLIST and TA_SCHEDULER rows.</summary>
<Collection("alert client")>
Public Class SettingsTests
    ''' <summary>
    ''' configDateTime sits between the two configs, and BDAY starts inactive ('I').
    ''' </summary>
    Private Const Configs As String = "<configlist><config><id>5</id><name>BILLSAVE</name><desc>Bill saved</desc><status>A</status><companycode>1</companycode></config>" &
        "<configDateTime>2024-05-01 10:00</configDateTime><config><id>7</id><name>BDAY</name><desc>Birthday</desc><status>I</status><companycode>1</companycode></config></configlist>"
    ''' <summary>
    ''' The first trigger has two perform days and two times, one written with a dot ("9.30"). The
    ''' note element is not a trigger, and the second trigger has an empty date.
    ''' </summary>
    Private Const Triggers As String = "<triggerDatas><trigger><date>2024-05-01</date><hdrid>3</hdrid><id>62</id><perform>1,3</perform><type>DAY</type><triggerTime>9.30,18:00</triggerTime></trigger>" &
        "<note>not a trigger</note><trigger><date/><hdrid>4</hdrid><id>30</id><perform>0</perform><type>DAILY</type><triggerTime>20.00</triggerTime></trigger></triggerDatas>"

    <Theory>
    <InlineData("RPOS7", "5", "AlreLinRPOS")>
    <InlineData("RPOS6", "3", "AlreLinRPOS")>
    <InlineData("DE", "1", "AlreLinDE")>
    <InlineData("rpos6", Nothing, Nothing)>
    Public Sub LoadFromXmlSetsTheProductCode(ByVal product As String, ByVal code As String, ByVal exeName As String)
        Dim file As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TACC_Config.XML")
        Dim shipped As String = IO.File.ReadAllText(file)
        Try
            ' Swaps the product name in the shipped config file. The Finally block writes the
            ' original back and reloads it so later tests see the real settings.
            IO.File.WriteAllText(file, shipped.Replace("<name>RPOS6</name>", "<name>" & product & "</name>"))
            CommonVariable.PRODUCTCODE = Nothing : CommonVariable.BaseProductExeName = Nothing
            CommonVariable.clsprs.LoadFromXML()
            Assert.Equal(product, CommonVariable.PRODUCT_NAME)
            Assert.Equal(code, CommonVariable.PRODUCTCODE)
            Assert.Equal(exeName, CommonVariable.BaseProductExeName)
            ' The server path is read from the same file on every load.
            Assert.Equal("http://127.0.0.1:18707", CommonVariable.TAserverPath)
        Finally
            IO.File.WriteAllText(file, shipped)
            CommonVariable.clsprs.LoadFromXML()
        End Try
    End Sub

    <Fact>
    Public Sub DownloadStoresSettingsAndTriggersAndTheChangePollDownloadsAgain()
        AlertEnv.Reset("TA_SETTINGSLIST", "TA_SCHEDULER")
        AlertEnv.Give("config.xml", Configs)
        AlertEnv.Give("trigger.xml", Triggers)
        CommonVariable.clsprs.downloadsetting(CommonVariable.CustId, False)
        Assert.Equal(2, CInt(AlertEnv.Value("select count(*) from TA_SETTINGSLIST")))
        ' Five scheduler rows: four from the first trigger (2 days × 2 times) and one from the
        ' second.
        Assert.Equal(5, CInt(AlertEnv.Value("select count(*) from TA_SCHEDULER")))
        Assert.Equal(1, CommonVariable.DT_GetSMSActiveSts.Rows.Count)

        AlertEnv.Give("config.xml", Configs.Replace("<id>7</id><name>BDAY</name><desc>Birthday</desc><status>I", "<id>7</id><name>BDAY</name><desc>Birthday</desc><status>A"))
        ' The change poll downloads again, so BDAY's new 'A' status replaces the stored 'I'.
        CommonVariable.clsprs.CheckNewupadte()
        Assert.Equal(2, CInt(AlertEnv.Value("select count(*) from TA_SETTINGSLIST where TAS_STATUS='A'")))
    End Sub

    <Fact>
    Public Sub SettingsXmlBecomesRowsWithTheConfigurationDate()
        AlertEnv.Reset("TA_SETTINGSLIST")
        CommonVariable.clsprs.StoreSettings(Configs)
        Dim dt = AlertEnv.Rows("select TAS_ID, TAS_NAME, TAS_DESCRIPTION, TAS_STATUS, TAS_COMPANYCODE, TAS_CONFIG_DATE from TA_SETTINGSLIST order by TAS_ID")
        Assert.Equal({"5", "BILLSAVE", "Bill saved", "A", "1", "2024-05-01 10:00"}, dt.Rows(0).ItemArray.Select(Function(v) v.ToString()).ToArray())
        ' Every config gets the configDateTime, including the one listed before it.
        Assert.Equal("2024-05-01 10:00", dt.Rows(1)("TAS_CONFIG_DATE"))
    End Sub

    <Fact>
    Public Sub TriggerXmlBecomesOneRowPerDayAndTime()
        AlertEnv.Reset("TA_SCHEDULER")
        CommonVariable.clsprs.StoreTriggerSettings(Triggers)
        Dim dt = AlertEnv.Rows("select AS_ACH_ID, AS_ACD_ID, AS_TYPE, AS_PERFORM, AS_TIME from TA_SCHEDULER order by AS_ACD_ID desc, AS_PERFORM, AS_TIME")
        Dim got = dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)).ToArray()
        ' "9.30" is stored as "9:30", with one row per perform day and time. Ordering by AS_ACD_ID
        ' descending puts trigger 62's four rows first, and trigger 30's row comes last.
        Assert.Equal({"3|62|DAY|1|18:00", "3|62|DAY|1|9:30", "3|62|DAY|3|18:00", "3|62|DAY|3|9:30"}, got.Take(4).ToArray())
        Assert.Equal(5, got.Length)
    End Sub
End Class
