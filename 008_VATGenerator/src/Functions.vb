' Holds object fields and Win32 declarations for one part of the Functions class, which extends
' classConnection. They cover late-bound Excel and document handles, XML parsing state, a
' hashtable, and kernel32 and user32 imports with constants for changing the locale's short date
' format and announcing the change.
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports System
Imports System.Threading.Thread
Imports System.Runtime.InteropServices
Imports System.Xml
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Collections
Imports System.Drawing

Partial Public Class Functions : Inherits classConnection

#Region "Functions Level Object Variable Declaration"
    ''' <summary>
    ''' Declared without a type, so these hold late-bound objects whose members are resolved at run
    ''' time.
    ''' </summary>
    Dim Excel
    Dim oDoc
    Dim cmn_xd As XmlDocument
    Dim cmn_nodlst As XmlNodeList
    Dim cmn_nod As xmlNode
    Dim m_Primatives As Hashtable
#End Region

#Region "Write to Windows Registry"

    ''' <summary>
    ''' The ANSI entry point is used, so lpLCData is marshalled as an ANSI string.
    ''' </summary>
    Private Declare Function SetLocaleInfo Lib "kernel32" _
        Alias "SetLocaleInfoA" ( _
        ByVal Locale As Long, _
        ByVal LCType As Long, _
        ByVal lpLCData As String _
        ) As Boolean

    Private Declare Function PostMessage Lib "user32" _
        Alias "PostMessageA" ( _
        ByVal hWnd As Long, _
        ByVal wMsg As Long, _
        ByVal wParam As Long, _
        ByVal lParam As Long _
        ) As Long

    Private Declare Function GetSystemDefaultLCID Lib "kernel32" () As Long

    Private Const LOCALE_SSHORTDATE As Integer = 31   ' short date format string
    ''' <summary>
    ''' Posting WM_SETTINGCHANGE to HWND_BROADCAST reaches every top-level window, so each can
    ''' reread the changed setting.
    ''' </summary>
    Private Const WM_SETTINGCHANGE As Integer = &H1A
    Private Const HWND_BROADCAST As Long = &HFFFF&

#End Region

End Class
