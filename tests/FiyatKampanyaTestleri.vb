' Price changes (Fiyatdegisim.aspx, FIYATDEGISIM history, fiyatdegisimrapor) and campaigns (Kampanya.aspx), driven
' through their page methods on Logo items, units, barcodes, prices, invoices and campaigns made here.
Imports System.Data
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' A test in the shared "uygulama" collection; xUnit runs the tests of one collection one after
''' another, so the shared counter and the run tag below are never used by two tests at once.
''' </summary>
<Collection("uygulama")>
Public Class FiyatKampanyaTestleri

    Private Const Sayfa As String = "Fiyatdegisim.aspx"
    Private Const KampanyaSayfa As String = "Kampanya.aspx"
    ' One tag per run, so that runs on the same databases do not meet each other's rows.
    Private Shared ReadOnly Ek As String = DateTime.Now.ToString("MMddHHmmss")
    ''' <summary>
    ''' The counter is shared by every test in the class and is never reset, so each code made
    ''' during one process is unique, and Ek separates one process from another.
    ''' </summary>
    Private Shared sayac As Integer

    ''' <summary>
    ''' Codes are "F6", then Ek, then "-", then the counter padded to two digits; the third call,
    ''' for example, ends in "-03", and from the hundredth call on the suffix grows to three digits.
    ''' </summary>
    Private Shared Function YeniKod() As String
        sayac += 1
        Return "F6" & Ek & "-" & sayac.ToString("00")
    End Function

    ''' <summary>
    ''' Ref is the item's LOGICALREF and BirimRef is the LOGICALREF of its ADET unit row; BirimRef
    ''' stays 0 when the item is made without that unit.
    ''' </summary>
    Private Class Malzeme
        Public Ref, BirimRef As Integer
        Public Kod, Barkod As String
    End Class

    ''' <summary>A Logo item with a unit set of its own (main unit ADET and KOLI, or none) and a barcode.</summary>
    Private Shared Function YeniMalzeme(Optional ad As String = "Cay", Optional aktif As Integer = 0, Optional kartTipi As Integer = 1,
                                        Optional birimli As Boolean = True) As Malzeme
        ' The barcode is the code with "B" appended, so it is as unique as the code.
        Dim m As New Malzeme With {.Kod = YeniKod()}
        m.Barkod = m.Kod & "B"
        ' The KOLI row is inserted first with UNITSETREF 0, and its identity plus 6000000 becomes
        ' the set number; an identity of 42, for example, gives set 6000042.
        Dim birimSeti = 6000000 + CInt(Veri.Deger(Veri.Logo, "INSERT INTO LG_001_UNITSETL (UNITSETREF, CODE, NAME, MAINUNIT) VALUES (0, 'KOLI', 'Koli', 0); " &
                                                  "SELECT CAST(SCOPE_IDENTITY() AS int)"))
        ' Points the KOLI row at the set number made from its own identity (6000042 - 6000000 = 42
        ' in the example above).
        Veri.Calistir(Veri.Logo, "UPDATE LG_001_UNITSETL SET UNITSETREF = @p0 WHERE LOGICALREF = @p1", birimSeti, birimSeti - 6000000)
        ' Without birimli the set holds only KOLI, with MAINUNIT 0, and BirimRef stays 0, so price
        ' rows for such an item carry UOMREF 0.
        If birimli Then
            m.BirimRef = CInt(Veri.Deger(Veri.Logo, "INSERT INTO LG_001_UNITSETL (UNITSETREF, CODE, NAME, MAINUNIT) VALUES (@p0, 'ADET', 'Adet', 1); " &
                                         "SELECT CAST(SCOPE_IDENTITY() AS int)", birimSeti))
        End If
        ' ACTIVE and CARDTYPE come straight from aktif and kartTipi. The name "F6 <ad> <Ek>" lets
        ' a name search find only the items of this run.
        m.Ref = CInt(Veri.Deger(Veri.Logo, "INSERT INTO LG_001_ITEMS (ACTIVE, CARDTYPE, CODE, NAME, NAME3, UNITSETREF, SELLPRVAT) VALUES (@p0, @p1, @p2, @p3, 'F6', @p4, 20); " &
                                "SELECT CAST(SCOPE_IDENTITY() AS int)", aktif, kartTipi, m.Kod, "F6 " & ad & " " & Ek, birimSeti))
        ' The barcode row is tied to the item only, not to a unit.
        Veri.Calistir(Veri.Logo, "INSERT INTO LG_001_UNITBARCODE (ITEMREF, BARCODE, TYP, LINENR) VALUES (@p0, @p1, 0, 1)", m.Ref, m.Barkod)
        Return m
    End Function

    ''' <summary>A setting of AYAR as the pages read it (the last row of the type), or "0".</summary>
    Private Shared Function Ayar(tip As String) As String
        ' All rows of the type are read and the last one returned is used; with no row the caller
        ' gets "0".
        Dim r = Veri.Tablo(Veri.Rpos, "SELECT VALUE FROM AYAR WHERE TIP = @p0", tip).Rows
        Return If(r.Count = 0, "0", r(r.Count - 1)(0).ToString())
    End Function

    ''' <summary>A price row of Logo in TL (PTYPE 1 purchase with priority and order 0, 2 retail sale with the
    ''' priority and order of AYAR); returns its LOGICALREF.</summary>
    Private Shared Function Fiyat(m As Malzeme, tip As Integer, tutar As Double) As Integer
        ' CODE is the item code plus "P" plus the type, which is unique for each item and type.
        ' Type 1 gets "0" for priority and order, and any other type reads both from AYAR. UOMREF
        ' is BirimRef, so it is 0 for an item made without its ADET unit.
        Return CInt(Veri.Deger(Veri.Logo, "INSERT INTO LG_001_PRCLIST (CARDREF, PTYPE, ACTIVE, CODE, UOMREF, PRICE, CURRENCY, PRIORITY, ORDERNR) " &
                                          "VALUES (@p0, @p1, 0, @p2, @p3, @p4, 160, @p5, @p6); SELECT CAST(SCOPE_IDENTITY() AS int)", m.Ref, tip, m.Kod & "P" & tip,
                                          m.BirimRef, tutar, If(tip = 1, "0", Ayar("oncelik")), If(tip = 1, "0", Ayar("siralama"))))
    End Function

    Private Shared Function Fiyatlar(m As Malzeme, tip As Integer) As DataTable
        ' Ordered by LOGICALREF, so Rows(0) is the oldest price row of that type.
        Return Veri.Tablo(Veri.Logo, "SELECT LOGICALREF, PRICE, CODE, ACTIVE, CURRENCY, UOMREF FROM LG_001_PRCLIST WHERE CARDREF = @p0 AND PTYPE = @p1 ORDER BY LOGICALREF", m.Ref, tip)
    End Function

    Private Shared Function Gecmis(m As Malzeme) As DataTable
        ' Ordered by ID, so history rows come back in the order they were written; the DRM
        ' sequence check below depends on this.
        Return Veri.Tablo(Veri.Rpos, "SELECT * FROM FIYATDEGISIM WHERE MALZEMEREF = @p0 ORDER BY ID", m.Ref)
    End Function

    ''' <summary>GetAllData as the page sends it: all four tags, the empty ones too.</summary>
    Private Shared Function Getir(t As Tarayici, Optional barkod As String = "", Optional kodListesi As String = "",
                                  Optional barkodListesi As String = "", Optional kod As String = "") As JArray
        ' Each value sits between two identical tags; barkod "X", for example, gives
        ' "<barkodtex_val>X<barkodtex_val>". All four pairs are always sent, even when a value is
        ' empty.
        Dim d = "<barkodtex_val>" & barkod & "<barkodtex_val><stokkodtext_val>" & kodListesi & "<stokkodtext_val>" &
                "<stokbarkodlisttext_val>" & barkodListesi & "<stokbarkodlisttext_val><stokkodtektext_val>" & kod & "<stokkodtektext_val>"
        ' Only the "Table" array of the JSON answer is returned.
        Return CType(JObject.Parse(t.Metot(Sayfa, "GetAllData", d))("Table"), JArray)
    End Function

    ''' <summary>A grid row as the user edits it before saving.</summary>
    Private Shared Function Duzenle(satir As JToken, alis As String, kar As String, satis As String) As JToken
        ' The token is changed in place and the same token is returned, so the row read from Getir
        ' is the one sent. Prices are strings with comma decimals, as the page sends them: "10,50"
        ' is stored as 10.5.
        satir("ALFIYAT") = alis : satir("KARORAN") = kar : satir("SATFIYAT") = satis
        Return satir
    End Function

    ''' <summary>FiyatKaydet as the page sends it: the grid rows, each with the user name.</summary>
    Private Shared Function Kaydet(t As Tarayici, ParamArray satirlar() As JToken) As String
        ' KULADI is set on each row in place; the history's USERREF is later checked against the
        ' KULLANICI row named ADMIN.
        For Each s In satirlar
            s("KULADI") = "ADMIN"
        Next
        ' The body is {"data":[rows]}. The raw answer is returned: "ok" on success, and text
        ' starting with "(Error)" on failure, as the tests expect.
        Return t.Metot(Sayfa, "FiyatKaydet", New JObject(New JProperty("data", New JArray(satirlar))).ToString())
    End Function

    Private Shared Function Malzemeler(t As Tarayici, sayfaAdi As String, barkod As String, metin As String) As List(Of String)
        ' The same GetMalzeme call is sent to both pages, so the two pages can be checked against
        ' the same expected lists.
        Dim o = JObject.Parse(t.Metot(sayfaAdi, "GetMalzeme", "<barkodamatex_val>" & barkod & "<barkodamatex_val><Malzemearamatex_val>" & metin & "<Malzemearamatex_val>"))
        ' Returns the MKOD of each answer row, in answer order.
        Return o("Table").Select(Function(r) r("MKOD").ToString()).ToList()
    End Function

    ' ---------------------------------------------------------------- Fiyatdegisim

    <Fact>
    Public Sub SayfaAcilirMalzemeAramasiPasifVeHizmetKartlariniDisardaBirakir()
        Veri.Hazirla()
        Dim isyeri = "F6 Merkez " & Ek
        ' A workplace row with NR 61, whose name FirstLoad's first table must contain.
        Veri.Calistir(Veri.Logo, "INSERT INTO L_CAPIDIV (FIRMNR, NR, NAME) VALUES (1, 61, @p0)", isyeri)
        Dim t As New Tarayici()
        ' Ac returns the page HTML; the check only looks for the save method's name in it.
        Assert.Contains("FiyatKaydet", t.Ac(Sayfa))
        Dim ilk = JObject.Parse(t.Metot(Sayfa, "FirstLoad", ""))
        Assert.Contains(isyeri, ilk("Table").Select(Function(r) r("NAME").ToString()))
        Assert.NotNull(ilk("Table1")) : Assert.NotNull(ilk("Table2"))

        ' The three items differ only in ACTIVE (0 against 1) and CARDTYPE (1 against 22); only
        ' the first gets a retail price.
        Dim aktif = YeniMalzeme("Arama")
        Dim pasif = YeniMalzeme("Arama", aktif:=1)
        Dim hizmet = YeniMalzeme("Arama", kartTipi:=22)
        Fiyat(aktif, 2, 14.5)
        For Each s In {Sayfa, KampanyaSayfa}
            ' Searches by name with an asterisk between the parts, then by code, then by barcode,
            ' and each must return only the active item of card type 1.
            Assert.Equal({aktif.Kod}, Malzemeler(t, s, "", "F6*Arama " & Ek))
            Assert.Equal({aktif.Kod}, Malzemeler(t, s, "", aktif.Kod))
            Assert.Equal({aktif.Kod}, Malzemeler(t, s, aktif.Barkod, ""))
            ' A match on the code alone must still meet the active and card-type conditions.
            Assert.Empty(Malzemeler(t, s, "", pasif.Kod))
            Assert.Empty(Malzemeler(t, s, "", hizmet.Kod))
            Assert.Empty(Malzemeler(t, s, pasif.Barkod, ""))
        Next
        ' By barcode, the campaign page also returns the item's ADET unit ref, its barcode and the
        ' retail price of 14.5 inserted above.
        Dim m = JObject.Parse(t.Metot(KampanyaSayfa, "GetMalzeme", "<barkodamatex_val>" & aktif.Barkod & "<barkodamatex_val><Malzemearamatex_val><Malzemearamatex_val>"))("Table")(0)
        Assert.Equal(aktif.BirimRef, CInt(m("BREF")))
        Assert.Equal(aktif.Barkod, m("BARKOD").ToString())
        Assert.Equal(14.5, CDbl(m("FIYAT")))
    End Sub

    <Fact>
    Public Sub FiyatKaydetMevcutFiyatiGuncellerEksigiEklerGecmisiYazarVeRapordaGosterir()
        Veri.Hazirla()
        Dim m = YeniMalzeme()
        ' Only a purchase price exists, so the save must update that row and insert the missing
        ' sale price.
        Dim alisRef = Fiyat(m, 1, 5)
        Dim t As New Tarayici()
        t.Ac(Sayfa)
        ' Each of the four search inputs must give exactly one row: the single barcode, the single
        ' code, a JSON list of MKOD objects and a JSON list of BARKOD objects.
        For Each satirlar In {Getir(t, barkod:=m.Barkod), Getir(t, kod:=m.Kod), Getir(t, kodListesi:="[{""MKOD"":""" & m.Kod & """}]"),
                              Getir(t, barkodListesi:="[{""BARKOD"":""" & m.Barkod & """}]")}
            Assert.Single(satirlar)
            Assert.Equal(m.BirimRef.ToString(), satirlar(0)("BIRIMREF").ToString())
        Next
        Dim satir = Getir(t, barkod:=m.Barkod)(0)
        ' DEGISIMID "0" marks an item that has no history row yet.
        Assert.Equal("0", satir("DEGISIMID").ToString())

        ' Purchase 10.50 with a 20% margin gives 10.5 × 1.2 = 12.6, the sale price sent.
        Assert.Equal("ok", Kaydet(t, Duzenle(satir, "10,50", "20", "12,60")))
        Dim alis = Fiyatlar(m, 1)
        Assert.Single(alis.Rows)
        ' The same LOGICALREF shows that the purchase row is updated in place, not replaced.
        Assert.Equal(alisRef, CInt(alis.Rows(0)("LOGICALREF")))
        Assert.Equal(10.5, CDbl(alis.Rows(0)("PRICE")))
        Dim satis = Fiyatlar(m, 2)          ' missing: inserted through malzemefiyat
        Assert.Single(satis.Rows)
        Assert.Equal(12.6, CDbl(satis.Rows(0)("PRICE")))
        ' The inserted sale row's CODE is "RPOSPRKSAT" followed by the item's LOGICALREF.
        Assert.Equal("RPOSPRKSAT" & m.Ref, satis.Rows(0)("CODE").ToString())
        Assert.Equal(m.BirimRef, CInt(satis.Rows(0)("UOMREF")))
        Dim g = Gecmis(m)
        Assert.Single(g.Rows)
        ' The newest history row has DRM 0.
        Assert.Equal(0, CInt(g.Rows(0)("DRM")))
        Assert.Equal(10.5, CDbl(g.Rows(0)("ALFIYAT"))) : Assert.Equal(20.0, CDbl(g.Rows(0)("KARORAN"))) : Assert.Equal(12.6, CDbl(g.Rows(0)("SATFIYAT")))
        Assert.Equal(CInt(Veri.Deger(Veri.Rpos, "SELECT ID FROM KULLANICI WHERE ADI = 'ADMIN'")), CInt(g.Rows(0)("USERREF")))

        ' The next load shows the saved prices; saving again updates the sale row and supersedes the history row.
        satir = Getir(t, kod:=m.Kod)(0)
        ' The reloaded row points at the latest history ID and carries the saved prices as the old
        ' ones.
        Assert.Equal(g.Rows(0)("ID").ToString(), satir("DEGISIMID").ToString())
        Assert.Equal(10.5, CDbl(satir("ALFIYATESKI"))) : Assert.Equal(12.6, CDbl(satir("SATFIYATESKI")))
        Assert.Equal(12.6, CDbl(satir("TANIMFIYATPERAKENDE")))
        Assert.Equal("ok", Kaydet(t, Duzenle(satir, "11", "20", "13,20")))
        satis = Fiyatlar(m, 2)
        Assert.Single(satis.Rows)
        Assert.Equal(13.2, CDbl(satis.Rows(0)("PRICE")))
        g = Gecmis(m)
        ' After the second save the first history row has DRM 1 and the new one DRM 0.
        Assert.Equal({1, 0}, g.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("DRM"))))

        ' The report is filtered by item code alone; every other tag pair is sent empty.
        Dim rapor = JObject.Parse(t.Metot("fiyatdegisimrapor.aspx", "GetAllData",
            "<tarih1_val><tarih1_val><time1_val><time1_val><tarih2_val><tarih2_val><time2_val><time2_val><grup_select_val><grup_select_val>" &
            "<ozkod1_select_val><ozkod1_select_val><ozkod2_select_val><ozkod2_select_val><ozkod3_select_val><ozkod3_select_val>" &
            "<ozkod4_select_val><ozkod4_select_val><ozkod5_select_val><ozkod5_select_val><barkodtex_val><barkodtex_val>" &
            "<stokkodtext_val>" & m.Kod & "<stokkodtext_val><stokacktex_val><stokacktex_val>"))("Table")
        ' Sorting by DEGISIMID puts the first save first; the second row's old sale price is the
        ' first save's 12.6.
        Dim raporSatirlari = rapor.OrderBy(Function(r) CInt(r("DEGISIMID"))).ToList()
        Assert.Equal({12.6, 13.2}, raporSatirlari.Select(Function(r) CDbl(r("SATFIYAT"))))
        Assert.Equal(12.6, CDbl(raporSatirlari(1)("SATFIYATESKI")))
        Assert.Equal("ADMIN", raporSatirlari(1)("KULADI").ToString())
    End Sub

    <Fact>
    Public Sub FiyatKaydetSifirFiyatliSatiriAtlarHataliSatirdaHepsiniGeriAlir()
        Veri.Hazirla()
        Dim m = YeniMalzeme()
        Fiyat(m, 1, 5)
        Dim birimsiz = YeniMalzeme("Birimsiz", birimli:=False)
        Dim t As New Tarayici()
        t.Ac(Sayfa)
        ' A save with sale price 0 and one with purchase price 0 both answer "ok" but write no
        ' history, and the purchase price stays 5.
        Assert.Equal("ok", Kaydet(t, Duzenle(Getir(t, kod:=m.Kod)(0), "8", "0", "0")))
        Assert.Equal("ok", Kaydet(t, Duzenle(Getir(t, kod:=m.Kod)(0), "0", "0", "9")))
        Assert.Empty(Gecmis(m).Rows)
        Assert.Equal(5.0, CDbl(Fiyatlar(m, 1).Rows(0)("PRICE")))

        ' An item without a main unit cannot be priced: the valid row before it is rolled back with it.
        Dim satirlar = Getir(t, kodListesi:="[{""MKOD"":""" & m.Kod & """},{""MKOD"":""" & birimsiz.Kod & """}]")
        Assert.Equal(2, satirlar.Count)
        ' The valid row is sent before the row of the item without a main unit, so the failure
        ' happens after the valid row has been handled.
        Dim cevap = Kaydet(t, Duzenle(satirlar.Where(Function(r) r("MKOD").ToString() = m.Kod).Single(), "8", "25", "10"),
                           Duzenle(satirlar.Where(Function(r) r("MKOD").ToString() = birimsiz.Kod).Single(), "3", "25", "3,75"))
        Assert.NotEqual("ok", cevap)
        Assert.StartsWith("(Error)", cevap)
        Assert.Equal(5.0, CDbl(Fiyatlar(m, 1).Rows(0)("PRICE")))
        ' No sale row is left for the valid item, because its insert was rolled back too.
        Assert.Empty(Fiyatlar(m, 2).Rows)
        Assert.Empty(Gecmis(m).Rows)
        Assert.Empty(Gecmis(birimsiz).Rows)

        ' With the database out of reach the save answers with the error.
        Dim ayar = IO.File.ReadAllText(Uygulama.Ayar)
        ' Only the current password value in the file is swapped for a wrong one.
        IO.File.WriteAllText(Uygulama.Ayar, ayar.Replace("password=" & Uygulama.AyarOku("SQL", "password"), "password=yanlis"))
        Try
            Assert.StartsWith("(Error)", Kaydet(t, Duzenle(satirlar(0), "8", "25", "10")))
        Finally
            IO.File.WriteAllText(Uygulama.Ayar, ayar)
        End Try
    End Sub

    <Fact>
    Public Sub FaturaSatirlariFaturaBirimFiyatiylaGelirVeKaydedilenFaturaIsaretlenir()
        Veri.Hazirla()
        Dim m = YeniMalzeme()
        Dim tedarikci = "F6 Tedarikci " & Ek
        Dim cari = CInt(Veri.Deger(Veri.Logo, "INSERT INTO LG_001_CLCARD (CODE, DEFINITION_) VALUES (@p0, @p1); SELECT CAST(SCOPE_IDENTITY() AS int)", YeniKod(), tedarikci))
        Dim fisNo = "F6" & Ek
        ' A purchase invoice (TRCODE 1) from the new supplier, with its fiche number and date.
        Dim fatura = CInt(Veri.Deger(Veri.Logo, "INSERT INTO LG_001_01_INVOICE (TRCODE, FICHENO, DOCODE, DATE_, CLIENTREF, NETTOTAL, CAPIBLOCK_CREATEDBY) VALUES (1, @p0, 'B77', @p1, @p2, 24.5, 606); " &
                                     "SELECT CAST(SCOPE_IDENTITY() AS int)", fisNo, New Date(2031, 3, 14), cari))
        ' One line for the item: amount 2, net 20, VAT 4.5.
        Dim satirRef = CInt(Veri.Deger(Veri.Logo, "INSERT INTO LG_001_01_STLINE (INVOICEREF, LINETYPE, STOCKREF, AMOUNT, LINENET, VATAMNT) VALUES (@p0, 0, @p1, 2, 20, 4.5); " &
                                       "SELECT CAST(SCOPE_IDENTITY() AS int)", fatura, m.Ref))
        Dim t As New Tarayici()
        t.Ac(Sayfa)
        ' Sends the search text and two dates in day.month.year form.
        Dim ara = Function(metin As String, t1 As String, t2 As String) JObject.Parse(t.Metot(Sayfa, "GetFatura",
            "<faturaaramatex_val>" & metin & "<faturaaramatex_val><satistop_tarih1_val>" & t1 & "<satistop_tarih1_val><satistop_tarih2_val>" & t2 & "<satistop_tarih2_val>"))("Table")
        ' A range ending on the invoice day still finds it, so the end date counts as included.
        Dim fat = ara(tedarikci, "01.03.2031", "14.03.2031").Single()
        Assert.Equal(fatura, CInt(fat("REF")))
        Assert.Equal(fisNo, fat("FISNO").ToString())
        Assert.Equal("14.03.2031", fat("TARIH").ToString())
        Assert.Equal(0, CInt(fat("DEGISIMID")))
        Assert.Single(ara(fisNo, "14.03.2031", "14.03.2031"))
        ' A range that starts after the invoice day finds nothing.
        Assert.Empty(ara(tedarikci, "15.03.2031", "31.03.2031"))

        Dim satir = JObject.Parse(t.Metot(Sayfa, "GetFaturaDetay", "<FATREF>" & fatura & "<FATREF>"))("Table").Single()
        Assert.Equal(12.25, CDbl(satir("ALFIYAT")))      ' (20 + 4.5) / 2
        Assert.Equal(m.Ref.ToString(), satir("MALZEMEREF").ToString())
        Assert.Equal(fatura.ToString(), satir("FISREF").ToString())
        Assert.Equal(fisNo, satir("FISNO").ToString())
        Assert.Equal(satirRef.ToString(), satir("LINEREF").ToString())

        ' Only the sale price is set; the purchase price and the invoice and line refs come from
        ' the invoice detail.
        satir("SATFIYAT") = "15"
        Assert.Equal("ok", Kaydet(t, satir))
        Dim g = Gecmis(m)
        Assert.Equal(12.25, CDbl(g.Rows(0)("ALFIYAT")))
        Assert.Equal(fatura, CInt(g.Rows(0)("FISREF")))
        Assert.Equal(satirRef, CInt(g.Rows(0)("LINEREF")))
        ' After the save, the invoice search returns the new history row's ID, which marks the
        ' invoice as saved.
        Assert.Equal(CInt(g.Rows(0)("ID")), CInt(ara(tedarikci, "01.03.2031", "14.03.2031").Single()("DEGISIMID")))
    End Sub

    <Fact>
    Public Sub KayitlariAlEskiFiyatGecmisiniAktarir()
        Veri.Hazirla()
        Dim m = YeniMalzeme()
        ' Legacy row with list 7.5, old list 7, buy 9.25, old buy 9 and margin 23.3; the second
        ' row has LISTPRICE 0.
        Veri.Calistir(Veri.Logo, "INSERT INTO LK_001_PRCLIST (FIRMNR, OFFICECODE, STREF, LISTPRICE, BUYPRICE, OLDLISTPRICE, OLDBUYPRICE, GAINMARGIN, RECDATE) " &
                      "VALUES (1, 3, @p0, 7.5, 9.25, 7, 9, 23.3, @p1)", m.Ref, New Date(2031, 3, 13, 14, 20, 0))
        Veri.Calistir(Veri.Logo, "INSERT INTO LK_001_PRCLIST (FIRMNR, OFFICECODE, STREF, LISTPRICE, BUYPRICE, RECDATE) VALUES (1, 3, @p0, 0, 9, @p1)", m.Ref, New Date(2031, 3, 14))
        Dim t As New Tarayici()
        t.Ac(Sayfa)
        ' A history row is written first, so that the import can be seen to replace it.
        Assert.Equal("ok", Kaydet(t, Duzenle(Getir(t, kod:=m.Kod)(0), "6", "10", "6,60")))

        Assert.Equal("ok", t.Metot(Sayfa, "KayitlariAl", ""))
        ' The history is replaced by the legacy rows with a purchase price.
        Assert.Equal(CInt(Veri.Deger(Veri.Logo, "SELECT COUNT(*) FROM LK_001_PRCLIST WHERE LISTPRICE > 0")),
                     CInt(Veri.Deger(Veri.Rpos, "SELECT COUNT(*) FROM FIYATDEGISIM")))
        ' Only one row remains for the item: the legacy row with LISTPRICE 7.5. The saved row and
        ' the zero-priced legacy row are both gone.
        Dim r = Gecmis(m).Rows.Cast(Of DataRow).Single()
        Assert.Equal(New Date(2031, 3, 13, 14, 20, 0), CDate(r("TARIH")))
        Assert.Equal(m.BirimRef, CInt(r("BIRIMREF")))
        Assert.Equal("ADET", r("BIRIM").ToString())
        ' ISYRNO comes from OFFICECODE 3.
        Assert.Equal(3, CInt(r("ISYRNO")))
        ' Mapping: ALFIYAT from LISTPRICE, ALFIYATESKI from OLDLISTPRICE, KARORAN from GAINMARGIN,
        ' SATFIYAT from BUYPRICE and SATFIYATESKI from OLDBUYPRICE.
        Assert.Equal({7.5, 7.0, 23.3, 9.25, 9.0}, {"ALFIYAT", "ALFIYATESKI", "KARORAN", "SATFIYAT", "SATFIYATESKI"}.Select(Function(k) CDbl(r(k))))
        Dim satir = Getir(t, kod:=m.Kod)(0)
        ' The grid shows the imported row's time as day.month.year hours:minutes:seconds.
        Assert.Equal("13.03.2031 14:20:00", satir("TARIH").ToString())
        Assert.Equal(7.0, CDbl(satir("ALFIYATESKI")))
    End Sub

    ' ---------------------------------------------------------------- Kampanya

    Private Shared Function KampanyaSatiri(m As Malzeme, fiyat As String, Optional hediye As Malzeme = Nothing) As JObject
        ' Every field the page posts is present: the numeric ones as "0" and the text ones as "".
        ' The main item is then filled in, and the gift fields only when hediye is given, with
        ' PIND 100 and SATEKLE 1.
        Dim s As New JObject()
        For Each a In {"STREF", "BSETREF", "BREF", "MIKTAR", "KDV", "SATFIYAT", "FIYAT", "IND", "PSTREF", "PBSETREF", "PBREF", "PMIKTAR", "PKDV",
                       "PSATFIYAT", "PFIYAT", "PIND", "PUAN", "PTUTAR", "MAXMIKTAR", "SATEKLE", "FIYATTIP", "PFIYATTIP", "PMAXMIKTAR"}
            s(a) = "0"
        Next
        For Each a In {"STKOD", "STACK", "BIRIM", "PSTKOD", "PSTACK", "PBIRIM"}
            s(a) = ""
        Next
        s("STREF") = m.Ref.ToString() : s("STKOD") = m.Kod : s("STACK") = "F6 Cay" : s("BREF") = m.BirimRef.ToString() : s("BIRIM") = "Adet"
        ' fiyat comes from the caller with either a comma or a dot as decimal sign ("11,34" or
        ' "9.5"), and both are read back as numbers.
        s("MIKTAR") = "1" : s("KDV") = "20" : s("SATFIYAT") = "12,60" : s("FIYAT") = fiyat : s("IND") = "10" : s("MAXMIKTAR") = "5"
        If hediye IsNot Nothing Then
            s("PSTREF") = hediye.Ref.ToString() : s("PSTKOD") = hediye.Kod : s("PSTACK") = "F6 Hediye" : s("PBREF") = hediye.BirimRef.ToString()
            s("PBIRIM") = "Adet" : s("PMIKTAR") = "1" : s("PIND") = "100" : s("SATEKLE") = "1"
        End If
        Return s
    End Function

    Private Shared Function KampanyaKaydet(t As Tarayici, kkod As String, aciklama As String, ParamArray satirlar() As JObject) As String
        ' Header: KTURU 1, a one-month range, all seven days, and INDORN "10.5" with a dot
        ' decimal.
        Dim baslik = New JObject From {{"KKOD", kkod}, {"KACK", aciklama}, {"KTURU", "1"}, {"BASTAR", "2031-03-01"}, {"BITTAR", "2031-03-31"},
            {"GUN", "1,2,3,4,5,6,7"}, {"ALTUTAR", "0"}, {"INDTUTAR", "0"}, {"INDORN", "10.5"}, {"INDTURU", "1"}, {"CARITIP", "0"}, {"AKTIF", "1"}}
        ' The body is {"data":[{"FisBaslik_Data":[header],"FisDetay_Data":[lines]}]}.
        Dim veri = New JObject From {{"data", New JArray(New JObject From {{"FisBaslik_Data", New JArray(baslik)}, {"FisDetay_Data", New JArray(satirlar)}})}}
        Return t.Metot(KampanyaSayfa, "KampanyaKaydet", veri.ToString())
    End Function

    <Fact>
    Public Sub KampanyaKaydedilirListelenirDuzenlenirSatiriVeKendisiSilinir()
        Veri.Hazirla()
        Dim m1 = YeniMalzeme(), m2 = YeniMalzeme(), hediye = YeniMalzeme("Hediye")
        Dim kkod = "F6K" & Ek
        Dim t As New Tarayici()
        Assert.Contains("KampanyaKaydet", t.Ac(KampanyaSayfa))
        ' The first line has no gift item: its empty gift code and name are saved as they are.
        Assert.Equal("ok", KampanyaKaydet(t, kkod, "F6 Bahar", KampanyaSatiri(m1, "11,34"), KampanyaSatiri(m2, "9.5", hediye)))

        ' The list may hold campaigns of other runs, so it is filtered to this run's code.
        Dim liste = JObject.Parse(t.Metot(KampanyaSayfa, "GetAllData", ""))("Table").Where(Function(r) r("KKOD").ToString() = kkod).Single()
        Assert.Equal("F6 Bahar", liste("KACK").ToString())
        Assert.Equal("01.03.2031", liste("BASTAR").ToString())
        Assert.Equal("31.03.2031", liste("BITTAR").ToString())
        Assert.Equal(10.5, CDbl(liste("INDORN")))
        Assert.Equal(1, CInt(liste("AKTIF")))

        ' Re-reads the campaign: "Table" holds the header and "Table1" the lines.
        Dim duzenle = Function() JObject.Parse(t.Metot(KampanyaSayfa, "GetEditData", "<KKOD>" & kkod & "<KKOD>"))
        Dim o = duzenle()
        Assert.Equal("2031-03-01", o("Table")(0)("BASTAR").ToString())
        ' Lines are sorted by STREF; m1 was inserted before m2, so its identity is lower.
        Dim satirlar = o("Table1").OrderBy(Function(r) CInt(r("STREF"))).ToList()
        Assert.Equal({m1.Ref, m2.Ref}, satirlar.Select(Function(r) CInt(r("STREF"))))
        Assert.Equal(11.34, CDbl(satirlar(0)("FIYAT")))
        Assert.Equal("", satirlar(0)("PSTKOD").ToString())
        ' The empty gift code comes back as a JSON string, not as null.
        Assert.Equal(JTokenType.String, satirlar(0)("PSTKOD").Type)
        ' PBARKOD is the gift item's barcode, read from its barcode row.
        Assert.Equal(hediye.Barkod, satirlar(1)("PBARKOD").ToString())
        Assert.Equal(1, CInt(satirlar(1)("SATEKLE")))
        Assert.Equal(kkod, satirlar(1)("KREF").ToString())

        ' Saved again after editing: the lines are replaced, not added.
        Assert.Equal("ok", KampanyaKaydet(t, kkod, "F6 Bahar 2", KampanyaSatiri(m1, "11"), KampanyaSatiri(m2, "9.5", hediye)))
        o = duzenle()
        Assert.Equal("F6 Bahar 2", o("Table")(0)("KACK").ToString())
        Assert.Equal(2, o("Table1").Count())
        ' A save that fails on a line answers with the error and leaves the campaign as it was.
        Dim eksik = KampanyaSatiri(m1, "12")
        ' Without STREF that line fails; it comes after a valid line, so the header change and the
        ' valid line must both be undone.
        eksik.Remove("STREF")
        Assert.StartsWith("(Error)", KampanyaKaydet(t, kkod, "F6 Bahar 3", KampanyaSatiri(m2, "9.5"), eksik))
        o = duzenle()
        Assert.Equal("F6 Bahar 2", o("Table")(0)("KACK").ToString())
        Assert.Equal(2, o("Table1").Count())

        ' Satirsil removes a single line, chosen by campaign code and item ref.
        Assert.Equal("ok", t.Metot(KampanyaSayfa, "Satirsil", "<KKOD>" & kkod & "<KKOD><STREF>" & m1.Ref & "<STREF>"))
        Assert.Equal({m2.Ref}, duzenle()("Table1").Select(Function(r) CInt(r("STREF"))))

        ' Kayit_sil removes the campaign; GetEditData then returns an empty header table.
        Assert.Equal("ok", t.Metot(KampanyaSayfa, "Kayit_sil", "<KKOD>" & kkod & "<KKOD>"))
        Assert.Empty(duzenle()("Table"))
        Assert.DoesNotContain(kkod, JObject.Parse(t.Metot(KampanyaSayfa, "GetAllData", ""))("Table").Select(Function(r) r("KKOD").ToString()))
    End Sub

    <Fact>
    Public Sub HataliFaturaIstegiHataMetniyleDoner()
        Veri.Hazirla()
        ' A non-numeric FATREF makes the answer an "(Error)" text.
        Assert.StartsWith("(Error)", New Tarayici().Metot(Sayfa, "GetFaturaDetay", "<FATREF>x<FATREF>"))
    End Sub

End Class
