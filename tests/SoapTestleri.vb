' SOAP services for the POS client: CariKartListele.asmx (CariListesi), Logo_mukellefkontrol.asmx (elogomukellef)
' and CariKartKayit.asmx (g), called over SOAP 1.1 as the POS client calls them, on Logo customers the tests make
' (codes starting W10, VKNs 5551... listed for the run in the e-invoice service's taxpayer list, 5550... not listed).
Imports System.Data
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Xml.Linq
Imports Xunit

''' <summary>
''' Exercises the three SOAP services end to end over HTTP. Each test makes Logo rows (and sometimes
''' an RPOS CARI row) directly through Veri, calls a service with Soap, decodes the Base64 result
''' with Coz, then checks both the returned text and the stored card through Kart or Veri. Every
''' test first calls Veri.Hazirla so the shared databases exist. The "uygulama" collection makes the
''' tests share one started application and run one after another. Codes and VKNs carry the per-run
''' Damga stamp so that repeated runs against kept databases don't collide.
''' </summary>
<Collection("uygulama")>
Public Class SoapTestleri

    Private Shared ReadOnly Tem As XNamespace = "http://tempuri.org/"
    Private Shared ReadOnly SoapNs As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    ''' <summary>
    ''' Shared by all tests; relative paths such as "CariListesi.asmx" resolve against the
    ''' application's fixed address, and the two-minute timeout bounds every SOAP call.
    ''' </summary>
    Private Shared ReadOnly http As New HttpClient() With {.BaseAddress = New Uri(Uygulama.Adres), .Timeout = TimeSpan.FromMinutes(2)}
    ''' <summary>
    ''' Computed once per run, so every test gets the same stamp; the tests stay apart through their
    ''' own code prefixes (W10L, W10M, W10K, W10Y, W10G).
    ''' </summary>
    Private Shared ReadOnly Damga As String = DateTime.Now.ToString("MMddHHmmss")
    ''' <summary>
    ''' The e-invoice service's taxpayer list, one "VKN;pk;gb;despatch pk;despatch gb" line per
    ''' taxpayer.
    ''' </summary>
    Private Shared ReadOnly Mukellefler As String = Path.Combine(Uygulama.Kok, "stubs", "elogo", "mukellefler.txt")

    ''' <summary>One SOAP 1.1 call as the service's WSDL describes it; returns the text of its Result element.</summary>
    Private Shared Function Soap(servis As String, metot As String, parametre As String, deger As String) As String
        ' The body holds a single element named after the method, holding one parameter element,
        ' both in the tempuri namespace the services expect.
        Dim zarf As New XElement(SoapNs + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", SoapNs.NamespaceName),
            New XElement(SoapNs + "Body", New XElement(Tem + metot, New XElement(Tem + parametre, deger))))
        Dim istek As New HttpRequestMessage(HttpMethod.Post, servis & ".asmx") With {
            .Content = New StringContent("<?xml version=""1.0"" encoding=""utf-8""?>" & zarf.ToString(SaveOptions.DisableFormatting),
                                         Encoding.UTF8, "text/xml")}
        istek.Headers.Add("SOAPAction", """http://tempuri.org/" & metot & """")
        ' Blocks on the async call; a non-success status is raised with its body so the server's
        ' fault text shows in the failed test.
        Dim cevap = http.SendAsync(istek).Result
        Dim metin = cevap.Content.ReadAsStringAsync().Result
        If Not cevap.IsSuccessStatusCode Then Throw New Exception(metot & ": " & CInt(cevap.StatusCode) & " " & metin)
        ' Single throws unless exactly one <metot>Result element is present. The text returned is
        ' usually Base64, but for an empty VKN it is plain text.
        Return XDocument.Parse(metin).Descendants(Tem + (metot & "Result")).Single().Value
    End Function

    Private Shared Function Coz(base64 As String) As String
        Return Encoding.UTF8.GetString(Convert.FromBase64String(base64))
    End Function

    ''' <summary>A Logo customer card made directly in the Logo database; returns its LOGICALREF.</summary>
    Private Shared Function KartAc(kod As String, ad As String, vkn As String) As Integer
        Veri.Calistir(Veri.Logo, "INSERT INTO LG_001_CLCARD (ACTIVE, CARDTYPE, CODE, DEFINITION_, TAXNR) VALUES (0, 3, @p0, @p1, @p2)", kod, ad, vkn)
        ' Reads the card back by code; the codes carry the per-run stamp, so the lookup finds only
        ' this card.
        Return CInt(Veri.Deger(Veri.Logo, "SELECT LOGICALREF FROM LG_001_CLCARD WHERE CODE=@p0", kod))
    End Function

    ''' <summary>The card's columns as text.</summary>
    Private Shared Function Kart(ref As Integer) As Dictionary(Of String, String)
        Dim dt = Veri.Tablo(Veri.Logo, "SELECT * FROM LG_001_CLCARD WHERE LOGICALREF=@p0", ref)
        ' Uses the first row, so an unknown ref throws. Convert.ToString turns DBNull into "",
        ' which is why empty columns compare equal to "".
        Return dt.Columns.Cast(Of DataColumn)().ToDictionary(Function(c) c.ColumnName, Function(c) Convert.ToString(dt.Rows(0)(c)), StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>The tagged text the POS client sends to g.</summary>
    Private Shared Function KartMetni(logicalref As String, kod As String, ad As String, vkn As String, tckno As String,
                                      gib As String, pk As String, gb As String, irsPk As String, irsGb As String) As String
        ' Name/value pairs in the order the POS client sends them; only the parameters vary, and
        ' the rest are fixed sample values.
        Dim alanlar() As String = {
            "LOGICALREF", logicalref, "CODE", kod, "DEFINITION_", ad, "DEFINITION2", "", "ADDR1", "Bağdat Cad. 10",
            "CITY", "İSTANBUL", "POSTCODE", "34000", "TELNRS1", "2120000000", "TAXNR", vkn, "TAXOFFICE", "KADIKÖY",
            "INCHARGE", "", "EMAILADDR", "w10@ornek.com", "TAXOFFCODE", "034250", "TOWN", "KADIKÖY", "TCKNO", tckno,
            "NAME", "", "SURNAME", "", "ISPERSCOMP", "0", "SPECODE", "W10", "SPECODE2", "", "SPECODE3", "", "SPECODE4", "",
            "SPECODE5", "", "CYPHCODE", "", "ISGIBUSER", gib, "EINVOICEPKALIAS", pk, "EINVOICEGBALIAS", gb,
            "EDESPATCHPKALIAS", irsPk, "EDESPATCHGBALIAS", irsGb}
        Dim sb As New StringBuilder()
        For i = 0 To alanlar.Length - 1 Step 2
            ' Each value sits between two identical opening tags, for example "<CODE>W10Y…<CODE>",
            ' the same form the services' replies use.
            sb.Append("<" & alanlar(i) & ">" & alanlar(i + 1) & "<" & alanlar(i) & ">")
        Next
        Return sb.ToString()
    End Function

    <Fact>
    Public Sub CariListesiKartlariBakiyeleriyleBase64DataSetXmlOlarakDoner()
        Veri.Hazirla()
        Dim onek = "W10L" & Damga
        Dim borclu = KartAc(onek & "A", "W10 BORÇLU", "5550000001")
        Dim alacakli = KartAc(onek & "B", "W10 ALACAKLI", "5550000002")
        ' The balances are summed per card and TOTTYP. For borclu, TOTTYP 1 gives 1500.5 + 100
        ' debit − 400 credit = 1200.50 debit, shown as "(B)". For alacakli, TOTTYP 1 gives 250.25
        ' credit "(A)" and TOTTYP 2 gives 10 debit.
        Veri.Calistir(Veri.Logo, "INSERT INTO LV_001_01_GNTOTCL (CARDREF, TOTTYP, DEBIT, CREDIT) VALUES (@p0, 1, 1500.5, 400), (@p0, 1, 100, 0), (@p1, 1, 0, 250.25), (@p1, 2, 10, 0)",
                      borclu, alacakli)

        ' The where text goes into the service's query as given; ORDER BY CL.CODE DESC puts the B
        ' card before the A card.
        Dim xml = Coz(Soap("CariKartListele", "CariListesi", "where", "WHERE CL.CODE LIKE '" & onek & "%' ORDER BY CL.CODE DESC"))
        ' The decoded payload is DataSet XML with one DATA element per card.
        Dim satirlar = XDocument.Parse(xml).Root.Elements("DATA").ToList()
        Assert.Equal({onek & "B", onek & "A"}, satirlar.Select(Function(s) s.Element("CODE").Value).ToArray())
        Assert.Equal(alacakli.ToString(), satirlar(0).Element("LOGICALREF").Value)
        Assert.Equal("W10 ALACAKLI", satirlar(0).Element("DEFINITION_").Value)
        Assert.Equal("250.25 (A)", satirlar(0).Element("TLBAKIYE").Value)
        Assert.Equal("10.00 (B)", satirlar(0).Element("DOVBAKIYE").Value)
        Assert.Equal("W10 BORÇLU", satirlar(1).Element("DEFINITION_").Value)
        Assert.Equal("1200.50 (B)", satirlar(1).Element("TLBAKIYE").Value)
        ' A card with no TOTTYP 2 rows shows "0", not "0.00 (B)".
        Assert.Equal("0", satirlar(1).Element("DOVBAKIYE").Value)

        ' A where clause the database refuses comes back as the error, Base64 like a list.
        Dim hata = Coz(Soap("CariKartListele", "CariListesi", "where", "WHERE CL.YOKBOYLEKOLON=1"))
        Assert.StartsWith("<err>", hata)
        Assert.EndsWith("</err>", hata)
    End Sub

    <Fact>
    Public Sub ElogomukellefKayitliVknIcinEtiketleriDonerVeLogoIleRposKartiniIsaretler()
        Veri.Hazirla()
        ' Substring(4) drops month and day, leaving six digits, so the VKN is "5551" plus six
        ' digits: ten digits in all.
        Dim vkn = "5551" & Damga.Substring(4)
        ' The list is shared with the running service, so its exact content is kept and written
        ' back in Finally, even when an assertion fails.
        Dim ilk = File.ReadAllText(Mukellefler)
        Try
            File.AppendAllText(Mukellefler, vkn & ";urn:mail:w10pk@ornek.com;urn:mail:w10gb@ornek.com;urn:mail:w10irspk@ornek.com;urn:mail:w10irsgb@ornek.com" & vbLf)
            Dim ref = KartAc("W10M" & Damga, "W10 MÜKELLEF", vkn)
            ' Starts the RPOS flags at 0 so the service's update of this row is visible.
            Veri.Calistir(Veri.Rpos, "INSERT INTO CARI (REF, ACCEPTEINV, PROFILEID) VALUES (@p0, 0, 0)", ref)

            Dim cevap = Coz(Soap("Logo_mukellefkontrol", "elogomukellef", "VKN", vkn))
            ' The reply repeats the list line's four aliases under their tag names, with ISGIBUSER
            ' 1.
            Assert.Equal("<ISGIBUSER>1<ISGIBUSER><EINVOICEPKALIAS>urn:mail:w10pk@ornek.com<EINVOICEPKALIAS>" &
                         "<EINVOICEGBALIAS>urn:mail:w10gb@ornek.com<EINVOICEGBALIAS><EDESPATCHPKALIAS>urn:mail:w10irspk@ornek.com<EDESPATCHPKALIAS>" &
                         "<EDESPATCHGBALIAS>urn:mail:w10irsgb@ornek.com<EDESPATCHGBALIAS>", cevap)

            Dim k = Kart(ref)
            Assert.Equal("1", k("ACCEPTEINV"))
            ' A listed taxpayer gets PROFILEID 2 for e-invoices but PROFILEIDDESP 1 for
            ' despatches.
            Assert.Equal("2", k("PROFILEID"))
            Assert.Equal("urn:mail:w10pk@ornek.com", k("POSTLABELCODE"))
            Assert.Equal("urn:mail:w10gb@ornek.com", k("SENDERLABELCODE"))
            Assert.Equal("1", k("ACCEPTEDESP"))
            Assert.Equal("1", k("PROFILEIDDESP"))
            Assert.Equal("urn:mail:w10irspk@ornek.com", k("POSTLABELCODEDESP"))
            Assert.Equal("urn:mail:w10irsgb@ornek.com", k("SENDERLABELCODEDESP"))
            ' The same two flags must also change in the RPOS CARI row whose REF is the Logo
            ' LOGICALREF.
            Dim cari = Veri.Tablo(Veri.Rpos, "SELECT ACCEPTEINV, PROFILEID FROM CARI WHERE REF=@p0", ref).Rows(0)
            Assert.Equal(1, CInt(cari("ACCEPTEINV")))
            Assert.Equal(2, CInt(cari("PROFILEID")))
        Finally
            File.WriteAllText(Mukellefler, ilk)
        End Try
    End Sub

    <Fact>
    Public Sub ElogomukellefKayitsizVkndeSifirDonerHicbirSeyiDegistirmezBosVkndeHataVerir()
        Veri.Hazirla()
        ' The "5550" prefix is never written to the list, so this VKN is unknown to the service.
        Dim vkn = "5550" & Damga.Substring(4)
        Dim ref = KartAc("W10K" & Damga, "W10 KAYITSIZ", vkn)
        Veri.Calistir(Veri.Rpos, "INSERT INTO CARI (REF, ACCEPTEINV, PROFILEID) VALUES (@p0, 0, 0)", ref)

        ' An unknown VKN yields only ISGIBUSER 0, and the checks below show that neither the Logo
        ' card nor the RPOS row was touched.
        Assert.Equal("<ISGIBUSER>0<ISGIBUSER>", Coz(Soap("Logo_mukellefkontrol", "elogomukellef", "VKN", vkn)))
        Dim k = Kart(ref)
        Assert.Equal("0", k("ACCEPTEINV"))
        Assert.Equal("0", k("PROFILEID"))
        Assert.Equal("", k("POSTLABELCODE"))
        Assert.Equal("0", k("ACCEPTEDESP"))
        Assert.Equal(0, CInt(Veri.Deger(Veri.Rpos, "SELECT ACCEPTEINV FROM CARI WHERE REF=@p0", ref)))

        ' An empty VKN is refused before any call, in plain text.
        Assert.Equal("<err>Vergi Kimlik No Gerekli<err>", Soap("Logo_mukellefkontrol", "elogomukellef", "VKN", ""))
    End Sub

    <Fact>
    Public Sub GYeniKartiAcarVeLogicalrefDoner()
        Veri.Hazirla()
        Dim kod = "W10Y" & Damga
        ' An empty LOGICALREF asks for a new card. The apostrophe in the name checks that quotes
        ' reach the database intact.
        Dim sonuc = Coz(Soap("CariKartKayit", "g", "datasettex",
            KartMetni("", kod, "W10 O'NEİL TİCARET", "", "12345678901", "1", "urn:mail:w10pk@ornek.com", "urn:mail:w10gb@ornek.com", "", "")))

        Dim ref = CInt(Veri.Deger(Veri.Logo, "SELECT LOGICALREF FROM LG_001_CLCARD WHERE CODE=@p0", kod))
        Assert.Equal(ref.ToString(), sonuc)
        Dim k = Kart(ref)
        Assert.Equal("W10 O'NEİL TİCARET", k("DEFINITION_"))
        Assert.Equal("Bağdat Cad. 10", k("ADDR1"))
        Assert.Equal("İSTANBUL", k("CITY"))
        ' COUNTRY is not sent, so the expected value comes from the service.
        Assert.Equal("TÜRKİYE", k("COUNTRY"))
        Assert.Equal("12345678901", k("TCKNO"))
        ' The text sends ISPERSCOMP 0, yet the new card is expected with 1 when TCKNO is filled;
        ' the update test, with an empty TCKNO, expects 0.
        Assert.Equal("1", k("ISPERSCOMP"))
        Assert.Equal("0", k("ACTIVE"))
        Assert.NotEqual("22", k("CARDTYPE"))
        Assert.Equal("1", k("ACCEPTEINV"))
        Assert.Equal("2", k("PROFILEID"))
        Assert.Equal("urn:mail:w10pk@ornek.com", k("POSTLABELCODE"))
        Assert.Equal("urn:mail:w10gb@ornek.com", k("SENDERLABELCODE"))
        Assert.Equal("0", k("ACCEPTEDESP"))
        ' Only the date part is compared, so a run near midnight can fail.
        Assert.Equal(DateTime.Today, CDate(k("CAPIBLOCK_CREADEDDATE")).Date)
    End Sub

    <Fact>
    Public Sub GLogicalrefVerilinceGunceller_KayitliKoduReddeder()
        Veri.Hazirla()
        Dim kod = "W10G" & Damga
        Dim ref = KartAc(kod, "W10 ESKİ AD", "5550000003")
        ' Gives the card e-invoice values first, so the test can see that the update clears them.
        Veri.Calistir(Veri.Logo, "UPDATE LG_001_CLCARD SET ACCEPTEINV=1, PROFILEID=2, POSTLABELCODE='urn:eski' WHERE LOGICALREF=@p0", ref)

        ' Given no e-invoice alias, the update clears the e-invoice fields; the despatch aliases are written.
        Dim sonuc = Coz(Soap("CariKartKayit", "g", "datasettex",
            KartMetni(ref.ToString(), kod, "W10 YENİ AD", "5550000004", "", "1", "", "", "urn:mail:w10irspk@ornek.com", "urn:mail:w10irsgb@ornek.com")))
        ' Sending the card's LOGICALREF updates that card and returns the same ref.
        Assert.Equal(ref.ToString(), sonuc)
        Dim k = Kart(ref)
        Assert.Equal("W10 YENİ AD", k("DEFINITION_"))
        Assert.Equal("5550000004", k("TAXNR"))
        Assert.Equal("KADIKÖY", k("TOWN"))
        Assert.Equal("0", k("ISPERSCOMP"))
        Assert.Equal("0", k("ACCEPTEINV"))
        Assert.Equal("", k("POSTLABELCODE"))
        Assert.Equal("1", k("ACCEPTEDESP"))
        Assert.Equal("urn:mail:w10irspk@ornek.com", k("POSTLABELCODEDESP"))

        ' A new card with a code already in Logo is refused and nothing is added.
        Dim hata = Coz(Soap("CariKartKayit", "g", "datasettex",
            KartMetni("", kod, "W10 İKİNCİ", "5550000005", "", "0", "", "", "", "")))
        ' The duplicate-code error also comes Base64-encoded, and the count check confirms no
        ' second card was added.
        Assert.Equal("<err>" & kod & " Kodlu Cari Kart Zaten Kayıtlı<err>", hata)
        Assert.Equal(1, CInt(Veri.Deger(Veri.Logo, "SELECT COUNT(*) FROM LG_001_CLCARD WHERE CODE=@p0", kod)))
    End Sub

End Class
