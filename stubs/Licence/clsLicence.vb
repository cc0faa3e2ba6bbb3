' Stand-in for the licence component "Ray_Subscrib<compile type>.clsLicence" (a COM object that
' 004 and 006 create late-bound with CreateObject): it always refuses and returns no text.
' Mono's CreateObject finds this class by its ProgId attribute in the DLLs beside the program.
<System.Runtime.InteropServices.ProgId("Ray_SubscribRPOS6.clsLicence")>
Public Class clsLicence
    ''' <summary>The real component encrypts with its Blowfish key; the stand-in refuses: no text.</summary>
    Public Function EncryptStrToBlowFish(ByVal str As String) As String
        Return ""
    End Function

    ''' <summary>The real component decrypts licence fields; the stand-in refuses: no text.</summary>
    Public Function DecryptBlowFishToString(ByVal str As String) As String
        Return ""
    End Function
End Class
