' Stand-in for Logo Objects (COM server UnityObjects.UnityApplication of Logo ERP):
' only Login and GetLastErrorString, as sys_geneltanimlar.ObjectTest calls them.
' Login accepts the user and password of UnityAyar.vb and a firm and period number above 0.
Namespace UnityObjects

    Public Class UnityApplication

        Private sonHata As String = ""

        Public Function Login(ByVal userName As String, ByVal password As String, ByVal firmNr As Integer, ByVal periodNr As Integer) As Boolean
            If userName <> UnityAyar.KullaniciAdi Then
                sonHata = "Kullanıcı adı hatalı: " & userName
                Return False
            End If
            If password <> UnityAyar.Sifre Then
                sonHata = "Şifre hatalı"
                Return False
            End If
            If firmNr <= 0 Then
                sonHata = "Firma numarası geçersiz: " & firmNr
                Return False
            End If
            If periodNr <= 0 Then
                sonHata = "Dönem numarası geçersiz: " & periodNr
                Return False
            End If
            sonHata = ""
            Return True
        End Function

        Public Function GetLastErrorString() As String
            Return sonHata
        End Function

    End Class

End Namespace
