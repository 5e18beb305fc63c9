' POS definitions (Sys_Poskasatanimlari) and the POS service page (Posservis), driven through their page methods
' as the views call them. Rows of these tests: POSREF 800-899, Logo customers "P8...", dates in 2033, users 800-899.
Imports System.Data
Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' Both test classes of this document are in the "uygulama" collection, so xUnit runs them one
''' after another rather than in parallel; they share the RPOS tables, the KULLANICI list and the
''' settings file that ServisDurumuAyardakiServisinSureciniIzler rewrites.
''' </summary>
<Collection("uygulama")>
Public Class PosTestleri

    ''' <summary>
    ''' Page names are passed both to Tarayici.Ac, which opens the page, and to Tarayici.Metot,
    ''' which calls a method on it.
    ''' </summary>
    Private Const Tanim As String = "Sys_Poskasatanimlari.aspx"
    Private Const Servis As String = "Posservis.aspx"

    ''' <summary>
    ''' Page methods answer errors as text rather than JSON, so an answer beginning with "(Error" or
    ''' "Error" fails the test with that text as its message before JObject.Parse can fail on it
    ''' with a less useful message.
    ''' </summary>
    Private Shared Function Json(d As String) As JObject
        Assert.False(d.StartsWith("(Error") OrElse d.StartsWith("Error"), d)
        Return JObject.Parse(d)
    End Function

    ' {"data":[{...}, ...]} as the views send it; each row given as name, value, name, value...
    Private Shared Function Liste(ParamArray satirlar As String()()) As String
        ' Each argument array becomes one JObject; all values are sent as strings, as the views
        ' send them.
        Dim a As New JArray()
        For Each s In satirlar
            Dim o As New JObject()
            ' Names and values alternate, so every array must have an even length; an odd one
            ' reads past its end and throws.
            For i = 0 To s.Length - 1 Step 2
                o(s(i)) = s(i + 1)
            Next
            a.Add(o)
        Next
        ' Example: Liste({"POSREF", "800", "ACK", "A"}) gives
        ' {"data":[{"POSREF":"800","ACK":"A"}]}.
        Return New JObject(New JProperty("data", a)).ToString()
    End Function

    ' A POS of this test with no settings, users or receipts left from an earlier run, and its POSACK row.
    Private Shared Sub Kasa(posref As Integer, ack As String)
        ' POSREF values such as 808 and 809 are used by more than one test, so every row keyed by
        ' the POSREF is deleted before the POSACK row is added back as active. This covers
        ' settings, users, receipts and collections.
        Veri.Calistir(Veri.Rpos, "DELETE FROM POSAYAR WHERE POSREF=@p0; DELETE FROM POSUSER WHERE POSREF=@p0;
            DELETE FROM POSACK WHERE POSREF=@p0; DELETE FROM FATFIS WHERE POSREF=@p0; DELETE FROM TAHSILAT WHERE POSREF=@p0;
            INSERT INTO POSACK (POSREF, ACK, ACTIVE) VALUES (@p0, @p1, 1)", posref, ack)
    End Sub

    ' Users of this test in KULLANICI (other tests rewrite the whole list, so they are made here).
    Private Shared Sub Kullanicilar(ParamArray idler() As Integer)
        ' Each ID is deleted before it is inserted, so a rerun does not clash on an existing ID;
        ' the name is built from the ID, for example 802 gives "P8 Kasiyer 802".
        For Each id In idler
            Veri.Calistir(Veri.Rpos, "DELETE FROM KULLANICI WHERE ID=@p0;
                INSERT INTO KULLANICI (ID, ADI, SIFRE, YETKI, SATEL) VALUES (@p0, @p1, '', '', '')", id, "P8 Kasiyer " & id)
        Next
    End Sub

    ' A Logo customer card with this code (made once, with a balance and a risk limit), its LOGICALREF.
    Private Shared Function Cari(kod As String) As Integer
        ' An existing card is reused and returned at once. Its totals and risk rows are written
        ' only together with a new card, so repeated runs do not add a second set of rows for the
        ' same card.
        Dim r = Veri.Deger(Veri.Logo, "SELECT LOGICALREF FROM LG_001_CLCARD WHERE CODE=@p0", kod)
        If r IsNot Nothing Then Return CInt(r)
        ' The INSERT and the SELECT run as one batch, and the SELECT reads the new card back by
        ' its code.
        Dim refno = CInt(Veri.Deger(Veri.Logo, "INSERT INTO LG_001_CLCARD (CODE, DEFINITION_, ACTIVE, CARDTYPE) VALUES (@p0, @p1, 0, 3);
            SELECT LOGICALREF FROM LG_001_CLCARD WHERE CODE=@p0", kod, kod & " Perakende Müşteri"))
        ' Debit 150.5 and credit 20 are what the tests later expect as the balance "130.50 (B)";
        ' the risk limit of 5000 comes back as RISKLIMIT.
        Veri.Calistir(Veri.Logo, "INSERT INTO LV_001_01_GNTOTCL (CARDREF, TOTTYP, DEBIT, CREDIT) VALUES (@p0, 1, 150.5, 20);
            INSERT INTO LG_001_01_CLRNUMS (CLCARDREF, ACCRISKLIMIT) VALUES (@p0, 5000)", refno)
        Return refno
    End Function

    ''' <summary>
    ''' Fields are compared as text, so the integer 800 matches a "800" token. Nothing is returned
    ''' when no row matches, and the caller's next index then throws.
    ''' </summary>
    Private Shared Function Satir(t As JToken, ad As String, deger As Object) As JToken
        Return t.FirstOrDefault(Function(r) r(ad).ToString() = deger.ToString())
    End Function

    <Fact>
    Public Sub KasaListesiKaydedilipIkiSayfadaYukleniyor()
        Veri.Hazirla()
        Dim t As New Tarayici()
        t.Ac(Tanim)
        ' The view sends the whole list it loaded, with the rows added and edited in it.
        Dim poslar = Json(t.Metot(Tanim, "PosListLoad"))("POSACK").
            Where(Function(r) r("POSREF").ToString() <> "800" AndAlso r("POSREF").ToString() <> "801").
            Select(Function(r) {"POSREF", r("POSREF").ToString(), "ACK", r("ACK").ToString(), "ACTIVE", If(r("ACTIVE").ToString() = "1", "1", "0")}).ToList()
        ' Rows of other tests are kept in the list that is sent back, and only 800 and 801 are
        ' replaced. The count taken here lets the check after the save ignore how many other POS
        ' rows exist.
        Dim digerleri = poslar.Count
        poslar.Add({"POSREF", "800", "ACK", "P8 Kasa 800", "ACTIVE", "1"})
        poslar.Add({"POSREF", "801", "ACK", "P8 Kasa 801", "ACTIVE", "0"})
        ' The whole list goes in one request, including the inactive 801, whose ACTIVE is sent as
        ' "0".
        Assert.Equal("ok", t.Metot(Tanim, "KaydetPoslist", Liste(poslar.ToArray())))

        Dim yeni = Json(t.Metot(Tanim, "PosListLoad"))("POSACK")
        ' The saved list must have exactly the earlier rows plus the two added here: nothing is
        ' lost and nothing is duplicated.
        Assert.Equal(digerleri + 2, yeni.Count())
        Assert.Equal("P8 Kasa 800", Satir(yeni, "POSREF", 800)("ACK").ToString())
        Assert.Equal("1", Satir(yeni, "POSREF", 800)("ACTIVE").ToString())
        Assert.Equal("0", Satir(yeni, "POSREF", 801)("ACTIVE").ToString())
        ' A request without its list fails and leaves the list as it was.
        Assert.StartsWith("Error", t.Metot(Tanim, "KaydetPoslist", "{}"))
        Assert.Equal(digerleri + 2, Json(t.Metot(Tanim, "PosListLoad"))("POSACK").Count())

        ' The service page reads the same POSACK rows, inactive ones included, under "Table"
        ' instead of "POSACK".
        t.Ac(Servis)
        Dim servisListe = Json(t.Metot(Servis, "GetPosList"))("Table")
        Assert.Equal("P8 Kasa 801", Satir(servisListe, "POSREF", 801)("ACK").ToString())
    End Sub

    <Fact>
    Public Sub KasaAyarlariKullanicilariVePerakendeCarisiKaydedilipGosteriliyor()
        Veri.Hazirla()
        ' The POS, its two users and the retail customer card are all prepared before the page is
        ' opened.
        Kasa(802, "P8 Kasa 802")
        Kullanicilar(802, 803)
        Dim refno = Cari("P8001")
        Dim t As New Tarayici()
        t.Ac(Tanim)

        ' The retail customer is found by its code and its row offered with its risk limit and balance.
        Dim cariler = Json(t.Metot(Tanim, "carikartlar", "<cariaramatex>P8001<cariaramatex>"))("Table")
        Dim c = Satir(cariler, "CODE", "P8001")
        Assert.Equal(refno.ToString(), c("LOGICALREF").ToString())
        Assert.Equal(5000.0, CDbl(c("RISKLIMIT")))
        ' 150.5 debit minus 20 credit gives 130.50, shown with two decimals and the "(B)" suffix.
        Assert.Equal("130.50 (B)", c("TLBAKIYE").ToString())

        ' Kaydet stores one POSAYAR row per POSREF and TIP pair; here that is the warehouse
        ' "ambar" and the retail customer "vcariref".
        Assert.Equal("ok", t.Metot(Tanim, "Kaydet", Liste({"POSREF", "802", "TIP", "ambar", "VALUE", "0"},
                                                         {"POSREF", "802", "TIP", "vcariref", "VALUE", refno.ToString()})))
        ' Saving a setting again replaces its value.
        Assert.Equal("ok", t.Metot(Tanim, "Kaydet", Liste({"POSREF", "802", "TIP", "ambar", "VALUE", "2"})))
        ' Only users with CHECKED "1" are expected to end up in POSUSER; user 803 is sent
        ' unchecked.
        Assert.Equal("ok", t.Metot(Tanim, "Kaydetuserlist", Liste({"POSREF", "802", "USERREF", "802", "CHECKED", "1"},
                                                                 {"POSREF", "802", "USERREF", "803", "CHECKED", "0"})))

        Dim o = Json(t.Metot(Tanim, "Posyukle", "802"))
        ' Two rows and not three: the second save of "ambar" overwrote the value "0" with "2"
        ' instead of adding a row.
        Assert.Equal(2, o("POSAYAR").Count())
        Assert.Equal("2", Satir(o("POSAYAR"), "TIP", "ambar")("VALUE").ToString())
        Assert.Equal(refno.ToString(), Satir(o("POSAYAR"), "TIP", "vcariref")("VALUE").ToString())
        Assert.Equal({"802"}, o("POSUSER").Select(Function(u) u("USERREF").ToString()).ToArray())
        ' KULLANICI in Posyukle lists every user, including 803, which is not assigned to this
        ' POS.
        Assert.NotNull(Satir(o("KULLANICI"), "ID", 803))
        Assert.Equal("P8 Kasa 802", o("POSACK")(0)("ACK").ToString())
        ' Posyukle also returns these lookup lists for the view's drop-downs; only their presence
        ' is checked, not their contents.
        For Each tablo In {"L_CAPIDIV", "L_CAPIDEPT", "L_CAPIFACTORY", "L_CAPIWHOUSE", "_SPECODES", "_BANKACC", "_BNCARD",
                           "_PAYPLANS", "L_SHPAGENT", "_KSCARD", "L_CURRENCYLIST"}
            Assert.NotNull(o(tablo))
        Next
    End Sub

    <Fact>
    Public Sub KaydetuserlistIsaretiKaldirilanKullaniciyiSiler()
        Veri.Hazirla()
        Kasa(804, "P8 Kasa 804")
        Kullanicilar(804, 805)
        Dim t As New Tarayici()
        ' Both users are checked first, so the second call below has a row to remove.
        Assert.Equal("ok", t.Metot(Tanim, "Kaydetuserlist", Liste({"POSREF", "804", "USERREF", "804", "CHECKED", "1"},
                                                                 {"POSREF", "804", "USERREF", "805", "CHECKED", "1"})))
        ' Unchecking 804 removes its POSUSER row, and the still-checked 805 is kept once rather
        ' than added again.
        Assert.Equal("ok", t.Metot(Tanim, "Kaydetuserlist", Liste({"POSREF", "804", "USERREF", "804", "CHECKED", "0"},
                                                                 {"POSREF", "804", "USERREF", "805", "CHECKED", "1"})))
        Dim o = Json(t.Metot(Tanim, "Posyukle", "804"))
        Assert.Equal({"805"}, o("POSUSER").Select(Function(u) u("USERREF").ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub KopyalamaAyarVeKullanicilariTasirTemizlemeBosaltir()
        Veri.Hazirla()
        Kasa(806, "P8 Kaynak")
        Kasa(807, "P8 Hedef")
        Kasa(808, "P8 Kaynak 2")
        Kasa(809, "P8 Hedef 2")
        Kullanicilar(806, 807)
        ' 806 and 808 are the copy sources and 807 the target. 807 starts with its own setting
        ' "eski" and user 807, which the copy must replace. 806 is made inactive to show that
        ' ACTIVE is copied.
        Veri.Calistir(Veri.Rpos, "INSERT INTO POSAYAR (POSREF, TIP, VALUE) VALUES (806, 'ambar', '3'), (806, 'isyeri', '1'), (807, 'eski', 'x'), (808, 'ambar', '5');
            INSERT INTO POSUSER (POSREF, USERREF) VALUES (806, 806), (807, 807), (808, 807); UPDATE POSACK SET ACTIVE=0 WHERE POSREF=806")
        Dim t As New Tarayici()
        t.Ac(Tanim)

        ' Two copy rows in one request; each row is applied on its own, from its CopyPOSREF to its
        ' PastePOSREF.
        Assert.Equal("ok", t.Metot(Tanim, "CopyPastePosdata", Liste({"TYPE", "CopyPaste", "CopyPOSREF", "806", "PastePOSREF", "807"},
                                                                   {"TYPE", "CopyPaste", "CopyPOSREF", "808", "PastePOSREF", "809"})))
        ' The second copy takes its own source's settings and users only.
        Dim ikinci = Json(t.Metot(Tanim, "Posyukle", "809"))
        ' 809 gets only 808's single setting and user; nothing from 806 leaks into it.
        Assert.Equal({"ambar=5"}, ikinci("POSAYAR").Select(Function(r) r("TIP").ToString() & "=" & r("VALUE").ToString()).ToArray())
        Assert.Equal({"807"}, ikinci("POSUSER").Select(Function(u) u("USERREF").ToString()).ToArray())
        Dim o = Json(t.Metot(Tanim, "Posyukle", "807"))
        ' The settings are sorted because their order in POSAYAR is not part of the check. The
        ' target's old "eski" row is gone.
        Assert.Equal({"ambar=3", "isyeri=1"}, o("POSAYAR").Select(Function(r) r("TIP").ToString() & "=" & r("VALUE").ToString()).OrderBy(Function(s) s).ToArray())
        Assert.Equal({"806"}, o("POSUSER").Select(Function(u) u("USERREF").ToString()).ToArray())
        ' The target's name becomes the source's name with "-Kopya" appended, and ACTIVE takes the
        ' source's 0.
        Assert.Equal("P8 Kaynak-Kopya", o("POSACK")(0)("ACK").ToString())
        Assert.Equal("0", o("POSACK")(0)("ACTIVE").ToString())

        ' The TYPE is written as "CLear" and needs no CopyPOSREF. Clearing empties settings and
        ' users, blanks ACK and sets ACTIVE to 0, while the POSACK row itself stays.
        Assert.Equal("ok", t.Metot(Tanim, "CopyPastePosdata", Liste({"TYPE", "CLear", "PastePOSREF", "807"})))
        o = Json(t.Metot(Tanim, "Posyukle", "807"))
        Assert.Empty(o("POSAYAR"))
        Assert.Empty(o("POSUSER"))
        Assert.Equal("", o("POSACK")(0)("ACK").ToString())
        Assert.Equal("0", o("POSACK")(0)("ACTIVE").ToString())
        ' The source is left as it was.
        o = Json(t.Metot(Tanim, "Posyukle", "806"))
        ' 806 still has its two settings, one user and its original name, so copying and clearing
        ' did not touch the source.
        Assert.Equal(2, o("POSAYAR").Count())
        Assert.Single(o("POSUSER"))
        Assert.Equal("P8 Kaynak", o("POSACK")(0)("ACK").ToString())
    End Sub

    ' Receipts (FATFIS: TIP, DRM, POSREF, CARIREF) and collections (TAHSILAT: FISTIP, TIP, DRM, POSREF, CARIREF) of 2033.
    Private Shared Sub Fisler(fatfis As Integer()(), tahsilat As Integer()())
        ' Each array is TIP, DRM, POSREF, CARIREF. FISNO, date and NETTOT are the same for every
        ' row, so rows differ only in the fields under test.
        For Each f In fatfis
            Veri.Calistir(Veri.Rpos, "INSERT INTO FATFIS (TIP, DRM, POSREF, CARIREF, FISNO, TARIH, NETTOT) VALUES (@p0, @p1, @p2, @p3, 'P8', '2033-03-01', 10)", f(0), f(1), f(2), f(3))
        Next
        ' Each array is FISTIP, TIP, DRM, POSREF, CARIREF.
        For Each h In tahsilat
            Veri.Calistir(Veri.Rpos, "INSERT INTO TAHSILAT (FISTIP, TIP, DRM, POSREF, CARIREF, LFISNO, TARIH, TUTAR) VALUES (@p0, @p1, @p2, @p3, @p4, 'P8', '2033-03-01', 10)", h(0), h(1), h(2), h(3), h(4))
        Next
    End Sub

    ''' <summary>
    ''' The table name is joined into the SQL text and is only ever "FATFIS" or "TAHSILAT" here. The
    ''' rows are ordered by ID, which the assertions compare against the order in which Fisler
    ''' inserted them. The result looks like "TIP:DRM" for FATFIS and "FISTIP/TIP:DRM" for TAHSILAT.
    ''' </summary>
    Private Shared Function Durumlar(tablo As String, posref As Integer) As String()
        Return Veri.Tablo(Veri.Rpos, "SELECT * FROM " & tablo & " WHERE POSREF=@p0 ORDER BY ID", posref).Rows.Cast(Of DataRow)().
            Select(Function(r) If(tablo = "FATFIS", "", r("FISTIP").ToString() & "/") & r("TIP").ToString() & ":" & r("DRM").ToString()).ToArray()
    End Function

    <Fact>
    Public Sub PerakendeAktarKasaninPerakendeCarisininBekleyenFisleriniTasir()
        Veri.Hazirla()
        Kasa(808, "P8 Kasa 808")
        Kasa(809, "P8 Kasa 809")
        ' A second customer, who is not the POS's retail customer, shows that only that customer's
        ' rows move.
        Dim refno = Cari("P8001"), diger = Cari("P8002")
        ' Both POS have the same retail customer, so that 809's untouched rows show the transfer
        ' is limited to the POS passed in.
        Veri.Calistir(Veri.Rpos, "INSERT INTO POSAYAR (POSREF, TIP, VALUE) VALUES (808, 'vcariref', @p0), (809, 'vcariref', @p0)", refno)
        ' Each row differs from the first in one field: TIP, DRM, customer or POS.
        Fisler({({1, 3, 808, refno}), ({2, 3, 808, refno}), ({3, 3, 808, refno}), ({1, 2, 808, refno}), ({1, 3, 808, diger}), ({1, 3, 809, refno})},
               {({1, 2, 0, 808, refno}), ({2, 3, 0, 808, refno}), ({1, 4, 0, 808, refno}), ({1, 3, 1, 808, refno}), ({1, 3, 0, 808, diger}), ({1, 3, 0, 809, refno})})
        Dim ini = Path.Combine(Uygulama.Kok, "DataServer", "aynigunfisaktar.ini")
        ' Taken two seconds before the call; the ini file must have been written at or after this
        ' time.
        Dim once = DateTime.Now.AddSeconds(-2)

        Dim t As New Tarayici()
        t.Ac(Servis)
        Assert.Equal("ok", t.Metot(Servis, "Perakendeaktar", "808"))

        ' The receipts of TIP 1 and 2 with DRM 3 go to DRM 8. TIP 3, DRM 2 and the other
        ' customer's receipt keep their state.
        Assert.Equal({"1:8", "2:8", "3:3", "1:2", "1:3"}, Durumlar("FATFIS", 808))
        ' Collections of FISTIP 1 and 2 with TIP 2 or 3 and DRM 0 go to DRM 2. On-account (TIP 4),
        ' DRM 1 and the other customer's collection stay as they were.
        Assert.Equal({"1/2:2", "2/3:2", "1/4:0", "1/3:1", "1/3:0"}, Durumlar("TAHSILAT", 808))
        ' POS 809 has the same retail customer, yet its rows are not touched.
        Assert.Equal({"1:3"}, Durumlar("FATFIS", 809))
        Assert.Equal({"1/3:0"}, Durumlar("TAHSILAT", 809))
        Assert.True(File.GetLastWriteTime(ini) >= once, "aynigunfisaktar.ini yazılmadı")
        Assert.Contains("[GunlukFis]", File.ReadAllText(ini))
    End Sub

    <Fact>
    Public Sub PerakendeCarisiOlmayanKasaFisTasimaz()
        Veri.Hazirla()
        Kasa(810, "P8 Kasa 810")
        Dim refno = Cari("P8001")
        Fisler({({1, 3, 810, refno})}, {({1, 3, 0, 810, refno})})
        Dim t As New Tarayici()
        ' The call still answers "ok" when the POS has no "vcariref" setting, but it moves
        ' nothing.
        Assert.Equal("ok", t.Metot(Servis, "Perakendeaktar", "810"))
        Assert.Equal({"1:3"}, Durumlar("FATFIS", 810))
        Assert.Equal({"1/3:0"}, Durumlar("TAHSILAT", 810))
    End Sub

    <Fact>
    Public Sub GuncellemeHazirligiServisUzerindenTamamlanir()
        Veri.Hazirla()
        Dim t As New Tarayici()
        t.Ac(Servis)
        ' "808,809" is the argument for the preparation run; the run is then followed only through
        ' GEtprogressvalue.
        t.Metot(Servis, "GuncellemeStart", "808,809")
        ' Polled as the view does; a run that has not finished is seen before "ok", so an earlier run's result does not count.
        Dim goruldu = False, son = ""
        ' A deadline of 60 seconds; the asserts after the loop report the last answer if it is
        ' reached.
        Dim bitis = DateTime.Now.AddSeconds(60)
        Do While DateTime.Now < bitis
            son = t.Metot(Servis, "GEtprogressvalue", "")
            ' An answer ending in "-ok" may still be left from a previous run. The loop therefore
            ' ends only on an "-ok" that comes after at least one answer without it.
            If Not son.EndsWith("-ok") Then goruldu = True
            If goruldu AndAlso son.EndsWith("-ok") Then Exit Do
            Thread.Sleep(50)
        Loop
        Assert.True(goruldu, son)
        ' A finished run reports "100-" at the start as well as "-ok" at the end.
        Assert.StartsWith("100-", son)
        Assert.EndsWith("-ok", son)
    End Sub

    ''' <summary>
    ''' Polls up to 100 times, 100 ms apart. It returns the first answer that meets the condition,
    ''' or else the last answer, so the caller's assert shows what was last seen.
    ''' </summary>
    Private Shared Function Bekle(t As Tarayici, kosul As Func(Of String, Boolean)) As String
        Dim d = ""
        For i = 1 To 100
            d = t.Metot(Servis, "GuncellemeKontrolJsonGEt", "")
            If kosul(d) Then Return d
            Thread.Sleep(100)
        Next
        Return d
    End Function

    <Fact>
    Public Sub GuncellemeKontrolAyarlariOkunupDegistirilipGeriOkunur()
        Veri.Hazirla()
        Dim t As New Tarayici()
        t.Ac(Servis)
        ' This only starts the read; the settings text is collected afterwards through
        ' GuncellemeKontrolJsonGEt.
        t.Metot(Servis, "GuncellemeKontrolJson", "")
        Dim ilk = JObject.Parse(Bekle(t, Function(d) d <> ""))

        ' A key set to the current ticks makes the saved text differ from every earlier run, so
        ' reading it back proves this save.
        ilk("p8") = DateTime.Now.Ticks.ToString()
        ' Compact formatting, because the text read back is compared as an exact string.
        Dim yeni = ilk.ToString(Newtonsoft.Json.Formatting.None)
        Assert.Equal("ok", t.Metot(Servis, "GuncellemeKontrolJsonSEt", yeni))
        Assert.Equal(yeni, Bekle(t, Function(d) d = yeni))

        ' Read again over a new connection, as the view's "Oku" does.
        t.Metot(Servis, "GuncellemeKontrolJson", "")
        ' Bekle ends on any non-empty answer, and the value already held would meet that, so the
        ' new read is given half a second before polling.
        Thread.Sleep(500)
        Assert.Equal(yeni, Bekle(t, Function(d) d <> ""))
    End Sub

    <Fact>
    Public Sub ServisYenidenBaslatmaIstegiGonderilir()
        Veri.Hazirla()
        ' Counts the pieces of the log split on the restart marker. The count rises when a new
        ' "|servisrestart|" entry is appended, and the value before the call is the baseline.
        Dim log = Path.Combine(Uygulama.Kok, "run", "velmerixservis.log")
        Dim say = Function() File.ReadAllText(log).Split("|servisrestart|").Length
        Dim once = say()
        Dim t As New Tarayici()
        t.Ac(Servis)
        t.Metot(Servis, "ServisRestarter", "")
        ' The request is checked for up to about five seconds, 50 polls 100 ms apart.
        For i = 1 To 50
            If say() > once Then Exit For
            Thread.Sleep(100)
        Next
        Assert.True(say() > once, "servisrestart iletilmedi")
    End Sub

    <Fact>
    Public Sub ServisDurumuAyardakiServisinSureciniIzler()
        Dim t As New Tarayici()
        ' With the settings file as it is, the service is reported as running.
        Assert.Equal("Servis çalışıyor", t.Metot(Servis, "serviskontrolGEt", ""))
        Dim ayar = File.ReadAllText(Uygulama.Ayar)
        Try
            ' The appended [Service] section names a service that does not exist, and the status
            ' must follow it and report not running.
            File.AppendAllText(Uygulama.Ayar, vbLf & "[Service]" & vbLf & "ServiceName=P8YokServis" & vbLf)
            Assert.Equal("Servis çalışmıyor", t.Metot(Servis, "serviskontrolGEt", ""))
        Finally
            ' The original settings text is written back even when the assert fails, so later
            ' tests read the unchanged file.
            File.WriteAllText(Uygulama.Ayar, ayar)
        End Try
    End Sub
End Class
