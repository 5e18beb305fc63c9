' Stand-in for Logo Objects (COM server UnityObjects.UnityApplication of Logo ERP):
' the stand-in's own setting, the one user and password its Login accepts.
Namespace UnityObjects

    Friend Module UnityAyar
        Friend Const KullaniciAdi As String = "LOGO"
        Friend Const Sifre As String = "LOGO123"
    End Module

End Namespace
