' Stand-in for the POS-side "VelmerixServis" websocket service (ws://serverip:serverport, no path).
' It answers the messages src/Posservis.aspx.vb sends:
'   |guncellemehazirla|<GNC>yeni<GNC><POS><POS>{POS}|||  -> |ProgressWebTex|..|, |ProgressWeb|n| ... then
'                                                          |DataHazirlaok|ok|  (|DataHazirlaerr|..| when no POS is named)
'   |GuncellemeKontrolJson||||                           -> the update settings, one frame holding the JSON text alone
'   |GuncellemeKontrolJsonSEt|{json}|||                  -> replaces them and sends them back the same way
'   |servisrestart||||                                   -> accepted, no answer
' serverip and serverport come from the [VelmerixServis] section of the setting.ini given as the first argument
' (default 127.0.0.1:37880). The update settings are held in memory.
Imports System.IO
Imports System.Net
Imports System.Net.WebSockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Main reads the address from the ini file, listens there with HttpListener and blocks in
''' GetContext. It answers plain HTTP requests with 400 and hands each WebSocket upgrade to Baglanti
''' on its own task. Baglanti joins received chunks until EndOfMessage, then passes each whole text
''' message to Isle. Isle dispatches on the second pipe-separated field and replies through Gonder,
''' one text frame per reply. Every connection reads and replaces the single module-level
''' guncellemeAyar string.
''' </summary>
Module Program

    Private guncellemeAyar As String = "{""stok"":""1"",""fiyat"":""1"",""cari"":""0""}"

    Sub Main(args As String())
        Dim ip As String = ""
        Dim port As String = ""
        If args.Length > 0 AndAlso File.Exists(args(0)) Then
            Dim bolum As String = ""
            For Each satir As String In File.ReadAllLines(args(0), Encoding.UTF8)
                Dim s As String = satir.Trim()
                If s.StartsWith("[") AndAlso s.EndsWith("]") Then
                    bolum = s.Substring(1, s.Length - 2).Trim()
                ElseIf String.Equals(bolum, "VelmerixServis", StringComparison.OrdinalIgnoreCase) AndAlso s.Contains("="c) Then
                    Dim anahtar As String = s.Substring(0, s.IndexOf("="c)).Trim()
                    Dim deger As String = s.Substring(s.IndexOf("="c) + 1).Trim()
                    If String.Equals(anahtar, "serverip", StringComparison.OrdinalIgnoreCase) Then ip = deger
                    If String.Equals(anahtar, "serverport", StringComparison.OrdinalIgnoreCase) Then port = deger
                End If
            Next
        End If
        If ip = "" Then ip = "127.0.0.1"
        If port = "" Then port = "37880"

        Dim dinleyici As New HttpListener()
        dinleyici.Prefixes.Add("http://" & ip & ":" & port & "/")
        dinleyici.Start()
        Console.WriteLine("velmerixservis dinliyor: ws://" & ip & ":" & port)
        Do
            Dim ctx As HttpListenerContext = dinleyici.GetContext()
            If ctx.Request.IsWebSocketRequest Then
                Task.Run(Function() Baglanti(ctx))
            Else
                ctx.Response.StatusCode = 400
                ctx.Response.Close()
            End If
        Loop
    End Sub

    Private Async Function Baglanti(ctx As HttpListenerContext) As Task
        Dim ws As WebSocket = Nothing
        Try
            ws = (Await ctx.AcceptWebSocketAsync(Nothing)).WebSocket
            Dim tampon(65535) As Byte
            Dim mesaj As New MemoryStream()
            Do While ws.State = WebSocketState.Open
                Dim r As WebSocketReceiveResult = Await ws.ReceiveAsync(New ArraySegment(Of Byte)(tampon), CancellationToken.None)
                If r.MessageType = WebSocketMessageType.Close Then
                    Await ws.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, "", CancellationToken.None)
                    Exit Do
                End If
                mesaj.Write(tampon, 0, r.Count)
                If r.EndOfMessage Then
                    Dim metin As String = Encoding.UTF8.GetString(mesaj.ToArray())
                    mesaj.SetLength(0)
                    If r.MessageType = WebSocketMessageType.Text Then Await Isle(ws, metin)
                End If
            Loop
        Catch ex As Exception
            Console.WriteLine("bağlantı: " & ex.Message)
        End Try
    End Function

    Private Async Function Isle(ws As WebSocket, metin As String) As Task
        Console.WriteLine("< " & metin)
        Dim alan() As String = metin.Split("|"c)
        Dim komut As String = If(alan.Length > 1, alan(1), "")
        Select Case komut
            Case "guncellemehazirla"
                Dim pos As String = ""
                Dim parca() As String = If(alan.Length > 2, alan(2), "").Split("<POS>")
                If parca.Length > 2 Then pos = parca(2).Trim()
                If pos = "" Then
                    Await Gonder(ws, "|DataHazirlaerr|POS seçilmedi|")
                    Return
                End If
                For n As Integer = 10 To 90 Step 10
                    Await Gonder(ws, "|ProgressWebTex|Güncelleme verileri hazırlanıyor|")
                    Await Gonder(ws, "|ProgressWeb|" & n & "|")
                    Await Task.Delay(200)
                Next
                Await Gonder(ws, "|ProgressWebTex|Güncelleme verileri hazırlandı|")
                Await Gonder(ws, "|ProgressWeb|100|")
                Await Gonder(ws, "|DataHazirlaok|ok|")
            Case "GuncellemeKontrolJson"
                Await Gonder(ws, guncellemeAyar)
            Case "GuncellemeKontrolJsonSEt"
                Dim json As String = metin.Substring("|GuncellemeKontrolJsonSEt|".Length)
                If json.EndsWith("|||") Then json = json.Substring(0, json.Length - 3)
                guncellemeAyar = json
                Await Gonder(ws, guncellemeAyar)
            Case "servisrestart"
                Console.WriteLine("servis yeniden başlatma isteği alındı")
        End Select
    End Function

    Private Async Function Gonder(ws As WebSocket, metin As String) As Task
        Console.WriteLine("> " & metin)
        Dim veri() As Byte = Encoding.UTF8.GetBytes(metin)
        Await ws.SendAsync(New ArraySegment(Of Byte)(veri), WebSocketMessageType.Text, True, CancellationToken.None)
    End Function

End Module
