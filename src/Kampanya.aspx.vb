Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Math
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Text
Imports System.Security.Cryptography
Imports System.Net.HttpWebRequest
Imports System.Collections
Imports System.Web.UI.Page
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Code-behind page whose shared WebMethods are page methods called from client script. Each method
''' reads its connection settings from setting.ini at the application root through ReadINI and opens
''' its own SqlConnection. It sends "Set DateFormat dmy", does its work, and returns either a JSON
''' string, "ok", or a text starting with "(Error)", which the client can test for. Failures are
''' appended to Log.txt through logkayit. Because the methods are Shared, they use no page-instance
''' state.
''' </summary>
Public Class Kampanya
    Inherits System.Web.UI.Page



    ''' <summary>
    ''' Shared, so one value is held for the whole application domain and seen by every user and
    ''' request, not per session.
    ''' </summary>
    Public Shared DataRefres As Integer = 0 'Datalar sayfada yüklendi mi?
    ''' <summary>
    ''' Shared by all requests and overwritten by every Page_Load, so it always holds the value from
    ''' the most recent load.
    ''' </summary>
    Public Shared versiyon As String = ""

    ''' <summary>
    ''' Reads the file version resource of the assembly file on disk, found through its Location,
    ''' and returns its FileVersion string. If the file carries no version resource, that property
    ''' gives Nothing.
    ''' </summary>
    Function GetVersion() As String
        Dim assembly As System.Reflection.Assembly
        Dim fileVersionInfo As System.Diagnostics.FileVersionInfo
        Dim res As String

        assembly = System.Reflection.Assembly.GetExecutingAssembly
        fileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(assembly.Location)
        res = fileVersionInfo.FileVersion

        Return res
    End Function

    ''' <summary>
    ''' Runs on every request to the page, postbacks included, so the shared versiyon field is
    ''' refreshed each time.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        versiyon = GetVersion()
    End Sub

    ''' <summary>
    ''' Returns every campaign as one summary row per KKOD, serialized as JSON. KAMPANYA keeps one
    ''' row per product line, so a campaign exists only as the set of rows sharing its KKOD.
    ''' </summary>
    <WebMethod()>
    Public Shared Function GetAllData(ByVal data As String) As String
        Dim data2 = ""
        ' Each setting is read from disk separately on every call. A missing key comes back as an
        ' empty string, because ReadINI passes "" as the default.
        Dim sserver = ReadINI("SQL", "server", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim suser = ReadINI("SQL", "user", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim spassword = ReadINI("SQL", "password", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sdatabase = ReadINI("SQL", "database", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sdatabase_logo = ReadINI("SQL", "logodatabase", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sdatabase_logomain = ReadINI("SQL", "logomaindatabase", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sfirmano = ReadINI("SQL", "firmano", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmali = ReadINI("SQL", "sorgufirmali", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmalidönemli = ReadINI("SQL", "sorgufirmalidonemli", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmalidönemliwiev = ReadINI("SQL", "sorgufirmalidonemliwiev", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")

        Dim sqlConnection1 As New SqlConnection
        Dim sqlcom As New SqlCommand
        Dim reader As SqlDataReader
        Try
            ' The connection string is built directly from the ini values, so the server, database
            ' and login can change without recompiling.
            sqlConnection1.ConnectionString = "Server=" & sserver & ";Database=" & sdatabase & ";User ID=" & suser & ";Password=" & spassword

            sqlConnection1.Open()
            ' The dmy setting lasts for the session on this connection. It makes SQL Server read
            ' ambiguous date strings, such as the "dd.MM.yyyy HH:mm" values written by
            ' KampanyaKaydet, as day-month-year.
            If sqlConnection1.State = ConnectionState.Open Then
                sqlcom.Connection = sqlConnection1
                sqlcom.CommandText = "Set DateFormat dmy"
                sqlcom.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
            End If

            ' These defaults of "0" remain only when AYAR has no row with the matching TIP.
            Dim oncelik As String = "0"
            Dim siralama As String = "0"
            Dim tsiralama As String = "0"

            'Sql server ayar dosyasından verileri çek
            sqlcom.Connection = sqlConnection1
            ' AYAR is a key/value table. If several rows share a TIP, the row read last wins,
            ' because each match overwrites the variable.
            sqlcom.CommandText = "SELECT TIP,VALUE FROM " & sdatabase & "..AYAR;"
            reader = sqlcom.ExecuteReader()
            While reader.Read()
                If reader("TIP").ToString() = "oncelik" Then
                    oncelik = reader("VALUE").ToString()
                End If
                If reader("TIP").ToString() = "siralama" Then
                    siralama = reader("VALUE").ToString()
                End If
                If reader("TIP").ToString() = "tsiralama" Then
                    tsiralama = reader("VALUE").ToString()
                End If
            End While
            ' The reader must be closed before the adapter runs its query on the same connection.
            ' A connection allows only one open reader unless multiple active result sets are
            ' enabled.
            reader.Close()

            Dim ds As New DataSet
            ' KampanyaKaydet copies the header columns onto every detail row, so MAX over each
            ' KKOD group returns that shared header value and collapses a campaign's lines into
            ' one row. CONVERT style 104 renders dates as dd.mm.yyyy. MAXMIKTAR is per line, so
            ' the largest line value is reported.
            sqlcom.CommandText = "Select MAX(KKOD) As KKOD,
                                        MAX(KACK) As KACK, 
                                        MAX(KTURU) As KTURU, 
                                        CONVERT(varchar,MAX(BASTAR),104) AS BASTAR, 
                                        CONVERT(varchar,MAX(BITTAR),104) AS BITTAR, 
                                        MAX(GUN) As GUN, 
                                        MAX(ALTUTAR) As ALTUTAR, 
                                        MAX(INDTUTAR) As INDTUTAR, 
                                        MAX(INDORN) As INDORN, 
                                        MAX(INDTURU) As INDTURU, 
                                        MAX(MAXMIKTAR) As MAXMIKTAR, 
                                        MAX(AKTIF) As AKTIF 
                                        FROM KAMPANYA GROUP BY KKOD ORDER BY KKOD ASC"
            ' The adapter builds its own command from the text and the connection. Because the
            ' connection is already open, Fill leaves it open afterwards.
            Dim da As New SqlDataAdapter(sqlcom.CommandText, sqlConnection1)
            da.Fill(ds)
            ' Json.NET writes a DataSet as an object with one property per table, here "Table",
            ' each holding an array of row objects keyed by column name.
            Dim json As String = JsonConvert.SerializeObject(ds)
            data2 = json
        Catch ex As SqlException
            logkayit("(Error) GetAllData: " & Err.GetException().StackTrace.ToString() & Environment.NewLine & ex.StackTrace.ToString())
            data2 = "(Error) GetAllData: " & Err.GetException().StackTrace.ToString()
        End Try

        ' Close sits in its own Try so it runs after both success and a handled error, and any
        ' failure while closing is ignored.
        Try
            sqlConnection1.Close()
        Catch ex As Exception
        End Try
        Return data2
    End Function

    ''' <summary>
    ''' Loads one campaign for editing and returns two tables. "Table" is a single header row whose
    ''' dates use CONVERT style 23 (yyyy-mm-dd), the form a date input expects. "Table1" holds all
    ''' of the campaign's detail rows, each with a PBARKOD barcode looked up for its PSTREF item.
    ''' </summary>
    <WebMethod()>
    Public Shared Function GetEditData(ByVal data As String) As String
        Dim data2 = ""
        Dim sserver = ReadINI("SQL", "server", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim suser = ReadINI("SQL", "user", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim spassword = ReadINI("SQL", "password", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sdatabase = ReadINI("SQL", "database", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sdatabase_logo = ReadINI("SQL", "logodatabase", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sdatabase_logomain = ReadINI("SQL", "logomaindatabase", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sfirmano = ReadINI("SQL", "firmano", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmali = ReadINI("SQL", "sorgufirmali", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmalidönemli = ReadINI("SQL", "sorgufirmalidonemli", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmalidönemliwiev = ReadINI("SQL", "sorgufirmalidonemliwiev", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")

        Dim sqlConnection1 As New SqlConnection
        Dim sqlcom As New SqlCommand
        Dim reader As SqlDataReader
        Try
            sqlConnection1.ConnectionString = "Server=" & sserver & ";Database=" & sdatabase & ";User ID=" & suser & ";Password=" & spassword

            sqlConnection1.Open()
            If sqlConnection1.State = ConnectionState.Open Then
                sqlcom.Connection = sqlConnection1
                sqlcom.CommandText = "Set DateFormat dmy"
                sqlcom.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
            End If

            ' Takes the text between the first and second "<KKOD>" markers. For example,
            ' "<KKOD>K01<KKOD>" gives "K01". With no marker, Split returns one element, index 1
            ' throws, and the Catch returns the error text.
            Dim KKOD As String = Split(data, "<KKOD>")(1)

            Dim ds As New DataSet
            ' The two statements run as one batch, so Fill produces two tables. TOP 1 can take any
            ' of the campaign's rows because the header columns are the same on each. PBARKOD is
            ' the first barcode with TYP=0 and LINENR=1 in the firm's _UNITBARCODE table in the
            ' database named by logodatabase, or '' when none exists.
            sqlcom.CommandText = "Select TOP 1 KKOD,KACK,KTURU, CONVERT(varchar,BASTAR,23) AS BASTAR,CONVERT(varchar,BITTAR,23) AS BITTAR,GUN,ALTUTAR,INDTUTAR,INDORN,INDTURU,CARITIP,AKTIF FROM KAMPANYA WHERE KKOD =@KKOD;
                                Select DET.*,
                                PBARKOD=ISNULL((SELECT TOP 1 BARCODE FROM " & sdatabase_logo & ".." & sorgufirmali & "_UNITBARCODE WHERE ITEMREF=DET.PSTREF AND TYP=0 AND LINENR=1),'') 
                                FROM KAMPANYA DET WHERE KKOD =@KKOD"
            sqlcom.Parameters.Clear()
            sqlcom.Parameters.AddWithValue("@KKOD", KKOD)
            ' Passing the command object itself, rather than its text, makes the adapter use the
            ' @KKOD parameter and the open connection.
            Dim da As New SqlDataAdapter(sqlcom)
            da.Fill(ds)
            Dim json As String = JsonConvert.SerializeObject(ds)
            data2 = json
        Catch ex As Exception
            logkayit("(Error) GetAllData: " & Err.GetException().StackTrace.ToString() & Environment.NewLine & ex.StackTrace.ToString())
            data2 = "(Error) GetAllData: " & Err.GetException().StackTrace.ToString()
        End Try

        Try
            sqlConnection1.Close()
        Catch ex As Exception
        End Try
        Return data2
    End Function

    ''' <summary>
    ''' Deletes a whole campaign, meaning every KAMPANYA row with the given KKOD. The data argument
    ''' uses the same "&lt;KKOD&gt;" marker format as GetEditData.
    ''' </summary>
    <WebMethod()>
    Public Shared Function Kayit_sil(ByVal data As String) As String
        Dim data2 = ""
        Dim sserver As String = ReadINI("SQL", "server", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim suser As String = ReadINI("SQL", "user", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim spassword As String = ReadINI("SQL", "password", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sdatabase As String = ReadINI("SQL", "database", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sdatabase_logo As String = ReadINI("SQL", "logodatabase", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sdatabase_logomain As String = ReadINI("SQL", "logomaindatabase", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sfirmano As String = ReadINI("SQL", "firmano", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmali As String = ReadINI("SQL", "sorgufirmali", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmalidönemli As String = ReadINI("SQL", "sorgufirmalidonemli", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmalidönemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")

        Dim sqlConnection1 As New SqlConnection
        Dim sqlcom As New SqlCommand
        Dim reader As SqlDataReader
        Try
            sqlConnection1.ConnectionString = "Server=" & sserver & ";Database=" & sdatabase & ";User ID=" & suser & ";Password=" & spassword

            sqlConnection1.Open()
            If sqlConnection1.State = ConnectionState.Open Then
                sqlcom.Connection = sqlConnection1
                sqlcom.CommandText = "Set DateFormat dmy"
                sqlcom.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
            End If

            Dim KKOD As String = Split(data, "<KKOD>")(1)
            sqlcom.Connection = sqlConnection1
            ' Returns "ok" even when no row matched, since the affected-row count is not checked.
            sqlcom.CommandText = "DELETE FROM " & sdatabase & "..KAMPANYA WHERE KKOD=@KKOD"
            sqlcom.Parameters.Clear()
            sqlcom.Parameters.AddWithValue("@KKOD", KKOD)
            sqlcom.ExecuteNonQuery()

            data2 = "ok"
        Catch
            logkayit("(Error): " & Err.Description)
            data2 = "(Error): " & Err.Description
        End Try

        Try
            sqlConnection1.Close()
        Catch ex As Exception
        End Try
        Return data2
    End Function

    ''' <summary>
    ''' Deletes the product lines of one campaign whose STREF matches. If a campaign has several
    ''' rows with that STREF, all of them go. Deleting its last row removes the campaign from
    ''' GetAllData entirely.
    ''' </summary>
    <WebMethod()>
    Public Shared Function Satirsil(ByVal data As String) As String
        Dim data2 = ""
        Dim sserver As String = ReadINI("SQL", "server", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim suser As String = ReadINI("SQL", "user", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim spassword As String = ReadINI("SQL", "password", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sdatabase As String = ReadINI("SQL", "database", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sdatabase_logo As String = ReadINI("SQL", "logodatabase", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sdatabase_logomain As String = ReadINI("SQL", "logomaindatabase", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sfirmano As String = ReadINI("SQL", "firmano", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmali As String = ReadINI("SQL", "sorgufirmali", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmalidönemli As String = ReadINI("SQL", "sorgufirmalidonemli", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmalidönemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")

        Dim sqlConnection1 As New SqlConnection
        Dim sqlcom As New SqlCommand
        Dim reader As SqlDataReader
        Try
            sqlConnection1.ConnectionString = "Server=" & sserver & ";Database=" & sdatabase & ";User ID=" & suser & ";Password=" & spassword

            sqlConnection1.Open()
            If sqlConnection1.State = ConnectionState.Open Then
                sqlcom.Connection = sqlConnection1
                sqlcom.CommandText = "Set DateFormat dmy"
                sqlcom.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
            End If

            ' Both markers must be present. For example, "<KKOD>K01<KKOD><STREF>15<STREF>" splits
            ' to KKOD "K01" and STREF "15". A missing marker throws and ends in the error branch.
            Dim KKOD As String = Split(data, "<KKOD>")(1)
            Dim STREF As String = Split(data, "<STREF>")(1)

            sqlcom.Connection = sqlConnection1
            sqlcom.CommandText = "DELETE FROM " & sdatabase & "..KAMPANYA WHERE KKOD=@KKOD AND STREF=@STREF"
            sqlcom.Parameters.Clear()
            sqlcom.Parameters.AddWithValue("@KKOD", KKOD)
            sqlcom.Parameters.AddWithValue("@STREF", STREF)
            sqlcom.ExecuteNonQuery()

            data2 = "ok"
        Catch
            logkayit("(Error): " & Err.Description)
            data2 = "(Error): " & Err.Description
        End Try

        Try
            sqlConnection1.Close()
        Catch ex As Exception
        End Try
        Return data2
    End Function

    ''' <summary>
    ''' Saves a whole campaign from JSON shaped as
    ''' {"data":[{"FisBaslik_Data":[header],"FisDetay_Data":[line,...]}]}. For each data element, it
    ''' deletes the campaign's existing rows and inserts one row per detail line, with the header
    ''' fields repeated on each row. All of this runs in one transaction that is committed only at
    ''' the end.
    ''' </summary>
    <WebMethod()>
    Public Shared Function KampanyaKaydet(ByVal data As String) As String
        Dim data2 = ""
        Dim sserver As String = ReadINI("SQL", "server", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim suser As String = ReadINI("SQL", "user", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim spassword As String = ReadINI("SQL", "password", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sdatabase As String = ReadINI("SQL", "database", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sdatabase_logo As String = ReadINI("SQL", "logodatabase", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sdatabase_logomain As String = ReadINI("SQL", "logomaindatabase", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sfirmano As String = ReadINI("SQL", "firmano", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmali As String = ReadINI("SQL", "sorgufirmali", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmalidönemli As String = ReadINI("SQL", "sorgufirmalidonemli", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmalidönemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")

        Dim sqlConnection1 As New SqlConnection
        Dim sqlcom As New SqlCommand
        Dim reader As SqlDataReader
        Try
            sqlConnection1.ConnectionString = "Server=" & sserver & ";Database=" & sdatabase & ";User ID=" & suser & ";Password=" & spassword

            sqlConnection1.Open()
            If sqlConnection1.State = ConnectionState.Open Then
                sqlcom.Connection = sqlConnection1
                sqlcom.CommandText = "Set DateFormat dmy"
                sqlcom.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
            End If

            Dim KKOD As String = ""
            Dim KTURU As String = ""
            Dim KACK As String = ""
            Dim BASTAR As String = ""
            Dim BITTAR As String = ""
            Dim GUN As String = ""
            Dim ALTUTAR As String = ""
            Dim INDTUTAR As String = ""
            Dim INDORN As String = ""
            Dim INDTURU As String = ""
            Dim CARITIP As String = ""
            Dim AKTIF As String = ""
            ' Every incoming save payload is appended to Log.txt before parsing.
            logkayit(data)

            Dim dataObject As JObject = JObject.Parse(data)
            ' Commands on a connection with a pending transaction must carry that transaction.
            ' Since sqlcom is reused for every delete and insert, all of them run inside it. If an
            ' exception skips Commit, closing the connection rolls the pending work back.
            sqlcom.Transaction = sqlConnection1.BeginTransaction()

            ' Each element is serialized and parsed again into a JObject so its sections can be
            ' indexed by property name.
            For Each item1 As JToken In dataObject("data")
                Dim dataObjectdata As JObject = JObject.Parse(JsonConvert.SerializeObject(item1))

                ' When a header array holds several objects, the last one wins. If it is empty,
                ' the variables keep the values from the previous data element, or "" for the
                ' first element.
                For Each item2 As JObject In dataObjectdata("FisBaslik_Data")
                    ' A property missing from the header converts to Nothing. The If(…, "") calls
                    ' at the parameters then substitute an empty string.
                    KKOD = item2("KKOD")
                    KTURU = item2("KTURU")
                    KACK = item2("KACK")
                    ' DateTime.Parse uses the server's current culture. The stored text keeps only
                    ' the day, month and year from the input and appends the current hour and
                    ' minute. For example, day 5 and month 3 become "05.03." followed by the
                    ' four-digit year and a time such as " 14:07". Under dmy, SQL Server reads
                    ' this back as day-month.
                    Dim BASTAR_DATA As DateTime = DateTime.Parse(item2("BASTAR").ToString)
                    BASTAR = BASTAR_DATA.Day.ToString("00") & "." & BASTAR_DATA.Month.ToString("00") & "." & BASTAR_DATA.Year & " " & Now.Hour.ToString("00") & ":" & Now.Minute.ToString("00")
                    Dim BITTAR_DATA As DateTime = DateTime.Parse(item2("BITTAR").ToString)
                    BITTAR = BITTAR_DATA.Day.ToString("00") & "." & BITTAR_DATA.Month.ToString("00") & "." & BITTAR_DATA.Year & " " & Now.Hour.ToString("00") & ":" & Now.Minute.ToString("00")
                    GUN = item2("GUN")
                    ALTUTAR = item2("ALTUTAR")
                    INDTUTAR = item2("INDTUTAR")
                    INDORN = item2("INDORN")
                    INDTURU = item2("INDTURU")
                    CARITIP = item2("CARITIP")
                    AKTIF = item2("AKTIF")
                Next

                sqlcom.Connection = sqlConnection1
                ' Deleting the old rows first turns an edit into delete-plus-reinsert, so lines
                ' removed on the client disappear. Inside the transaction, a failed insert
                ' restores the old rows on rollback.
                sqlcom.CommandText = "DELETE FROM " & sdatabase & "..KAMPANYA WHERE KKOD=@KKOD"
                sqlcom.Parameters.Clear()
                sqlcom.Parameters.AddWithValue("@KKOD", If(KKOD, ""))
                sqlcom.ExecuteNonQuery()

                ' Each detail object becomes one row. The INSERT has no column list, so its 46
                ' values must match the table's column order exactly. @KKOD appears twice, at the
                ' first and thirty-fourth positions, and the single parameter supplies both.
                ' Without a database prefix, the insert targets the connection's default database,
                ' which is the ini "database" value.
                For Each item2 As Object In dataObjectdata("FisDetay_Data")
                    sqlcom.Connection = sqlConnection1
                    sqlcom.CommandText = "INSERT INTO KAMPANYA VALUES(@KKOD,@KACK,@KTURU,@BASTAR,@BITTAR,@GUN,@ALTUTAR,@INDTUTAR,@INDORN,@INDTURU,@CARITIP,@STREF,@STKOD,@STACK,@BSETREF,@BREF,@BIRIM,@MIKTAR,@KDV,@SATFIYAT,@FIYAT,@IND,@PSTREF,@PSTKOD,@PSTACK,@PBSETREF,@PBREF,@PBIRIM,@PMIKTAR,@PKDV,@PSATFIYAT,@PFIYAT,@PIND,@KKOD,@PUAN,@PTUTAR,@TARIH1,@TARIH2,@TARIH3,@TARIH4,@MAXMIKTAR,@AKTIF,@SATEKLE,@FIYATTIP,@PFIYATTIP,@PMAXMIKTAR)"
                    sqlcom.Parameters.Clear()
                    sqlcom.Parameters.AddWithValue("@KKOD", If(KKOD, ""))
                    sqlcom.Parameters.AddWithValue("@KACK", If(KACK, ""))
                    sqlcom.Parameters.AddWithValue("@KTURU", If(KTURU, ""))
                    sqlcom.Parameters.AddWithValue("@BASTAR", If(BASTAR, ""))
                    sqlcom.Parameters.AddWithValue("@BITTAR", If(BITTAR, ""))
                    sqlcom.Parameters.AddWithValue("@GUN", If(GUN, ""))
                    sqlcom.Parameters.AddWithValue("@ALTUTAR", If(ALTUTAR, ""))
                    sqlcom.Parameters.AddWithValue("@INDTUTAR", If(INDTUTAR, ""))
                    sqlcom.Parameters.AddWithValue("@INDORN", If(INDORN, ""))
                    sqlcom.Parameters.AddWithValue("@INDTURU", If(INDTURU, ""))
                    sqlcom.Parameters.AddWithValue("@CARITIP", If(CARITIP, ""))
                    ' Each detail field is read with ToString, so a property missing from a line
                    ' throws. That aborts the whole save and leaves the earlier rows in place
                    ' after rollback.
                    sqlcom.Parameters.AddWithValue("@STREF", item2("STREF").ToString())
                    ' Only carriage-return-plus-line-feed pairs are removed from codes and names.
                    ' A lone line feed stays.
                    sqlcom.Parameters.AddWithValue("@STKOD", item2("STKOD").ToString().Replace(vbCrLf, ""))
                    sqlcom.Parameters.AddWithValue("@STACK", item2("STACK").ToString().Replace(vbCrLf, ""))
                    sqlcom.Parameters.AddWithValue("@BSETREF", item2("BSETREF").ToString())
                    sqlcom.Parameters.AddWithValue("@BREF", item2("BREF").ToString())
                    sqlcom.Parameters.AddWithValue("@BIRIM", item2("BIRIM").ToString())
                    ' Numeric fields pass through rakamvn so that a comma-decimal entry such as
                    ' "12,5" reaches SQL Server as "12.5". They are sent as strings and converted
                    ' to the column type by the server.
                    sqlcom.Parameters.AddWithValue("@MIKTAR", rakamvn(item2("MIKTAR").ToString()))
                    sqlcom.Parameters.AddWithValue("@KDV", rakamvn(item2("KDV").ToString()))
                    sqlcom.Parameters.AddWithValue("@SATFIYAT", rakamvn(item2("SATFIYAT").ToString()))
                    sqlcom.Parameters.AddWithValue("@FIYAT", rakamvn(item2("FIYAT").ToString()))
                    sqlcom.Parameters.AddWithValue("@IND", rakamvn(item2("IND").ToString()))
                    sqlcom.Parameters.AddWithValue("@PSTREF", item2("PSTREF").ToString())
                    sqlcom.Parameters.AddWithValue("@PSTKOD", item2("PSTKOD").ToString().Replace(vbCrLf, ""))
                    sqlcom.Parameters.AddWithValue("@PSTACK", item2("PSTACK").ToString().Replace(vbCrLf, ""))
                    sqlcom.Parameters.AddWithValue("@PBSETREF", item2("PBSETREF").ToString())
                    sqlcom.Parameters.AddWithValue("@PBREF", item2("PBREF").ToString())
                    sqlcom.Parameters.AddWithValue("@PBIRIM", item2("PBIRIM").ToString())
                    sqlcom.Parameters.AddWithValue("@PMIKTAR", rakamvn(item2("PMIKTAR").ToString()))
                    sqlcom.Parameters.AddWithValue("@PKDV", rakamvn(item2("PKDV").ToString()))
                    sqlcom.Parameters.AddWithValue("@PSATFIYAT", rakamvn(item2("PSATFIYAT").ToString()))
                    sqlcom.Parameters.AddWithValue("@PFIYAT", rakamvn(item2("PFIYAT").ToString()))
                    sqlcom.Parameters.AddWithValue("@PIND", rakamvn(item2("PIND").ToString()))
                    sqlcom.Parameters.AddWithValue("@PUAN", rakamvn(item2("PUAN").ToString()))
                    sqlcom.Parameters.AddWithValue("@PTUTAR", rakamvn(item2("PTUTAR").ToString()))
                    ' CStr of a date-only value formats it with the server's current culture. The
                    ' string is then converted by SQL Server under the session's dmy setting.
                    sqlcom.Parameters.AddWithValue("@TARIH1", CStr(Now.Date))
                    sqlcom.Parameters.AddWithValue("@TARIH2", CStr(Now.Date))
                    sqlcom.Parameters.AddWithValue("@TARIH3", CStr(Now.Date))
                    sqlcom.Parameters.AddWithValue("@TARIH4", CStr(Now.Date))
                    sqlcom.Parameters.AddWithValue("@MAXMIKTAR", rakamvn(item2("MAXMIKTAR").ToString()))
                    sqlcom.Parameters.AddWithValue("@AKTIF", If(AKTIF, ""))
                    sqlcom.Parameters.AddWithValue("@SATEKLE", item2("SATEKLE").ToString())
                    sqlcom.Parameters.AddWithValue("@FIYATTIP", item2("FIYATTIP").ToString())
                    sqlcom.Parameters.AddWithValue("@PFIYATTIP", item2("PFIYATTIP").ToString())
                    sqlcom.Parameters.AddWithValue("@PMAXMIKTAR", rakamvn(item2("PMAXMIKTAR").ToString()))
                    ' Logs the statement text with its placeholders for every line, not the
                    ' parameter values.
                    logkayit(sqlcom.CommandText)
                    sqlcom.ExecuteNonQuery()
                Next
            Next
            ' Commit runs only after every data element and line has been written, so a save is
            ' all or nothing.
            sqlcom.Transaction.Commit()

            data2 = "ok"
        Catch ex As Exception
            logkayit("(Error) GetAllData: " & Err.GetException().StackTrace.ToString() & Environment.NewLine & ex.StackTrace.ToString())
            data2 = "(Error) GetAllData: " & Err.GetException().StackTrace.ToString()
        End Try

        Try
            sqlConnection1.Close()
        Catch ex As Exception
        End Try
        Return data2
    End Function

    ''' <summary>
    ''' Doubles single quotes and removes CR LF pairs so a value can sit inside a T-SQL string
    ''' literal. For example, "a'b" becomes "a''b".
    ''' </summary>
    Public Shared Function sqltirnak(ByVal data As String) As String
        Dim data2 As String = ""
        data2 = Replace(Replace(data, "'", "''"), vbCrLf, "")
        Return data2
    End Function

    ''' <summary>
    ''' Searches the item table in the database named by logodatabase and returns three tables. The
    ''' first holds up to 200 active items with main unit, barcode, stock and price. The second
    ''' lists the warehouses for the ini firmano. The third holds the stock rows of the same
    ''' filtered items. A barcode search takes precedence over a text search.
    ''' </summary>
    <WebMethod()>
    Public Shared Function GetMalzeme(ByVal data As String) As String
        Dim data2 = ""
        Dim sserver = ReadINI("SQL", "server", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim suser = ReadINI("SQL", "user", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim spassword = ReadINI("SQL", "password", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sdatabase = ReadINI("SQL", "database", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sdatabase_logo = ReadINI("SQL", "logodatabase", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sdatabase_logomain = ReadINI("SQL", "logomaindatabase", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sfirmano = ReadINI("SQL", "firmano", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmali = ReadINI("SQL", "sorgufirmali", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmalidönemli = ReadINI("SQL", "sorgufirmalidonemli", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmalidönemliwiev = ReadINI("SQL", "sorgufirmalidonemliwiev", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")

        Dim sqlConnection1 As New SqlConnection
        Dim sqlcom As New SqlCommand
        Dim reader As SqlDataReader
        Try
            sqlConnection1.ConnectionString = "Server=" & sserver & ";Database=" & sdatabase & ";User ID=" & suser & ";Password=" & spassword

            sqlConnection1.Open()
            If sqlConnection1.State = ConnectionState.Open Then
                sqlcom.Connection = sqlConnection1
                sqlcom.CommandText = "Set DateFormat dmy"
                sqlcom.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
            End If

            ' Unlike in GetAllData, these AYAR values are used later: they fill the PRIORITY and
            ' ORDERNR filters of the price subquery.
            Dim oncelik As String = "0"
            Dim siralama As String = "0"
            Dim tsiralama As String = "0"

            'Sql server ayar dosyasından verileri çek
            sqlcom.Connection = sqlConnection1
            sqlcom.CommandText = "SELECT TIP,VALUE FROM " & sdatabase & "..AYAR;"
            reader = sqlcom.ExecuteReader()
            While reader.Read()
                If reader("TIP").ToString() = "oncelik" Then
                    oncelik = reader("VALUE").ToString()
                End If
                If reader("TIP").ToString() = "siralama" Then
                    siralama = reader("VALUE").ToString()
                End If
                If reader("TIP").ToString() = "tsiralama" Then
                    tsiralama = reader("VALUE").ToString()
                End If
            End While
            reader.Close()

            Dim ds As New DataSet

            Dim wstr As String = ""
            Dim whereleme_txt As String = ""
            Dim whereleme_txt2 As String = ""
            ' The data text must contain both the "<barkodamatex_val>" and "<Malzemearamatex_val>"
            ' markers, even when empty. If either is missing, the index throws and the bare Catch
            ' returns an error.
            whereleme_txt = Split(data, "<barkodamatex_val>")(1)
            whereleme_txt2 = Split(data, "<Malzemearamatex_val>")(1)

            Dim aranacak As String = ""
            Dim aramadeger As String = ""
            ' The barcode filter keeps the item whose LOGICALREF equals the first ITEMREF holding
            ' that barcode. If no barcode matches, the subquery gives NULL and no item matches.
            If whereleme_txt <> "" Then
                wstr = wstr & " AND ITEM.LOGICALREF =(SELECT TOP 1 ITEMREF FROM " & sdatabase_logo & ".." & sorgufirmali & "_UNITBARCODE WHERE BARCODE=@BARKOD)"
            ElseIf whereleme_txt2 <> "" Then
                Dim arananacak As String() = {}
                Dim aranacak2 As String = ""
                ' Spaces become wildcards only when the text already contains "*". The pieces are
                ' then joined into one LIKE pattern. For example, "ab*cd" gives pieces "ab" and
                ' "cd" and the pattern "%ab%cd%", which matches text with "ab" followed somewhere
                ' later by "cd".
                If InStr(whereleme_txt2, "*") > 0 Then
                    whereleme_txt2 = whereleme_txt2.Replace(" ", "*")
                    arananacak = whereleme_txt2.ToString().Split("*")
                    ' aranacak is still empty at this point, so only the second If applies, and
                    ' the clause starts as " AND (ITEM.#COLUMN# LIKE @ARAMA".
                    If aranacak <> "" Then
                        aranacak = aranacak + " OR ITEM.#COLUMN# LIKE @ARAMA"
                    End If
                    If aranacak = "" Then
                        aranacak = aranacak + " AND (ITEM.#COLUMN# LIKE @ARAMA"
                    End If
                    For Each item As String In arananacak
                        If aranacak2 = "" Then
                            aranacak2 = aranacak2 + "%" + item + "%"
                        Else
                            aranacak2 = aranacak2 + item + "%"
                        End If
                    Next
                    aramadeger = aranacak2
                Else
                    If aranacak <> "" Then
                        aranacak = aranacak + " OR ITEM.#COLUMN# LIKE @ARAMA"
                    End If
                    If aranacak = "" Then
                        aranacak = aranacak + " AND (ITEM.#COLUMN# LIKE @ARAMA"
                    End If
                    ' Without "*", the trimmed text is matched as one contiguous substring. For
                    ' example, " ab cd " gives "%ab cd%".
                    aramadeger = "%" & Trim(whereleme_txt2) & "%"
                End If
                If aranacak <> "" Then
                    aranacak = aranacak + ")"
                End If

                ' Builds the NAME clause without its closing parenthesis, then appends the CODE
                ' clause with "AND (" turned into "OR ". The result is " AND (ITEM.NAME LIKE
                ' @ARAMA OR ITEM.CODE LIKE @ARAMA)", with one @ARAMA serving both columns. When
                ' both search fields are empty, wstr stays "" and the first 200 active items are
                ' returned unfiltered.
                wstr = aranacak.Replace("#COLUMN#", "NAME").TrimEnd(")"c) + aranacak.Replace("#COLUMN#", "CODE").Replace("AND (", "OR ")
            End If

            sqlcom.Connection = sqlConnection1
            ' Table names are formed from the ini prefixes. FSTOK takes the first ONHAND row for
            ' the item. BREF and BIRIM come from the unit-set line flagged MAINUNIT='1'. FIYAT is
            ' the first matching price for that main unit, with PTYPE '2' and the AYAR priority
            ' and order number, or 0 when none exists. wstr appears in both the first and third
            ' statements, so both use the same filter and parameters.
            sqlcom.CommandText = "SELECT TOP 200 
                                ITEM.LOGICALREF AS REF,
                                ITEM.CODE AS MKOD,
                                ITEM.NAME AS MACK,
                                ITEM.NAME3 AS MACK2,
                                ITEM.SELLPRVAT AS KDV,
                                ITEM.UNITSETREF AS BSETREF,
                                BARKOD=ISNULL((SELECT TOP 1 BARCODE FROM " & sdatabase_logo & ".." & sorgufirmali & "_UNITBARCODE WHERE ITEMREF=ITEM.LOGICALREF AND TYP=0 AND LINENR=1),''),
                                BREF=(SELECT TOP 1 LOGICALREF FROM " & sdatabase_logo & ".." & sorgufirmali & "_UNITSETL WHERE UNITSETREF = ITEM.UNITSETREF AND MAINUNIT='1'),
                                BIRIM=(SELECT TOP 1 NAME FROM " & sdatabase_logo & ".." & sorgufirmali & "_UNITSETL WHERE UNITSETREF = ITEM.UNITSETREF AND MAINUNIT='1'),
                                FSTOK=(SELECT TOP 1 ISNULL(ONHAND,0) AS FILITOPLAM FROM " & sdatabase_logo & ".." & sorgufirmalidönemliwiev & "_GNTOTST TOPLAM WHERE STOCKREF=ITEM.LOGICALREF),
                                FIYAT=ISNULL((SELECT TOP 1 ISNULL(PSATPRC.PRICE,0) AS PSATPRCPRICE FROM " & sdatabase_logo & ".." & sorgufirmali & "_PRCLIST PSATPRC WHERE PSATPRC.CARDREF= ITEM.LOGICALREF AND PSATPRC.PTYPE ='2' AND PSATPRC.ACTIVE = 0 AND PSATPRC.PRIORITY = '" & oncelik & "' AND PSATPRC.ORDERNR = '" & siralama & "' AND PSATPRC.UOMREF =(SELECT TOP 1 LOGICALREF FROM " & sdatabase_logo & ".." & sorgufirmali & "_UNITSETL WHERE UNITSETREF = ITEM.UNITSETREF AND MAINUNIT='1')),0) 
                                FROM " & sdatabase_logo & ".." & sorgufirmali & "_ITEMS ITEM  WHERE ITEM.ACTIVE='0' AND ITEM.CARDTYPE<>'22' " & wstr & ";
                                
            SELECT NR,NAME FROM " & sdatabase_logo & "..L_CAPIWHOUSE WHERE FIRMNR = '" & sfirmano & "';

            SELECT ISNULL(ONHAND, 0) AS ONHAND,STOCKREF,INVENNO 
            FROM " & sdatabase_logo & ".." & sorgufirmalidönemliwiev & "_GNTOTST GNTOT WHERE STOCKREF IN(SELECT TOP 200 LOGICALREF FROM " & sdatabase_logo & ".." & sorgufirmali & "_ITEMS ITEM  WHERE ITEM.ACTIVE='0' AND ITEM.CARDTYPE<>'22' " & wstr & ")"
            ' Both parameters are always added, even when the SQL does not reference one of them.
            ' aramadeger is "" in the barcode case.
            sqlcom.Parameters.Clear()
            sqlcom.Parameters.AddWithValue("@BARKOD", whereleme_txt)
            sqlcom.Parameters.AddWithValue("@ARAMA", aramadeger)

            Dim da As New SqlDataAdapter(sqlcom)
            da.Fill(ds)
            Dim json As String = JsonConvert.SerializeObject(ds)
            data2 = json
        Catch
            logkayit("(Error): " & Err.Description)
            data2 = "(Error): " & Err.Description
        End Try

        Try
            sqlConnection1.Close()
        Catch ex As Exception
        End Try
        Return data2
    End Function

    ''' <summary>
    ''' Turns a number typed with Turkish separators into dot-decimal text by counting dots and
    ''' commas, each count being the Split length minus one. With one of each, dots are removed and
    ''' the comma becomes a dot, so "1.986,75" becomes "1986.75". With only one comma, "12,5"
    ''' becomes "12.5". Any other combination, such as "1986.75" or "1.234.567,8", is returned
    ''' unchanged.
    ''' </summary>
    Public Shared Function rakamduzelt(ByVal rakam As String) As String
        Dim rakam2 As String = "0"
        Dim nokta As Integer = 0
        Dim virgul As Integer = 0
        Try
            '1.986,75
            rakam2 = rakam
        Catch
        End Try
        Try
            Dim dizidegisken() As String
            ' A Nothing input makes Split throw. The Catch blocks then leave both counts at 0, so
            ' Nothing is returned unchanged.
            dizidegisken = rakam2.Split(".")
            nokta = dizidegisken.Length - 1
        Catch
            nokta = 0
        End Try
        Try
            Dim dizidegisken() As String
            dizidegisken = rakam2.Split(",")
            virgul = dizidegisken.Length - 1
        Catch
            virgul = 0
        End Try
        Try
            'nokta ve virgul varsa
            If nokta = 1 And virgul = 1 Then
                rakam2 = Replace(rakam2, ".", "")
                rakam2 = Replace(rakam2, ",", ".")
            ElseIf nokta = 0 And virgul = 1 Then
                rakam2 = Replace(rakam2, ",", ".")
            End If
        Catch
            rakam2 = "0"
        End Try
        Return rakam2
    End Function

    ''' <summary>
    ''' Applies the same separator rules as rakamduzelt. For example, "0,18" becomes "0.18" and "5"
    ''' stays "5". KampanyaKaydet uses it for every numeric detail field.
    ''' </summary>
    Public Shared Function rakamvn(ByVal rakam As String) As String
        Dim rakam2 As String = "0"
        Dim nokta As Integer = 0
        Dim virgul As Integer = 0
        Try
            '1.986,75
            rakam2 = rakam
        Catch
        End Try
        Try
            Dim dizidegisken() As String
            dizidegisken = rakam2.Split(".")
            nokta = dizidegisken.Length - 1
        Catch
            nokta = 0
        End Try
        Try
            Dim dizidegisken() As String
            dizidegisken = rakam2.Split(",")
            virgul = dizidegisken.Length - 1
        Catch
            virgul = 0
        End Try
        Try
            'nokta ve virgul varsa
            If nokta = 1 And virgul = 1 Then
                rakam2 = Replace(rakam2, ".", "")
                rakam2 = Replace(rakam2, ",", ".")
            ElseIf nokta = 0 And virgul = 1 Then
                rakam2 = Replace(rakam2, ",", ".")
            End If
        Catch
            rakam2 = "0"
        End Try
        Return rakam2
    End Function

    ''' <summary>
    ''' Reads one key through the Windows GetPrivateProfileString call into a 1024-character buffer
    ''' and returns the buffer text, not the returned length. A missing file, section or key yields
    ''' the "" default, and longer values are cut to fit the buffer.
    ''' </summary>
    Public Shared Function ReadINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iFileName As String)
        Try
            Dim iLen As Integer
            Dim iBuf As New System.Text.StringBuilder(1024)
            Dim iDefault As String = ""
            iLen = GetPrivateProfileString(iSection,
                                           iKeyName,
                                           iDefault,
                                           iBuf,
                                           iBuf.Capacity,
                                           iFileName)
            ReadINI = iBuf.ToString
        Catch ex As Exception
            ReadINI = ""
        End Try
    End Function

    ''' <summary>
    ''' Writes or replaces one key in the given ini file. Any error is swallowed, so the caller gets
    ''' no indication of failure.
    ''' </summary>
    Public Shared Sub WriteINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iNewString As String, ByVal iFileName As String)
        Try
            Dim iStatus As String
            iStatus = WritePrivateProfileString(iSection, iKeyName, iNewString, iFileName)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Appends a blank line and then the message to Log.txt at the application root. It depends on
    ''' HttpContext.Current, so it works only during a request. Any failure, such as a missing
    ''' context or a file held open by a concurrent write, is ignored so that logging never
    ''' interrupts the calling method.
    ''' </summary>
    Public Shared Sub logkayit(ByVal log As String)
        Try
            System.IO.File.AppendAllText(System.Web.HttpContext.Current.Server.MapPath("~") + "\Log.txt", Environment.NewLine & Environment.NewLine & log)
        Catch
        End Try
    End Sub

End Class
