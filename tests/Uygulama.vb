' Drives the running application as a browser does: starts it with the README's start, keeps setting.ini as it
' was, and offers GET, WebForms postbacks and page methods over HTTP.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Starts the application once for the "uygulama" test collection by running start.sh, keeps
''' setting.ini's text and writes it back on Dispose, and reads keys from it. Tarayici acts as one
''' browser with its own cookies: Ac loads a page and remembers it, Gonder posts that page's form
''' built from the last HTML, and Metot calls page methods. Each Gonder replaces Html, so a
''' following Gonder posts the form of the response, carrying its hidden fields forward.
''' </summary>
Public Class Uygulama
    Implements IDisposable

    Public Shared ReadOnly Kok As String = KokBul()
    ''' <summary>
    ''' Fixed, so the tests and start.sh must agree on this port.
    ''' </summary>
    Public Shared ReadOnly Adres As String = "http://127.0.0.1:8080/"
    Public Shared ReadOnly Ayar As String = Path.Combine(Kok, "src", "setting.ini")
    Private ReadOnly ilkAyar As String

    ''' <summary>
    ''' xUnit builds this collection fixture once, before the first test of the collection; start.sh
    ''' must have finished, with exit code 0, before any test runs.
    ''' </summary>
    Public Sub New()
        ilkAyar = File.ReadAllText(Ayar)
        Dim p = Process.Start(New ProcessStartInfo("bash", Path.Combine(Kok, "start.sh")) With {.UseShellExecute = False})
        p.WaitForExit()
        If p.ExitCode <> 0 Then Throw New Exception("start.sh: " & p.ExitCode)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Undoes the changes that setup through the setup page writes to setting.ini during the
        ' run.
        File.WriteAllText(Ayar, ilkAyar)
    End Sub

    Private Shared Function KokBul() As String
        Dim d = New DirectoryInfo(AppContext.BaseDirectory)
        ' Walks up from the test binaries to the first folder holding start.sh. If none is found,
        ' the VELRERIO_ROOT environment variable is used, and that is Nothing when unset.
        While d IsNot Nothing AndAlso Not File.Exists(Path.Combine(d.FullName, "start.sh"))
            d = d.Parent
        End While
        Return If(d?.FullName, Environment.GetEnvironmentVariable("VELRERIO_ROOT"))
    End Function

    ''' <summary>Value of a key in setting.ini, read as text (sections and keys without case).</summary>
    Public Shared Function AyarOku(bolum As String, anahtar As String) As String
        Dim icinde = False
        For Each satir In File.ReadAllLines(Ayar)
            Dim s = satir.Trim()
            If s.StartsWith("[") Then
                ' A section line switches matching on or off, so keys before the first section, or
                ' in other sections, are never returned.
                icinde = String.Equals(s.Trim("["c, "]"c), bolum, StringComparison.OrdinalIgnoreCase)
            ElseIf icinde AndAlso s.Contains("=") AndAlso String.Equals(s.Split("="c)(0).Trim(), anahtar, StringComparison.OrdinalIgnoreCase) Then
                ' The value is everything after the first "=", so spaces after "=" are kept; a
                ' missing key gives Nothing.
                Return s.Substring(s.IndexOf("="c) + 1)
            End If
        Next
        Return Nothing
    End Function
End Class

''' <summary>
''' Ties the Uygulama fixture to the "uygulama" collection, so its tests share one instance and
''' don't run in parallel.
''' </summary>
<CollectionDefinition("uygulama")>
Public Class UygulamaKoleksiyonu
    Implements ICollectionFixture(Of Uygulama)
End Class

''' <summary>One browser: cookies, GET, postbacks of a WebForms page, and page methods.</summary>
Public Class Tarayici
    ''' <summary>
    ''' Each Tarayici has its own cookie container, so each holds a separate session.
    ''' </summary>
    Private ReadOnly http As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()}) With {
        .BaseAddress = New Uri(Uygulama.Adres), .Timeout = TimeSpan.FromMinutes(5)}
    Public Sayfa As String = ""
    Public Html As String = ""

    Public Function Ac(sayfa As String) As String
        Me.Sayfa = sayfa
        Html = http.GetStringAsync(sayfa).Result
        ' Later posts and page-method calls send this page as Referrer.
        http.DefaultRequestHeaders.Referrer = New Uri(http.BaseAddress, sayfa)
        Return Html
    End Function

    ''' <summary>Posts the form back as the browser would: every input and selected option, with the changes given.</summary>
    Public Function Gonder(olayHedefi As String, ParamArray alanlar() As String) As String
        Dim form As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input[^>]*>")
            Dim ad = Nitelik(m.Value, "name"), tur = Nitelik(m.Value, "type")
            ' Submit and image inputs are left out, as a browser sends only the one clicked;
            ' inputs without a value send "".
            If ad Is Nothing OrElse tur = "submit" OrElse tur = "image" Then Continue For
            form(ad) = If(Nitelik(m.Value, "value"), "")
        Next
        For Each m As Match In Regex.Matches(Html, "<select[^>]*name=""([^""]+)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            ' Takes the first option where "selected" appears before value=, and otherwise the
            ' first option.
            Dim secili = Regex.Match(m.Groups(2).Value, "<option[^>]*selected[^>]*value=""([^""]*)""")
            Dim ilk = Regex.Match(m.Groups(2).Value, "<option[^>]*value=""([^""]*)""")
            form(m.Groups(1).Value) = WebUtility.HtmlDecode(If(secili.Success, secili, ilk).Groups(1).Value)
        Next
        form("__EVENTTARGET") = If(olayHedefi.StartsWith("!"), "", olayHedefi)
        ' A leading "!" means a button click: __EVENTTARGET stays empty and the button's name is
        ' posted with value "x". Otherwise the name is used as a __doPostBack target.
        If olayHedefi.StartsWith("!") Then form(olayHedefi.Substring(1)) = "x"
        For i = 0 To alanlar.Length - 1 Step 2
            ' Pairs given last override anything scraped from the page.
            form(alanlar(i)) = alanlar(i + 1)
        Next
        Dim cevap = http.PostAsync(Sayfa, New FormUrlEncodedContent(form)).Result
        Html = cevap.Content.ReadAsStringAsync().Result
        Return Html
    End Function

    ''' <summary>Calls a page method as the page's script does and returns its "d"; data Nothing for a method without one.</summary>
    Public Function Metot(sayfa As String, metotAdi As String, Optional data As String = Nothing) As String
        Dim json = If(data Is Nothing, "{}", Newtonsoft.Json.JsonConvert.SerializeObject(New With {.data = data}))
        Dim govde = New StringContent(json, Encoding.UTF8, "application/json")
        Dim cevap = http.PostAsync(sayfa & "/" & metotAdi, govde).Result
        Dim metin = cevap.Content.ReadAsStringAsync().Result
        If Not cevap.IsSuccessStatusCode Then Throw New Exception(metotAdi & ": " & CInt(cevap.StatusCode) & " " & metin)
        ' Page methods wrap their result in "d".
        Return Newtonsoft.Json.Linq.JObject.Parse(metin)("d").ToString()
    End Function

    Public Shared Function Nitelik(etiket As String, ad As String) As String
        ' Matches only double-quoted attributes preceded by whitespace; Nothing when the attribute
        ' is absent.
        Dim m = Regex.Match(etiket, "\s" & ad & "=""([^""]*)""")
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

    ''' <summary>The value of the input with this id, or Nothing.</summary>
    Public Function Deger(id As String) As String
        Dim m = Regex.Match(Html, "<input[^>]*id=""" & id & """[^>]*>")
        ' Nothing if no input has this id, and "" if it has no value attribute.
        Return If(m.Success, If(Nitelik(m.Value, "value"), ""), Nothing)
    End Function

    Public Function Gorunur(id As String) As Boolean
        ' True when the id appears anywhere in the last HTML.
        Return Regex.IsMatch(Html, "id=""" & id & """")
    End Function

    Public Function Secenekler(id As String) As List(Of String)
        Dim m = Regex.Match(Html, "<select[^>]*id=""" & id & """[^>]*>(.*?)</select>", RegexOptions.Singleline)
        Dim liste As New List(Of String)
        ' An absent select gives an empty list; option texts are HTML-decoded.
        For Each o As Match In Regex.Matches(m.Groups(1).Value, "<option[^>]*>(.*?)</option>")
            liste.Add(WebUtility.HtmlDecode(o.Groups(1).Value))
        Next
        Return liste
    End Function
End Class
