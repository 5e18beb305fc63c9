' Report pages (jobs 5-13), driven through their page methods on receipts, lines, payments, POS rows, price changes
' and Logo rows made here: dates in 2030, POSREF 500-599, codes and names starting with "R5".
Imports Newtonsoft.Json.Linq
Imports Xunit

<Collection("uygulama")>
Public Class RaporTestleri

    ''' <summary>
    ''' Workplaces are given as "number, name", the form stored in ISYR. They match the L_CAPIDIV
    ''' rows that Basla creates.
    ''' </summary>
    Private Const Merkez As String = "550, R5 MERKEZ"
    Private Const Sube As String = "551, R5 SUBE"
    Private Const Depo As String = "552, R5 DEPO"
    ' Logo codes are new on every run; the RPOS rows of this tag are taken out before each test.
    Private Shared ReadOnly Ek As String = DateTime.Now.ToString("MMddHHmmss")

    ''' <summary>
    ''' Every test starts here. RPOS rows in the POSREF range 500-599 and rows named or numbered
    ''' "R5" are removed, then three POS rows and three workplaces are added.
    ''' </summary>
    Private Shared Sub Basla()
        Veri.Hazirla()
        ' FATDETAY rows are found through their FATFIS IDs, so they must be deleted before FATFIS;
        ' otherwise they could no longer be matched.
        Veri.Calistir(Veri.Rpos,
            "DELETE FROM FATDETAY WHERE FATFISREF IN (SELECT ID FROM FATFIS WHERE POSREF BETWEEN 500 AND 599); " &
            "DELETE FROM FATFIS WHERE POSREF BETWEEN 500 AND 599; DELETE FROM TAHSILAT WHERE POSREF BETWEEN 500 AND 599; " &
            "DELETE FROM POSAYAR WHERE POSREF BETWEEN 500 AND 599; DELETE FROM POSACK WHERE POSREF BETWEEN 500 AND 599; " &
            "DELETE FROM FIYATDEGISIM WHERE FISNO LIKE 'R5%'; DELETE FROM KULLANICI WHERE ADI LIKE 'R5%'; " &
            "INSERT INTO POSACK (POSREF, ACK, ACTIVE) VALUES (500, 'R5 K500', 1), (501, 'R5 K501', 1), (502, 'R5 K502', 1)")
        ' The workplaces are deleted and added again by name, so L_CAPIDIV never holds two "R5"
        ' rows for 550-552.
        Veri.Calistir(Veri.Logo, "DELETE FROM L_CAPIDIV WHERE NAME LIKE 'R5%'; " &
            "INSERT INTO L_CAPIDIV (FIRMNR, NR, NAME) VALUES (1, 550, 'R5 MERKEZ'), (1, 551, 'R5 SUBE'), (1, 552, 'R5 DEPO')")
    End Sub

    ' POS 500, 501 and 502 stand in the three workplaces unless a row says otherwise.
    Private Shared Function Isyeri(pos As Integer) As String
        ' 500 gives Merkez, 501 Sube and 502 Depo; any other POS is outside the array and throws.
        Return {Merkez, Sube, Depo}(pos - 500)
    End Function

    Private Shared Function Zaman(ay As Integer, gun As Integer, saat As Integer, dakika As Integer, Optional saniye As Integer = 0) As Date
        ' The year is always 2030; month, day and time come from the caller.
        Return New Date(2030, ay, gun, saat, dakika, saniye)
    End Function

    ' A receipt (FATFIS); returns its ID.
    Private Shared Function Fis(no As String, tarih As Date, pos As Integer, nettot As Double, Optional tip As Integer = 1, Optional drm As Integer = 1,
                                Optional profil As Integer = 1, Optional cariref As Integer = 0, Optional isyr As String = Nothing) As Integer
        ' FISNO and BELNO both get the number. POS is the POS as text and POSREF as a number. ISYR
        ' defaults to the POS's workplace, and SCOPE_IDENTITY returns the new row's ID.
        Return CInt(Veri.Deger(Veri.Rpos,
            "INSERT INTO FATFIS (TIP, DRM, POS, POSREF, FISNO, BELNO, TARIH, ISYR, AMBAR, CARIREF, CKOD, UNVAN, PROFILID, NETTOT, THSTIP, ZNO) " &
            "VALUES (@p0, @p1, @p2, @p3, @p4, @p4, @p5, @p6, '0', @p7, 'R5C1', 'R5 CARI BIR', @p8, @p9, 0, ''); SELECT CAST(SCOPE_IDENTITY() AS int)",
            tip, drm, CStr(pos), pos, no, tarih, If(isyr, Isyeri(pos)), cariref, profil, nettot))
    End Function

    ' A receipt line (FATDETAY): net amount and VAT.
    Private Shared Sub Satir(fis As Integer, mref As Integer, mkod As String, miktar As Double, net As Double, Optional kdv As Double = 0)
        ' BRFIYAT is net divided by quantity (80 over 2 gives 40). TUTAR and NETTUTAR both hold
        ' the net, and KDVTUTAR holds the VAT amount while the rate column stays 0.
        Veri.Calistir(Veri.Rpos,
            "INSERT INTO FATDETAY (FATFISREF, MREF, MKOD, MACK, MIKTAR, BIRIM, BRFIYAT, KDV, TUTAR, KDVTUTAR, NETTUTAR, VARYANTKOD) " &
            "VALUES (@p0, @p1, @p2, @p2, @p3, 'ADET', @p4, 0, @p5, @p6, @p5, '')", fis, mref, mkod, miktar, net / miktar, net, kdv)
    End Sub

    ' A payment (TAHSILAT): FISTIP 1 sale, 2 refund; TIP 2 card, 3 cash, 4 on account, 8 transfer.
    Private Shared Sub Tahsilat(fis As Integer, tarih As Date, pos As Integer, fistip As Integer, tip As Integer, tutar As Double,
                                Optional hesap As String = "", Optional hesapRef As Integer = 0, Optional bankaRef As Integer = 0, Optional isyr As String = Nothing)
        ' LFISNO is "R5L" followed by the receipt ID, for example receipt 37 gives "R5L37", which
        ' is what the receipt dump expects as THSLFISNO. Payments with no receipt pass 0.
        Veri.Calistir(Veri.Rpos,
            "INSERT INTO TAHSILAT (FATREF, LFISNO, FISTIP, TIP, DRM, TARIH, ISYR, CARIREF, UNVAN, TUTAR, KKHSP, KKHSPREF, KKBANKREF, POSREF) " &
            "VALUES (@p0, 'R5L' + CAST(@p0 AS varchar(10)), @p1, @p2, 0, @p3, @p4, 0, 'R5 CARI BIR', @p5, @p6, @p7, @p8, @p9)",
            fis, fistip, tip, tarih, If(isyr, Isyeri(pos)), tutar, hesap, hesapRef, bankaRef, pos)
    End Sub

    ' A Logo item (with a barcode when one is given), bank account (and its period-view row) or bank; returns its LOGICALREF.
    Private Shared Function Malzeme(kod As String, Optional grup As String = "", Optional barkod As String = "") As Integer
        ' The group goes to STGRPCODE. A barcode row is written only when a barcode is given.
        Dim ref = CInt(Veri.Deger(Veri.Logo, "INSERT INTO LG_001_ITEMS (ACTIVE, CARDTYPE, CODE, NAME, STGRPCODE) VALUES (0, 1, @p0, @p0, @p1); " &
                                             "SELECT CAST(SCOPE_IDENTITY() AS int)", kod, grup))
        If barkod <> "" Then Veri.Calistir(Veri.Logo, "INSERT INTO LG_001_UNITBARCODE (ITEMREF, BARCODE, TYP, LINENR) VALUES (@p0, @p1, 0, 1)", ref, barkod)
        Return ref
    End Function

    Private Shared Function BankaHesabi(kod As String, ad As String, tip As Integer) As Integer
        ' The account is written both to the card table and to the LV_ period view under the same
        ' LOGICALREF. CARDTYPE comes back as BANKAHESAPTIP: 5 for the POS account and 1 for the
        ' transfer account in these tests.
        Dim ref = CInt(Veri.Deger(Veri.Logo, "INSERT INTO LG_001_BANKACC (ACTIVE, CARDTYPE, CODE, DEFINITION_) VALUES (0, @p0, @p1, @p2); " &
                                             "SELECT CAST(SCOPE_IDENTITY() AS int)", tip, kod, ad))
        Veri.Calistir(Veri.Logo, "INSERT INTO LV_001_01_BANKACC (LOGICALREF, CARDTYPE) VALUES (@p0, @p1)", ref, tip)
        Return ref
    End Function

    Private Shared Function Banka(ad As String) As Integer
        ' As with accounts, the bank gets a matching LV_ row with the same reference and name.
        Dim ref = CInt(Veri.Deger(Veri.Logo, "INSERT INTO LG_001_BNCARD (DEFINITION_) VALUES (@p0); SELECT CAST(SCOPE_IDENTITY() AS int)", ad))
        Veri.Calistir(Veri.Logo, "INSERT INTO LV_001_01_BNCARD (LOGICALREF, DEFINITION_) VALUES (@p0, @p1)", ref, ad)
        Return ref
    End Function

    ' <tag>value<tag> for each name and value; Bos gives empty tags.
    Private Shared Function Etiket(ParamArray ciftler() As String) As String
        ' Example: Etiket("a", "1", "b", "") gives "<a>1<a><b><b>"; the same tag both opens and
        ' closes the value.
        Dim s = ""
        For i = 0 To ciftler.Length - 1 Step 2
            s &= "<" & ciftler(i) & ">" & ciftler(i + 1) & "<" & ciftler(i) & ">"
        Next
        Return s
    End Function

    Private Shared Function Bos(ParamArray adlar() As String) As String
        ' Example: Bos("x", "y") gives "<x><x><y><y>".
        Return String.Concat(adlar.Select(Function(a) Etiket(a, "")))
    End Function

    ' Calls a page method and reads its JSON; an "(Error)" answer fails the test with its text.
    Private Shared Function Cagir(t As Tarayici, sayfa As String, metot As String, data As String) As JObject
        ' JObject.Parse still throws on any other answer that is not JSON.
        Dim d = t.Metot(sayfa, metot, data)
        Assert.False(d.StartsWith("(Error"), d)
        Return JObject.Parse(d)
    End Function

    ' The tags of Raporlama, Raporlamadetay and Fisdokumu, for one day of March 2030 between two times.
    Private Shared Function Satistop(isyeri As String, pos As String, gun As Integer, Optional s1 As String = "00:00", Optional s2 As String = "23:59") As String
        ' The day is written as dd.MM.yyyy, for example 15 gives "15.03.2030". Both dates are that
        ' day, and s1 and s2 set the time bounds.
        Dim g = Zaman(3, gun, 0, 0).ToString("dd.MM.yyyy")
        Return Etiket("satistop_isyeri_val", isyeri, "satistop_pos_val", pos, "satistop_tarih1_val", g, "satistop_time1_val", s1,
                      "satistop_tarih2_val", g, "satistop_time2_val", s2)
    End Function

    ' The date tags of MalzemeRapor, SatisRaporu and fiyatdegisimrapor.
    Private Shared Function Tarihler(gun1 As String, Optional gun2 As String = Nothing) As String
        ' Without a second day, the range is the single day from 00:00 to 23:59.
        Return Etiket("tarih1_val", gun1, "time1_val", "00:00", "tarih2_val", If(gun2, gun1), "time2_val", "23:59")
    End Function

    Private Shared Function Fisler(t As Tarayici, isyeri As String, gun As Integer, Optional s1 As String = "00:00", Optional s2 As String = "23:59",
                                   Optional tur As String = "", Optional belgetur As String = "", Optional fisno As String = "") As JObject
        ' The workplace goes in isyeri_select_val, so the Satistop workplace and POS tags are sent
        ' empty; the customer boxes are also sent empty.
        Return Cagir(t, "Fisdokumu.aspx", "GetAllData", Etiket("tur_select_val", tur, "belgetur_select_val", belgetur, "isyeri_select_val", isyeri) &
            Satistop("", "", gun, s1, s2) & Etiket("fisnotex_val", fisno) & Bos("carikodtext_val", "cariacktex_val"))
    End Function

    Private Shared Function Malzemeler(t As Tarayici, gun As String, Optional isyeri As String = "", Optional grup As String = "", Optional barkod As String = "") As JToken
        Return Cagir(t, "MalzemeRapor.aspx", "GetAllData", Tarihler(gun) & Etiket("isyeri_select_val", isyeri, "grup_select_val", grup, "barkodtex_val", barkod) &
            Bos("ozkod1_select_val", "ozkod2_select_val", "ozkod3_select_val", "ozkod4_select_val", "ozkod5_select_val",
                "stokkodtext_val", "stokacktex_val", "carikodtext_val", "cariacktex_val"))("Table")
    End Function

    Private Shared Function Ozet(t As Tarayici, filtre As String) As Dictionary(Of String, Double)
        ' TYPE becomes the key; a repeated TYPE would make ToDictionary throw.
        Return Cagir(t, "Raporlamadetay.aspx", "GetAllData", filtre)("Table2").ToDictionary(Function(r) r("TYPE").ToString(), Function(r) D(r("VALUE")))
    End Function

    Private Shared Function D(x As JToken) As Double
        ' Reads integers and floats alike as Double.
        Return x.Value(Of Double)()
    End Function

    ' Each row as text, numbers the same on every culture, sorted when asked.
    Private Shared Function Metin(satirlar As JToken, sirala As Boolean, ParamArray alanlar() As String) As List(Of String)
        ' Numbers go through Double and the invariant culture, so 150.5 prints as "150.5" and 40.0
        ' as "40". Other tokens, such as dates, are used as the text the page returned.
        Dim l = satirlar.Select(Function(r) String.Join("/", alanlar.Select(Function(a) If(r(a).Type = JTokenType.Float OrElse r(a).Type = JTokenType.Integer,
            D(r(a)).ToString(Globalization.CultureInfo.InvariantCulture), r(a).ToString())))).ToList()
        ' Ordinal sorting, so the expected order does not depend on culture.
        If sirala Then l.Sort(StringComparer.Ordinal)
        Return l
    End Function

    ' ---------------------------------------------------------------- jobs

    <Fact>
    Public Sub AnaSayfaKasaBazindaAylikVeGunlukSatislariVerir()
        Basla()
        ' R5A1 and R5A4 are sales on 14 March at POS 500 and 501. R5A2 is a TIP 2 receipt later in
        ' March. R5A5 has DRM 0, R5A6 is at Depo's POS, which the filter leaves out, and R5A7 is
        ' in 2031.
        Dim f1 = Fis("R5A1", Zaman(3, 14, 10, 0), 500, 100)
        Satir(f1, 1, "R5M1", 2, 10) : Satir(f1, 2, "R5M2", 3, 90)
        Satir(Fis("R5A2", Zaman(3, 20, 11, 0), 500, 50.5, tip:=2), 1, "R5M1", 1, 50.5)
        Satir(Fis("R5A3", Zaman(4, 14, 9, 0), 500, 20), 1, "R5M1", 4, 20)
        Satir(Fis("R5A4", Zaman(3, 14, 12, 0), 501, 40), 1, "R5M1", 5, 40)
        Satir(Fis("R5A5", Zaman(3, 14, 13, 0), 500, 999, drm:=0), 1, "R5M1", 100, 999)
        Fis("R5A6", Zaman(3, 14, 14, 0), 502, 7)
        Satir(Fis("R5A7", New Date(2031, 3, 14, 10, 0, 0), 500, 30), 1, "R5M1", 8, 30)

        ' genel_* picks the year and workplaces for the monthly totals; tarih1_val and
        ' gunluk_isyeri pick the day and workplace of the daily total.
        Dim o = Cagir(New Tarayici(), "AnaSayfa.aspx", "GetAllData",
                      Etiket("genel_isyeri", "'550','551'", "genel_tarihyil", "2030", "tarih1_val", "14.03.2030", "gunluk_isyeri", "'550'"))
        Assert.Contains(Merkez, Metin(o("Table"), False, "ISYR"))
        ' March at POS 500 is 2 receipts totalling 100 + 50.5 = 150.5, so the TIP 2 receipt adds.
        ' R5A5 (DRM 0), R5A6 (Depo) and R5A7 (2031) are not counted.
        Assert.Equal({"3/500/R5 K500/2/150.5/20.03.2030", "3/501/R5 K501/1/40/14.03.2030", "4/500/R5 K500/1/20/14.04.2030"},
                     Metin(o("Table2"), False, "MONTH", "POSREF", "POS", "FISCOUNT", "NETTOT", "TARIH"))
        ' The daily total for 550 is only R5A1's 100; R5A5 on the same day has DRM 0.
        Assert.Equal({"bugun/500/1/100"}, Metin(o("Table3"), False, "TIP", "POSREF", "FISCOUNT", "NETTOT"))
        ' Quantities per POS and month: 500 in March is 2 + 3 + 1 = 6, 501 in March 5, and 500 in
        ' April 4.
        Assert.Equal({"500/3/6", "501/3/5", "500/4/4"}, Metin(o("FATDETAY"), False, "POSREF", "MONTH", "MIKTARTOPLAM"))
    End Sub

    <Fact>
    Public Sub FisDokumuFisleriOdemeDagilimiVeSatirlariylaVerir()
        Basla()
        Dim t As New Tarayici()
        ' FirstLoad gives the workplace list as Table and the POS list as Table2.
        Dim ilk = Cagir(t, "Fisdokumu.aspx", "FirstLoad", "")
        Assert.Contains(Merkez, Metin(ilk("Table"), False, "ISYR"))
        Assert.Contains("R5 K500", Metin(ilk("Table2"), False, "ACK"))

        Dim f1 = Fis("R5F1", Zaman(3, 15, 10, 15, 20), 500, 118)
        Satir(f1, 1, "R5M1", 1, 80, 14.4) : Satir(f1, 2, "R5M2", 2, 20, 3.6)
        ' Items are (TIP, amount): cash 60, two card payments 30 and 10, on account 18.
        For Each x In {(3, 60), (2, 30), (2, 10), (4, 18)}
            Tahsilat(f1, Zaman(3, 15, 10, 15), 500, 1, x.Item1, x.Item2)
        Next
        Dim f2 = Fis("R5F2", Zaman(3, 15, 16, 0), 501, 25)
        Tahsilat(f2, Zaman(3, 15, 16, 0), 501, 1, 8, 25)

        Dim o = Fisler(t, "'550','551'", 15)
        ' Per receipt, payments are summed by TIP: card 30 + 10 = 40. THSFLAG is 4 for R5F1's four
        ' payments and 1 for R5F2's single transfer.
        Assert.Equal({$"R5F1/15.03.2030 10:15:20/R5L{f1}/4/60/40/18/0", $"R5F2/15.03.2030 16:00:00/R5L{f2}/1/0/0/0/25"},
                     Metin(o("Table2"), True, "FISNO", "TARIH", "THSLFISNO", "THSFLAG", "THS_NAKIT", "THS_KREDIKART", "THS_VERESIYE", "THS_HAVALE"))
        Assert.Equal({$"{f1}/R5M1/80/14.4", $"{f1}/R5M2/20/3.6"}, Metin(o("Table3"), True, "FATFISREF", "MKOD", "NETTUTAR", "KDVTUTAR"))

        ' The ?faturano= link: the page opens with the number in its receipt-number box and lists that receipt, whatever the dates.
        t.Ac("Fisdokumu.aspx?faturano=R5F2")
        Try
            Assert.Equal({"R5F2"}, Metin(Fisler(t, "", 1, fisno:="R5F2")("Table2"), False, "FISNO"))
        Finally
            ' The page is reopened without the number even when the assertion fails.
            t.Ac("Fisdokumu.aspx")
        End Try
    End Sub

    <Fact>
    Public Sub MalzemeRaporuSatirlariBarkodVeGrupKoduylaSuzer()
        Basla()
        ' A group code of type 4 whose code ends in the run's tag without its first two digits;
        ' FirstLoad must offer it in Table1.
        Veri.Calistir(Veri.Logo, "INSERT INTO LG_001_SPECODES (CODETYPE, SPECODETYPE, SPETYP1, SPECODE) VALUES (4, 0, 1, @p0)", "R5G" & Ek.Substring(2))
        Dim t As New Tarayici()
        Assert.Contains("R5G" & Ek.Substring(2), Metin(Cagir(t, "MalzemeRapor.aspx", "FirstLoad", "")("Table1"), False, "SPECODE"))

        ' Only m1 has the barcode, and the two items are in different groups.
        Dim m1 = Malzeme("R5M1", "R5G" & Ek.Substring(2), "R5B" & Ek), m2 = Malzeme("R5M2", "R5H" & Ek)
        Dim f1 = Fis("R5R1", Zaman(3, 16, 9, 30), 500, 131)
        Satir(f1, m1, "R5M1", 2, 100, 20) : Satir(f1, m2, "R5M2", 1, 10, 1)
        Satir(Fis("R5R2", Zaman(3, 16, 17, 5), 501, 180), m1, "R5M1", 3, 150, 30)

        ' Both receipts with an m1 line match the barcode. TOPFIYAT is net plus VAT: 100 + 20 =
        ' 120 and 150 + 30 = 180.
        Assert.Equal({"R5R1/R5 K500/16.03.2030 09:30/2/120", "R5R2/R5 K501/16.03.2030 17:05/3/180"},
                     Metin(Malzemeler(t, "16.03.2030", barkod:="R5B" & Ek), True, "FISNO", "POSACK", "TARIH", "MIKTAR", "TOPFIYAT"))
        ' The R5H group selects only m2's line.
        Assert.Equal({"R5M2"}, Metin(Malzemeler(t, "16.03.2030", grup:="R5H" & Ek), False, "MKOD"))
    End Sub

    <Fact>
    Public Sub SatisRaporuEnCokSatanlariVeBirMalzemeninSatirlariniVerir()
        Basla()
        ' R5S2 is a TIP 2 receipt; its lines are still added to the item totals below.
        Dim m1 = Malzeme("R5M1"), m2 = Malzeme("R5M2"), m3 = Malzeme("R5M3")
        Dim f1 = Fis("R5S1", Zaman(3, 17, 10, 0), 500, 250)
        Satir(f1, m1, "R5M1", 10, 40, 10) : Satir(f1, m2, "R5M2", 1, 180, 20)
        Dim f2 = Fis("R5S2", Zaman(3, 17, 12, 0), 501, 85, tip:=2)
        Satir(f2, m1, "R5M1", 5, 20, 5) : Satir(f2, m3, "R5M3", 3, 60)

        Dim t As New Tarayici()
        Dim liste = Function(top As String, tur As String) Metin(Cagir(t, "SatisRaporu.aspx", "GetAllData",
            Tarihler("17.03.2030") & Etiket("topselect_val", top, "turselect_val", tur))("Table"), False, "MKOD", "TOPMIKTAR", "TOPFIYAT")
        ' Totals per item are net plus VAT over both receipts: m1 is 10 + 5 = 15 units and 40 + 10
        ' + 20 + 5 = 75, m2 is 1 unit and 200, m3 is 3 units and 60. "miktar" orders by units.
        Assert.Equal({"R5M1/15/75", "R5M3/3/60", "R5M2/1/200"}, liste("100", "miktar"))
        ' "tutar" orders by amount, and a top value of "1" keeps only the first row.
        Assert.Equal({"R5M2/1/200", "R5M1/15/75", "R5M3/3/60"}, liste("100", "tutar"))
        Assert.Equal({"R5M2/1/200"}, liste("1", "tutar"))

        ' The rows of one item are selected by its LOGICALREF.
        Dim satirlar = Cagir(t, "SatisRaporu.aspx", "RowGetAllData", Tarihler("17.03.2030") & Etiket("MREF_val", CStr(m1)))("Table")
        ' FISTIP follows the receipt's TIP, and FIYAT is the line's net plus VAT: 40 + 10 = 50 and
        ' 20 + 5 = 25.
        Assert.Equal({"R5S1/1/R5 K500/10/50/17.03.2030 10:00:00", "R5S2/2/R5 K501/5/25/17.03.2030 12:00:00"},
                     Metin(satirlar, True, "FISNO", "FISTIP", "POSACK_", "MIKTAR", "FIYAT", "TARIH"))
    End Sub

    <Fact>
    Public Sub BankaToplamRaporuKartVeHavaleTahsilatlariniHesapVeBankayaGoreToplar()
        Basla()
        Dim pos = BankaHesabi("R5.102.01", "R5 POS HESABI", 5), hvl = BankaHesabi("R5.102.02", "R5 HAVALE HESABI", 1)
        Dim b1 = Banka("R5 BANKASI"), b2 = Banka("R5 IKINCI BANKA")
        Dim g = Zaman(3, 18, 11, 0)
        ' Card payments (TIP 2) are given as (POS, FISTIP, amount, bank); the last one is a refund
        ' (FISTIP 2) of 5.
        For Each x In {(500, 1, 40.0, b1), (500, 1, 10.0, b1), (501, 1, 30.0, b2), (500, 2, 5.0, b1)}
            Tahsilat(0, g, x.Item1, x.Item2, 2, x.Item3, "R5.102.01", pos, x.Item4)
        Next
        ' A transfer on account type 1, a cash payment with no account, and a card payment on the
        ' 19th, outside the day.
        Tahsilat(0, g, 501, 1, 8, 25, "R5.102.02", hvl, b2)
        Tahsilat(0, g, 500, 1, 3, 99)
        Tahsilat(0, Zaman(3, 19, 0, 0), 500, 1, 2, 7, "R5.102.01", pos, b1)

        Dim o = Cagir(New Tarayici(), "bankatoplamrapor.aspx", "GetAllData", Satistop("", "", 18))
        ' POS 500 on the card account is 40 + 10 = 50, without the refund of 5. The cash payment
        ' and the payment on the 19th are in no row.
        Assert.Equal({"500/R5 K500/R5.102.01/5/50", "501/R5 K501/R5.102.01/5/30", "501/R5 K501/R5.102.02/1/25"},
                     Metin(o("Table"), True, "POSREF", "POSACK", "BANKA", "BANKAHESAPTIP", "TUTAR"))
        ' Table1 groups by bank and account type, so the second bank has one row for the transfer
        ' and one for the card.
        Assert.Equal({"R5 BANKASI/5/50", "R5 IKINCI BANKA/1/25", "R5 IKINCI BANKA/5/30"}, Metin(o("Table1"), True, "BANKA", "BANKAHESAPTIP", "TUTAR"))
    End Sub

    <Fact>
    Public Sub RaporlamaKasaOdemeToplamlariniVeTiklananHucreninSatirlariniVerir()
        Basla()
        Dim pos = BankaHesabi("R5.102.01", "R5 POS HESABI", 5), hvl = BankaHesabi("R5.102.02", "R5 HAVALE HESABI", 1)
        Tahsilat(0, Zaman(3, 19, 10, 15), 500, 1, 3, 60.5)
        Tahsilat(0, Zaman(3, 19, 11, 20), 500, 1, 2, 40, "R5.102.01", pos)
        Tahsilat(0, Zaman(3, 19, 12, 0), 500, 1, 4, 18)
        Tahsilat(0, Zaman(3, 19, 13, 45), 500, 1, 8, 25, "R5.102.02", hvl)
        Tahsilat(0, Zaman(3, 19, 14, 0), 500, 2, 3, 5)
        Tahsilat(0, Zaman(3, 19, 15, 30), 501, 1, 2, 30, "R5.102.01", pos)

        Dim t As New Tarayici()
        Dim o = Cagir(t, "Raporlama.aspx", "GetAllData", Satistop("", "", 19))
        ' Table2 keeps every payment of the day as its own row, refund and POS 501 included.
        Assert.Equal({"1/2/500/R5 K500/19.03.2030 11:20/40", "1/2/501/R5 K501/19.03.2030 15:30/30", "1/3/500/R5 K500/19.03.2030 10:15/60.5",
                      "1/4/500/R5 K500/19.03.2030 12:00/18", "1/8/500/R5 K500/19.03.2030 13:45/25", "2/3/500/R5 K500/19.03.2030 14:00/5"},
                     Metin(o("Table2"), True, "FISTIP", "TIP", "POSREF", "POSACK", "TARIH", "TUTAR"))

        ' The POS tag is "500", so POS 501's card payment never appears in a cell.
        Dim hucre = Function(kolon As Integer) Metin(Cagir(t, "Raporlama.aspx", "CellClickData", Satistop("", "500", 19) & Etiket("columnindex", CStr(kolon)))("Table"),
                                                     True, "TIP", "TUTAR", "BANKA", "POSACK_", "TARIH_")
        ' Column 9 gives card payments, 10 transfers and 13 on-account payments, which have no
        ' bank name.
        Assert.Equal({"2/40/R5 POS HESABI/R5 K500/19.03.2030 11:20:00"}, hucre(9))
        Assert.Equal({"8/25/R5 HAVALE HESABI/R5 K500/19.03.2030 13:45:00"}, hucre(10))
        Assert.Equal({"4/18//R5 K500/19.03.2030 12:00:00"}, hucre(13))
    End Sub

    <Fact>
    Public Sub RaporlamaDetaySatisOzetRakamlariniVerir()
        Basla()
        ' The receipt types and profiles here are what the summary keys count, and R5D7 with DRM 0
        ' should count nowhere.
        Dim f1 = Fis("R5D1", Zaman(3, 21, 9, 0), 500, 100)
        Satir(f1, 1, "R5M1", 2, 80) : Satir(f1, 2, "R5M2", 1, 20)
        Satir(Fis("R5D2", Zaman(3, 21, 10, 0), 500, 50, tip:=2, drm:=8, profil:=3), 1, "R5M1", 4, 50)
        Satir(Fis("R5D3", Zaman(3, 21, 11, 0), 501, 30, profil:=7), 1, "R5M1", 1, 30)
        Fis("R5D4", Zaman(3, 21, 12, 0), 500, 12, tip:=3)
        Fis("R5D5", Zaman(3, 21, 13, 0), 500, 9, tip:=4)
        Fis("R5D6", Zaman(3, 21, 14, 0), 500, 1, tip:=5)
        Satir(Fis("R5D7", Zaman(3, 21, 15, 0), 500, 1000, drm:=0), 1, "R5M1", 9, 1000)
        For Each x In {(1, 3, 70.0), (1, 2, 60.0), (1, 4, 40.0), (1, 8, 10.0), (2, 3, 5.0)}
            Tahsilat(f1, Zaman(3, 21, 16, 0), 500, x.Item1, x.Item2, x.Item3)
        Next

        Dim t As New Tarayici()
        Dim o = Cagir(t, "Raporlamadetay.aspx", "GetAllData", Satistop("", "", 21))
        Assert.Contains(Depo, Metin(o("Table"), False, "ISYR"))
        ' gpt 130 = 100 + 30 from the two TIP 1 receipts, without R5D7. gtt 50 is TIP 2, gst 12
        ' TIP 3 and git 10 = 9 + 1 from TIP 4 and 5. 5t, 6t and 7t split by profile 1, 3 and 7.
        ' "3" matches the 2+1+4+1 units and "4" the 180 net of the lined receipts. tnk, tkk, tvr
        ' and thv are sale payments of TIP 3, 2, 4 and 8; the cash refund of 5 is not in tnk.
        Assert.Equal({"1/3", "2/4", "3/8", "4/180", "5/1", "5t/100", "6/1", "6t/50", "7/1", "7t/30", "gim/2", "git/10", "gpm/2", "gpt/130",
                      "gsm/1", "gst/12", "gtm/1", "gtt/50", "thv/10", "tkk/60", "tnk/70", "tvr/40"}, Metin(o("Table2"), True, "TYPE", "VALUE"))
    End Sub

    <Fact>
    Public Sub CariBakiyeRaporuBakiyeVeRiskLimitiniVerir()
        Basla()
        Dim kod = "R5C" & Ek
        ' Codes are the run's code plus a suffix, so a search by the code alone finds all four
        ' cards.
        Dim kart = Function(ek As String, ad As String, tip As Integer, aktif As Integer) CInt(Veri.Deger(Veri.Logo,
            "INSERT INTO LG_001_CLCARD (ACTIVE, CARDTYPE, CODE, DEFINITION_) VALUES (@p0, @p1, @p2, @p3); SELECT CAST(SCOPE_IDENTITY() AS int)", aktif, tip, kod & ek, ad))
        Dim c1 = kart("1", "R5 CARI BIR", 3, 0)
        ' Card 3 has CARDTYPE 22 and card 4 has ACTIVE 1; neither is expected in the results
        ' below.
        kart("2", "R5 CARI IKI " & Ek, 3, 0) : kart("3", "R5 CARI GIZLI", 22, 0) : kart("4", "R5 CARI PASIF", 3, 1)
        ' TOTTYP 1 gives 1500 - 400 = 1100.00 (B). TOTTYP 2 gives 10 - 35.5 = -25.5, shown as
        ' 25.50 (A).
        Veri.Calistir(Veri.Logo, "INSERT INTO LG_001_01_CLRNUMS (CLCARDREF, ACCRISKLIMIT) VALUES (@p0, 2500); " &
                      "INSERT INTO LV_001_01_GNTOTCL (CARDREF, TOTTYP, DEBIT, CREDIT) VALUES (@p0, 1, 1500, 400), (@p0, 2, 10, 35.5)", c1)

        Dim t As New Tarayici()
        Dim liste = Function(arama As String) Metin(Cagir(t, "caribakiyeraporu.aspx", "GetAllData", Etiket("cariaramatex", arama))("Table"),
                                                     False, "CODE", "RISKLIMIT", "TLBAKIYE", "DOVBAKIYE")
        ' Card 2 has no totals or risk rows, so its risk is 0 and both balances are empty.
        Assert.Equal({kod & "1/2500/1100.00 (B)/25.50 (A)", kod & "2/0//"}, liste(kod))
        ' Searching by part of the name finds the card by its DEFINITION_.
        Assert.Equal({kod & "2/0//"}, liste("CARI IKI " & Ek))
    End Sub

    <Fact>
    Public Sub FiyatDegisimRaporuGecmisiOncekiSatisFiyatiylaVerir()
        Basla()
        Dim m1 = Malzeme("R5M1" & Ek), m2 = Malzeme("R5M2" & Ek)
        ' Basla removes users named "R5...", so ID 550 is free on every run.
        Veri.Calistir(Veri.Rpos, "INSERT INTO KULLANICI (ID, ADI, SIFRE, YETKI, SATEL) VALUES (550, 'R5 KUL', '', '', '')")
        ' Each row is (number, day of April, hour, item, DRM, buy price, sale price); every row
        ' stores 99 as its old sale price.
        For Each x In {("R5P1", 10, 9, m1, 1, 10.0, 12.0), ("R5P2", 11, 9, m1, 0, 10.5, 12.5), ("R5P3", 11, 10, m2, 1, 4.0, 5.0), ("R5P4", 12, 9, m1, 1, 11.0, 13.2)}
            Veri.Calistir(Veri.Rpos, "INSERT INTO FIYATDEGISIM (DRM, TARIH, FIRMANO, FISTUR, FISREF, FISNO, LINEREF, ISYR, ISYRNO, MALZEMEREF, BIRIMREF, BIRIM, " &
                "ALFIYAT, ALFIYATESKI, KARORAN, SATFIYAT, SATFIYATESKI, USERREF) VALUES (@p0, @p1, 1, 0, 0, @p2, 0, '', 0, @p3, 1, 'ADET', @p4, 0, 20, @p5, 99, 550)",
                x.Item5, Zaman(4, x.Item2, x.Item3, 0), x.Item1, x.Item4, x.Item6, x.Item7)
        Next

        Dim t As New Tarayici()
        Assert.Contains(Merkez, Metin(Cagir(t, "fiyatdegisimrapor.aspx", "FirstLoad", "")("Table"), False, "ISYR"))
        Dim liste = Function(stokkod As String) Metin(Cagir(t, "fiyatdegisimrapor.aspx", "GetAllData", Tarihler("10.04.2030", "12.04.2030") &
            Etiket("stokkodtext_val", stokkod) & Bos("grup_select_val", "ozkod1_select_val", "ozkod2_select_val", "ozkod3_select_val",
                "ozkod4_select_val", "ozkod5_select_val", "barkodtex_val", "stokacktex_val"))("Table"),
            False, "FISNO", "TARIH", "ALFIYAT", "SATFIYAT", "SATFIYATESKI", "KULADI", "MKOD")
        ' SATFIYATESKI does not show the stored 99. R5P2 shows 12 from R5P1, the first change of
        ' the same item is 0, and R5P4 shows 12, not R5P2's 12.5 with DRM 0. So the previous price
        ' comes from the item's earlier DRM 1 row.
        Assert.Equal({$"R5P1/10.04.2030 09:00:00/10/12/0/R5 KUL/R5M1{Ek}", $"R5P2/11.04.2030 09:00:00/10.5/12.5/12/R5 KUL/R5M1{Ek}",
                      $"R5P3/11.04.2030 10:00:00/4/5/0/R5 KUL/R5M2{Ek}", $"R5P4/12.04.2030 09:00:00/11/13.2/12/R5 KUL/R5M1{Ek}"}, liste(""))
        ' The stock code filter keeps only the second item's row.
        Assert.Equal({$"R5P3/11.04.2030 10:00:00/4/5/0/R5 KUL/R5M2{Ek}"}, liste("R5M2" & Ek))
    End Sub

    ' ---------------------------------------------------------------- rules

    <Fact>
    Public Sub TarihAraligiGunAyYilOkunurVeSaatleriyleSinirlanir()
        Basla()
        ' The first four times lie around 08:00 and 18:30 on 5 March; the fifth is 3 May, which
        ' "05.03.2030" must not match if read day first.
        Dim zamanlar = {Zaman(3, 5, 7, 59), Zaman(3, 5, 8, 0), Zaman(3, 5, 18, 30), Zaman(3, 5, 18, 31), Zaman(5, 3, 12, 0)}
        For i = 0 To zamanlar.Length - 1
            Dim f = Fis("R5T" & i + 1, zamanlar(i), 500, 10 * (i + 1))
            Satir(f, 1, "R5M1", i + 1, 10 * (i + 1))
            Tahsilat(f, zamanlar(i), 500, 1, 3, 10 * (i + 1))
        Next
        Dim t As New Tarayici(), faturali As New Tarayici()
        ' A receipt number in one user's address filters that user's list only.
        faturali.Ac("Fisdokumu.aspx?faturano=R5T1")
        ' This browser opened the page with R5T1's number, so it gets only R5T1 even for the full
        ' day.
        Assert.Equal({"R5T1"}, Metin(Fisler(faturali, "", 5)("Table2"), True, "FISNO"))
        ' Both bounds are inclusive to the minute, so 07:59 and 18:31 fall outside.
        Assert.Equal({"R5T2", "R5T3"}, Metin(Fisler(t, "", 5, "08:00", "18:30")("Table2"), True, "FISNO"))
        Dim v = Ozet(t, Satistop("", "", 5, "08:00", "18:30"))
        ' Two receipts: gpt is 20 + 30 = 50, "3" is 2 + 3 = 5 units, and cash is 50.
        Assert.Equal({2.0, 50.0, 5.0, 50.0}, {v("1"), v("gpt"), v("3"), v("tnk")})
    End Sub

    <Fact>
    Public Sub IsyeriFiltresiIlkUcHaneyiKarsilastirirGecersizListeFiltreEklemez()
        Basla()
        Dim g = Zaman(3, 6, 12, 0)
        For Each x In {(500, 10.0, "R5I1"), (501, 20.0, "R5I2"), (502, 40.0, "R5I3")}
            Dim f = Fis(x.Item3, g, x.Item1, x.Item2)
            Satir(f, 1, "R5M1", 1, x.Item2)
            Tahsilat(f, g, x.Item1, 1, 3, x.Item2)
        Next
        Dim t As New Tarayici()
        ' The list '550','552' matches ISYR values stored as "550, R5 MERKEZ" and "552, R5 DEPO".
        Assert.Equal({"R5I1", "R5I3"}, Metin(Fisler(t, "'550','552'", 6)("Table2"), True, "FISNO"))
        Assert.Equal({"R5I2"}, Metin(Malzemeler(t, "06.03.2030", isyeri:="'551'"), False, "FISNO"))
        ' 20 + 40 = 60 from the two selected workplaces.
        Assert.Equal(60.0, Ozet(t, Satistop("'551','552'", "", 6))("gpt"))
        Dim kasalar = Function(isyeri As String) Metin(Cagir(t, "Raporlama.aspx", "GetAllData", Satistop(isyeri, "", 6))("Table2"), True, "POSREF")
        Assert.Equal({"500", "501"}, kasalar("'550','551'"))

        ' A list outside Raporlama's pattern, or with a piece Raporlamadetay cannot read, adds no workplace filter.
        Assert.Equal({"500", "501", "502"}, kasalar("'551') OR ('1'='1"))
        ' With no workplace filter, the total is all three receipts: 10 + 20 + 40 = 70.
        Assert.Equal(70.0, Ozet(t, Satistop("'551',1'2", "", 6))("gpt"))
    End Sub

    <Fact>
    Public Sub DrmVeTipKosullariRaporlaraGirenFisleriBelirler()
        Basla()
        Dim m1 = Malzeme("R5M1")
        ' POS 500's retail customer is 95501, which R5K1 and R5K5 carry as CARIREF.
        Veri.Calistir(Veri.Rpos, "INSERT INTO POSAYAR (POSREF, TIP, VALUE) VALUES (500, 'vcariref', '95501')")
        Dim g = Zaman(3, 8, 12, 0)
        Satir(Fis("R5K1", g, 500, 10, cariref:=95501), m1, "R5M1", 1, 10)
        Satir(Fis("R5K2", g, 500, 20, tip:=2, drm:=3, profil:=4), m1, "R5M1", 2, 20)
        Satir(Fis("R5K3", g, 500, 40, tip:=3), m1, "R5M1", 4, 40)
        Satir(Fis("R5K4", g, 500, 80, drm:=0), m1, "R5M1", 8, 80)
        Satir(Fis("R5K5", g, 500, 160, drm:=9, cariref:=95501), m1, "R5M1", 16, 160)

        Dim t As New Tarayici()
        ' 1 + 2 + 16 = 19: R5K3 (TIP 3) and R5K4 (DRM 0) are not in the sales totals.
        Dim satis = Cagir(t, "SatisRaporu.aspx", "GetAllData", Tarihler("08.03.2030") & Etiket("topselect_val", "", "turselect_val", "miktar"))("Table")
        Assert.Equal({"R5M1/19"}, Metin(satis, False, "MKOD", "TOPMIKTAR"))
        Dim secim = Function(tur As String, belgetur As String) Metin(Fisler(t, "'550'", 8, tur:=tur, belgetur:=belgetur)("Table2"), True, "FISNO")
        ' With no type chosen, only R5K4 (DRM 0) is missing.
        Assert.Equal({"R5K1", "R5K2", "R5K3", "R5K5"}, secim("", ""))
        Assert.Equal({"R5K2"}, secim("islenmeyen", ""))
        Assert.Equal({"R5K2"}, secim("", "fatura"))
        ' The retail choices pick receipts whose customer is the POS's retail customer; the
        ' waiting choice narrows them to R5K5 with DRM 9.
        Assert.Equal({"R5K1", "R5K5"}, secim("perakende", ""))
        Assert.Equal({"R5K5"}, secim("perakendebekleme", ""))
        Assert.Equal({"R5K2", "R5K3"}, secim("cari", ""))
    End Sub

    <Fact>
    Public Sub KasaFiltresiToplamlaraVeHucreSatirlarinaUygulanir()
        Basla()
        Dim g = Zaman(3, 7, 12, 0)
        ' R5Z2 is at POS 501 but carries Merkez as its workplace, so the POS filter and the
        ' workplace filter select different rows.
        Dim f1 = Fis("R5Z1", g, 500, 100), f2 = Fis("R5Z2", g, 501, 50, isyr:=Merkez)
        Tahsilat(f1, g, 500, 1, 3, 10) : Tahsilat(f1, g, 500, 1, 2, 20)
        Tahsilat(f2, g, 501, 1, 3, 30, isyr:=Merkez)
        Dim t As New Tarayici()

        ' Only POS 501's payment of 30 is listed, although it belongs to Merkez.
        Assert.Equal({"501/30"}, Metin(Cagir(t, "Raporlama.aspx", "GetAllData", Satistop("", "501", 7))("Table2"), False, "POSREF", "TUTAR"))
        Dim v = Ozet(t, Satistop("'550'", "500", 7))
        ' With POS 500 and Merkez: one receipt of 100, cash 10 and card 20; R5Z2 is left out by
        ' the POS filter.
        Assert.Equal({1.0, 100.0, 10.0, 20.0}, {v("1"), v("gpt"), v("tnk"), v("tkk")})
        Dim hucre = Function(isyeri As String) Metin(Cagir(t, "Raporlama.aspx", "CellClickData", Satistop(isyeri, "500", 7) & Etiket("columnindex", "7"))("Table"),
                                                     True, "TUTAR")
        ' Column 7 returns both payments of POS 500 under Merkez; the same POS under Sube returns
        ' none.
        Assert.Equal({"10", "20"}, hucre(Merkez))
        Assert.Empty(hucre(Sube))
    End Sub

End Class
