' Drives payConnect through its COM ProgID as a host would, checking that selectOpr picks a folder
' by product, reads the broker class from that folder's Binn\PayConnect\dllConfig.ini, and maps
' TxnType to a broker operation. The constructor writes the three folder paths to the registry,
' the shipped folder for one value and a fresh temporary folder for each of the others. SelectOpr
' builds the JSON request and creates a new host for every call.
Imports System.IO
Imports Microsoft.Win32

' payConnect as the POS host drives it: created by its ProgID, the product's folder read from
' HKCU\Software\Evvevo, the broker's ProgID from Binn\PayConnect\dllConfig.ini.
Public Class PayConnectTests

    Private Shared ReadOnly ShippedFolder As String =
        Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))

    Private Shared Function Folder(section As String) As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "payconnect-" & section)
        Directory.CreateDirectory(Path.Combine(dir, "Binn", "PayConnect"))
        ' The file holds one section named after the argument and nothing else, so Folder("SEVEN")
        ' answers only for section SEVEN.
        File.WriteAllText(Path.Combine(dir, "Binn", "PayConnect", "dllConfig.ini"), "[" & section & "]" & vbLf & "DllClass = PayBroker.Broker" & vbLf)
        Return dir
    End Function

    Private Shared Function SelectOpr(product As String, integration As String, txnType As String) As String
        Dim host As Object = CreateObject("payConnect.payConnectClass")
        Return host.selectOpr("{""ProductName"":""" & product & """,""IntegrationType"":""" & integration & """,""TxnType"":""" & txnType & """,""Amount"":""99.50""}")
    End Function

    ''' <summary>
    ''' xUnit builds a new instance for each test, so the registry is rewritten before every test.
    ''' </summary>
    Public Sub New()
        Dim key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Evvevo")
        key.SetValue("RPOSPATH", ShippedFolder)
        key.SetValue("RPOS7PATH", Folder("SEVEN"))
        key.SetValue("DEPATH", Folder("DE"))
    End Sub

    <Fact>
    Public Sub CardPaymentIsDeclinedByTheBroker()
        Dim reply As String = SelectOpr("RPOS6", "PINELABS", "Card")
        Assert.Contains("""status"":""declined""", reply)
        Assert.Contains("""Amount"":""99.50""", reply)
    End Sub

    <Theory>
    <InlineData("RPOS7", "SEVEN")>
    <InlineData("RPOS6.5", "PINELABS")>
    <InlineData("DE6", "DE")>
    <InlineData("DE", "DE")>
    Public Sub ProductPicksTheFolderFromItsRegistryValue(product As String, section As String)
        Assert.Contains("PerformTransaction", SelectOpr(product, section, "card"))
        ' The same product with a section its folder lacks must throw, which shows that the
        ' section is looked up in that product's folder.
        Assert.ThrowsAny(Of Exception)(Function() SelectOpr(product, "NOSUCHSECTION", "card"))
    End Sub

    <Theory>
    <InlineData("CARD", "PerformTransaction")>
    <InlineData("Wallet", "PerformTransaction")>
    <InlineData("refund", "PerformTransaction")>
    <InlineData("RefundWOI", "PerformTransaction")>
    <InlineData("MapMyDevice", "ConfigureDevice")>
    <InlineData("INIT", "InitPayConnect")>
    Public Sub TxnTypeChoosesTheBrokerCall(txnType As String, operation As String)
        ' The cases include upper, lower and mixed case, and all of them are expected to reach the
        ' same operation.
        Assert.Contains("""operation"":""" & operation & """", SelectOpr("RPOS6", "EZETAP", txnType))
    End Sub

    <Fact>
    Public Sub UnknownTxnTypeGetsInvalidOperation()
        Assert.Equal("{""status"":""failed"",""message"":""Invalid Operation""}", SelectOpr("RPOS6", "PINELABS", "Void"))
    End Sub

    <Fact>
    Public Sub ReadIniValueIsEmptyForMissingFileSectionOrKey()
        Dim ini As String = Path.Combine(ShippedFolder, "Binn", "PayConnect", "dllConfig.ini")
        ' Lower-cased section and key names must still find the value.
        Assert.Equal("PayBroker.Broker", readIniValue(ini, "pinelabs", "dllclass"))
        Assert.Equal("", readIniValue(ini & ".missing", "PINELABS", "DllClass"))
        Assert.Equal("", readIniValue(ini, "NOSUCHSECTION", "DllClass"))
        Assert.Equal("", readIniValue(ini, "PINELABS", "NoSuchKey"))
    End Sub

End Class
