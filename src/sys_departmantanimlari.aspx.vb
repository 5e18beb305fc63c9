Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Runtime.InteropServices
Imports System.IO.Ports

''' <summary>
''' Backs a department settings page through three page methods, and each call reads its connection
''' details from setting.ini at the application root and opens its own SQL Server connection.
''' yukledata returns the AYAR settings, a special-codes table and the DEPARTMAN rows as one JSON
''' DataSet. Kaydet replaces the whole DEPARTMAN table inside one transaction, while KaydetAyar
''' replaces AYAR rows key by key. Failures are appended to Yonetim_Log.txt and returned to the
''' caller as text that starts with an error prefix. The INI, number-cleaning and cipher helpers are
''' Shared, so they can be called from these static methods.
''' </summary>
Public Class sys_departmantanimlari
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Page_Load builds this from the application root by two GetDirectoryName steps and then
    ''' appends \DataServer\. It is an instance field, so it is set per page request, and the Shared
    ''' web methods cannot read it.
    ''' </summary>
    Private dataservispath As String = ""
    Public Shared DataRefres As Integer = 0
    ''' <summary>
    ''' This is Shared, so every request and session sees one value, and each page load rewrites it.
    ''' </summary>
    Public Shared versiyon As String = ""
    ''' <summary>
    ''' Reads the file-version resource of the executing assembly's file on disk, not its assembly
    ''' identity version. The result is Nothing if the file carries no version info.
    ''' </summary>
    Function GetVersion() As String
        Dim myAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim vs As FileVersionInfo = FileVersionInfo.GetVersionInfo(myAssembly.Location)
        Return vs.FileVersion
    End Function
    ''' <summary>
    ''' Has no declared return type, so it returns Object. It reads the key through
    ''' GetPrivateProfileString into a 1024-character buffer with an empty default, so a missing
    ''' file, section or key gives "". Longer values are cut to fit the buffer, and any exception
    ''' also yields "".
    ''' </summary>
    Public Shared Function ReadINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iFileName As String)
        Try
            Dim sRtn As New StringBuilder(1024)
            Dim iLen As Integer
            iLen = GetPrivateProfileString(iSection, iKeyName, "", sRtn, sRtn.Capacity, iFileName)
            Return sRtn.ToString
        Catch ex As Exception
            Return ""
        End Try
    End Function

    'veri yazdırma fonksiyonu
    Public Shared Sub WriteINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iNewString As String, ByVal iFileName As String)
        Try
            ' The write call's result is turned into a string and dropped, and exceptions are
            ' swallowed, so callers get no sign that a write failed.
            Dim x As String = WritePrivateProfileString(iSection, iKeyName, iNewString, iFileName)
        Catch ex As Exception

        End Try
    End Sub
    Public Shared Sub logkayit(ByVal log As String)
        Try
            ' The newline goes before each entry, so the file begins with a blank line and the
            ' last entry has no trailing break. Append failures are ignored so that logging never
            ' interrupts the caller.
            File.AppendAllText(System.Web.HttpContext.Current.Server.MapPath("~") & "\Yonetim_Log.txt", Environment.NewLine & log)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Converts comma-decimal text to dot-decimal text. For example, "1.234,56" loses its dots to
    ''' become "1234,56", and then the comma turns into a dot, giving "1234.56". The cleaned string
    ''' is returned, not a parsed number. It becomes "0" only when the Double conversion throws, as
    ''' with "abc", or yields NaN or Infinity.
    ''' </summary>
    Public Shared Function rakamvn(ByVal rakam As String) As String
        Dim sonrakam As String = "0"
        Try
            sonrakam = rakam
        Catch : End Try

        Try
            sonrakam = Replace(sonrakam, ".", "")
            sonrakam = Replace(sonrakam, ",", ".")
        Catch : sonrakam = "0" : End Try
        Try
            If Double.IsNaN(CType(sonrakam, Double)) Or Double.IsInfinity(CType(sonrakam, Double)) Then
                sonrakam = "0"
            End If
        Catch ex As Exception
            sonrakam = "0"
        End Try


        Return sonrakam
    End Function
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        versiyon = GetVersion()
        Dim pt As String = System.Web.HttpContext.Current.Server.MapPath("~")
        ' Each GetDirectoryName call drops the last path segment, so the DataServer folder is
        ' looked for above the web root, not inside it.
        Dim alt As String = System.IO.Path.GetDirectoryName(pt)
        Dim alt2 As String = System.IO.Path.GetDirectoryName(alt)
        dataservispath = alt2 + "\DataServer\"
    End Sub

    <WebMethod()>
    Public Shared Function yukledata() As String
        Dim baglanti As SqlConnection = New SqlConnection
        Dim komutcum1 As SqlCommand = New SqlCommand
        Dim AdoReader As SqlDataReader
        Dim sonuc As String = ""
        ' setting.ini is re-read for every key on every call, so edits take effect on the next
        ' request without a restart.
        Dim server As String = ReadINI("SQL", "server", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim user As String = ReadINI("SQL", "user", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim password As String = ReadINI("SQL", "password", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim database As String = ReadINI("SQL", "database", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim logodatabase As String = ReadINI("SQL", "logodatabase", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim logomaindatabase As String = ReadINI("SQL", "logomaindatabase", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim firmano As String = ReadINI("SQL", "firmano", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmali As String = ReadINI("SQL", "sorgufirmali", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmalidonemli As String = ReadINI("SQL", "sorgufirmalidonemli", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmalidonemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim serverport As String = ReadINI("VelmerixServis", "ServerPort", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim firma As String = ReadINI("SQL", "firma", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim donem As String = ReadINI("SQL", "donem", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim Mydataset As DataSet = New DataSet
        Try
            ' No database is named here, so every statement must qualify its tables as
            ' database..TABLE or switch with USE.
            baglanti.ConnectionString = "Server=" & server & ";User ID=" & user & ";Password=" & password
            baglanti.Open()
            If baglanti.State = ConnectionState.Open Then

                komutcum1.Connection = baglanti
                ' DATEFORMAT is a session setting. The adapter below runs on this same open
                ' connection, so its queries run under dmy date order.
                komutcum1.CommandText = "Set DateFormat dmy"
                komutcum1.ExecuteNonQuery()
                komutcum1.Connection = baglanti
                ' Three statements run in one batch. Fill maps their result sets, in order, to
                ' tables named Table, Table1 and Table2, so the client depends on this order. The
                ' special-codes table name is built from the logodatabase setting, then the
                ' sorgufirmali prefix followed by _SPECODES.
                komutcum1.CommandText = "SELECT TIP,VALUE FROM " + database + "..AYAR;
                                SELECT SPECODE,CODETYPE,SPECODETYPE,SPETYP1,SPETYP2,SPETYP3,SPETYP4,SPETYP5 FROM " + logodatabase + ".." + sorgufirmali + "_SPECODES;
                                SELECT TURU,GRUPKOD,OZELKOD,OZELKOD2,OZELKOD3,OZELKOD4,OZELKOD5,KDV,DEPNO FROM " + database + "..DEPARTMAN;

                              ;"

                ' The adapter creates its own command from this text on the already open
                ' connection. Fill leaves a connection it did not open still open, so the Close
                ' below is still needed.
                Dim myAdapter1 As New SqlDataAdapter(komutcum1.CommandText, baglanti)
                myAdapter1.Fill(Mydataset)
                myAdapter1.Dispose()
                ' Json.NET writes a DataSet as an object keyed by table name, with each key
                ' holding an array of row objects.
                sonuc = JsonConvert.SerializeObject(Mydataset)
            Else
                sonuc = "(Error): Sql Bağlantı Sorunu"
            End If
        Catch : logkayit("kullaniciyukle: " & Err.GetException.StackTrace) : sonuc = "(Error): " & Err.GetException.StackTrace : End Try
        Try
            baglanti.Close()
        Catch : End Try
        Return sonuc
    End Function

    <WebMethod()>
    Public Shared Function Kaydet(data As String) As String
        Dim baglanti As SqlConnection = New SqlConnection
        Dim komutcum1 As SqlCommand = New SqlCommand
        Dim AdoReader As SqlDataReader
        Dim server As String = ReadINI("SQL", "server", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim user As String = ReadINI("SQL", "user", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim password As String = ReadINI("SQL", "password", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim database As String = ReadINI("SQL", "database", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim logodatabase As String = ReadINI("SQL", "logodatabase", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim firma As String = ReadINI("SQL", "firma", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim donem As String = ReadINI("SQL", "donem", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        ' The raw request body is logged before any work, so it is recorded even when the save
        ' fails.
        logkayit(data)
        Try
            baglanti.ConnectionString = "Server=" & server & ";User ID=" & user & ";Password=" & password
            baglanti.Open()
            If baglanti.State = ConnectionState.Open Then
                komutcum1.Connection = baglanti
                ' The delete and every insert share this transaction, and only the Commit at the
                ' end makes them visible.
                komutcum1.Transaction = baglanti.BeginTransaction()
                ' Empties the whole table first, so the posted array becomes the complete
                ' department list. USE selects the database for the session because the connection
                ' string names none.
                komutcum1.CommandText = "USE " & database & " DELETE FROM DEPARTMAN"
                komutcum1.ExecuteNonQuery()

                ' JSON verisini parse et
                Dim jsonObject As JObject = JObject.Parse(data)
                ' "data" anahtarının altındaki dizi verisini döngüyle işle
                For Each row As JToken In jsonObject("data")
                    komutcum1.Connection = baglanti
                    ' There is no column list, so the nine parameters must follow the table's
                    ' column order exactly.
                    komutcum1.CommandText = "USE " & database & " INSERT INTO DEPARTMAN VALUES(@TURU,@GRUPKOD,@OZELKOD,@OZELKOD2,@OZELKOD3,@OZELKOD4,@OZELKOD5,@KDV,@DEPNO)"
                    ' The command object is reused for every row. Without clearing, the second
                    ' AddWithValue("@TURU") would duplicate a parameter name and the insert would
                    ' fail.
                    komutcum1.Parameters.Clear()
                    ' All values are sent as strings, and SQL Server converts them to the column
                    ' types. If a key is missing, row(...) is Nothing, ToString throws, and the
                    ' whole batch is abandoned.
                    komutcum1.Parameters.AddWithValue("@TURU", row("TURU").ToString)
                    komutcum1.Parameters.AddWithValue("@GRUPKOD", row("GRUPKOD").ToString)
                    komutcum1.Parameters.AddWithValue("@OZELKOD", row("OZELKOD").ToString)
                    komutcum1.Parameters.AddWithValue("@OZELKOD2", row("OZELKOD2").ToString)
                    komutcum1.Parameters.AddWithValue("@OZELKOD3", row("OZELKOD3").ToString)
                    komutcum1.Parameters.AddWithValue("@OZELKOD4", row("OZELKOD4").ToString)
                    komutcum1.Parameters.AddWithValue("@OZELKOD5", row("OZELKOD5").ToString)
                    komutcum1.Parameters.AddWithValue("@KDV", row("KDV").ToString)
                    komutcum1.Parameters.AddWithValue("@DEPNO", row("DEPNO").ToString)
                    komutcum1.ExecuteNonQuery()
                Next
                ' An empty data array still reaches here, so the committed result is an empty
                ' DEPARTMAN table.
                komutcum1.Transaction.Commit()
            End If
        Catch : logkayit("departmanKaydet: " & Err.GetException.StackTrace) : baglanti.Close() : Return "Error: " & Err.GetException.StackTrace : End Try
        Try
            baglanti.Close()
        Catch : End Try

        Return "ok"

    End Function
    <WebMethod()>
    Public Shared Function KaydetAyar(data As String) As String
        Dim baglanti As SqlConnection = New SqlConnection
        Dim komutcum1 As SqlCommand = New SqlCommand
        Dim AdoReader As SqlDataReader
        Dim server As String = ReadINI("SQL", "server", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim user As String = ReadINI("SQL", "user", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim password As String = ReadINI("SQL", "password", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim database As String = ReadINI("SQL", "database", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim logodatabase As String = ReadINI("SQL", "logodatabase", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim firma As String = ReadINI("SQL", "firma", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim donem As String = ReadINI("SQL", "donem", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")

        Try
            baglanti.ConnectionString = "Server=" & server & ";User ID=" & user & ";Password=" & password
            baglanti.Open()
            If baglanti.State = ConnectionState.Open Then
                ' JSON verisini parse et
                Dim jsonObject As JObject = JObject.Parse(data)
                ' "data" anahtarının altındaki dizi verisini döngüyle işle
                For Each row As JToken In jsonObject("data")
                    komutcum1.Connection = baglanti
                    ' Each key is deleted and then re-inserted, which replaces its value without
                    ' touching other keys. If the same TIP appears twice, for example A=1 and then
                    ' A=2, the second pass deletes the first insert, so A ends as 2.
                    komutcum1.CommandText = "USE " & database & " DELETE FROM AYAR WHERE TIP=@TIP"
                    komutcum1.Parameters.Clear()
                    komutcum1.Parameters.AddWithValue("@TIP", row("TIP").ToString)
                    ' No transaction is used here, so if a later row fails, the rows already
                    ' processed stay applied.
                    komutcum1.ExecuteNonQuery()
                    komutcum1.Connection = baglanti
                    komutcum1.CommandText = "USE " & database & " INSERT INTO AYAR VALUES(@TIP,@VALUE)"
                    komutcum1.Parameters.Clear()
                    komutcum1.Parameters.AddWithValue("@TIP", row("TIP").ToString)
                    komutcum1.Parameters.AddWithValue("@VALUE", row("VALUE").ToString)
                    komutcum1.ExecuteNonQuery()
                Next
            End If
        Catch : logkayit("departmanKaydetAyar: " & Err.GetException.StackTrace) : baglanti.Close() : Return "Error: " & Err.GetException.StackTrace : End Try
        Try
            baglanti.Close()
        Catch : End Try

        Return "ok"

    End Function
    ''' <summary>
    ''' Configures zyzt's algorithm, encoding and key on every call, then reads the ciphertext from
    ''' its Content. Empty input and failed encryption both return "", so a caller cannot tell them
    ''' apart.
    ''' </summary>
    Public Shared Function sifrele(ByVal tex As String) As String
        If tex = "" Then Return ""

        Dim ss As String = String.Empty
        Dim ki As String = String.Empty
        Dim anahtar As String = String.Empty


        ss = tex
        anahtar = "ENCRYPTION_KEY_PLACEHOLDER"
        zyzt.EncryptionAlgorithm = zyzt.Algorithm.Rijndael '.Rijndael .Tripledes .survivor .Des
        zyzt.Encoding = zyzt.EncodingType.BASE_64 '.HEXADEC .BASE_64 .ASCII

        zyzt.Key = anahtar
        If (zyzt.EncryptString(ss)) Then
            sifrele = zyzt.Content
        Else
            sifrele = ""
        End If
        ' Runs after the result has been copied out of Content, so the next call starts from a
        ' reset zyzt.
        zyzt.Clear()

    End Function

    ''' <summary>
    ''' Reverses sifrele. Round-tripping works only while the algorithm, encoding and key set here
    ''' match those in sifrele. The input is placed in Content before DecryptString, which leaves
    ''' the plaintext there, and failure returns "".
    ''' </summary>
    Public Shared Function sifrecoz(ByVal tex As String) As String
        If tex = "" Then Return ""

        Dim ss As String = String.Empty
        Dim ki As String = String.Empty
        Dim anahtar As String = String.Empty

        anahtar = "ENCRYPTION_KEY_PLACEHOLDER"
        zyzt.EncryptionAlgorithm = zyzt.Algorithm.Rijndael '.Rijndael .Tripledes .survivor .Des
        zyzt.Encoding = zyzt.EncodingType.BASE_64 '.HEXADEC .BASE_64 .ASCII

        zyzt.Key = anahtar
        zyzt.Content = tex
        If (zyzt.DecryptString()) Then
            sifrecoz = zyzt.Content
        Else
            sifrecoz = ""
        End If
        zyzt.Clear()

    End Function

End Class
