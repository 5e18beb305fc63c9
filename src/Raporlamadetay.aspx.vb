' Serves a reporting page whose web method takes a tagged filter string from the client, reads its
' connection and filter settings from setting.ini, runs one batch of SQL queries and returns every
' result set as JSON. The workplace, POS and date-range values parsed from that string become
' SqlCommand parameters and a shared condition fragment that is appended to each aggregate
' subquery. Failures are appended to Log.txt through logkayit and returned to the caller as an
' "(Error): " string. The Shared fields DataRefres and versiyon are set per request but hold one
' value across all page instances.
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.IO
Imports System.Web
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.Services
Imports System.Web.Script.Serialization
Imports System.Data.OleDb
Imports System.Collections.Generic

Public Class Raporlamadetay
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Refresh interval in milliseconds, recalculated from DataRefres/saniye on every GetAllData
    ''' call; being Shared, it keeps the last value read for all users.
    ''' </summary>
    Public Shared DataRefres As Integer = 0
    Public Shared versiyon As String = ""
    ''' <summary>
    ''' Reads FileVersion from the executing assembly's file on disk, so it reports the file version
    ''' attribute, not the assembly version.
    ''' </summary>
    Public Function GetVersion() As String
        Dim assembly As Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
        Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(assembly.Location)
        Return fvi.FileVersion
    End Function
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        versiyon = GetVersion()
    End Sub

    ''' <summary>
    ''' Marked as a web method so client script can call it as a page method, which is why it must
    ''' be Shared and cannot use page state.
    ''' </summary>
    <WebMethod()>
    Public Shared Function GetAllData(data As String) As String
        Dim sonuc As String = ""
        ' Every setting comes from setting.ini in the application root; an absent key yields an
        ' empty string rather than an error.
        Dim sqlServer As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqlUser As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqlPassword As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqlDatabase As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqlDatabase2 As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqlDatabase_LG As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim Firmano As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmali As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmalidone As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmalidonewiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") & "\setting.ini")

        Dim VelmerixServis_ServerPort As String = ReadINI("VelmerixServis", "ServerPort", HttpContext.Current.Server.MapPath("~") & "\setting.ini")

        Dim sqlFirma As String = ReadINI("SQL", "firma", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqlDonem As String = ReadINI("SQL", "donem", HttpContext.Current.Server.MapPath("~") & "\setting.ini")

        Try
            ' ReadINI returns a string, converted here. Example: saniye=30 gives 30000 ms. Empty
            ' or non-numeric text throws and leaves the old value. So does a value too large to
            ' multiply by 1000.
            DataRefres = ReadINI("DataRefres", "saniye", HttpContext.Current.Server.MapPath("~") & "\setting.ini") * 1000
        Catch
        End Try
        Dim cn As New SqlConnection
        Dim cm As New SqlCommand

        Try
            ' The connection string is assembled from the setting values, so an empty server or
            ' user setting surfaces as an exception from Open.
            cn.ConnectionString = "Server=" & sqlServer & ";" & "Database=" & sqlDatabase & ";" & "User ID=" & sqlUser & ";Password=" & sqlPassword
            cn.Open()

            If cn.State = ConnectionState.Open Then
                cm.Connection = cn
                ' Day-month-year order makes SQL Server read the date-time text bound to
                ' @satistop_tarih1 and @satistop_tarih2 with the day first.
                cm.CommandText = "Set DateFormat dmy"
                cm.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
            End If
            Dim DsRaporlama As New DataSet

            Dim satistop_isyeri_val As String = ""
            Dim satistop_pos_val As String = ""
            Dim satistop_tarih1_val As String = ""
            Dim satistop_time1_val As String = ""
            Dim satistop_tarih2_val As String = ""
            Dim satistop_time2_val As String = ""
            Dim sorgu_ek As String = ""

            ' Split(data, tag)(1) takes the text after the first occurrence of the tag up to its
            ' next occurrence, or to the end; if any tag is missing, index 1 throws before any
            ' filter is added, so the batch runs unfiltered.
            Try
                satistop_isyeri_val = Split(data, "<satistop_isyeri_val>")(1)
                satistop_pos_val = Split(data, "<satistop_pos_val>")(1)
                satistop_tarih1_val = Split(data, "<satistop_tarih1_val>")(1)
                satistop_time1_val = Split(data, "<satistop_time1_val>")(1)
                satistop_tarih2_val = Split(data, "<satistop_tarih2_val>")(1)
                satistop_time2_val = Split(data, "<satistop_time2_val>")(1)

                ' The pattern admits only digits, quotes, commas and whitespace; any other
                ' character leaves the workplace filter off.
                If satistop_isyeri_val <> "" And Regex.IsMatch(satistop_isyeri_val, "^[0-9',\s]+$") Then
                    Dim isyeriDegerleri As New List(Of Object)
                    Dim isyeriGecerli As Boolean = True
                    ' Example: "'001', 2" yields the string "001" and the Long 2; an empty piece
                    ' from ",," is skipped, and "1 2" fails Long.TryParse and disables the whole
                    ' filter.
                    For Each parca As String In satistop_isyeri_val.Split(","c)
                        Dim deger As String = parca.Trim()
                        If deger = "" Then Continue For
                        Dim tirnakli As Match = Regex.Match(deger, "^'([0-9\s]*)'$")
                        Dim sayi As Long
                        If tirnakli.Success Then
                            isyeriDegerleri.Add(tirnakli.Groups(1).Value)
                        ElseIf Long.TryParse(deger, sayi) Then
                            isyeriDegerleri.Add(sayi)
                        Else
                            isyeriGecerli = False
                        End If
                    Next
                    ' Each value gets its own numbered parameter, so "'001', 2" produces " AND
                    ' LEFT(ISYR,3) IN(@satistop_isyeri0,@satistop_isyeri1)".
                    If isyeriGecerli And isyeriDegerleri.Count > 0 Then
                        Dim isyeriAdlari As New List(Of String)
                        For i As Integer = 0 To isyeriDegerleri.Count - 1
                            Dim ad As String = "@satistop_isyeri" & i
                            cm.Parameters.AddWithValue(ad, isyeriDegerleri(i))
                            isyeriAdlari.Add(ad)
                        Next
                        sorgu_ek &= " AND LEFT(ISYR,3) IN(" & String.Join(",", isyeriAdlari) & ")"
                    End If
                End If
                If satistop_pos_val <> "" Then
                    sorgu_ek &= " AND POSREF =@satistop_pos"
                    cm.Parameters.AddWithValue("@satistop_pos", satistop_pos_val)
                End If
                ' The date range is applied only when both dates and both times are present; each
                ' bound is the date and time joined by a space.
                If satistop_tarih1_val <> "" And satistop_time1_val <> "" And satistop_tarih2_val <> "" And satistop_time2_val <> "" Then
                    sorgu_ek &= " AND (TARIH >= @satistop_tarih1 AND TARIH <= @satistop_tarih2)"
                    cm.Parameters.AddWithValue("@satistop_tarih1", satistop_tarih1_val & " " & satistop_time1_val)
                    cm.Parameters.AddWithValue("@satistop_tarih2", satistop_tarih2_val & " " & satistop_time2_val)
                End If

            Catch
            End Try

            ' BUGUN is added before Fill, so it comes first in the JSON and carries the server's
            ' current date in long date format of the current culture.
            DsRaporlama.Tables.Add("BUGUN")
            DsRaporlama.Tables("BUGUN").Columns.Add("TARIH")
            Dim dsRowB As DataRow = DsRaporlama.Tables("BUGUN").NewRow
            dsRowB("TARIH") = Now.ToString("D")
            DsRaporlama.Tables("BUGUN").Rows.Add(dsRowB)

            cm.Connection = cn
            ' Three result sets come back: workplace labels such as "001, name", active POSACK
            ' rows, and one TYPE/VALUE row per metric. Because sorgu_ek is repeated in every
            ' subquery, its parameter names appear many times in the batch but are bound once on
            ' the command. The UNION keeps one row per metric, since each row's TYPE label
            ' differs.
            cm.CommandText = "
                                 SELECT CONCAT(RIGHT(CONCAT('000',NR),3),', ', NAME) AS ISYR FROM " & sqlDatabase_LG & "..L_CAPIDIV Where FIRMNR='" & Firmano & "' ORDER BY LOGICALREF ASC;
                                SELECT * FROM POSACK WHERE ACTIVE=1;
                 
                                SELECT TYPE='1', ISNULL(COUNT(ID),0) AS VALUE FROM FATFIS WHERE TIP IN(1,2) AND DRM>0 " & sorgu_ek & "
								UNION SELECT TYPE='2', ISNULL(COUNT(ID),0) AS VALUE FROM FATDETAY WHERE FATFISREF IN(SELECT ID FROM FATFIS WHERE TIP IN(1,2) AND DRM>0 " & sorgu_ek & ")
                                UNION SELECT TYPE='3', ISNULL(SUM(MIKTAR),0) AS VALUE FROM FATDETAY WHERE FATFISREF IN(SELECT ID FROM FATFIS WHERE TIP IN(1,2) AND DRM>0 " & sorgu_ek & ")
                                UNION SELECT TYPE='4', ISNULL(SUM(TUTAR),0) AS VALUE FROM FATDETAY WHERE FATFISREF IN(SELECT ID FROM FATFIS WHERE TIP IN(1,2) AND DRM>0 " & sorgu_ek & ")
                                UNION SELECT TYPE='5', ISNULL(COUNT(ID),0) AS VALUE FROM FATFIS WHERE TIP IN(1,2) AND DRM>0 AND PROFILID=1 " & sorgu_ek & "
                                UNION SELECT TYPE='6', ISNULL(COUNT(ID),0) AS VALUE FROM FATFIS WHERE TIP IN(1,2) AND DRM>0 AND PROFILID IN(2,3,4,5) " & sorgu_ek & "
                                UNION SELECT TYPE='7', ISNULL(COUNT(ID),0) AS VALUE FROM FATFIS WHERE TIP IN(1,2) AND DRM>0 AND PROFILID IN(6,7,8,9)" & sorgu_ek & "
                                UNION SELECT TYPE='5t', ISNULL(SUM(NETTOT),0) AS VALUE FROM FATFIS WHERE TIP IN(1,2) AND DRM>0 AND PROFILID=1 " & sorgu_ek & "
                                UNION SELECT TYPE='6t', ISNULL(SUM(NETTOT),0) AS VALUE FROM FATFIS WHERE TIP IN(1,2) AND DRM>0 AND PROFILID IN(2,3,4,5) " & sorgu_ek & "
                                UNION SELECT TYPE='7t', ISNULL(SUM(NETTOT),0) AS VALUE FROM FATFIS WHERE TIP IN(1,2) AND DRM>0 AND PROFILID IN(6,7,8,9)" & sorgu_ek & "
                               
                                UNION SELECT TYPE='gpm', ISNULL(COUNT(ID),0) AS VALUE FROM FATFIS WHERE TIP IN(1) AND DRM>0 " & sorgu_ek & "
                                UNION SELECT TYPE='gtm', ISNULL(COUNT(ID),0) AS VALUE FROM FATFIS WHERE TIP IN(2) AND DRM>0 " & sorgu_ek & "
                                UNION SELECT TYPE='gim', ISNULL(COUNT(ID),0) AS VALUE FROM FATFIS WHERE TIP IN(4,5) AND DRM>0 " & sorgu_ek & "
                                UNION SELECT TYPE='gsm', ISNULL(COUNT(ID),0) AS VALUE FROM FATFIS WHERE TIP IN(3) AND DRM>0 " & sorgu_ek & "

                                UNION SELECT TYPE='gpt', ISNULL(SUM(NETTOT),0) AS VALUE FROM FATFIS WHERE TIP IN(1) AND DRM>0 " & sorgu_ek & "
                                UNION SELECT TYPE='gtt', ISNULL(SUM(NETTOT),0) AS VALUE FROM FATFIS WHERE TIP IN(2) AND DRM>0 " & sorgu_ek & "
                                UNION SELECT TYPE='git', ISNULL(SUM(NETTOT),0) AS VALUE FROM FATFIS WHERE TIP IN(4,5) AND DRM>0 " & sorgu_ek & "
                                UNION SELECT TYPE='gst', ISNULL(SUM(NETTOT),0) AS VALUE FROM FATFIS WHERE TIP IN(3) AND DRM>0 " & sorgu_ek & "

                                UNION SELECT TYPE='tnk', ISNULL(SUM(TUTAR),0) AS VALUE FROM TAHSILAT WHERE FISTIP=1 AND TIP=3 " & sorgu_ek & "
                                UNION SELECT TYPE='tkk', ISNULL(SUM(TUTAR),0) AS VALUE FROM TAHSILAT WHERE FISTIP=1 AND TIP=2 " & sorgu_ek & "
                                UNION SELECT TYPE='tvr', ISNULL(SUM(TUTAR),0) AS VALUE FROM TAHSILAT WHERE FISTIP=1 AND TIP=4 " & sorgu_ek & "
                                UNION SELECT TYPE='thv', ISNULL(SUM(TUTAR),0) AS VALUE FROM TAHSILAT WHERE FISTIP=1 AND TIP=8 " & sorgu_ek & "

                                ;"
            ' Fill with no table name names the result sets Table, Table1 and Table2 in batch
            ' order, after BUGUN.
            Dim da As New SqlDataAdapter(cm)
            da.Fill(DsRaporlama)
            ' Json.NET writes a DataSet as an object keyed by table name, each holding an array of
            ' row objects.
            Dim jsonString As String = JsonConvert.SerializeObject(DsRaporlama)

            sonuc = jsonString
        Catch ex As Exception
            ' Err.Description here holds the caught exception's message, so the log entry and the
            ' returned text match.
            logkayit("(Error): " & Err.Description)
            sonuc = "(Error): " & Err.Description
        End Try
        ' Closing is kept outside the main Try so the connection is released whether the query
        ' succeeded or failed.
        Try
            cn.Close()
        Catch
        End Try
        Return sonuc
    End Function
    ''' <summary>
    ''' Converts a number written with "." as thousands separator and "," as decimal separator to
    ''' dot-decimal text, e.g. "1.234,56" becomes "1234.56".
    ''' </summary>
    Public Shared Function rakamvn(ByVal rakam As String) As String
        Dim t As String = "0"
        Try
            t = rakam
        Catch

        End Try
        Try
            t = Replace(t, ".", "")
            t = Replace(t, ",", ".")
        Catch
            t = "0"
        End Try
        Try
            ' Passing the string to Double.IsNaN forces a conversion to Double; text that cannot
            ' convert throws, and the result becomes "0".
            If Double.IsNaN(t) Or Double.IsInfinity(t) Then
                t = 0
            End If
        Catch
            t = "0"
        End Try
        Return t
    End Function
    ''' <summary>
    ''' Looks up a key in an INI section and returns its text; when the key is absent, the lookup's
    ''' default applies, giving an empty string.
    ''' </summary>
    Public Shared Function ReadINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iFileName As String)
        Try
            Dim iSize As Integer
            Dim iBuffer As New System.Text.StringBuilder(1024)
            ' The buffer holds 1024 characters, so a longer value comes back cut short; the
            ' returned length in iSize is not used.
            iSize = GetPrivateProfileString(iSection, iKeyName, "", iBuffer, iBuffer.Capacity, iFileName)

            Return iBuffer.ToString()

        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Writes or replaces a key in an INI section; any exception from the write is discarded.
    ''' </summary>
    Public Shared Sub WriteINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iNewString As String, ByVal iFileName As String)
        Try
            Dim Result As String
            Result = WritePrivateProfileString(iSection, iKeyName, iNewString, iFileName)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Each entry is preceded by a newline. A failed write is ignored.
    ''' </summary>
    Public Shared Sub logkayit(ByVal log As String)
        Try
            ' Log.txt sits in the application root and is created on the first append if it does
            ' not exist.
            File.AppendAllText(HttpContext.Current.Server.MapPath("~") & "\Log.txt", Environment.NewLine & log)
        Catch
        End Try
    End Sub
End Class
