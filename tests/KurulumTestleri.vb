' Setup screen (sys_yonetimbaglanti.aspx): connection, setting.ini.
Imports System.IO
Imports Xunit

<Collection("uygulama")>
Public Class KurulumTestleri

    <Fact>
    Public Sub SunucuYoksaHataGosterirVeAyarlariDosyadanDoldurur()
        Dim ayar = File.ReadAllText(Uygulama.Ayar)
        Try
            File.WriteAllText(Uygulama.Ayar, "[SQL]" & vbLf & "server=127.0.0.1,1" & vbLf & "user=kasa" & vbLf & "password=gizli" & vbLf &
                              "[VelmerixServis]" & vbLf & "serverport=37999" & vbLf & "[FIRMA]" & vbLf & "FIRMA=Deneme Ticaret" & vbLf)
            Dim t As New Tarayici()
            t.Ac("sys_yonetimbaglanti.aspx")
            Assert.True(t.Gorunur("baglantierr"))
            Assert.False(t.Gorunur("baglantiok"))
            Assert.Equal("127.0.0.1,1", t.Deger("servertex"))
            Assert.Equal("kasa", t.Deger("usertex"))
            Assert.Equal("37999", t.Deger("servisport"))
            Assert.Equal("Deneme Ticaret", t.Deger("unvantex"))

            t.Gonder("servisport", "servisport", "38001")
            Assert.Equal("38001", Uygulama.AyarOku("VelmerixServis", "serverport"))
            Assert.Equal("127.0.0.1,1", Uygulama.AyarOku("SQL", "server"))
        Finally
            File.WriteAllText(Uygulama.Ayar, ayar)
        End Try
    End Sub

End Class
