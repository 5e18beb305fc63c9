' System definition pages: departments, receipts, general settings and Logo Objects, users, collections.
Imports System.Data
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' The tests share the xUnit collection "uygulama", so xUnit runs them one at a time with the other
''' tests of that collection. This matters because they change shared AYAR, KULLANICI and Logo
''' tables, and one of them rewrites ObjectSys.ini. Etiket is "S9" plus day, hour, minute and
''' second, for example "S905140307" on the 5th at 14:03:07. Several checks find this run's rows by
''' that code or by the plain "S9" prefix.
''' </summary>
<Collection("uygulama")>
Public Class SistemTestleri

    ' Codes of this run: "S9" and the time, so that rows of earlier runs on the same databases do not match.
    Private Shared ReadOnly Etiket As String = "S9" & DateTime.Now.ToString("ddHHmmss")

    ''' <summary>
    ''' When the page answers with an error text, the test fails with the raw response as its
    ''' message, so a server error shows up as itself rather than as a JSON parse exception.
    ''' Otherwise the text must be a JSON object.
    ''' </summary>
    Private Shared Function Json(d As String) As JObject
        Assert.False(d.StartsWith("(Error") OrElse d.StartsWith("Error"), d)
        Return JObject.Parse(d)
    End Function

    ' {"data":[...]} as the views send it.
    Private Shared Function Gonderi(ParamArray satirlar() As JObject) As String
        ' Wraps the rows in one "data" array; with no rows it sends {"data":[]}.
        Return New JObject(New JProperty("data", New JArray(satirlar))).ToString()
    End Function

    ''' <summary>
    ''' Builds a flat object from alternating name and value arguments:
    ''' ("TIP","S9DEP","VALUE","bir") gives {"TIP":"S9DEP","VALUE":"bir"}. The count must be even,
    ''' since each name reads the item after it. A repeated name keeps the later value, and every
    ''' value is a string, as the views post them.
    ''' </summary>
    Private Shared Function Satir(ParamArray adDeger() As String) As JObject
        Dim o As New JObject()
        For i = 0 To adDeger.Length - 1 Step 2
            o(adDeger(i)) = adDeger(i + 1)
        Next
        Return o
    End Function

    ' Runs govde with these AYAR settings, then puts back the rows of their TIPs as they were.
    Private Shared Sub AyarIle(ayarlar As String(), govde As Action)
        ' The TIP names sit at the even positions. For {"gunlukfiscek","1","vcariref","9902"}, the
        ' integer division gives 2 pairs and tipler is {"gunlukfiscek","vcariref"}.
        Dim tipler = Enumerable.Range(0, ayarlar.Length \ 2).Select(Function(i) ayarlar(2 * i)).ToArray()
        ' Snapshot of every existing row for those TIPs, duplicates included, taken before
        ' anything is written.
        Dim eski As New List(Of String())
        For Each tip In tipler
            For Each r As DataRow In Veri.Tablo(Veri.Rpos, "SELECT TIP, VALUE FROM AYAR WHERE TIP=@p0", tip).Rows
                eski.Add({r("TIP").ToString(), r("VALUE").ToString()})
            Next
        Next
        ' Restoring in Finally puts the old rows back even when an assertion inside govde fails.
        ' It also undoes any AyarYaz that govde itself makes for the same TIPs, as the receipt
        ' tests do with gunlukfiscek.
        Try
            AyarYaz(ayarlar)
            govde()
        Finally
            ' Deleting before reinserting keeps the rows written during the test from remaining
            ' beside the restored ones; a TIP that had no row before ends with none.
            For Each tip In tipler
                Veri.Calistir(Veri.Rpos, "DELETE FROM AYAR WHERE TIP=@p0", tip)
            Next
            For Each r In eski
                Veri.Calistir(Veri.Rpos, "INSERT INTO AYAR VALUES(@p0,@p1)", r(0), r(1))
            Next
        End Try
    End Sub

    ''' <summary>
    ''' Leaves at most one row per TIP: the old rows go, and a Nothing value leaves the TIP absent,
    ''' which is how AyarIle starts a test from a cleared setting.
    ''' </summary>
    Private Shared Sub AyarYaz(ParamArray ayarlar() As String)
        For i = 0 To ayarlar.Length - 1 Step 2
            Veri.Calistir(Veri.Rpos, "DELETE FROM AYAR WHERE TIP=@p0", ayarlar(i))
            If ayarlar(i + 1) IsNot Nothing Then Veri.Calistir(Veri.Rpos, "INSERT INTO AYAR VALUES(@p0,@p1)", ayarlar(i), ayarlar(i + 1))
        Next
    End Sub

    Private Shared Function Ayar(o As JObject, tip As String) As List(Of String)
        ' Returns every VALUE of that TIP in the loaded "Table", so a duplicate row shows as a
        ' second list item and the one-item assertions catch it.
        Return o("Table").Where(Function(r) r("TIP").ToString() = tip).Select(Function(r) r("VALUE").ToString()).ToList()
    End Function

    ' ---- sys_departmantanimlari ----

    <Fact>
    Public Sub DepartmanlarVeAyarlarKaydedilipYuklenir()
        Veri.Hazirla()
        ' A special code for this run; the load must list it exactly once in Table1 with SPETYP1
        ' 1, since Single throws on zero or several matches.
        Veri.Calistir(Veri.Logo, "INSERT INTO LG_001_SPECODES (CODETYPE,SPECODETYPE,SPETYP1,SPECODE) VALUES (1,1,1,@p0)", Etiket)
        Dim sayfa = "sys_departmantanimlari.aspx"
        Dim t As New Tarayici()
        t.Ac(sayfa)
        Dim o = Json(t.Metot(sayfa, "yukledata"))
        Dim kod = o("Table1").Single(Function(r) r("SPECODE").ToString() = Etiket)
        Assert.Equal(1, CInt(kod("SPETYP1")))

        ' The view keeps the rows it loaded, takes out the S9 rows of earlier runs and adds one.
        Dim alan = {"TURU", "GRUPKOD", "OZELKOD", "OZELKOD2", "OZELKOD3", "OZELKOD4", "OZELKOD5", "KDV", "DEPNO"}
        ' Each kept row is copied as the view posts it: only the nine columns, all as strings.
        ' Dropping GRUPKOD values that start with "S9" removes rows of earlier runs, and the later
        ' count check shows that Kaydet replaces the whole list rather than adding to it.
        Dim satirlar = o("Table2").Where(Function(r) Not r("GRUPKOD").ToString().StartsWith("S9")).
            Select(Function(r) New JObject(alan.Select(Function(a) New JProperty(a, r(a).ToString())))).ToList()
        Dim digerleri = satirlar.Count
        satirlar.Add(Satir("TURU", "2", "GRUPKOD", Etiket, "OZELKOD", Etiket, "OZELKOD2", "", "OZELKOD3", "", "OZELKOD4", "", "OZELKOD5", "Ö5", "KDV", "8", "DEPNO", "12"))
        Assert.Equal("ok", t.Metot(sayfa, "Kaydet", Gonderi(satirlar.ToArray())))

        ' After the save the table holds the kept rows plus this one, which must be the only S9
        ' row, with type 2, Ö5, VAT 8 and department 12 read back.
        o = Json(t.Metot(sayfa, "yukledata"))
        Assert.Equal(digerleri + 1, o("Table2").Count())
        Dim dep = o("Table2").Single(Function(r) r("GRUPKOD").ToString().StartsWith("S9"))
        Assert.Equal({"2", Etiket, Etiket, "Ö5", "8", "12"},
                     {dep("TURU").ToString(), dep("GRUPKOD").ToString(), dep("OZELKOD").ToString(), dep("OZELKOD5").ToString(), dep("KDV").ToString(), dep("DEPNO").ToString()})
        ' A request without its list fails and leaves the departments as they were.
        Assert.StartsWith("Error", t.Metot(sayfa, "Kaydet", "{}"))
        Assert.Equal(digerleri + 1, Json(t.Metot(sayfa, "yukledata"))("Table2").Count())

        ' KaydetAyar keeps one row per TIP: a second save replaces the value.
        AyarIle({"S9DEP", Nothing}, Sub()
                                        ' Nothing for S9DEP makes AyarIle remove any leftover row
                                        ' first, so the single "iki" read back can only come from
                                        ' these two saves.
                                        Assert.Equal("ok", t.Metot(sayfa, "KaydetAyar", Gonderi(Satir("TIP", "S9DEP", "VALUE", "bir"))))
                                        Assert.Equal("ok", t.Metot(sayfa, "KaydetAyar", Gonderi(Satir("TIP", "S9DEP", "VALUE", "iki"))))
                                        Assert.Equal({"iki"}, Ayar(Json(t.Metot(sayfa, "yukledata")), "S9DEP"))
                                    End Sub)
    End Sub

    ' ---- sys_fatura ----

    Private Shared Sub FisEkle(fisno As String, drm As Integer, tarih As DateTime, cariref As Integer, ckod As String, unvan As String)
        ' Test receipts all have TIP 1, POS 'S9', POSREF 901, workplace '0' and net total 10; only
        ' number, state, date and customer vary, so each filter check turns on one of these.
        Veri.Calistir(Veri.Rpos, "INSERT INTO FATFIS (TIP,DRM,POS,POSREF,FISNO,TARIH,ISYR,CARIREF,CKOD,UNVAN,NETTOT) VALUES (1,@p0,'S9',901,@p1,@p2,'0',@p3,@p4,@p5,10)",
                      drm, fisno, tarih, cariref, ckod, unvan)
    End Sub

    Private Shared Function FisListe(t As Tarayici, tarih1 As String, time1 As String, tarih2 As String, time2 As String, drm As String, fisno As String, cari As String) As JToken
        ' Each filter value sits between two copies of its own tag, for example "<fisnotex_val>"
        ' before and after the number. The seven values go in the order date from, time from, date
        ' to, time to, state, receipt number and customer.
        Dim d = t.Metot("sys_fatura.aspx", "fisyukle", "<tarih1_val>" & tarih1 & "<tarih1_val><time1_val>" & time1 & "<time1_val><tarih2_val>" & tarih2 & "<tarih2_val><time2_val>" & time2 &
                        "<time2_val><drm_select_val>" & drm & "<drm_select_val><fisnotex_val>" & fisno & "<fisnotex_val><caritex_val>" & cari & "<caritex_val>")
        ' Returns the "FATFIS" array of the response; Json has already failed the test on an error
        ' reply.
        Return Json(d)("FATFIS")
    End Function

    Private Shared Function Fisler(t As Tarayici, ParamArray suzgec() As String) As List(Of String)
        ' Takes exactly seven filter strings in FisListe's order and returns only the receipt
        ' numbers, sorted. The expected lists can therefore be written in order without depending
        ' on the order the page returns.
        Return FisListe(t, suzgec(0), suzgec(1), suzgec(2), suzgec(3), suzgec(4), suzgec(5), suzgec(6)).Select(Function(r) r("FISNO").ToString()).OrderBy(Function(s) s).ToList()
    End Function

    <Fact>
    Public Sub FaturaIslenmediYapilirVeSilinir()
        Veri.Hazirla()
        ' The "F" suffix keeps these receipt numbers apart from the filter test's "L" numbers,
        ' while both share this run's Etiket.
        Dim no = Etiket & "F"
        ' A belongs to customer 9901, while B and C belong to 9902, the customer that vcariref
        ' later names; all three start in state 1.
        FisEkle(no & "A", 1, New DateTime(2034, 4, 2, 10, 0, 0), 9901, "S9C1", "S9 CARI BIR")
        FisEkle(no & "B", 1, New DateTime(2034, 4, 2, 11, 0, 0), 9902, "S9C2", "S9 PERAKENDE")
        FisEkle(no & "C", 1, New DateTime(2034, 4, 2, 12, 0, 0), 9902, "S9C2", "S9 PERAKENDE")
        Dim t As New Tarayici()
        t.Ac("sys_fatura.aspx")
        ' Filtering on the run's number prefix returns just these three, whatever else the table
        ' holds.
        Dim liste = FisListe(t, "01.04.2034", "00:00", "30.04.2034", "23:59", "", no, "")
        ' Keys are the letter after the prefix, so id("A") is A's ID; ToDictionary would throw if
        ' two receipts had the same number.
        Dim id = liste.ToDictionary(Function(r) r("FISNO").ToString().Substring(no.Length), Function(r) r("ID").ToString())
        ' The page sends date and time as separate text columns; the first row expected is A, the
        ' only one at 10:00.
        Assert.Equal("02.04.2034", liste(0)("TARIH_").ToString())
        Assert.Equal("10:00:00", liste(0)("SAAT_").ToString())
        ' Posts the operation name with the receipt ID and its customer reference; the results
        ' below show that CARIREF decides which state a receipt gets.
        Dim islem = Function(tip As String, harf As String) Satir("TIP", tip, "ID", id(harf), "CARIREF", If(harf = "A", "9901", "9902"))
        ' Reads the state straight from FATFIS, not through the page, so the check does not depend
        ' on the list's formatting.
        Dim drm = Function(harf As String) CInt(Veri.Deger(Veri.Rpos, "SELECT DRM FROM FATFIS WHERE ID=@p0", CInt(id(harf))))

        ' Daily receipts on: the retail customer's receipt waits for the daily receipt (8), another for transfer (3).
        AyarIle({"gunlukfiscek", "1", "vcariref", "9902"}, Sub()
                                                              ' With gunlukfiscek 1 and vcariref 9902, one request
                                                              ' of two rows sends A (customer 9901) to 3 and B
                                                              ' (customer 9902) to 8.
                                                              Assert.Equal("ok", t.Metot("sys_fatura.aspx", "fisislem", Gonderi(islem("islenmediyap", "A"), islem("islenmediyap", "B"))))
                                                              Assert.Equal(3, drm("A"))
                                                              Assert.Equal(8, drm("B"))
                                                              ' Switching the setting off inside the body is still
                                                              ' undone afterwards, because gunlukfiscek is one of
                                                              ' AyarIle's TIPs. With it off, C also goes to 3
                                                              ' although its customer is 9902.
                                                              AyarYaz("gunlukfiscek", "0")
                                                              Assert.Equal("ok", t.Metot("sys_fatura.aspx", "fisislem", Gonderi(islem("islenmediyap", "C"))))
                                                              Assert.Equal(3, drm("C"))
                                                          End Sub)

        ' Deleting A and C in one request leaves only B under this run's prefix.
        Assert.Equal("ok", t.Metot("sys_fatura.aspx", "fisislem", Gonderi(islem("sil", "A"), islem("sil", "C"))))
        Assert.Equal({no & "B"}, Fisler(t, "01.04.2034", "00:00", "30.04.2034", "23:59", "", no, ""))
    End Sub

    <Fact>
    Public Sub FaturaListesiTarihSaatDurumFisNoVeCariyeGoreSuzulur()
        Veri.Hazirla()
        Dim no = Etiket & "L"
        ' Worked cases for the checks below: X is on 5 March at 14:22:10 with state 1, Y on 5
        ' March at 23:59:30 with state 3, and Z at midnight opening 6 March with state 0. X and Z
        ' share customer S9C1.
        FisEkle(no & "X", 1, New DateTime(2034, 3, 5, 14, 22, 10), 9901, "S9C1", "S9 BİRİNCİ")
        FisEkle(no & "Y", 3, New DateTime(2034, 3, 5, 23, 59, 30), 9902, "S9C2", "S9 İKİNCİ")
        FisEkle(no & "Z", 0, New DateTime(2034, 3, 6, 0, 0, 0), 9901, "S9C1", "S9 BİRİNCİ")
        Dim t As New Tarayici()
        t.Ac("sys_fatura.aspx")
        Dim hepsi = {no & "X", no & "Y", no & "Z"}
        ' A whole year of 2034, so the state, number and customer checks are not narrowed by date.
        Dim yil = {"01.01.2034", "00:00", "31.12.2034", "23:59"}

        ' Dates are day.month.year, and the times bound the range to the minute.
        Assert.Equal({no & "X"}, Fisler(t, "05.03.2034", "00:00", "05.03.2034", "23:59", "", no, ""))
        ' Starting at 14:22 still includes X at 14:22:10. An end time with seconds, 23:59:59, now
        ' includes Y at 23:59:30, which the plain 23:59 above left out.
        Assert.Equal({no & "X", no & "Y"}, Fisler(t, "05.03.2034", "14:22", "05.03.2034", "23:59:59", "", no, ""))
        ' "03.05.2034" is 3 May, so the range starts on 6 March and only Z falls in it; X and Y
        ' are a day earlier.
        Assert.Equal({no & "Z"}, Fisler(t, "06.03.2034", "00:00", "03.05.2034", "00:00", "", no, ""))
        ' A date or time left empty drops the date filter.
        Assert.Equal(hepsi, Fisler(t, "05.03.2034", "", "05.03.2034", "23:59", "", no, ""))
        ' Processed (1) or not (0).
        Assert.Equal({no & "X"}, Fisler(t, yil(0), yil(1), yil(2), yil(3), "1", no, ""))
        ' State 3 counts as not processed together with 0, so Y and Z both match "0".
        Assert.Equal({no & "Y", no & "Z"}, Fisler(t, yil(0), yil(1), yil(2), yil(3), "0", no, ""))
        ' Receipt number and customer code or title, any part of them.
        Assert.Equal({no & "Y"}, Fisler(t, yil(0), yil(1), yil(2), yil(3), "", no.Substring(2) & "Y", ""))
        ' no.Substring(2) drops the "S9" prefix, so the number check before matches from the third
        ' character on. Here the customer code matches X and Z, and the next check matches part of
        ' Y's title in Turkish capitals.
        Assert.Equal({no & "X", no & "Z"}, Fisler(t, yil(0), yil(1), yil(2), yil(3), "", no, "S9C1"))
        Assert.Equal({no & "Y"}, Fisler(t, yil(0), yil(1), yil(2), yil(3), "", no, "İKİN"))
    End Sub

    ' ---- sys_tahsilat ----

    <Fact>
    Public Sub TahsilatIslenmediYapilirVeSilinir()
        Veri.Hazirla()
        Dim no = Etiket & "T"
        ' Three collections with suffixes A, B and C, all on 7 June 2034 at 08:09:10 with state 1
        ' and amount 25.5; A belongs to customer 9901 and the others to 9902.
        For Each harf In {"A", "B", "C"}
            Veri.Calistir(Veri.Rpos, "INSERT INTO TAHSILAT (FATREF,LFISNO,FISTIP,TIP,DRM,TARIH,ISYR,CARIREF,UNVAN,TUTAR,POSREF) VALUES (0,@p0,1,1,1,@p1,'0',@p2,'S9 CARI',25.5,902)",
                          no & harf, New DateTime(2034, 6, 7, 8, 9, 10), If(harf = "A", 9901, 9902))
        Next
        Dim t As New Tarayici()
        t.Ac("sys_tahsilat.aspx")
        ' fisyukle is called without filters, so this run's rows are picked out by the number
        ' prefix; each call reloads from the page.
        Dim benim = Function() Json(t.Metot("sys_tahsilat.aspx", "fisyukle"))("TAHSILAT").Where(Function(r) r("LFISNO").ToString().StartsWith(no)).ToList()
        Dim liste = benim()
        Assert.Equal(3, liste.Count)
        Assert.Equal("07.06.2034", liste(0)("TARIH_").ToString())
        Assert.Equal("08:09:10", liste(0)("SAAT_").ToString())
        ' Keyed by suffix letter as in the receipt test, giving id("A"), id("B") and id("C").
        Dim id = liste.ToDictionary(Function(r) r("LFISNO").ToString().Substring(no.Length), Function(r) r("ID").ToString())
        Dim islem = Function(tip As String, harf As String) Satir("TIP", tip, "ID", id(harf), "CARIREF", If(harf = "A", "9901", "9902"))
        Dim drm = Function(harf As String) CInt(Veri.Deger(Veri.Rpos, "SELECT DRM FROM TAHSILAT WHERE ID=@p0", CInt(id(harf))))

        ' Daily receipts on: the retail customer's collection waits for the daily receipt (2), another for transfer (0).
        AyarIle({"gunlukfiscek", "1", "vcariref", "9902"}, Sub()
                                                              ' Same rule as for receipts, decided by whether
                                                              ' CARIREF equals vcariref, only with other state
                                                              ' codes.
                                                              Assert.Equal("ok", t.Metot("sys_tahsilat.aspx", "fisislem", Gonderi(islem("islenmediyap", "A"), islem("islenmediyap", "B"))))
                                                              Assert.Equal(0, drm("A"))
                                                              Assert.Equal(2, drm("B"))
                                                              ' Turned off mid-body and still restored by AyarIle;
                                                              ' C then goes to 0 even though its customer is the
                                                              ' one vcariref named.
                                                              AyarYaz("gunlukfiscek", "0")
                                                              Assert.Equal("ok", t.Metot("sys_tahsilat.aspx", "fisislem", Gonderi(islem("islenmediyap", "C"))))
                                                              Assert.Equal(0, drm("C"))
                                                          End Sub)

        Assert.Equal("ok", t.Metot("sys_tahsilat.aspx", "fisislem", Gonderi(islem("sil", "A"), islem("sil", "C"))))
        ' After deleting A and C, only B remains under this run's prefix.
        Assert.Equal({no & "B"}, benim().Select(Function(r) r("LFISNO").ToString()))
    End Sub

    ' ---- sys_geneltanimlar ----

    <Fact>
    Public Sub GenelTanimlarAyaraVeObjectSysIniyeKaydedilipYuklenir()
        Veri.Hazirla()
        ' Two workplaces with one name, in firms 1 and 2; the load must list only the first,
        ' number 91.
        Veri.Calistir(Veri.Logo, "INSERT INTO L_CAPIDIV (FIRMNR,NR,NAME) VALUES (1,91,@p0), (2,92,@p0)", Etiket & " İŞYERİ")
        Veri.Calistir(Veri.Logo, "INSERT INTO LG_001_SECTORMAIN (CODE,EXPLANATION) VALUES (@p0,'S9 SEKTÖR')", Etiket)
        Dim sayfa = "sys_geneltanimlar.aspx"
        ' The page writes ObjectSys.ini under the DataServer folder of the application root.
        Dim ini = Path.Combine(Uygulama.Kok, "DataServer", "ObjectSys.ini")
        ' The current ini content is kept so the Finally can put it back, or delete the file if
        ' there was none before.
        Dim eskiIni = If(File.Exists(ini), File.ReadAllText(ini), Nothing)
        Dim t As New Tarayici()
        t.Ac(sayfa)
        ' The save comes first in a new application domain (web.config touched), before any page load there.
        File.SetLastWriteTimeUtc(Path.Combine(Uygulama.Kok, "src", "web.config"), DateTime.UtcNow)
        ' The three-second pause gives the application time to pick up the changed web.config
        ' before the save request goes out.
        Threading.Thread.Sleep(3000)
        Try
            ' All five TIPs start cleared by their Nothing values and are restored afterwards, so
            ' each one-item read back below comes from this save only.
            AyarIle({"objuser", Nothing, "objpasword", Nothing, "objcek", Nothing, "fisnosabloncek", Nothing, "S9GEN", Nothing},
                Sub()
                    ' One Kaydet call saves five rows at once. S9GEN has no line among the ini
                    ' checks yet is read back from AYAR, so the save stores rows beyond the ini
                    ' values.
                    Assert.Equal("ok", t.Metot(sayfa, "Kaydet", Gonderi(Satir("TIP", "objuser", "VALUE", "S9KULLANICI"), Satir("TIP", "objpasword", "VALUE", "S9şifre"),
                                                                     Satir("TIP", "objcek", "VALUE", "1"), Satir("TIP", "fisnosabloncek", "VALUE", "0"), Satir("TIP", "S9GEN", "VALUE", Etiket))))
                    ' The ini must start with the [Object] section header; the other lines are
                    ' checked with Contains, so their order is free.
                    Dim yazilan = File.ReadAllLines(ini)
                    Assert.Equal("[Object]", yazilan(0))
                    ' The expected lines for this save: user and password as posted, with the ş
                    ' kept intact, firm and period 1, Flag 1 and Sablon 0.
                    For Each beklenen In {"ObjUser=S9KULLANICI", "ObjPassword=S9şifre", "ObjFirma=1", "ObjDonem=1", "Flag=1", "Sablon=0"}
                        Assert.Contains(beklenen, yazilan)
                    Next

                    Dim o = Json(t.Metot(sayfa, "yukledata"))
                    Assert.Equal({"S9KULLANICI"}, Ayar(o, "objuser"))
                    Assert.Equal({"S9şifre"}, Ayar(o, "objpasword"))
                    Assert.Equal({"1"}, Ayar(o, "objcek"))
                    Assert.Equal({"0"}, Ayar(o, "fisnosabloncek"))
                    Assert.Equal({Etiket}, Ayar(o, "S9GEN"))
                    ' The lookup lists: the firm's workplaces only, and the sectors.
                    Assert.Equal({"91"}, o("Table1").Where(Function(r) r("NAME").ToString() = Etiket & " İŞYERİ").Select(Function(r) r("NR").ToString()))
                    Assert.Single(o("Table10").Where(Function(r) r("CODE").ToString() = Etiket AndAlso r("EXPLANATION").ToString() = "S9 SEKTÖR"))
                End Sub)
        Finally
            ' Runs even when an assertion fails, so an ini written by this test does not change
            ' later runs.
            If eskiIni Is Nothing Then File.Delete(ini) Else File.WriteAllText(ini, eskiIni)
        End Try
    End Sub

    <Fact>
    Public Sub ObjectTestLogoObjectsGirisiniDener()
        Veri.Hazirla()
        Dim t As New Tarayici()
        t.Ac("sys_geneltanimlar.aspx")
        ' Posts the user and password under objuser and objpasword, the same names the settings
        ' use, and returns the page's raw text.
        Dim dene = Function(kullanici As String, sifre As String) t.Metot("sys_geneltanimlar.aspx", "ObjectTest", Gonderi(Satir("objuser", kullanici, "objpasword", sifre)))
        Assert.Equal("ok", dene("LOGO", "LOGO123"))
        ' A wrong password gives a text that begins with the connection failure message and ends
        ' with the password error, so both ends are checked.
        Dim hata = dene("LOGO", "yanlis")
        Assert.StartsWith("Bağlantı Sağlanamadı", hata)
        Assert.EndsWith("Şifre hatalı", hata)
    End Sub

    <Fact>
    Public Sub CariKartlarRiskVeBakiyeleriyleAranir()
        Veri.Hazirla()
        Dim kod = Etiket & "K"
        ' Worked cards: 1 and 2 are active (ACTIVE 0) with type 3, 3 has type 22, and 4 is
        ' inactive (ACTIVE 1). Only 1 and 2 should come back from a search on the run's code.
        Veri.Calistir(Veri.Logo, "INSERT INTO LG_001_CLCARD (ACTIVE,CARDTYPE,CODE,DEFINITION_) VALUES (0,3,@p0,'S9 BORÇLU'), (0,3,@p1,'S9 ALACAKLI'), (0,22,@p2,'S9 GRUP'), (1,3,@p3,'S9 PASİF')",
                      kod & "1", kod & "2", kod & "3", kod & "4")
        ' Logical references are assigned by the database, so they are read back by code after the
        ' insert.
        Dim ref = Function(k As String) CInt(Veri.Deger(Veri.Logo, "SELECT LOGICALREF FROM LG_001_CLCARD WHERE CODE=@p0", kod & k))
        Veri.Calistir(Veri.Logo, "INSERT INTO LG_001_01_CLRNUMS (CLCARDREF,ACCRISKLIMIT) VALUES (@p0,5000)", ref("1"))
        ' Card 1 has two TOTTYP 1 rows: debit 1000 + 500.5 = 1500.5 against credit 250, net
        ' 1250.50 debit. Card 2 has TOTTYP 1 debit 100 against credit 400.25, net 300.25 credit,
        ' plus a TOTTYP 2 row of 10 debit.
        Veri.Calistir(Veri.Logo, "INSERT INTO LV_001_01_GNTOTCL (CARDREF,TOTTYP,DEBIT,CREDIT) VALUES (@p0,1,1000,0), (@p0,1,500.5,250), (@p1,1,100,400.25), (@p1,2,10,0)", ref("1"), ref("2"))
        Dim t As New Tarayici()
        t.Ac("sys_geneltanimlar.aspx")
        ' The search text goes between two cariaramatex tags, and the cards come back in "Table".
        Dim ara = Function(s As String) Json(t.Metot("sys_geneltanimlar.aspx", "carikartlar", "<cariaramatex>" & s & "<cariaramatex>"))("Table")

        ' Active cards that are not of type 22, with their risk limit and TL and foreign currency balances.
        Dim kartlar = ara(kod)
        ' Assert.Equal compares the sequences in order, so card 1 must come before card 2.
        Assert.Equal({kod & "1", kod & "2"}, kartlar.Select(Function(r) r("CODE").ToString()))
        Assert.Equal(5000.0, CDbl(kartlar(0)("RISKLIMIT")))
        ' Balances are text with two decimals, followed by (B) when debit exceeds credit and (A)
        ' when credit does. Card 1 has no TOTTYP 2 row, so its foreign balance is null.
        Assert.Equal("1250.50 (B)", kartlar(0)("TLBAKIYE").ToString())
        Assert.Equal(JTokenType.Null, kartlar(0)("DOVBAKIYE").Type)
        ' Card 2 has no CLRNUMS row, yet its limit reads as 0; its TOTTYP 2 row gives 10.00 (B).
        Assert.Equal(0.0, CDbl(kartlar(1)("RISKLIMIT")))
        Assert.Equal("300.25 (A)", kartlar(1)("TLBAKIYE").ToString())
        Assert.Equal("10.00 (B)", kartlar(1)("DOVBAKIYE").ToString())
        ' Found by title and by reference too.
        Assert.Contains(kod & "2", ara("S9 ALACAK").Select(Function(r) r("CODE").ToString()))
        ' Searching with the logical reference as text also finds card 1.
        Assert.Contains(kod & "1", ara(ref("1").ToString()).Select(Function(r) r("CODE").ToString()))
    End Sub

    ' ---- sys_kullanicihesaplari ----

    ' The users as kullaniciyukle lists them, without this test's users (IDs 900-999), as the view sends them.
    Private Shared Function Kullanicilar(t As Tarayici, ByRef o As JObject) As List(Of JObject)
        ' The whole response goes back through o, so callers can read its other tables (isyeri,
        ' satel) and every user, including IDs 900-999, while the returned list holds only the
        ' others.
        o = Json(t.Metot("sys_kullanicihesaplari.aspx", "kullaniciyukle"))
        Dim alan = {"ID", "ADI", "SIFRE", "YETKI", "IYETKI", "ISYERI", "SATEL"}
        ' Keeps users outside IDs 900-999 and copies only the seven posted columns as strings.
        ' Posting this list back with new test users replaces whatever test users earlier runs
        ' left.
        Return o("Table").Where(Function(r) CInt(r("ID")) < 900 OrElse CInt(r("ID")) > 999).
            Select(Function(r) New JObject(alan.Select(Function(a) New JProperty(a, r(a).ToString())))).ToList()
    End Function

    Private Shared Sub AdminVar(o As JObject)
        ' The user with ID 1 must still exist after the saves, named ADMIN.
        Dim admin = o("Table").Single(Function(r) r("ID").ToString() = "1")
        Assert.Equal("ADMIN", admin("ADI").ToString())
        ' The expected permission list is "-1-,-2-,...,-42-": each number from 1 to 42 between
        ' dashes, joined by commas.
        Assert.Equal(String.Join(",", Enumerable.Range(1, 42).Select(Function(i) "-" & i & "-")), admin("YETKI").ToString())
    End Sub

    <Fact>
    Public Sub KullanicilarSifreliKaydedilipCozulerekYuklenir()
        Veri.Hazirla()
        ' Workplace 93 of firm 1, plus one salesman code in both firms 1 and 2; Single on the
        ' satel list shows that only the firm 1 entry is returned.
        Veri.Calistir(Veri.Logo, "INSERT INTO L_CAPIDIV (FIRMNR,NR,NAME) VALUES (1,93,@p0)", Etiket & " MAĞAZA")
        Veri.Calistir(Veri.Logo, "INSERT INTO LG_SLSMAN (FIRMNR,CODE,DEFINITION_) VALUES (1,@p0,'S9 SATICI'), (2,@p0,'S9 BAŞKA FİRMA')", Etiket)
        Dim sayfa = "sys_kullanicihesaplari.aspx"
        Dim t As New Tarayici()
        t.Ac(sayfa)
        Dim o As JObject = Nothing
        Dim liste = Kullanicilar(t, o)
        Assert.Equal({"93"}, o("isyeri").Where(Function(r) r("NAME").ToString() = Etiket & " MAĞAZA").Select(Function(r) r("NR").ToString()))
        Dim satici = o("satel").Single(Function(r) r("CODE").ToString() = Etiket)
        Assert.Equal("S9 SATICI", satici("DEFINITION_").ToString())

        ' The new user gets permissions 1, 5 and 12, permission group 1, workplace 93, and the
        ' salesman's reference followed by a dash.
        liste.Add(Satir("ID", "901", "ADI", "S9 KASİYER", "SIFRE", "Kasa.9şifre", "YETKI", "-1-,-5-,-12-", "IYETKI", "1", "ISYERI", "93", "SATEL", satici("LOGICALREF").ToString() & "-"))
        Assert.Equal("ok", t.Metot(sayfa, "kullaniciKaydet", Gonderi(liste.ToArray())))

        ' Password and permissions are kept encrypted, the workplace settings in AYAR.
        Dim kayit = Veri.Tablo(Veri.Rpos, "SELECT ADI, SIFRE, YETKI, SATEL FROM KULLANICI WHERE ID=901").Rows.Cast(Of DataRow).Single()
        Assert.Equal("S9 KASİYER", kayit("ADI").ToString())
        ' The stored password is neither empty nor holds the plain "Kasa" part, and the stored
        ' permissions lack the plain "-5-".
        Assert.NotEqual("", kayit("SIFRE").ToString())
        Assert.DoesNotContain("Kasa", kayit("SIFRE").ToString())
        Assert.DoesNotContain("-5-", kayit("YETKI").ToString())
        ' IYETKI and ISYERI are kept as AYAR rows named after the user's ID, such as ISYERI_901.
        Assert.Equal("1", Veri.Deger(Veri.Rpos, "SELECT VALUE FROM AYAR WHERE TIP='IYETKI_901'").ToString())
        Assert.Equal("93", Veri.Deger(Veri.Rpos, "SELECT VALUE FROM AYAR WHERE TIP='ISYERI_901'").ToString())

        ' Only the refreshed o is needed; the returned list is not used.
        Kullanicilar(t, o)
        Dim k = o("Table").Single(Function(r) r("ID").ToString() = "901")
        ' The reload gives back the password and permission list exactly as posted, although the
        ' stored forms differ.
        Assert.Equal({"S9 KASİYER", "Kasa.9şifre", "-1-,-5-,-12-", "1", "93", satici("LOGICALREF").ToString() & "-"},
                     {k("ADI").ToString(), k("SIFRE").ToString(), k("YETKI").ToString(), k("IYETKI").ToString(), k("ISYERI").ToString(), k("SATEL").ToString()})
        ' Saving the full user list must leave the admin user untouched.
        AdminVar(o)
    End Sub

    <Fact>
    Public Sub ListedenCikarilanKullaniciKayittanSilinir()
        Veri.Hazirla()
        Dim sayfa = "sys_kullanicihesaplari.aspx"
        Dim t As New Tarayici()
        t.Ac(sayfa)
        Dim o As JObject = Nothing
        Dim liste = Kullanicilar(t, o)
        Dim digerleri = liste.Count
        ' User 902 has empty password, workplace and salesman fields, so the save must also accept
        ' empty values.
        liste.Add(Satir("ID", "902", "ADI", "S9 KALAN", "SIFRE", "", "YETKI", "-2-", "IYETKI", "0", "ISYERI", "", "SATEL", ""))
        liste.Add(Satir("ID", "903", "ADI", "S9 GIDEN", "SIFRE", "x", "YETKI", "-3-", "IYETKI", "0", "ISYERI", "", "SATEL", ""))
        Assert.Equal("ok", t.Metot(sayfa, "kullaniciKaydet", Gonderi(liste.ToArray())))
        Assert.Equal(1, CInt(Veri.Deger(Veri.Rpos, "SELECT COUNT(*) FROM KULLANICI WHERE ID=903")))

        ' The last item is 903; posting the list without it must remove 903 from KULLANICI, not
        ' merely hide it from the load.
        liste.RemoveAt(liste.Count - 1)
        Assert.Equal("ok", t.Metot(sayfa, "kullaniciKaydet", Gonderi(liste.ToArray())))
        Kullanicilar(t, o)
        ' Only 902 remains of the test users, so the total is the other users plus one.
        Assert.Equal(digerleri + 1, o("Table").Count())
        Assert.Equal({"S9 KALAN"}, o("Table").Where(Function(r) CInt(r("ID")) >= 900 AndAlso CInt(r("ID")) <= 999).Select(Function(r) r("ADI").ToString()))
        Assert.Equal(0, CInt(Veri.Deger(Veri.Rpos, "SELECT COUNT(*) FROM KULLANICI WHERE ID=903")))
        AdminVar(o)
        ' A request without its list fails and leaves the users as they were.
        Assert.StartsWith("Error", t.Metot(sayfa, "kullaniciKaydet", "{}"))
        Kullanicilar(t, o)
        ' The failed save must leave the count where the previous save put it.
        Assert.Equal(digerleri + 1, o("Table").Count())
    End Sub

End Class
