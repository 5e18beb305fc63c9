Imports System.Web.Script.Serialization
Imports System.IO
Imports System.ServiceModel
Imports System.ServiceModel.ChannelFactory
Imports WebSocket4Net
Imports VelreRio.Cls
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.IO.Path
Imports System.ServiceProcess
Imports System.Reflection
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Public Class Posservis
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Three shared sockets, one per workflow: preparing the update (scClient), checking the update
    ''' JSON (scClient2) and restarting the service (scClient3). Being Shared, each is a single
    ''' connection for every request and user of the application, not one per page.
    ''' </summary>
    Public Shared WithEvents scClient As WebSocket4Net.WebSocket
    Public Shared WithEvents scClient2 As WebSocket4Net.WebSocket
    Public Shared WithEvents scClient3 As WebSocket4Net.WebSocket



    ''' <summary>
    ''' Refresh interval in milliseconds. GetPosList fills it from the [DataRefres] saniye key,
    ''' which is given in seconds.
    ''' </summary>
    Public Shared DataRefres As Integer = 0
    ''' <summary>
    ''' progressvalue, progresstext and DataHazirlaok are written only by scClient_MessageReceived
    ''' and read by GEtprogressvalue, so the browser sees the socket's progress by polling.
    ''' </summary>
    Public Shared progressvalue As String = ""
    Public Shared progresstext As String = ""
    Public Shared DataHazirlaok As String = ""
    ''' <summary>
    ''' Holds the last raw message received on scClient2, unparsed.
    ''' </summary>
    Public Shared GuncellemeKontrolJsonData As String = ""
    ''' <summary>
    ''' Keeps "?" until a servisFlag message arrives on scClient.
    ''' </summary>
    Public Shared servisflag As String = "?"

    ''' <summary>
    ''' Carries the caller's payload from GuncellemeStart to scClient_Opened, because the message
    ''' can only be sent once the socket has opened.
    ''' </summary>
    Private Shared data_ As String = ""
    Public Shared versiyon As String = ""

    ''' <summary>
    ''' Returns the file version stored in the executing assembly's file on disk, not the assembly
    ''' version attribute.
    ''' </summary>
    Public Function GetVersion() As String
        Dim _Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim myFileVersionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(_Assembly.Location)
        Return myFileVersionInfo.FileVersion
    End Function

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        versiyon = GetVersion()
    End Sub


    ''' <summary>
    ''' data_ must be set before Connect, since the Opened handler reads it. A second call replaces
    ''' data_ and the socket before the first message may have gone out.
    ''' </summary>
    <System.Web.Services.WebMethod()>
    Public Shared Sub GuncellemeStart(ByVal data As String)
        data_ = data
        Connect()
    End Sub

    ''' <summary>
    ''' Joins the three progress fields with "-". For example, progressvalue "40", progresstext ""
    ''' and DataHazirlaok "ok" give "40--ok", so the client must split on "-" by position.
    ''' </summary>
    <System.Web.Services.WebMethod()>
    Public Shared Function GEtprogressvalue(ByVal data As String) As String
        Try
            Return progressvalue & "-" & progresstext & "-" & DataHazirlaok
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Reads the socket host and port from setting.ini in the application root. Only the port is
    ''' tested: when it is empty, both keys are written with their defaults and those defaults are
    ''' used for this call.
    ''' </summary>
    Public Shared Sub Connect()
        Try

            Dim IpValue As String = Posservis.ReadINI("VelmerixServis", "serverip", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
            Dim IpPort As String = Posservis.ReadINI("VelmerixServis", "serverport", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
            If IpPort = "" Then
                Posservis.WriteINI("VelmerixServis", "serverport", "37880", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
                Posservis.WriteINI("VelmerixServis", "serverip", "127.0.0.1", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
                IpValue = "127.0.0.1"
                IpPort = "37880"
            End If

            ' Closing the old socket first keeps a single live connection, but it also drops a
            ' session another request may still be using.
            If scClient IsNot Nothing Then scClient.Close()
            scClient = New WebSocket4Net.WebSocket("ws://" & IpValue & ":" & IpPort)
            ' Open returns before the connection is made. Success shows up as the Opened event, so
            ' Connect ends before any message is sent.
            scClient.Open()

        Catch
            logkayit("Connect: " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Clears DataHazirlaok so a previous run's "ok" is not reported for this one. Then sends the
    ''' pipe-delimited command with &lt;GNC&gt; and &lt;POS&gt; markers around the fields.
    ''' </summary>
    Private Shared Sub scClient_Opened(sender As Object, e As EventArgs) Handles scClient.Opened
        DataHazirlaok = ""
        Try
            ' With data_ = "5" the message is "|guncellemehazirla|<GNC>yeni<GNC><POS><POS>5|||".
            scClient.Send("|guncellemehazirla|" & "<GNC>yeni<GNC>" & "<POS>" & "<POS>" & data_ & "|||")
        Catch
            logkayit("Connect Opened: " & Err.Description)
        End Try
    End Sub


    Private Shared Sub scClient_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles scClient.Closed

    End Sub

    Private Shared Sub scClient_DataReceived(sender As Object, e As WebSocket4Net.DataReceivedEventArgs) Handles scClient.DataReceived

    End Sub

    Private Shared Sub scClient_Error(sender As Object, e As SuperSocket.ClientEngine.ErrorEventArgs) Handles scClient.Error

    End Sub

    ''' <summary>
    ''' Replies are pipe-delimited with an empty first field, so "|ProgressWeb|40|" gives getirilen
    ''' "ProgressWeb" and getirilen2 "40". A message with fewer than two pipes makes Split index 2
    ''' go out of range inside this handler.
    ''' </summary>
    Private Shared Sub scClient_MessageReceived(sender As Object, e As WebSocket4Net.MessageReceivedEventArgs) Handles scClient.MessageReceived


        Dim getirilen As String = Split(e.Message, "|")(1)
        Dim getirilen2 As String = Split(e.Message, "|")(2)
        ' Error and DataHazirlaerr replies are only logged. They leave the progress fields as they
        ' are, so a poller keeps seeing the last values.
        If getirilen = "Error" Then
            logkayit("Error " & getirilen & ">>:" & getirilen2)
        End If
        If getirilen = "DataHazirlaerr" Then
            logkayit("DataHazirlaerr " & getirilen & ">>:" & getirilen2)
        End If
        ' DataHazirlaok only ever becomes "ok" here, and is cleared again only when a new scClient
        ' connection opens.
        If getirilen = "DataHazirlaok" Then
            DataHazirlaok = "ok"
        End If
        If getirilen = "ProgressWeb" Then

            progressvalue = getirilen2

        End If
        If getirilen = "ProgressWebTex" Then
            progresstext = getirilen2
        End If
        If getirilen = "servisFlag" Then
            servisflag = getirilen2
        End If

    End Sub

    ''' <summary>
    ''' Only opens scClient2. The reply is stored by scClient2_MessageReceived and fetched later
    ''' through GuncellemeKontrolJsonGEt.
    ''' </summary>
    <System.Web.Services.WebMethod()>
    Public Shared Sub GuncellemeKontrolJson(ByVal data As String)
        Connect2()

    End Sub

    ''' <summary>
    ''' Same INI lookup and default-writing as Connect, applied to scClient2.
    ''' </summary>
    Public Shared Sub Connect2()
        Try

            Dim IpValue As String = Posservis.ReadINI("VelmerixServis", "serverip", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
            Dim IpPort As String = Posservis.ReadINI("VelmerixServis", "serverport", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
            If IpPort = "" Then
                Posservis.WriteINI("VelmerixServis", "serverport", "37880", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
                Posservis.WriteINI("VelmerixServis", "serverip", "127.0.0.1", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
                IpValue = "127.0.0.1"
                IpPort = "37880"
            End If

            If scClient2 IsNot Nothing Then scClient2.Close()
            scClient2 = New WebSocket4Net.WebSocket("ws://" & IpValue & ":" & IpPort)
            scClient2.Open()

        Catch
            logkayit("Connect2: " & Err.Description)
        End Try
    End Sub

    Private Shared Sub scClient2_Opened(sender As Object, e As EventArgs) Handles scClient2.Opened
        Try
            ' Sends the request with its four remaining fields empty.
            scClient2.Send("|GuncellemeKontrolJson||||")
        Catch
            logkayit("Connect2 Opened: " & Err.Description)
        End Try
    End Sub


    ''' <summary>
    ''' Each message overwrites the previous one, so only the newest reply is kept.
    ''' </summary>
    Private Shared Sub scClient2_MessageReceived(sender As Object, e As WebSocket4Net.MessageReceivedEventArgs) Handles scClient2.MessageReceived
        GuncellemeKontrolJsonData = e.Message
    End Sub

    <System.Web.Services.WebMethod()>
    Public Shared Function GuncellemeKontrolJsonGEt(ByVal data As String) As String
        ' Returns an empty string until the first reply has arrived on scClient2.
        Return GuncellemeKontrolJsonData
    End Function

    ''' <summary>
    ''' Reuses the socket opened by Connect2, so GuncellemeKontrolJson must have run first. If
    ''' scClient2 is Nothing or closed, Send throws and the error is logged. data is inserted raw,
    ''' so a "|" inside it shifts the fields the server sees.
    ''' </summary>
    <System.Web.Services.WebMethod()>
    Public Shared Function GuncellemeKontrolJsonSEt(ByVal data As String) As String
        Try
            scClient2.Send("|GuncellemeKontrolJsonSEt|" & data & "|||")
            Return "ok"
        Catch
            logkayit("GuncellemeKontrolJsonSEt: " & Err.Description)
        End Try
    End Function

    <System.Web.Services.WebMethod()>
    Public Shared Sub ServisRestarter(ByVal data As String)
        ' The restart request is sent only from scClient3_Opened; this call just starts the
        ' connection.
        Connect3()
    End Sub

    ''' <summary>
    ''' Same INI lookup and default-writing as Connect, applied to scClient3.
    ''' </summary>
    Public Shared Sub Connect3()
        Try

            Dim IpValue As String = Posservis.ReadINI("VelmerixServis", "serverip", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
            Dim IpPort As String = Posservis.ReadINI("VelmerixServis", "serverport", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
            If IpPort = "" Then
                Posservis.WriteINI("VelmerixServis", "serverport", "37880", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
                Posservis.WriteINI("VelmerixServis", "serverip", "127.0.0.1", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
                IpValue = "127.0.0.1"
                IpPort = "37880"
            End If

            If scClient3 IsNot Nothing Then scClient3.Close()
            scClient3 = New WebSocket4Net.WebSocket("ws://" & IpValue & ":" & IpPort)
            scClient3.Open()

        Catch
            logkayit("Connect3: " & Err.Description)
        End Try
    End Sub

    Private Shared Sub scClient3_Opened(sender As Object, e As EventArgs) Handles scClient3.Opened
        Try
            scClient3.Send("|servisrestart||||")
        Catch
            logkayit("Connect3 Opened: " & Err.Description)
        End Try
    End Sub


    ''' <summary>
    ''' Checks the local Windows service named in [Service] ServiceName, or in the built-in default
    ''' when that key is empty. Stopped or StopPending returns the not-running text, and Running
    ''' with CanStop returns the running text. Every other state returns "". On Error Resume Next
    ''' keeps any exception from reaching the caller.
    ''' </summary>
    <System.Web.Services.WebMethod()>
    Public Shared Function serviskontrolGEt(ByVal data As String) As String

        On Error Resume Next

        Using servisobj As New ServiceProcess.ServiceController
            Dim servisname As String = ReadINI("Service", "ServiceName", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
            If servisname = "" Then
                servisname = "VelmerixServis"
            End If

            servisobj.ServiceName = servisname

            If servisobj.Status.Equals(ServiceProcess.ServiceControllerStatus.Stopped) Or servisobj.Status.Equals(ServiceProcess.ServiceControllerStatus.StopPending) Then
                Return "Servis çalışmıyor"
            ElseIf servisobj.Status = ServiceProcess.ServiceControllerStatus.Running Then
                If servisobj.CanStop = True Then
                    Return "Servis çalışıyor"
                End If
            End If
        End Using

        Return ""


    End Function

    ''' <summary>
    ''' Of the settings read here, only server, database, user and password go into the connection.
    ''' The POSACK table is returned as JSON text.
    ''' </summary>
    <System.Web.Services.WebMethod()>
    Public Shared Function GetPosList() As String
        Dim gelen As String = ""

        Dim Sqlserveradres As String = ReadINI("SQL", "server", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim Sqluser As String = ReadINI("SQL", "user", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim Sqlpassword As String = ReadINI("SQL", "password", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim Sqldatabase As String = ReadINI("SQL", "database", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")


        Dim Sqllogodatabase As String = ReadINI("SQL", "logodatabase", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim Sqllogomaindatabase As String = ReadINI("SQL", "logomaindatabase", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim firmano As String = ReadINI("SQL", "firmano", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmali As String = ReadINI("SQL", "sorgufirmali", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmalidonemli As String = ReadINI("SQL", "sorgufirmalidonemli", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmalidonemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim ServerPort As String = ReadINI("VelmerixServis", "ServerPort", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim firmaDbName As String = ReadINI("SQL", "firma", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim donemDbname As String = ReadINI("SQL", "donem", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")


        Try
            ' ReadINI returns a String inside an Object. With [DataRefres] saniye = "5",
            ' DataRefres becomes 5000. An empty or non-numeric value fails the conversion, and the
            ' catch leaves DataRefres at its previous value.
            DataRefres = ReadINI("DataRefres", "saniye", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
            DataRefres = DataRefres * 1000
        Catch

        End Try


        Dim _Sqlconn As New SqlConnection
        Dim cmd As New SqlCommand
        Try

            _Sqlconn.ConnectionString = "Server=" & Sqlserveradres & ";Database=" & Sqldatabase & ";User ID=" & Sqluser & ";Password=" & Sqlpassword
            _Sqlconn.Open()


            If _Sqlconn.State = ConnectionState.Open Then
                cmd.Connection = _Sqlconn
                ' Makes date literals parse as day-month-year for the rest of this connection's
                ' session.
                cmd.CommandText = "Set DateFormat dmy"
                cmd.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
            End If

            Dim donen_ds As New DataSet
            Dim versiyon As String = ""
            Dim DOSYANO As String = ""
            cmd.Connection = _Sqlconn
            cmd.CommandText = "SELECT * FROM POSACK"
            ' The adapter builds its own command from the text and shares the open connection.
            ' Json.NET writes the DataSet as an object keyed by table name, such as
            ' {"Table":[{...},...]}.
            Dim Adapter As New SqlDataAdapter(cmd.CommandText, _Sqlconn)
            Adapter.Fill(donen_ds)

            Dim Items As String = JsonConvert.SerializeObject(donen_ds)

            gelen = Items

        Catch
            logkayit("(Error) GetPosList: " & Err.Description)
            ' On failure the result is an "(Error): " string instead of JSON, so callers must
            ' check that prefix before parsing.
            gelen = "(Error): " & Err.Description
        End Try
        ' Close is wrapped separately so a failure while closing cannot replace the result already
        ' in gelen.
        Try
            _Sqlconn.Close()
        Catch

        End Try

        Return gelen
    End Function

    ''' <summary>
    ''' data is the POS reference. The customer reference comes from POSAYAR, the open retail slips
    ''' and collections for that POS and customer are marked, and today's date is recorded in a
    ''' DataServer INI file.
    ''' </summary>
    <System.Web.Services.WebMethod()>
    Public Shared Function Perakendeaktar(ByVal data As String) As String
        Dim gelen As String = ""

        Dim Sqlserveradres As String = ReadINI("SQL", "server", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim Sqluser As String = ReadINI("SQL", "user", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim Sqlpassword As String = ReadINI("SQL", "password", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim Sqldatabase As String = ReadINI("SQL", "database", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")


        Dim Sqllogodatabase As String = ReadINI("SQL", "logodatabase", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim Sqllogomaindatabase As String = ReadINI("SQL", "logomaindatabase", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim firmano As String = ReadINI("SQL", "firmano", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmali As String = ReadINI("SQL", "sorgufirmali", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmalidonemli As String = ReadINI("SQL", "sorgufirmalidonemli", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmalidonemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim ServerPort As String = ReadINI("VelmerixServis", "ServerPort", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim firmaDbName As String = ReadINI("SQL", "firma", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim donemDbname As String = ReadINI("SQL", "donem", Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")

        Dim _Sqlconn As New SqlConnection
        Dim cmd As New SqlCommand
        Try

            _Sqlconn.ConnectionString = "Server=" & Sqlserveradres & ";Database=" & Sqldatabase & ";User ID=" & Sqluser & ";Password=" & Sqlpassword
            _Sqlconn.Open()


            If _Sqlconn.State = ConnectionState.Open Then
                cmd.Connection = _Sqlconn
                cmd.CommandText = "Set DateFormat dmy"
                cmd.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
            End If

            Dim drSQL As SqlDataReader

            Dim Carix As String = ""
            cmd.Connection = _Sqlconn
            cmd.CommandText = "SELECT * FROM POSAYAR WHERE POSREF=@POSREF"
            ' A Nothing argument is sent as "" so the parameter always has a value.
            cmd.Parameters.AddWithValue("@POSREF", If(data, ""))
            drSQL = cmd.ExecuteReader
            While drSQL.Read
                ' If several rows have TIP "vcariref" with a non-empty VALUE, the last one read
                ' wins. If there are none, Carix stays "" and the updates below match CARIREF =
                ' ''.
                If (drSQL("TIP").ToString = "vcariref") And (drSQL("VALUE").ToString <> "") Then
                    Carix = drSQL("VALUE").ToString
                End If
            End While
            ' The reader must be closed before the same connection runs another command.
            drSQL.Close()

            'perakende fatfiş drm değeri 8 yapılır.
            cmd.Connection = _Sqlconn
            ' Parameters build up on the one command, so @POSREF from the SELECT is reused by both
            ' updates.
            cmd.Parameters.AddWithValue("@CARIREF", Carix)
            ' Moves FATFIS rows of TIP 1 or 2 from DRM 3 to 8, and the next update moves TAHSILAT
            ' rows of TIP 2 or 3 from DRM 0 to 2. The updates are not in a transaction, so if the
            ' second fails the first stays applied.
            cmd.CommandText = "UPDATE FATFIS SET DRM='8' WHERE TIP IN (1,2) AND DRM='3' AND POSREF=@POSREF AND CARIREF=@CARIREF"
            cmd.ExecuteNonQuery()

            cmd.Connection = _Sqlconn
            cmd.CommandText = "UPDATE TAHSILAT SET DRM='2' WHERE TIP IN (2,3) AND DRM='0' AND POSREF=@POSREF AND CARIREF=@CARIREF"
            cmd.ExecuteNonQuery()



            Dim APP_PATH As String = Web.HttpContext.Current.Server.MapPath("~")
            ' Climbs two directory levels from the application root and targets the DataServer
            ' folder there.
            Dim updir = System.IO.Path.GetDirectoryName(APP_PATH)
            Dim updir2 = System.IO.Path.GetDirectoryName(updir)

            Dim ApplicationPath As String = updir2 & "\DataServer\"

            ' The date is written with the server culture's short date format, so readers of this
            ' key must parse it in the same culture.
            WriteINI("GunlukFis", "tarih", Now.ToShortDateString, ApplicationPath & "\aynigunfisaktar.ini")

            gelen = "ok"

        Catch
            logkayit("(Error) Perakendeaktar: " & Err.Description)
            gelen = "(Error): " & Err.Description
        End Try
        Try
            _Sqlconn.Close()
        Catch

        End Try
        Return gelen
    End Function

    ''' <summary>
    ''' Turns a Turkish-formatted number into dot-decimal text by removing "." thousands separators
    ''' and then turning "," into ".". For example, "1.234,56" becomes "1234.56".
    ''' </summary>
    Public Shared Function rakamvn(ByVal rakam As String) As String
        Dim gelen As String = "0"
        Try
            gelen = rakam
        Catch

        End Try
        Try
            gelen = Replace(gelen, ".", "") 'binlik ayırıcı siliniyor
            gelen = Replace(gelen, ",", ".") '","yerine "." konuluyor

        Catch
            gelen = "0"
        End Try
        Try
            ' Double.IsNaN forces a string-to-Double conversion. Text that does not convert,
            ' including "", lands in the catch and yields "0".
            If Double.IsNaN(gelen) Or Double.IsInfinity(gelen) Then
                gelen = 0
            End If
        Catch
            gelen = "0"
        End Try
        Return gelen
    End Function

    ''' <summary>
    ''' Reads a key through the Windows GetPrivateProfileString API with a 1024-character buffer. A
    ''' missing file, section or key gives "", and longer values are cut to fit the buffer. The
    ''' Object return type lets callers assign the text straight to numeric variables.
    ''' </summary>
    Public Shared Function ReadINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iFileName As String) As Object
        Try
            Dim iRC As Integer
            Dim sString As New System.Text.StringBuilder(1024) ' 255 karakter sınırı kaldırıldı
            Dim defaultValue As String = ""
            iRC = GetPrivateProfileString(iSection, iKeyName, defaultValue, sString, sString.Capacity, iFileName)
            Return sString.ToString()
        Catch ex As Exception
            Return "" ' Hata durumunda boş bir değer döndürülebilir ya da işlemlere devam edebilirsiniz.
        End Try
    End Function
    ''' <summary>
    ''' The Windows API creates the file, section or key as needed. Its return value and any
    ''' exception are ignored, so a failed write goes unnoticed.
    ''' </summary>
    Public Shared Sub WriteINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iNewString As String, ByVal iFileName As String)
        Try
            Dim iRC As String = WritePrivateProfileString(iSection, iKeyName, iNewString, iFileName)
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Appends to Yonetim_Log.txt in the application root, putting a newline before each entry, so
    ''' the file starts with an empty line. Any failure is swallowed, so logging never throws into
    ''' the callers' catch blocks.
    ''' </summary>
    Public Shared Sub logkayit(ByVal log As String)

        Try

            File.AppendAllText(Web.HttpRuntime.AppDomainAppPath & "\Yonetim_Log.txt", Environment.NewLine & log)

        Catch
        End Try
    End Sub

End Class
