' Stand-in for the licence component "Ray_Subscrib<compile type>.clsLicence" (a COM object that
' 004 and 006 create late-bound with CreateObject, the compile type being the product RPOS6, RPOS7
' or DE): it always refuses and returns no text.
' Mono's CreateObject finds a class by its ProgId attribute in the DLLs beside the program.
Imports System.Runtime.InteropServices

''' <summary>The members that 004 and 006 call, the same for every product.</summary>
Public MustInherit Class LicenceComponent
    ''' <summary>The real component encrypts with its Blowfish key; the stand-in refuses: no text.</summary>
    Public Function EncryptStrToBlowFish(ByVal str As String) As String
        Return ""
    End Function

    ''' <summary>The real component decrypts licence fields; the stand-in refuses: no text.</summary>
    Public Function DecryptBlowFishToString(ByVal str As String) As String
        Return ""
    End Function
End Class

Namespace Ray_SubscribRPOS6
    <ProgId("Ray_SubscribRPOS6.clsLicence")>
    Public Class clsLicence
        Inherits LicenceComponent
    End Class
End Namespace

Namespace Ray_SubscribRPOS7
    <ProgId("Ray_SubscribRPOS7.clsLicence")>
    Public Class clsLicence
        Inherits LicenceComponent
    End Class
End Namespace

Namespace Ray_SubscribDE
    <ProgId("Ray_SubscribDE.clsLicence")>
    Public Class clsLicence
        Inherits LicenceComponent
    End Class
End Namespace
