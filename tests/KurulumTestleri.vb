' Setup screen (sys_yonetimbaglanti.aspx): connection, setting.ini.
Imports System.IO
Imports Xunit

<Collection("uygulama")>
Public Class KurulumTestleri

    <Fact>
    Public Sub SunucuYoksaHataGosterirVeAyarlariDosyadanDoldurur()
        ' The settings file is saved first and written back in Finally, so later tests see the
        ' real settings.
        Dim ayar = File.ReadAllText(Uygulama.Ayar)
        Try
            ' A minimal file with LF line endings, whose server value gives no working connection;
            ' the page must still fill its fields from the file.
            File.WriteAllText(Uygulama.Ayar, "[SQL]" & vbLf & "server=127.0.0.1,1" & vbLf & "user=kasa" & vbLf & "password=gizli" & vbLf &
                              "[VelmerixServis]" & vbLf & "serverport=37999" & vbLf & "[FIRMA]" & vbLf & "FIRMA=Deneme Ticaret" & vbLf)
            Dim t As New Tarayici()
            t.Ac("sys_yonetimbaglanti.aspx")
            Assert.True(t.Gorunur("baglantierr"))
            ' Only the error panel may be visible.
            Assert.False(t.Gorunur("baglantiok"))
            Assert.Equal("127.0.0.1,1", t.Deger("servertex"))
            Assert.Equal("kasa", t.Deger("usertex"))
            Assert.Equal("37999", t.Deger("servisport"))
            Assert.Equal("Deneme Ticaret", t.Deger("unvantex"))

            ' Posting the port field writes it to the file at once and leaves the SQL server value
            ' as it was.
            t.Gonder("servisport", "servisport", "38001")
            Assert.Equal("38001", Uygulama.AyarOku("VelmerixServis", "serverport"))
            Assert.Equal("127.0.0.1,1", Uygulama.AyarOku("SQL", "server"))
        Finally
            File.WriteAllText(Uygulama.Ayar, ayar)
        End Try
    End Sub

End Class

''' <summary>
''' These tests need the databases made by Veri.Hazirla and the real connection settings.
''' </summary>
<Collection("uygulama")>
Public Class KurulumVeritabaniTestleri

    <Fact>
    Public Sub BaglanirVeritabanlariniListelerYanlisSifredeEskiAyarlariKorur()
        Veri.Hazirla()
        Dim t As New Tarayici()
        t.Ac("sys_yonetimbaglanti.aspx")
        Assert.True(t.Gorunur("baglantiok"))
        Assert.False(t.Gorunur("baglantierr"))
        Assert.Contains(Veri.Rpos, t.Secenekler("rposdatatex"))
        Assert.Contains(Veri.Logo, t.Secenekler("logodatatex"))
        ' Only the user databases are offered; master is left out.
        Assert.DoesNotContain("master", t.Secenekler("rposdatatex"))

        ' Connecting with a wrong password shows the error, empties the database list to one empty
        ' option and keeps Veri.Sifre in the file.
        t.Gonder("!baglanbutton", "paswordtex", "yanlis")
        Assert.True(t.Gorunur("baglantierr"))
        Assert.Equal({""}, t.Secenekler("rposdatatex"))
        Assert.Equal(Veri.Sifre, Uygulama.AyarOku("SQL", "password"))
    End Sub

    <Fact>
    Public Sub LogoVeritabaniSecilinceFirmaVeDonemYazilir()
        Veri.Hazirla()
        Dim t As New Tarayici()
        t.Ac("sys_yonetimbaglanti.aspx")
        ' With the Veri.Logo database chosen, the firm and period lists are filled and the firm
        ' and period settings are written.
        Assert.Equal({"1- DEMO FIRMA"}, t.Secenekler("logofirmatex"))
        Assert.Single(t.Secenekler("logodonemtex"))
        ' The single period option ends with its date range.
        Assert.EndsWith(".01.2026-31.12.2026)", t.Secenekler("logodonemtex")(0))
        Assert.Equal("1- DEMO FIRMA", Uygulama.AyarOku("SQL", "firma"))
        Assert.Equal("1", Uygulama.AyarOku("SQL", "firmano"))
        ' The table prefixes follow from firm number 1 and period 01: LG_001, LG_001_01 and
        ' LV_001_01.
        Assert.Equal("LG_001", Uygulama.AyarOku("SQL", "sorgufirmali"))
        Assert.Equal("LG_001_01", Uygulama.AyarOku("SQL", "sorgufirmalidonemli"))
        Assert.Equal("LV_001_01", Uygulama.AyarOku("SQL", "sorgufirmalidonemliwiev"))
        Assert.Equal(Veri.Logo, Uygulama.AyarOku("SQL", "logodatabase"))
        Assert.Equal(Veri.Logo, Uygulama.AyarOku("SQL", "logomaindatabase"))
        Assert.StartsWith("1- (", Uygulama.AyarOku("SQL", "donem"))
    End Sub

    <Fact>
    Public Sub RposVeritabaniVeUnvanSecilinceAyaraYazilir()
        Veri.Hazirla()
        ' A second database named from the current time. Finally points the settings back at
        ' Veri.Rpos through a new page, so later tests use the usual database.
        Dim ikinci = "RPOSB" & DateTime.Now.ToString("HHmmss")
        Veri.Calistir("master", "CREATE DATABASE [" & ikinci & "]")
        Try
            Dim t As New Tarayici()
            t.Ac("sys_yonetimbaglanti.aspx")
            t.Gonder("rposdatatex", "rposdatatex", ikinci)
            Assert.Equal(ikinci, Uygulama.AyarOku("SQL", "database"))
            ' A title with non-ASCII letters must reach the file unchanged.
            t.Gonder("unvantex", "unvantex", "Örnek Gıda Şti.")
            Assert.Equal("Örnek Gıda Şti.", Uygulama.AyarOku("FIRMA", "FIRMA"))
        Finally
            Dim t As New Tarayici()
            t.Ac("sys_yonetimbaglanti.aspx")
            t.Gonder("rposdatatex", "rposdatatex", Veri.Rpos)
        End Try
    End Sub

    <Fact>
    Public Sub YeniVeritabaniSemasiylaOlusturulur()
        Veri.Hazirla()
        Assert.Equal(Veri.Rpos, Uygulama.AyarOku("SQL", "database"))
        Assert.Equal("1.0.0.0", CStr(Veri.Deger(Veri.Rpos, "SELECT VERS FROM VERS")))
        ' Column counts of KAMPANYA (46) and DOVIZ (5) check that the schema was created.
        Assert.Equal(46, Veri.Tablo(Veri.Rpos, "SELECT * FROM KAMPANYA").Columns.Count)
        Assert.Equal(5, Veri.Tablo(Veri.Rpos, "SELECT * FROM DOVIZ").Columns.Count)
        Dim kullanicilar = New Tarayici().Metot("sys_kullanicihesaplari.aspx", "kullaniciyukle")
        Assert.Contains("""ADI"":""ADMIN""", kullanicilar)
        ' The ADMIN user is listed with the value "-1-,-2-,-3-".
        Assert.Contains("-1-,-2-,-3-", kullanicilar)
    End Sub

    <Fact>
    Public Sub GecersizVeMevcutAdlaVeritabaniOlusturulmaz()
        Veri.Hazirla()
        Dim t As New Tarayici()
        t.Ac("sys_yonetimbaglanti.aspx")
        ' A name starting with a digit is refused with a message, and no such database appears in
        ' master. Regex.Unescape is used because the message is escaped inside the HTML.
        t.Gonder("!yenidatabutton", "dataadi", "1RPOS")
        Assert.Contains("İlk Karakter Harf Olmalıdır", Text.RegularExpressions.Regex.Unescape(t.Html))
        Assert.Null(Veri.Deger("master", "SELECT name FROM master..sysdatabases WHERE name='1RPOS'"))

        t.Ac("sys_yonetimbaglanti.aspx")
        ' An existing name brings the SQL Server "already exists" error, no success message, and
        ' the database setting stays Veri.Rpos.
        t.Gonder("!yenidatabutton", "dataadi", Veri.Logo)
        Dim mesaj = Text.RegularExpressions.Regex.Unescape(t.Html)
        Assert.Contains("already exists", mesaj)
        Assert.DoesNotContain("Yeni Database Oluşturuldu", mesaj)
        Assert.Equal(Veri.Rpos, Uygulama.AyarOku("SQL", "database"))
    End Sub

End Class
