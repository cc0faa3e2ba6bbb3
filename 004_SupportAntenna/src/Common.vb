' Starts the support application and holds the state shared across it. Main accepts only the
' expected argument count and prepares the connection from the first argument. It then reads
' product settings from SupportAntenna.config, builds the version-check address from the remaining
' arguments, stores a ClsAntenna in ObjAntenna and runs FrmStartup. The other functions provide
' file-based XML lookups, a network check and encryption through a COM object.
Imports System.Xml

Module Common
    Public ObjAntenna As ClsAntenna
    Public Apppath As String
    Public strVersion, strIdentity, strEidentity As String
    Dim cmdlinearg() As String
    Public SAMserverPath As String
    Public Const MYGFT_EMP_TAG As String = "MyGFTEmp"

    <STAThread()>
    Public Sub Main()
        Try
            'the application may only be started with the arguments of the main application
            cmdlinearg = System.Environment.GetCommandLineArgs()
            ' GetCommandLineArgs puts the executable path at index 0, so this demands exactly four
            ' passed arguments: a connection argument, then version, identity and eidentity. Any
            ' other count ends the process at once.
            If cmdlinearg.Length = 5 Then
                modApplicationPropertyInit_dotNet.InitApplicationPrep(cmdlinearg(1).Trim)
                If Not common_connection.initializeConnectionObject(cmdlinearg(1).Trim) Then
                    End 'End application
                End If

                'take dynamic path given by SAM
                strVersion = cmdlinearg(2).Trim()
                strIdentity = cmdlinearg(3).Trim()
                strEidentity = cmdlinearg(4).Trim()
            Else
                'direct end application
                End 'End application
            End If

            Apppath = Application.StartupPath
            SAMserverPath = common_connection.getLocalData("GFTSERVER", "LOCAL")

            ' The config must sit in the startup directory; without it the user is told and the
            ' process ends before any form opens.
            If Not System.IO.File.Exists(Apppath & "\SupportAntenna.config") Then
                ErrorHandler.WriteErrorLog("SupportAntenna.config file missing in Binn directory", True, "Common", "Sub main", False)
                MsgBox("SupportAntenna.config file missing in Binn directory", MsgBoxStyle.Critical)
                End 'End application
            Else
                ' Each entry reopens the config file. ProductCode goes through Val, so a missing
                ' code becomes 0 and GetStatus then loads the support URL with no suffix. Entry 5
                ' is the version-check address that ConnectSAM loads later.
                Dim Info() As String = {Val(ReadXmlNode(Apppath & "\SupportAntenna.config", "/SupportAntenna/ProductCode")), ReadXmlNode(Apppath & "\SupportAntenna.config", "/SupportAntenna/ProductName"), ReadXmlNode(Apppath & "\SupportAntenna.config", "/SupportAntenna/SupportURL"), ReadXmlNode(Apppath & "\SupportAntenna.config", "/SupportAntenna/Caption"), ReadXmlNode(Apppath & "\SupportAntenna.config", "/SupportAntenna/RefreshInterval"), SAMserverPath & "/license_module/license_automation.php?idendity=" & strIdentity & "&eidendity=" & strEidentity & "&version=" & strVersion & "&purpose=version_check"}
                ObjAntenna = New ClsAntenna(Info(0), Info(1), Info(2), Info(3), Info(4), Info(5))
                Application.Run(New FrmStartup)
            End If
        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "Common", "Sub main", False)
            Application.Exit()
        End Try
    End Sub

    ''' <summary>
    ''' Loads the file on every call. A missing file is logged and Nothing is returned, while any
    ''' other error, such as malformed XML, is logged and rethrown to the caller.
    ''' </summary>
    Public Function ReadXmlNode(ByVal FilePath As String, ByVal XmlPath As String) As String
        Try
            Dim x As XmlNode
            Dim xd As New XmlDocument
            xd.Load(FilePath)
            x = xd.SelectSingleNode(XmlPath)

            If x Is Nothing Then
                Return ""
            Else
                Return x.InnerText()
            End If
        Catch ex As System.IO.FileNotFoundException
            ErrorHandler.WriteErrorLog(ex.Message, True, "Common", "ReadXmlNode", False)
        Catch ex As Exception

            ErrorHandler.WriteErrorLog(ex.Message, True, "Common", "ReadXmlNode", False)
            Throw ex
        End Try
    End Function

    Public Function IsConnectionAvailable() As Boolean
        Try
            ' Reports only whether some network interface is up, not whether the support server is
            ' reachable; an exception makes the function return False.
            If System.Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
        End Try
    End Function

#Region "Common for read Blowfish Data"

    Public Function getBlowFishValue(ByVal encType As String, ByVal encStr As String) As String
        Try
            Dim objGFTEncDec As Object
            objGFTEncDec = Nothing
            ' The COM class name is built from a fixed prefix plus objAP.pAPP_CompileType and is
            ' resolved at run time.
            objGFTEncDec = CreateObject("Ray_Subscrib" & objAP.pAPP_CompileType & ".clsLicence", "")
            ' "E" encrypts and "D" decrypts; any other type, or any failure (which is logged),
            ' leaves the result as Nothing.
            If encType = "E" Then
                getBlowFishValue = objGFTEncDec.EncryptStrToBlowFish(encStr)

            ElseIf encType = "D" Then
                getBlowFishValue = objGFTEncDec.DecryptBlowFishToString(encStr)
            End If
            objGFTEncDec = Nothing
        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "Common", "getBlowFishValue", False)
        End Try
    End Function

#End Region

End Module
