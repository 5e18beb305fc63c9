' Stand-in for Logo's e-invoice PostBox web service (PostBoxService, SOAP 1.1 over HTTP).
' It answers the two operations src/logowcf/Reference.vb's PostBoxServiceClient sends:
'   Login               SOAPAction "http://tempuri.org/IPostBoxService/Login"
'   GetValidateGIBUser  SOAPAction "http://tempuri.org/IPostBoxService/GetValidateGIBUser"
' Its setting is elogo.ini (the first argument, or elogo.ini in the folder above bin/);
' its list of e-invoice taxpayers is the file that setting's "mukellefler" names.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml.Linq

''' <summary>
''' Serves a SOAP 1.1 endpoint over HttpListener, one request at a time. Main reads the setting
''' file's key=value lines into ayar, skipping lines that start with ; and lines with no key, then
''' listens at ayar("adres"). Each request goes to Cevapla, and any error there becomes a 500 fault
''' from Hata. Login checks the user and password against the setting and adds a new GUID session to
''' oturumlar, which are never removed. GetValidateGIBUser needs such a session and takes the value
''' after VKN= from paramList. It returns ISGIBUSER=1 and four aliases when that value matches the
''' first field of a line with five or more fields in the mukellefler file, otherwise ISGIBUSER=0.
''' </summary>
Module Program

    Private ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private ReadOnly Tem As XNamespace = "http://tempuri.org/"
    Private ReadOnly Efws As XNamespace = "http://schemas.datacontract.org/2004/07/eFaturaWebService"
    Private ReadOnly Dizi As XNamespace = "http://schemas.microsoft.com/2003/10/Serialization/Arrays"
    Private ReadOnly Xsi As XNamespace = "http://www.w3.org/2001/XMLSchema-instance"

    Private ReadOnly ayar As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ayarKlasoru As String = ""
    Private ReadOnly oturumlar As New HashSet(Of String)

    Sub Main(args As String())
        Dim ayarDosyasi As String = If(args.Length > 0, args(0), Path.Combine(AppContext.BaseDirectory, "..", "elogo.ini"))
        ayarDosyasi = Path.GetFullPath(ayarDosyasi)
        ayarKlasoru = Path.GetDirectoryName(ayarDosyasi)
        For Each satir As String In File.ReadAllLines(ayarDosyasi, Encoding.UTF8)
            Dim i As Integer = satir.IndexOf("="c)
            If i > 0 AndAlso Not satir.TrimStart().StartsWith(";") Then
                ayar(satir.Substring(0, i).Trim()) = satir.Substring(i + 1).Trim()
            End If
        Next

        Dim dinleyici As New HttpListener()
        dinleyici.Prefixes.Add(ayar("adres"))
        dinleyici.Start()
        Console.WriteLine("elogo dinliyor: " & ayar("adres"))
        Do
            Dim ctx As HttpListenerContext = dinleyici.GetContext()
            Try
                Cevapla(ctx)
            Catch ex As Exception
                Console.WriteLine(ex.ToString())
                Try
                    Hata(ctx, "s:Client", ex.Message)
                Catch
                End Try
            End Try
        Loop
    End Sub

    Private Sub Cevapla(ctx As HttpListenerContext)
        Dim eylem As String = If(ctx.Request.Headers("SOAPAction"), "").Trim(""""c)
        Dim istek As XDocument
        Using okuyucu As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
            istek = XDocument.Parse(okuyucu.ReadToEnd())
        End Using
        Dim govde As XElement = istek.Root.Element(Soap + "Body").Elements().First()
        Console.WriteLine(eylem)

        If eylem = "http://tempuri.org/IPostBoxService/Login" AndAlso govde.Name = Tem + "Login" Then
            Dim giris As XElement = govde.Element(Tem + "login")
            Dim kullanici As String = If(giris?.Element(Efws + "userName")?.Value, "")
            Dim sifre As String = If(giris?.Element(Efws + "passWord")?.Value, "")
            If kullanici = ayar("kullanici") AndAlso sifre = ayar("sifre") Then
                Dim oturum As String = Guid.NewGuid().ToString()
                SyncLock oturumlar
                    oturumlar.Add(oturum)
                End SyncLock
                Yaz(ctx, 200, New XElement(Tem + "LoginResponse",
                    New XElement(Tem + "LoginResult", "true"),
                    New XElement(Tem + "sessionID", oturum)))
            Else
                Yaz(ctx, 200, New XElement(Tem + "LoginResponse",
                    New XAttribute(XNamespace.Xmlns + "i", Xsi.NamespaceName),
                    New XElement(Tem + "LoginResult", "false"),
                    New XElement(Tem + "sessionID", New XAttribute(Xsi + "nil", "true"))))
            End If

        ElseIf eylem = "http://tempuri.org/IPostBoxService/GetValidateGIBUser" AndAlso govde.Name = Tem + "GetValidateGIBUser" Then
            Dim oturum As String = If(govde.Element(Tem + "sessionID")?.Value, "")
            Dim gecerli As Boolean
            SyncLock oturumlar
                gecerli = oturumlar.Contains(oturum)
            End SyncLock
            If Not gecerli Then
                Hata(ctx, "s:Client", "Geçersiz oturum: " & oturum)
                Return
            End If
            Dim vkn As String = ""
            Dim liste As XElement = govde.Element(Tem + "paramList")
            If liste IsNot Nothing Then
                For Each p As XElement In liste.Elements(Dizi + "string")
                    If p.Value.StartsWith("VKN=") Then vkn = p.Value.Substring(4).Trim()
                Next
            End If
            Dim satirlar As New List(Of String) From {"ISGIBUSER=0"}
            Dim dosya As String = Path.Combine(ayarKlasoru, ayar("mukellefler"))
            For Each satir As String In File.ReadAllLines(dosya, Encoding.UTF8)
                If satir.StartsWith("#") Then Continue For
                Dim alan() As String = satir.Split(";"c)
                If alan.Length >= 5 AndAlso vkn <> "" AndAlso alan(0).Trim() = vkn Then
                    satirlar = New List(Of String) From {
                        "ISGIBUSER=1",
                        "EINVOICEPKALIAS=" & alan(1).Trim(),
                        "EINVOICEGBALIAS=" & alan(2).Trim(),
                        "EDESPATCHPKALIAS=" & alan(3).Trim(),
                        "EDESPATCHGBALIAS=" & alan(4).Trim()}
                    Exit For
                End If
            Next
            Yaz(ctx, 200, New XElement(Tem + "GetValidateGIBUserResponse",
                New XElement(Tem + "GetValidateGIBUserResult",
                    New XAttribute(XNamespace.Xmlns + "a", Efws.NamespaceName),
                    New XElement(Efws + "outputList",
                        New XAttribute(XNamespace.Xmlns + "b", Dizi.NamespaceName),
                        satirlar.Select(Function(s) New XElement(Dizi + "string", s))))))

        Else
            Hata(ctx, "s:Client", "Bilinmeyen işlem: " & eylem)
        End If
    End Sub

    Private Sub Hata(ctx As HttpListenerContext, kod As String, mesaj As String)
        Yaz(ctx, 500, New XElement(Soap + "Fault",
            New XElement("faultcode", kod),
            New XElement("faultstring", mesaj)))
    End Sub

    Private Sub Yaz(ctx As HttpListenerContext, durum As Integer, icerik As XElement)
        Dim zarf As New XElement(Soap + "Envelope",
            New XAttribute(XNamespace.Xmlns + "s", Soap.NamespaceName),
            New XElement(Soap + "Body", icerik))
        Dim veri() As Byte = New UTF8Encoding(False).GetBytes(zarf.ToString(SaveOptions.DisableFormatting))
        ctx.Response.StatusCode = durum
        ctx.Response.ContentType = "text/xml; charset=utf-8"
        ctx.Response.ContentLength64 = veri.Length
        ctx.Response.OutputStream.Write(veri, 0, veri.Length)
        ctx.Response.Close()
    End Sub

End Module
