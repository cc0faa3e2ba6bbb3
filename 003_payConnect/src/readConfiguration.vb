Imports System.Text

Module readConfiguration

    Private Declare Auto Function GetPrivateProfileString Lib "kernel32" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Returns an empty string when the file, section or key is missing, as the default passed is
    ''' empty.
    ''' </summary>
    Function readIniValue(iniPath As String, section As String, key As String) As String
        Dim validValueLength As Integer
        Dim sValue As New StringBuilder(255)
        ' Padding sizes the buffer the API writes into; one chunk of 255, as Mono marshals back only a
        ' StringBuilder that is not chunked.
        sValue.Append(Space(255))
        validValueLength = sValue.Capacity

        Dim sDefault As String = ""

        GetPrivateProfileString(section, key, sDefault, sValue, validValueLength, iniPath)

        Return Trim(Left(sValue.ToString(), validValueLength))
    End Function

End Module
