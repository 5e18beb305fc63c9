Imports System.Data.SqlClient
Imports System.Web.Script.Serialization
Imports System.Web.Services
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class sys_kullanicihesaplari
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Filled by Page_Load with the DataServer folder path. The Shared web methods below cannot
    ''' read it, because it is an instance field.
    ''' </summary>
    Private dataservispath As String = ""
    ''' <summary>
    ''' This is Shared, so one value is seen by every request and every page instance in the
    ''' application.
    ''' </summary>
    Public Shared DataRefres As Integer = 0
    ''' <summary>
    ''' Looks up one key in an INI file through the Win32 GetPrivateProfileString call. If the
    ''' section or key is missing, the result is the empty default. The 1024-character buffer caps
    ''' the value length, so longer values come back truncated. Any exception also yields "", so
    ''' callers cannot tell a missing key from a failed read.
    ''' </summary>
    Public Shared Function ReadINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iFileName As String)
        Try
            Dim strBuffer As New System.Text.StringBuilder(1024)
            Dim lngResult As Integer
            Dim strDefaultValue As String
            strDefaultValue = ""
            ' lngResult receives the count of characters copied. Only the buffer contents are
            ' returned.
            lngResult = GetPrivateProfileString(iSection, _
            iKeyName, _
            strDefaultValue, _
            strBuffer, _
            strBuffer.Capacity, _
            iFileName)

            Return strBuffer.ToString
        Catch ex As Exception

            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Writes one key through WritePrivateProfileString. The API result is stored but never
    ''' inspected, and any exception is swallowed, so a failed write passes silently.
    ''' </summary>
    Public Shared Sub WriteINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iNewString As String, ByVal iFileName As String)
        Try
            Dim sReturn As String
            sReturn = WritePrivateProfileString(iSection, iKeyName, iNewString, iFileName)
        Catch

        End Try
    End Sub
    ''' <summary>
    ''' Appends one entry to Yonetim_Log.txt in the application root. The newline is written before
    ''' each entry, so the file starts with an empty line. Any IO failure is ignored so logging
    ''' cannot break the calling web method.
    ''' </summary>
    Public Shared Sub logkayit(ByVal log As String)
        Try
            Dim SpLOG As String = System.Web.HttpContext.Current.Server.MapPath("~") + "\Yonetim_Log.txt"
            IO.File.AppendAllText(SpLOG, Environment.NewLine & log)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Turns a number written with "." as thousands separator and "," as decimal mark into
    ''' dot-decimal text. For example, "1.234,56" becomes "1234.56".
    ''' </summary>
    Public Shared Function rakamvn(rakam As String) As String
        Dim sonuc As String = "0"
        Try
            sonuc = rakam
        Catch
        End Try
        Try
            sonuc = Replace(sonuc, ".", "")
            sonuc = Replace(sonuc, ",", ".")
        Catch
            sonuc = "0"
        End Try
        Try
            ' Passing the String to Double.IsNaN forces a string-to-Double conversion. Text that
            ' cannot convert, such as "" or "abc", throws, and the Catch returns "0". "NaN" or
            ' "Infinity" converts but is also replaced by 0.
            If Double.IsNaN(sonuc) Or Double.IsInfinity(sonuc) Then
                sonuc = 0
            End If
        Catch
            sonuc = "0"
        End Try
        Return sonuc
    End Function
    ''' <summary>
    ''' Shared, so each page load overwrites the one copy seen by all requests.
    ''' </summary>
    Public Shared versiyon As String = ""
    ''' <summary>
    ''' Reads the file version stamped on the executing assembly's file, not the assembly version.
    ''' </summary>
    Function GetVersion() As String
        Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim fvi As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(asm.Location)
        Return fvi.FileVersion
    End Function

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        versiyon = GetVersion()

        ' Two GetDirectoryName calls trim the mapped root. With a trailing separator, C:\web\app\
        ' gives C:\web\app and then C:\web, which yields C:\web\DataServer\.
        Dim mevcutyol = System.Web.HttpContext.Current.Server.MapPath("~")
        Dim mevcutydizin = System.IO.Path.GetDirectoryName(mevcutyol)
        Dim usstdizin = System.IO.Path.GetDirectoryName(mevcutydizin)
        dataservispath = usstdizin + "\DataServer\"
    End Sub

    ''' <summary>
    ''' Returns the user accounts and two lookup lists as one JSON string. The ADO.NET connection is
    ''' opened, read through one reused SqlCommand and closed on every path. Errors come back as
    ''' text starting with "(Error): ", not as an exception.
    ''' </summary>
    <WebMethod()>
    Public Shared Function kullaniciyukle() As String
        Dim baglanti As New SqlConnection
        Dim komut As New SqlCommand
        Dim dr As SqlDataReader
        Dim Sonuc As String = ""

        ' Settings are re-read from setting.ini on every call, so edits take effect without a
        ' restart. Several of these values are read but not used below.
        Dim SQLserver As String = ReadINI("SQL", "server", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim SQLuser As String = ReadINI("SQL", "user", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim SQLpassword As String = ReadINI("SQL", "password", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim SQLdatabase As String = ReadINI("SQL", "database", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim SQLlogodatabase As String = ReadINI("SQL", "logodatabase", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim SQLlogomaindatabase As String = ReadINI("SQL", "logomaindatabase", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim SQLfirmano As String = ReadINI("SQL", "firmano", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim SQLsorgufirmali As String = ReadINI("SQL", "sorgufirmali", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqlsorgufirmalidonemli As String = ReadINI("SQL", "sorgufirmalidonemli", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqlsorgufirmalidonemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim ServerPort As String = ReadINI("VelmerixServis", "ServerPort", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqlfirma As String = ReadINI("SQL", "firma", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqldonem As String = ReadINI("SQL", "donem", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")

        ' Json.NET serializes a DataSet as an object keyed by table name: "Table" holds the users,
        ' "isyeri" the workplaces, "satel" the salespeople. The client depends on these table and
        ' column names.
        Dim ds As New DataSet
        ds.Tables.Add("Table")
        ds.Tables("Table").Columns.Add("ID", GetType(System.String))
        ds.Tables("Table").Columns.Add("ADI", GetType(System.String))
        ds.Tables("Table").Columns.Add("SIFRE", GetType(System.String))
        ds.Tables("Table").Columns.Add("YETKI", GetType(System.String))
        ds.Tables("Table").Columns.Add("IYETKI", GetType(System.String))
        ds.Tables("Table").Columns.Add("ISYERI", GetType(System.String))
        ds.Tables("Table").Columns.Add("SATEL", GetType(System.String))

        ds.Tables.Add("isyeri")
        ds.Tables("isyeri").Columns.Add("NR", GetType(System.String))
        ds.Tables("isyeri").Columns.Add("NAME", GetType(System.String))

        ds.Tables.Add("satel")
        ds.Tables("satel").Columns.Add("CODE", GetType(System.String))
        ds.Tables("satel").Columns.Add("DEFINITION_", GetType(System.String))
        ds.Tables("satel").Columns.Add("LOGICALREF", GetType(System.String))

        Try
            ' No database is named here, so every query addresses its tables as database..table
            ' using the configured names.
            baglanti.ConnectionString = "Server=" & SQLserver & ";User ID=" & SQLuser & ";Password=" & SQLpassword
            baglanti.Open()
            If baglanti.State = ConnectionState.Open Then
                komut.Connection = baglanti
                ' This session setting makes the server read date literals as day-month-year for
                ' the rest of this connection.
                komut.CommandText = "Set DateFormat dmy"
                komut.ExecuteNonQuery()
            Else
                Sonuc = "(Error): Sql Bağlantı Sorunu"
            End If

            komut.Connection = baglanti
            komut.CommandText = "SELECT * FROM " & SQLdatabase & "..KULLANICI"
            dr = komut.ExecuteReader()
            While dr.Read()

                Dim dr2 As DataRow = ds.Tables("Table").NewRow
                dr2("ID") = dr("ID").ToString
                dr2("ADI") = dr("ADI").ToString
                ' SIFRE and YETKI are stored encrypted and decrypted here with sifrecoz. A value
                ' that fails to decrypt becomes "".
                dr2("SIFRE") = sifrecoz(dr("SIFRE").ToString)
                dr2("YETKI") = sifrecoz(dr("YETKI").ToString)
                ' These defaults remain when the user has no matching AYAR row.
                dr2("IYETKI") = "0"
                dr2("ISYERI") = ""
                dr2("SATEL") = dr("SATEL").ToString
                ds.Tables("Table").Rows.Add(dr2)
            End While
            dr.Close()

            ' Per-user settings live in AYAR under the keys "IYETKI_<ID>" and "ISYERI_<ID>"; user
            ' 5, for example, reads IYETKI_5 and ISYERI_5. Two queries run for every user row.
            For i = 0 To ds.Tables("Table").Rows.Count - 1
                komut.Connection = baglanti
                komut.CommandText = "SELECT * FROM " & SQLdatabase & "..AYAR WHERE TIP=@TIP"
                ' komut is reused for every query, so old parameters must be cleared before new
                ' ones are added. Each reader is closed before the next ExecuteReader on the same
                ' connection.
                komut.Parameters.Clear()
                komut.Parameters.AddWithValue("@TIP", "IYETKI_" & ds.Tables("Table").Rows(i)("ID").ToString)
                dr = komut.ExecuteReader()
                While dr.Read()
                    ' If several rows share the key, the last one read wins.
                    ds.Tables("Table").Rows(i)("IYETKI") = dr("VALUE").ToString
                End While
                dr.Close()

                komut.Connection = baglanti
                komut.CommandText = "SELECT * FROM " & SQLdatabase & "..AYAR WHERE TIP=@TIP"
                komut.Parameters.Clear()
                komut.Parameters.AddWithValue("@TIP", "ISYERI_" & ds.Tables("Table").Rows(i)("ID").ToString)
                dr = komut.ExecuteReader()
                While dr.Read()
                    ds.Tables("Table").Rows(i)("ISYERI") = dr("VALUE").ToString
                End While
                dr.Close()
            Next

            komut.Connection = baglanti
            ' Lists the workplaces of the configured firm number, in LOGICALREF order, for the
            ' client to pick from.
            komut.CommandText = "SELECT NR, NAME FROM " & SQLlogomaindatabase & "..L_CAPIDIV Where FIRMNR=@FIRMNR ORDER BY LOGICALREF ASC;"
            komut.Parameters.Clear()
            komut.Parameters.AddWithValue("@FIRMNR", SQLfirmano)
            dr = komut.ExecuteReader()
            While dr.Read()

                Dim dr2 As DataRow = ds.Tables("isyeri").NewRow
                dr2("NR") = dr("NR").ToString
                dr2("NAME") = dr("NAME").ToString
                ds.Tables("isyeri").Rows.Add(dr2)
            End While
            dr.Close()

            komut.Connection = baglanti
            komut.CommandText = "SELECT LOGICALREF, CODE, DEFINITION_  FROM " & SQLlogomaindatabase & "..LG_SLSMAN Where FIRMNR=@FIRMNR ORDER BY LOGICALREF ASC;"
            komut.Parameters.Clear()
            komut.Parameters.AddWithValue("@FIRMNR", SQLfirmano)
            dr = komut.ExecuteReader()
            While dr.Read()

                Dim dr2 As DataRow = ds.Tables("satel").NewRow
                dr2("LOGICALREF") = dr("LOGICALREF").ToString
                dr2("CODE") = dr("CODE").ToString
                dr2("DEFINITION_") = dr("DEFINITION_").ToString
                ds.Tables("satel").Rows.Add(dr2)
            End While
            dr.Close()


            ' Serialization happens only after all four reads succeed. Any failure falls to the
            ' Catch, and no partial data is returned.
            Sonuc = JsonConvert.SerializeObject(ds)

        Catch ex As Exception
            ' The full stack trace is logged and also returned to the caller after the "(Error): "
            ' prefix.
            logkayit("kullaniciyukle: " & Err.GetException.StackTrace)
            Sonuc = "(Error): " & Err.GetException.StackTrace
        End Try
        ' Close runs in its own Try so that a close failure cannot replace the result already
        ' prepared.
        Try
            baglanti.Close()
        Catch

        End Try
        Return Sonuc

    End Function


    ''' <summary>
    ''' Replaces the whole user list with the posted one, which has the form
    ''' {"data":[{ID,ADI,SIFRE,YETKI,SATEL,IYETKI,ISYERI},...]}. All deletes and inserts share one
    ''' transaction, so either every user and setting row is written or none is. Returns "ok" or an
    ''' "Error: " string.
    ''' </summary>
    <WebMethod()>
    Public Shared Function kullaniciKaydet(ByVal data As String) As String
        Dim baglanti As New SqlConnection
        Dim komut As New SqlCommand
        Dim dr As SqlDataReader

        Dim SQLserver As String = ReadINI("SQL", "server", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim SQLuser As String = ReadINI("SQL", "user", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim SQLpassword As String = ReadINI("SQL", "password", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim SQLdatabase As String = ReadINI("SQL", "database", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim SQLlogodatabase As String = ReadINI("SQL", "logodatabase", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim SQLlogomaindatabase As String = ReadINI("SQL", "logomaindatabase", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim SQLfirmano As String = ReadINI("SQL", "firmano", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim SQLsorgufirmali As String = ReadINI("SQL", "sorgufirmali", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqlsorgufirmalidonemli As String = ReadINI("SQL", "sorgufirmalidonemli", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqlsorgufirmalidonemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim ServerPort As String = ReadINI("VelmerixServis", "ServerPort", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqlfirma As String = ReadINI("SQL", "firma", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqldonem As String = ReadINI("SQL", "donem", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")

        Try
            baglanti.ConnectionString = "Server=" & SQLserver & ";User ID=" & SQLuser & ";Password=" & SQLpassword
            baglanti.Open()
            If baglanti.State = ConnectionState.Open Then
                komut.Connection = baglanti
                ' The transaction is attached to the reused command, so every later statement on
                ' komut joins it.
                komut.Transaction = baglanti.BeginTransaction()
                ' Every existing user row is removed first. Users left out of the posted list are
                ' therefore deleted, though their AYAR rows are not touched.
                komut.CommandText = "DELETE FROM  " & SQLdatabase & "..KULLANICI"
                komut.ExecuteNonQuery()

                Dim jobject As JObject = JObject.Parse(data)
                For Each jdata As JToken In jobject("data")
                    komut.Connection = baglanti
                    ' The VALUES list depends on KULLANICI having exactly these five columns in
                    ' this order. The USE prefix switches database inside the same batch.
                    komut.CommandText = "USE " & SQLdatabase & " INSERT INTO KULLANICI VALUES(@ID,@ADI,@SIFRE,@YETKI,@SATEL)"
                    komut.Parameters.Clear()
                    komut.Parameters.AddWithValue("@ID", jdata("ID").ToString)
                    komut.Parameters.AddWithValue("@ADI", jdata("ADI").ToString)
                    ' The JToken is converted to String for sifrele. A null token or an empty
                    ' value compares equal to "" in VB and is stored as "".
                    komut.Parameters.AddWithValue("@SIFRE", sifrele(jdata("SIFRE")))
                    komut.Parameters.AddWithValue("@YETKI", sifrele(jdata("YETKI")))
                    komut.Parameters.AddWithValue("@SATEL", jdata("SATEL").ToString)
                    komut.ExecuteNonQuery()
                Next

                ' Each AYAR key is deleted and then re-inserted, which keeps one row per key. A
                ' missing ID, IYETKI or ISYERI property makes ToString throw, and the whole save
                ' goes to the Catch.
                For Each jdata As JToken In jobject("data")
                    komut.Connection = baglanti
                    komut.CommandText = "USE " & SQLdatabase & " DELETE FROM AYAR WHERE TIP=@TIP"
                    komut.Parameters.Clear()
                    komut.Parameters.AddWithValue("@TIP", "IYETKI_" & jdata("ID").ToString)
                    komut.ExecuteNonQuery()

                    komut.Connection = baglanti
                    komut.CommandText = "USE " & SQLdatabase & " INSERT INTO AYAR VALUES(@TIP,@VALUE)"
                    komut.Parameters.Clear()
                    komut.Parameters.AddWithValue("@TIP", "IYETKI_" & jdata("ID").ToString)
                    komut.Parameters.AddWithValue("@VALUE", jdata("IYETKI").ToString)
                    komut.ExecuteNonQuery()

                    komut.Connection = baglanti
                    komut.CommandText = "USE " & SQLdatabase & " DELETE FROM AYAR WHERE TIP=@TIP"
                    komut.Parameters.Clear()
                    komut.Parameters.AddWithValue("@TIP", "ISYERI_" & jdata("ID").ToString)
                    komut.ExecuteNonQuery()

                    komut.Connection = baglanti
                    komut.CommandText = "USE " & SQLdatabase & " INSERT INTO AYAR VALUES(@TIP,@VALUE)"
                    komut.Parameters.Clear()
                    komut.Parameters.AddWithValue("@TIP", "ISYERI_" & jdata("ID").ToString)
                    komut.Parameters.AddWithValue("@VALUE", jdata("ISYERI").ToString)
                    komut.ExecuteNonQuery()
                Next

                ' Reached only when every statement succeeded. Nothing is visible to other
                ' connections before this commit.
                komut.Transaction.Commit()
                baglanti.Close()
            End If
        Catch ex As Exception
            ' Closing a connection with an uncommitted transaction rolls it back, so a failure
            ' here leaves KULLANICI and AYAR unchanged.
            logkayit("kullaniciKaydet: " & Err.GetException.StackTrace)
            baglanti.Close()
            Return "Error: " & Err.GetException.StackTrace
        End Try

        Return "ok"
    End Function


    ''' <summary>
    ''' Encrypts text for storage with zyzt, set to Rijndael and Base64. Empty input stays empty
    ''' without touching zyzt. The result is assigned through the function name.
    ''' </summary>
    Public Shared Function sifrele(ByVal tex As String) As String
        If tex = "" Then
            Return ""
        Else
            Dim strPuan As String = String.Empty
            Dim strPuan2 As String = String.Empty
            Dim m_strKey As String = String.Empty

            strPuan = tex
            m_strKey = "ENCRYPTION_KEY_PLACEHOLDER"

            zyzt.EncryptionAlgorithm = zyzt.Algorithm.Rijndael
            zyzt.Encoding = zyzt.EncodingType.BASE_64
            zyzt.Key = m_strKey
            ' On success the encrypted text is read from zyzt.Content. On failure "" is stored,
            ' which sifrecoz later returns as "".
            If zyzt.EncryptString(strPuan) = True Then
                sifrele = zyzt.Content
            Else
                sifrele = ""
            End If
            ' Clearing after each call, and setting the algorithm, encoding and key before each
            ' one, keeps calls from depending on what a previous call left in zyzt.
            zyzt.Clear()
        End If
    End Function
    ''' <summary>
    ''' Reverses sifrele. It must use the same algorithm, encoding and key, or every stored value
    ''' decrypts to "". Input goes in through Content, and the plain text is read back from Content.
    ''' </summary>
    Public Shared Function sifrecoz(ByVal tex As String) As String
        If tex = "" Then
            Return ""
        Else

            Dim strPuan As String = String.Empty
            Dim strPuan2 As String = String.Empty
            Dim m_strKey As String = String.Empty

            m_strKey = "ENCRYPTION_KEY_PLACEHOLDER"

            zyzt.EncryptionAlgorithm = zyzt.Algorithm.Rijndael
            zyzt.Encoding = zyzt.EncodingType.BASE_64
            zyzt.Key = m_strKey
            zyzt.Content = tex
            ' A False result, such as text that is not valid Base64 or was written with another
            ' key, gives "".
            If zyzt.DecryptString() = True Then
                sifrecoz = zyzt.Content
            Else
                sifrecoz = ""
            End If
            zyzt.Clear()
        End If
    End Function
End Class
