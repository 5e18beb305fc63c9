' Customer risk limits (Cariacikhesaplimit.aspx) and credit-limit requests (veresiyelimit.aspx), driven through
' their page methods on Logo customers, totals, invoices, payment lines and risk rows made here.
Imports System.Data
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' The tests exercise two pages: the risk-limit page and the credit-limit request page. Each test
''' calls Veri.Hazirla, inserts its own Logo rows through Veri using codes built from Ek and sayac,
''' then calls the page methods through Tarayici.Metot. It then checks the returned JSON, or the
''' rows left in the Logo and Rpos databases. Most request bodies put each value between two copies
''' of its tag, and amounts go in as Turkish text with dot thousands and comma decimals. Talep and
''' Talepler create a request from a carikartlar search row and read it back from veresiyeyukle, so
''' the later veresiye tests also depend on those two methods.
''' </summary>
<Collection("uygulama")>
Public Class CariLimitTestleri

    Private Const Limit As String = "Cariacikhesaplimit.aspx"
    Private Const Veresiye As String = "veresiyelimit.aspx"
    ' One tag per run, so that runs on the same databases do not meet each other's rows.
    Private Shared ReadOnly Ek As String = DateTime.Now.ToString("MMddHHmmssf")
    Private Shared sayac As Integer

    ''' <summary>
    ''' A code is C7, the run tag, a dash and a three-digit counter, so the third call in a run ends
    ''' in -003; sayac is shared by every test in the class, so codes do not repeat within a run.
    ''' </summary>
    Private Shared Function YeniKod() As String
        sayac += 1
        Return "C7" & Ek & "-" & sayac.ToString("000")
    End Function

    ''' <summary>A Logo customer card; returns its LOGICALREF.</summary>
    Private Shared Function Cari(kod As String, ad As String, Optional ozkod As String = "", Optional sektor As Integer = 0) As Integer
        ' Inserts a card with ACTIVE 0, CARDTYPE 3 and the given special code and sector
        ' reference, then reads SCOPE_IDENTITY in the same batch, so the value returned is the ref
        ' of that new row.
        Return CInt(Veri.Deger(Veri.Logo, "INSERT INTO LG_001_CLCARD (ACTIVE, CARDTYPE, CODE, DEFINITION_, SPECODE, SECTORMAINREF) VALUES (0, 3, @p0, @p1, @p2, @p3); " &
                                          "SELECT CAST(SCOPE_IDENTITY() AS int)", kod, ad, ozkod, sektor))
    End Function

    Private Shared Sub Toplam(ref As Integer, tip As Integer, borc As Double, alacak As Double)
        ' TOTTYP picks the kind of total; the list tests show that only type 1 rows feed the
        ' balance and the sales and collection totals.
        Veri.Calistir(Veri.Logo, "INSERT INTO LV_001_01_GNTOTCL (CARDREF, TOTTYP, DEBIT, CREDIT) VALUES (@p0, @p1, @p2, @p3)", ref, tip, borc, alacak)
    End Sub

    Private Shared Sub RiskSatiri(ref As Integer, limit As Double)
        Veri.Calistir(Veri.Logo, "INSERT INTO LG_001_01_CLRNUMS (CLCARDREF, ACCRISKLIMIT) VALUES (@p0, @p1)", ref, limit)
    End Sub

    Private Shared Function Riskler(ref As Integer) As List(Of Double)
        Dim l As New List(Of Double)
        ' Returns every risk row of the card, so an assertion against a one-element list also
        ' proves that a save updated the row rather than adding a second one.
        For Each r As DataRow In Veri.Tablo(Veri.Logo, "SELECT ACCRISKLIMIT FROM LG_001_01_CLRNUMS WHERE CLCARDREF = @p0", ref).Rows
            l.Add(CDbl(r(0)))
        Next
        Return l
    End Function

    Private Shared Function Gun(ay As Integer, g As Integer) As Date
        ' All fixture dates fall in 2032, so date texts such as 12.03.2032 can be compared
        ' exactly.
        Return New Date(2032, ay, g)
    End Function

    ''' <summary>GetAllData as the page sends it: every tag, the empty ones too.</summary>
    Private Shared Function Liste(t As Tarayici, Optional ad As String = "", Optional kod As String = "", Optional ozkod As String = "",
                                  Optional sektor As String = "", Optional risk As String = "", Optional bakiye As String = "0",
                                  Optional bas As Integer = 0, Optional son As Integer = 50) As JArray
        ' Every filter tag is sent even when empty; RowStart and RowEnd choose the page, and
        ' bakiye defaults to "0", which applies no balance filter.
        Dim d = "<RowStart>" & bas & "<RowStart><RowEnd>" & son & "<RowEnd><carikodtex>" & kod & "<carikodtex><cariacktex>" & ad & "<cariacktex>" &
                "<ozkod_select>" & ozkod & "<ozkod_select><ozkod2_select><ozkod2_select><ozkod3_select><ozkod3_select><ozkod4_select><ozkod4_select>" &
                "<ozkod5_select><ozkod5_select><sektor_select>" & sektor & "<sektor_select><risklimiti_select>" & risk & "<risklimiti_select>" &
                "<caribakiye>" & bakiye & "<caribakiye>"
        ' The reply is a JSON object whose Table array holds the listed rows.
        Return CType(JObject.Parse(t.Metot(Limit, "GetAllData", d))("Table"), JArray)
    End Function

    Private Shared Function Kodlar(satirlar As JArray) As List(Of String)
        Return satirlar.Select(Function(r) r("CARIKOD").ToString()).ToList()
    End Function

    ' ---------------------------------------------------------------- Cariacikhesaplimit

    <Fact>
    Public Sub IlkYuklemeOzelKodlariVeSektorleriGetirir()
        Veri.Hazirla()
        ' C7 plus the last nine characters of the eleven-character Ek gives an eleven-character
        ' special code.
        Dim ozkod = "C7" & Ek.Substring(Ek.Length - 9)
        Veri.Calistir(Veri.Logo, "INSERT INTO LG_001_SPECODES (SPECODE, CODETYPE, SPECODETYPE, SPETYP1) VALUES (@p0, 1, 26, 1)", ozkod)
        Dim sektor = CInt(Veri.Deger(Veri.Logo, "INSERT INTO LG_001_SECTORMAIN (CODE, EXPLANATION) VALUES (@p0, @p1); SELECT CAST(SCOPE_IDENTITY() AS int)", YeniKod(), "C7 Gıda"))

        ' FirstLoad takes empty data; Single checks that the inserted special code and sector each
        ' appear exactly once in its _SPECODES and _SECTORMAIN arrays.
        Dim o = JObject.Parse(New Tarayici().Metot(Limit, "FirstLoad", ""))
        Dim sp = o("_SPECODES").Single(Function(r) r("SPECODE").ToString() = ozkod)
        Assert.Equal(1, CInt(sp("SPETYP1")))
        Assert.Equal(26, CInt(sp("SPECODETYPE")))
        Dim se = o("_SECTORMAIN").Single(Function(r) CInt(r("LOGICALREF")) = sektor)
        Assert.Equal("C7 Gıda", se("EXPLANATION").ToString())
    End Sub

    <Fact>
    Public Sub ListeBakiyeSonSatisSonOdemeVeVadeleriGosterir()
        Veri.Hazirla()
        Dim ad = "C7 " & Ek & " L"
        ' The three names share the prefix ad and end in 1, 2 and 3, so the list, ordered by name,
        ' gives borclu, alacakli and bos in that order.
        Dim borclu = Cari(YeniKod(), ad & "1 Borçlu"), alacakli = Cari(YeniKod(), ad & "2 Alacaklı"), bos = Cari(YeniKod(), ad & "3 Boş")
        ' 25000 debit minus 21375.5 credit gives the 3624.50 (B) balance; the 999 on the type 2
        ' row shows up in no total.
        Toplam(borclu, 1, 25000, 21375.5)
        Toplam(borclu, 2, 999, 0)
        Toplam(alacakli, 1, 100, 350.25)
        RiskSatiri(borclu, 15000)
        ' Invoices with TRCODE 7 and 8 count as sales, so the last sale is 12 March for 1500; the
        ' later TRCODE 1 invoice of 20 March is not taken.
        For Each f In {(7, Gun(3, 1), 500.0), (8, Gun(3, 12), 1500.0), (1, Gun(3, 20), 900.0)}
            Veri.Calistir(Veri.Logo, "INSERT INTO LG_001_01_INVOICE (TRCODE, DATE_, CLIENTREF, TRNET) VALUES (@p0, @p1, @p2, @p3)", f.Item1, f.Item2, borclu, f.Item3)
        Next
        ' Only SIGN 1 lines count as payments, so the last payment is 15 March for 1000, and the
        ' SIGN 0 line of 16 March is passed over.
        For Each f In {(1, Gun(3, 5), 300.0), (1, Gun(3, 15), 1000.0), (0, Gun(3, 16), 50.0)}
            Veri.Calistir(Veri.Logo, "INSERT INTO LG_001_01_CLFLINE (SIGN, DATE_, CLIENTREF, TRNET) VALUES (@p0, @p1, @p2, @p3)", f.Item1, f.Item2, borclu, f.Item3)
        Next
        ' due in 30 days and paid, due in 10 days and open; a cancelled line and a credit line count in no average
        For Each p In {(0, Gun(3, 31), 1000.0, 1000.0, 0), (0, Gun(3, 11), 1000.0, 200.0, 0), (0, Gun(12, 31), 5000.0, 0.0, 1), (1, Gun(4, 30), 4000.0, 0.0, 0)}
            ' Every line is processed on 1 March, which gives 30 and 10 days to due; the general
            ' average of 20 is the mean of the two, and the closed and open averages take one line
            ' each.
            Veri.Calistir(Veri.Logo, "INSERT INTO LG_001_01_PAYTRANS (CARDREF, PROCDATE, DATE_, SIGN, TOTAL, PAID, TRCURR, CANCELLED) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, 0, @p6)",
                          borclu, Gun(3, 1), p.Item2, p.Item1, p.Item3, p.Item4, p.Item5)
        Next

        Dim l = Liste(New Tarayici(), ad:=ad)
        ' RowCOUNT_ repeats the total number of matching cards on each row.
        Assert.Equal(3, l.Count)
        Dim b = l(0)
        Assert.Equal(3, CInt(b("RowCOUNT_")))
        Assert.Equal(borclu, CInt(b("CARIREF")))
        Assert.Equal("3624.50 (B)", b("CARIBAKIYE").ToString())
        Assert.Equal(15000.0, CDbl(b("RISKLIMIT")))
        Assert.Equal("12.03.2032", b("sonalisveristarihi").ToString())
        Assert.Equal(1500.0, CDbl(b("sonalisveristutari")))
        Assert.Equal("15.03.2032", b("sonodemetarihi").ToString())
        Assert.Equal(1000.0, CDbl(b("sonodemetutari")))
        Assert.Equal(25000.0, CDbl(b("toplamsatistutari")))
        Assert.Equal(21375.5, CDbl(b("toplamtahsilattutari")))
        ' 21375.5 / 25000 is 0.855, written with a comma decimal as 85,5 %.
        Assert.Equal("85,5 %", b("topsatistahsilatorani").ToString())
        Assert.Equal("20 Gün", b("GenelOrtalamaVade").ToString())
        Assert.Equal("30 Gün", b("KapandiOrtalamaVade").ToString())
        Assert.Equal("10 Gün", b("KapanmadiOrtalamaVade").ToString())

        ' 100 debit against 350.25 credit leaves 250.25 on the credit side, which is marked (A).
        Assert.Equal("250.25 (A)", l(1)("CARIBAKIYE").ToString())
        Dim c = l(2)
        Assert.Equal(bos, CInt(c("CARIREF")))
        ' A card with no totals, risk row or invoices comes back as 0, 0, an empty date, 0 Gün and
        ' 0 % rather than as nulls.
        Assert.Equal("0", c("CARIBAKIYE").ToString())
        Assert.Equal(0.0, CDbl(c("RISKLIMIT")))
        Assert.Equal("", c("sonalisveristarihi").ToString())
        Assert.Equal("0 Gün", c("GenelOrtalamaVade").ToString())
        Assert.Equal("0 %", c("topsatistahsilatorani").ToString())
    End Sub

    <Fact>
    Public Sub ListeSayfalanirVeSuzulur()
        Veri.Hazirla()
        Dim t As New Tarayici()
        Dim ad = "C7 " & Ek & " F"
        Dim ozkod = "C7" & Ek.Substring(Ek.Length - 9)
        Dim sektor = CInt(Veri.Deger(Veri.Logo, "INSERT INTO LG_001_SECTORMAIN (CODE, EXPLANATION) VALUES (@p0, 'C7 Sektör'); SELECT CAST(SCOPE_IDENTITY() AS int)", YeniKod()))
        Dim k1 = YeniKod(), k2 = YeniKod(), k3 = YeniKod(), k4 = YeniKod()
        ' limitli has a 5000 risk row and a 3000 debit balance. sifir has a 0 risk row and a 500
        ' debit balance. satirsiz has no risk row and a 1000 credit balance. k4 has only its
        ' special code and sector.
        Dim limitli = Cari(k1, ad & "1"), sifir = Cari(k2, ad & "2"), satirsiz = Cari(k3, ad & "3")
        Cari(k4, ad & "4", ozkod, sektor)
        RiskSatiri(limitli, 5000)
        RiskSatiri(sifir, 0)
        Toplam(limitli, 1, 4000, 1000)
        Toplam(sifir, 1, 700, 200)
        Toplam(satirsiz, 1, 0, 1000)

        ' RowStart/RowEnd: rows RowStart+1..RowEnd of the list ordered by name, RowCOUNT_ all of them
        Dim sayfa = Liste(t, ad:=ad, bas:=1, son:=3)
        ' With bas 1 and son 3, this is the second and third of the four cards, k2 and k3.
        Assert.Equal({k2, k3}, Kodlar(sayfa))
        Assert.Equal(4, CInt(sayfa(0)("RowCOUNT_")))

        ' risk limit: "1" a limit above 0, "0" a risk row with 0 (a card with no risk row is in neither)
        Assert.Equal({k1}, Kodlar(Liste(t, ad:=ad, risk:="1")))
        Assert.Equal({k2}, Kodlar(Liste(t, ad:=ad, risk:="0")))
        Assert.Equal(4, Liste(t, ad:=ad, risk:="").Count)

        ' balance: a debit balance of at least the amount, entered as Turkish text; 0 or empty is no filter
        Assert.Equal({k1, k2}, Kodlar(Liste(t, ad:=ad, bakiye:="500")))
        ' 2.999,99 reads as 2999.99, which only limitli's 3000 reaches, and 3000 itself still
        ' matches, so the bound is inclusive; with 500, sifir's exact 500 also passes, and
        ' satirsiz's credit balance passes none.
        Assert.Equal({k1}, Kodlar(Liste(t, ad:=ad, bakiye:="2.999,99")))
        Assert.Equal({k1}, Kodlar(Liste(t, ad:=ad, bakiye:="3000")))
        Assert.Empty(Liste(t, ad:=ad, bakiye:="3000,01"))
        Assert.Equal(4, Liste(t, ad:=ad, bakiye:="").Count)

        ' The code filter works without a name; the special-code filter and the sector filter each
        ' pick out k4 alone.
        Assert.Equal({k3}, Kodlar(Liste(t, kod:=k3)))
        Assert.Equal({k4}, Kodlar(Liste(t, ad:=ad, ozkod:=ozkod)))
        Assert.Equal({k4}, Kodlar(Liste(t, sektor:=sektor.ToString())))
    End Sub

    <Fact>
    Public Sub LimitKaydiVarOlaniGunceller_OlmayaniEkler()
        Veri.Hazirla()
        Dim t As New Tarayici()
        Dim var = Cari(YeniKod(), "C7 " & Ek & " K1"), yok = Cari(YeniKod(), "C7 " & Ek & " K2")
        RiskSatiri(var, 100)

        ' 15.000,50 is read as 15000.5, and the one-value list shows that the existing 100 row was
        ' overwritten.
        Assert.Equal("ok", t.Metot(Limit, "kayitonay", "<CARIREF>" & var & "<CARIREF><RISKLIMIT>15.000,50<RISKLIMIT>"))
        Assert.Equal({15000.5}, Riskler(var))

        ' On a card with no risk row, the first save inserts one and the next save updates that
        ' same row.
        Assert.Equal("ok", t.Metot(Limit, "kayitonay", "<CARIREF>" & yok & "<CARIREF><RISKLIMIT>2500,25<RISKLIMIT>"))
        Assert.Equal({2500.25}, Riskler(yok))
        Assert.Equal("ok", t.Metot(Limit, "kayitonay", "<CARIREF>" & yok & "<CARIREF><RISKLIMIT>3000<RISKLIMIT>"))
        Assert.Equal({3000.0}, Riskler(yok))
    End Sub

    <Fact>
    Public Sub TumunuGuncelleListelenenlerinLimitleriniYazar()
        Veri.Hazirla()
        Dim var = Cari(YeniKod(), "C7 " & Ek & " T1"), yok = Cari(YeniKod(), "C7 " & Ek & " T2")
        RiskSatiri(var, 100)
        ' Unlike the other methods, this body is JSON; each data item carries a card ref and a
        ' Turkish-format limit, and both cards, with and without a prior row, end with exactly one
        ' row.
        Dim json = "{""data"":[{""CARIREF"":""" & var & """,""RISKLIMIT"":""7.500,25""},{""CARIREF"":""" & yok & """,""RISKLIMIT"":""1250""}]}"
        Assert.Equal("ok", New Tarayici().Metot(Limit, "TumunuGuncelle", json))
        Assert.Equal({7500.25}, Riskler(var))
        Assert.Equal({1250.0}, Riskler(yok))
    End Sub

    <Fact>
    Public Sub EkstreCarininHareketleriniListeler()
        Veri.Hazirla()
        Dim ref = Cari(YeniKod(), "C7 " & Ek & " E1"), diger = Cari(YeniKod(), "C7 " & Ek & " E2")
        Const ekle = "INSERT INTO LV_001_01_CLEKSTRE (CLIENTREF, DATE_, TRCODE, TRANNO, LINEEXP, DEBIT, CREDIT) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)"
        Veri.Calistir(Veri.Logo, ekle, ref, Gun(5, 2), 38, "C7F1", "C7 satış", 1500.0, 0.0)
        Veri.Calistir(Veri.Logo, ekle, ref, Gun(5, 9), 1, "C7T1", "C7 tahsilat", 0.0, 400.0)
        ' This row belongs to diger, so Extre for ref must not return it.
        Veri.Calistir(Veri.Logo, ekle, diger, Gun(5, 3), 38, "C7F2", "C7 başka", 99.0, 0.0)

        Dim l = CType(JObject.Parse(New Tarayici().Metot(Limit, "Extre", "<CARIREF>" & ref & "<CARIREF>"))("Table"), JArray)
        ' The reply order is not checked, because the transaction numbers are sorted before the
        ' comparison.
        Assert.Equal({"C7F1", "C7T1"}, l.Select(Function(r) r("TRANNO").ToString()).OrderBy(Function(s) s))
        Dim f = l.Single(Function(r) r("TRANNO").ToString() = "C7F1")
        ' Dates come back as dd.MM.yyyy text.
        Assert.Equal("02.05.2032", f("DATE_").ToString())
        Assert.Equal(1500.0, CDbl(f("DEBIT")))
        Assert.Equal("C7 satış", f("LINEEXP").ToString())
        Assert.Equal(400.0, CDbl(l.Single(Function(r) r("TRANNO").ToString() = "C7T1")("CREDIT")))
    End Sub

    ' ---------------------------------------------------------------- veresiyelimit

    ''' <summary>Searches the card with carikartlar and makes a request from the row found, as the page does.</summary>
    Private Shared Function Talep(t As Tarayici, kod As String, Optional tlbakiye As String = Nothing) As Integer
        ' carikartlar must find exactly one card for the code; the row's LOGICALREF, CODE,
        ' DEFINITION_, RISKLIMIT and TLBAKIYE are sent on to carisecim.
        Dim r = CType(JObject.Parse(t.Metot(Veresiye, "carikartlar", "<cariaramatex>" & kod & "<cariaramatex>"))("Table"), JArray).Single()
        ' When tlbakiye is Nothing, the balance text returned by the search is sent unchanged.
        Dim d = "<CARIREF>" & r("LOGICALREF").ToString() & "<CARIREF><CODE>" & r("CODE").ToString() & "<CODE><DEFINITION_>" & r("DEFINITION_").ToString() &
                "<DEFINITION_><RISKLIMIT>" & r("RISKLIMIT").ToString() & "<RISKLIMIT><TLBAKIYE>" & If(tlbakiye, r("TLBAKIYE").ToString()) &
                "<TLBAKIYE><KULLANICI>C7KASA<KULLANICI>"
        Assert.Equal("ok", t.Metot(Veresiye, "carisecim", d))
        ' The new request's ID is taken as the highest LIMITTALEP ID for the code in Rpos, so two
        ' calls in a row return increasing IDs.
        Return CInt(Veri.Deger(Veri.Rpos, "SELECT MAX(ID) FROM LIMITTALEP WHERE CARIKOD = @p0", kod))
    End Function

    Private Shared Function Talepler(t As Tarayici, kod As String) As List(Of JToken)
        ' veresiyeyukle returns the requests of all cards, and they are narrowed to one card here
        ' by CARIKOD.
        Dim l = CType(JObject.Parse(t.Metot(Veresiye, "veresiyeyukle", ""))("Table"), JArray)
        Return l.Where(Function(r) r("CARIKOD").ToString() = kod).ToList()
    End Function

    <Fact>
    Public Sub CariAranirTalepOlusturulurVeListelenir()
        Veri.Hazirla()
        Dim t As New Tarayici()
        Dim kod = YeniKod()
        Dim ref = Cari(kod, "C7 " & Ek & " V1")
        RiskSatiri(ref, 5000)
        Toplam(ref, 1, 1500, 400)
        Veri.Calistir(Veri.Logo, "INSERT INTO LG_001_01_INVOICE (TRCODE, DATE_, CLIENTREF, TRNET) VALUES (7, @p0, @p1, 750)", Gun(6, 1), ref)

        ' The search text is the run tag plus V1, so it matches only this test's card by name.
        Dim bulunan = CType(JObject.Parse(t.Metot(Veresiye, "carikartlar", "<cariaramatex>" & Ek & " V1<cariaramatex>"))("Table"), JArray).Single()
        Assert.Equal(ref, CInt(bulunan("LOGICALREF")))
        Assert.Equal(5000.0, CDbl(bulunan("RISKLIMIT")))
        ' 1500 debit minus 400 credit gives 1100.00 (B); DOVBAKIYE comes back as a JSON null, not
        ' as 0.
        Assert.Equal("1100.00 (B)", bulunan("TLBAKIYE").ToString())
        Assert.Equal(JTokenType.Null, bulunan("DOVBAKIYE").Type)

        Dim id = Talep(t, kod)
        Dim r = Talepler(t, kod).Single()
        Assert.Equal(id, CInt(r("ID")))
        ' A new request starts with DRM 0 and TALEPTUTAR 0, and it takes the card's risk limit as
        ' VERESIYELIMIT.
        Assert.Equal("0", r("DRM").ToString())
        Assert.Equal(ref, CInt(r("CARIREF")))
        Assert.Equal("C7 " & Ek & " V1", r("CARI").ToString())
        Assert.Equal(5000.0, CDbl(r("VERESIYELIMIT")))
        Assert.Equal(0.0, CDbl(r("TALEPTUTAR")))
        Assert.Equal("1100.00 (B)", r("CARIBAKIYE").ToString())
        Assert.Equal("01.06.2032", r("sonalisveristarihi").ToString())
        Assert.Equal(750.0, CDbl(r("sonalisveristutari")))
        ' This page writes averages with two decimals, 0,00 Gün, unlike the 0 Gün of the limit
        ' page.
        Assert.Equal("0,00 Gün", r("GenelOrtalamaVade").ToString())
        Assert.Equal("0,00 Gün", r("KapanmadiOrtalamaVade").ToString())
        ' TARIH is the time the request was saved, not a fixture date, so only its format and the
        ' current year are checked.
        Assert.Matches("^\d\d\.\d\d\.\d{4} \d\d:\d\d:\d\d$", r("TARIH").ToString())
        Assert.Equal(DateTime.Now.Year, CDate(Veri.Deger(Veri.Rpos, "SELECT TARIH FROM LIMITTALEP WHERE ID = @p0", id)).Year)
    End Sub

    <Fact>
    Public Sub TalepKarariKaydedilirVeLogoLimitiYazilir()
        Veri.Hazirla()
        Dim t As New Tarayici()
        Dim kod = YeniKod()
        Dim ref = Cari(kod, "C7 " & Ek & " V2")
        Dim id = Talep(t, kod)
        ' Each call decides the same request for the same card, with the given approval value and
        ' a Turkish-format amount.
        Dim karar = Function(onay As String, tutar As String) t.Metot(Veresiye, "kayitonay",
            "<ID>" & id & "<ID><onayvalue>" & onay & "<onayvalue><KULLANICI>C7MUDUR<KULLANICI><TALEPTUTAR>" & tutar & "<TALEPTUTAR><CARIREF>" & ref & "<CARIREF>")

        ' no risk row yet: the CLRNUMS resource makes one
        Assert.Equal("ok", karar("1", "1.006.000,50"))
        ' 1.006.000,50 is read as 1006000.5 and stored both as the request amount and as the
        ' card's Logo risk limit.
        Dim r = Veri.Tablo(Veri.Rpos, "SELECT DRM, KULLANICI, TALEPTUTAR FROM LIMITTALEP WHERE ID = @p0", id).Rows(0)
        Assert.Equal(1, CInt(r("DRM")))
        Assert.Equal("C7MUDUR", r("KULLANICI").ToString())
        Assert.Equal(1006000.5, CDbl(r("TALEPTUTAR")))
        Assert.Equal({1006000.5}, Riskler(ref))
        Dim listede = Talepler(t, kod).Single()
        Assert.Equal("1", listede("DRM").ToString())
        Assert.Equal(1006000.5, CDbl(listede("TALEPTUTAR")))

        ' decided again: the risk row is updated, not doubled
        Assert.Equal("ok", karar("2", "7.000"))
        ' The second decision overwrites DRM with 2 and replaces the limit with 7000 in the same
        ' single risk row.
        Assert.Equal(2, CInt(Veri.Deger(Veri.Rpos, "SELECT DRM FROM LIMITTALEP WHERE ID = @p0", id)))
        Assert.Equal({7000.0}, Riskler(ref))
    End Sub

    <Fact>
    Public Sub TalepSilinir()
        Veri.Hazirla()
        Dim t As New Tarayici()
        Dim kod = YeniKod()
        Cari(kod, "C7 " & Ek & " V3")
        ' The card gets two requests, so deleting the first must leave only the second.
        Dim ilk = Talep(t, kod), ikinci = Talep(t, kod)
        ' kayitsil takes the bare ID as its data, with no tags around it.
        Assert.Equal("ok", t.Metot(Veresiye, "kayitsil", ilk.ToString()))
        Assert.Equal({ikinci}, Talepler(t, kod).Select(Function(r) CInt(r("ID"))))
    End Sub

    <Fact>
    Public Sub TalepteBorcBakiyesiKalirDigerleriSifirTutarlarTurkceOkunur()
        Veri.Hazirla()
        Dim t As New Tarayici()
        Dim kod = YeniKod()
        Dim ref = Cari(kod, "C7 " & Ek & " V4")
        ' Each call saves a new request with the given TLBAKIYE text and reads back the newest
        ' request for the code; the RISKLIMIT text 5.000,25 must be stored as 5000.25 every time.
        Dim bakiye = Function(tl As String)
                         Dim d = "<CARIREF>" & ref & "<CARIREF><CODE>" & kod & "<CODE><DEFINITION_>C7 " & Ek & " V4<DEFINITION_><RISKLIMIT>5.000,25<RISKLIMIT>" &
                                 "<TLBAKIYE>" & tl & "<TLBAKIYE><KULLANICI>C7KASA<KULLANICI>"
                         Assert.Equal("ok", t.Metot(Veresiye, "carisecim", d))
                         Dim r = Veri.Tablo(Veri.Rpos, "SELECT TOP 1 BAKIYE, VERESIYELIMIT FROM LIMITTALEP WHERE CARIKOD = @p0 ORDER BY ID DESC", kod).Rows(0)
                         Assert.Equal(5000.25, CDbl(r("VERESIYELIMIT")))
                         Return CDbl(r("BAKIYE"))
                     End Function
        ' A (B) debit balance is stored as its amount, 1100.5, while a credit balance, 0 and empty
        ' text all store 0.
        Assert.Equal(1100.5, bakiye("1100.50 (B)"))
        Assert.Equal(0.0, bakiye("250.25 (A)"))
        Assert.Equal(0.0, bakiye("0"))
        Assert.Equal(0.0, bakiye(""))
    End Sub

    <Fact>
    Public Sub EksikVeriliKararHataMesajiylaDoner()
        Veri.Hazirla()
        ' Only the ID tag is sent, so the approval value, user, amount and card are all absent.
        Dim cevap = New Tarayici().Metot(Veresiye, "kayitonay", "<ID>1<ID>")
        ' Instead of ok, the reply starts with (Error): and has some message text after it.
        Assert.StartsWith("(Error): ", cevap)
        Assert.True(cevap.Length > "(Error): ".Length, cevap)
    End Sub

End Class
