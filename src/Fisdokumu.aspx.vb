Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Services
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Data.OleDb
Imports System.Data

''' <summary>
''' An ASP.NET page that serves a document and receipt listing through two page methods, each
''' returning a SQL Server DataSet serialized to JSON. Connection details and options are read from
''' setting.ini in the application root on every call. FirstLoad supplies lookup lists: workplaces,
''' special codes and active POSACK rows. GetAllData parses a tag-delimited filter string, plus a
''' faturano value from the calling page's URL, into a WHERE fragment shared by the header and
''' detail queries. Failures are appended to Log.txt and returned as text starting with "(Error): "
''' instead of JSON, so callers must check for that prefix.
''' </summary>
Public Class Fisdokumu
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Refresh interval in milliseconds, set by GetAllData from the DataRefres/saniye setting.
    ''' Being Shared, one value serves every request in the process, and it stays 0 until a read
    ''' succeeds.
    ''' </summary>
    Public Shared DataRefres As Integer = 0
    ''' <summary>
    ''' Shared across all requests; each page load overwrites it with the same assembly file
    ''' version.
    ''' </summary>
    Public Shared versiyon As String = ""
    ''' <summary>
    ''' Reads the FileVersion resource of the file the running assembly was loaded from, not the
    ''' assembly version attribute.
    ''' </summary>
    Public Function GetVersion() As String
        Dim assem As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(assem.Location)
        Return fvi.FileVersion
    End Function
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        versiyon = GetVersion()
    End Sub
    ''' <summary>
    ''' Result sets come back in query order as Table, Table1 and Table2 of the JSON, so the client
    ''' depends on that order.
    ''' </summary>
    <WebMethod()>
    Public Shared Function FirstLoad(ByVal data As String) As String
        Dim register As String = ""
        ' Each ReadINI call reopens setting.ini, and a missing key yields an empty string, so an
        ' absent setting surfaces later as an SQL or connection error.
        Dim SQL_Server As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SQL_User As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SQL_Password As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SQL_Database As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SQL_Logodatabase As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SQL_LogoCari_Maindatabase As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim Firma_No As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim firmali_sorgu As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim donemlifirmali_sorgu As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim donemlifirmali_wiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqlConnection1 As New SqlConnection
        Dim command As New SqlCommand
        Dim reader As SqlDataReader
        Try
            ' Built with plain SQL authentication from the ini values, with no escaping of the
            ' parts.
            sqlConnection1.ConnectionString = "Server=" & SQL_Server & ";Database=" & SQL_Database & ";User ID=" & SQL_User & ";Password=" & SQL_Password & ""
            sqlConnection1.Open()
            If sqlConnection1.State = ConnectionState.Open Then
                command.Connection = sqlConnection1
                ' DATEFORMAT is a session setting, so it affects only statements run later on this
                ' same open connection.
                command.CommandText = "Set DateFormat dmy"
                command.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
            End If
            Dim myDataSet As DataSet = New DataSet
            command.Connection = sqlConnection1

            ' RIGHT(CONCAT('000',NR),3) zero-pads the workplace number to three digits, e.g. NR 7
            ' gives "0007", then "007", so ISYR reads "007, Name". GetAllData filters on
            ' LEFT(ISYR,3), which relies on this width.
            command.CommandText = "
                                SELECT CONCAT(RIGHT(CONCAT('000',NR),3),', ', NAME) AS ISYR FROM " & SQL_LogoCari_Maindatabase & "..L_CAPIDIV Where FIRMNR='" & Firma_No & "' ORDER BY LOGICALREF ASC;
                                SELECT CODETYPE, SPECODETYPE, SPETYP1, SPECODE FROM " & SQL_Logodatabase & ".." & firmali_sorgu & "_SPECODES WHERE CODETYPE IN(1,4) AND SPECODETYPE IN(0,1);
                                SELECT * FROM POSACK WHERE ACTIVE=1;
                                                                
                                ;"
            ' The adapter builds its own command from the text but reuses the already open
            ' connection, so the session date format still applies. Fill leaves an open connection
            ' open, which is why it is closed below.
            Dim adapterrqry1 As SqlDataAdapter = New SqlDataAdapter(command.CommandText, sqlConnection1)
            adapterrqry1.Fill(myDataSet)

            Dim jsonText = JsonConvert.SerializeObject(myDataSet)
            register = jsonText
        Catch ex As Exception
            logkayit("(Error): " & Err.Description)
            register = "(Error): " & Err.Description
        End Try
        ' Closing sits in its own Try so a close failure cannot replace the result already stored
        ' in register.
        Try
            sqlConnection1.Close()
        Catch ex As Exception

        End Try
        Return register
    End Function

    <WebMethod()>
    Public Shared Function GetAllData(ByVal data As String) As String
        Dim register As String = ""
        ' Reads faturano from the query string of the referring page, not this request. No
        ' referrer gives an empty query, and a missing key gives Nothing.
        Dim urlparam_faturano As String = HttpUtility.ParseQueryString(If(HttpContext.Current.Request.UrlReferrer?.Query, ""))("faturano")
        Dim SQL_Server As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SQL_User As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SQL_Password As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SQL_Database As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SQL_Logodatabase As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")

        Try
            ' The setting is in seconds, so 30 becomes 30000. Empty or non-numeric text throws on
            ' conversion, and the error is ignored, leaving the previous shared value.
            DataRefres = ReadINI("DataRefres", "saniye", HttpContext.Current.Server.MapPath("~") & "\setting.ini") * 1000
        Catch
        End Try

        Dim sqlConnection1 As New SqlConnection
        Dim command As New SqlCommand
        Try
            sqlConnection1.ConnectionString = "Server=" & SQL_Server & ";Database=" & SQL_Database & ";User ID=" & SQL_User & ";Password=" & SQL_Password & ""
            sqlConnection1.Open()
            If sqlConnection1.State = ConnectionState.Open Then
                command.Connection = sqlConnection1
                command.CommandText = "Set DateFormat dmy"
                command.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
            End If
            Dim reader As SqlDataReader
            Dim myDataSet As DataSet = New DataSet
            Dim sqlarray As New List(Of String)
            Dim tur_select_val As String = "" 'fiş türü
            Dim belgetur_select_val As String = "" 'belge türü kağıt arşiv
            Dim isyeri_select_val As String = "" 'şubeler
            Dim satistop_tarih1_val As String = "" 'tarih
            Dim satistop_time1_val As String = "" 'saat
            Dim satistop_tarih2_val As String = "" 'tarih
            Dim satistop_time2_val As String = "" 'saat
            Dim Fisnotex_val As String = "" 'Fis no
            Dim Carikodtext_val As String = "" 'Fis Cari kod
            Dim cariacktext_val As String = "" 'Fis Cari ack
            Dim Filtre As String = ""
            Dim isyeri_degerler As New List(Of String) 'şube parametreleri
            Try
                ' Split(...)(1) takes the text between the first and second occurrence of the tag,
                ' or up to the end, e.g. "<fisnotex_val>123<fisnotex_val>" gives "123". A missing
                ' tag raises an index error that jumps to the empty Catch, skipping every later
                ' tag and filter.
                tur_select_val = Split(data, "<tur_select_val>")(1)
                belgetur_select_val = Split(data, "<belgetur_select_val>")(1)
                isyeri_select_val = Split(data, "<isyeri_select_val>")(1)
                satistop_tarih1_val = Split(data, "<satistop_tarih1_val>")(1)
                satistop_time1_val = Split(data, "<satistop_time1_val>")(1)
                satistop_tarih2_val = Split(data, "<satistop_tarih2_val>")(1)
                satistop_time2_val = Split(data, "<satistop_time2_val>")(1)
                Fisnotex_val = Split(data, "<fisnotex_val>")(1)
                Carikodtext_val = Split(data, "<carikodtext_val>")(1)
                cariacktext_val = Split(data, "<cariacktex_val>")(1)

                ' Keeps only digits, commas, quotes and spaces. For "'001','002',5" the quoted
                ' parts become @isyr0 and @isyr1, bound to 001 and 002, while 5 is inlined, giving
                ' LEFT(ISYR,3) IN(@isyr0,@isyr1,5).
                isyeri_select_val = Regex.Replace(isyeri_select_val, "[^0-9,' ]", "")
                Dim isyeri_liste As New List(Of String)
                For Each isyeri_parca As String In isyeri_select_val.Split(","c)
                    Dim parca As String = isyeri_parca.Trim()
                    If parca.Length >= 2 AndAlso parca.StartsWith("'") AndAlso parca.EndsWith("'") Then
                        isyeri_liste.Add("@isyr" & isyeri_degerler.Count)
                        isyeri_degerler.Add(parca.Substring(1, parca.Length - 2).Replace("'", ""))
                    ElseIf Regex.IsMatch(parca, "^[0-9]+$") Then
                        isyeri_liste.Add(parca)
                    End If
                Next
                If isyeri_liste.Count > 0 Then
                    Filtre = Filtre & " AND LEFT(ISYR,3) IN(" & String.Join(",", isyeri_liste) & ")"
                End If
                If Carikodtext_val <> "" Then
                    Filtre = Filtre & " AND CKOD = @carikod"
                End If
                If cariacktext_val <> "" Then
                    Filtre = Filtre & " AND UNVAN LIKE @cariack + '%'"
                End If
                ' The range applies only when both dates and both times are present, and each
                ' bound value is date plus space plus time, read day-first under the session date
                ' format.
                If (satistop_tarih1_val <> "" And satistop_time1_val <> "" And satistop_tarih2_val <> "" And satistop_time2_val <> "") Then
                    Filtre = Filtre & " AND (TARIH >= @tarih1 AND TARIH <= @tarih2)"
                End If
                If (Fisnotex_val <> "") Then
                    ' Assignment rather than append: a receipt number discards the workplace,
                    ' customer and date conditions built above. The type and document filters
                    ' added later still apply.
                    Filtre = " AND FISNO = @fisno"
                End If
                ' A Nothing value compares equal to "" in Visual Basic, so a missing faturano adds
                ' nothing. When present, it replaces any receipt-number filter set just above.
                If (urlparam_faturano <> "") Then
                    Filtre = " AND FISNO = @faturano"
                End If
            Catch
            End Try


            ' Added before Fill so it keeps the name BUGUN, while the four unnamed result sets
            ' become Table to Table3. "D" gives the server's long date format.
            myDataSet.Tables.Add("BUGUN")
            myDataSet.Tables("BUGUN").Columns.Add("TARIH")
            Dim bugune As DataRow = myDataSet.Tables("BUGUN").NewRow
            bugune("TARIH") = Now.ToString("D")
            myDataSet.Tables("BUGUN").Rows.Add(bugune)
            Dim cariref_liste As String = ""
            Dim ordersql As String = "  ORDER BY PROFILID DESC"
            ' POSAYAR rows of type vcariref supply the customer references that split retail
            ' documents from account documents.
            If tur_select_val <> "" Then
                command.Connection = sqlConnection1
                command.CommandText = "SELECT * FROM POSAYAR"
                reader = command.ExecuteReader
                While reader.Read
                    If reader("TIP").ToString = "vcariref" And reader("VALUE").ToString <> "" Then
                        If cariref_liste = "" Then cariref_liste = cariref_liste + reader("VALUE").ToString
                        If cariref_liste <> "" Then cariref_liste = cariref_liste & "," & reader("VALUE").ToString
                    End If
                End While
                reader.Close()
                ' "-1" keeps the IN list non-empty, because IN() with nothing inside is a syntax
                ' error.
                If cariref_liste = "" Then cariref_liste = "-1"

                If tur_select_val = "cari" Then
                    Filtre = Filtre & " AND CARIREF NOT IN(" & cariref_liste & ")"
                End If
                If tur_select_val = "perakende" Then
                    Filtre = Filtre & " AND CARIREF IN(" & cariref_liste & ")"
                End If
                If tur_select_val = "islenmeyen" Then
                    Filtre = Filtre & " AND DRM=3"
                End If
                If tur_select_val = "perakendebekleme" Then
                    Filtre = Filtre & " AND CARIREF IN(" & cariref_liste & ") AND DRM=9"
                End If
                ' Any non-empty type value, even an unrecognized one, switches ordering from
                ' PROFILID to date.
                ordersql = "  ORDER BY TARIH DESC"
            End If
            ' Values other than kagit, fatura or arsiv add no condition.
            If belgetur_select_val <> "" Then
                If belgetur_select_val = "kagit" Then
                    Filtre = Filtre & " AND PROFILID IN(1)"
                End If
                If belgetur_select_val = "fatura" Then
                    Filtre = Filtre & " AND PROFILID IN(2,3,4,5)"
                End If
                If belgetur_select_val = "arsiv" Then
                    Filtre = Filtre & " AND PROFILID IN(6,7,8,9)"
                End If
            End If

            command.Connection = sqlConnection1
            ' Returns four sets: distinct workplaces, active POSACK rows, headers and detail
            ' lines. TARIH is rendered with styles 104 and 8 as day.month.year hh:mi:ss. Each THS_
            ' column sums TAHSILAT amounts for one TIP code, and ISNULL returns '0' for headers
            ' without collections. The detail query reuses Filtre in its subquery so its lines
            ' match the listed headers, but ordersql is applied only to the headers.
            command.CommandText = "
                                SELECT ISYR FROM FATFIS GROUP BY ISYR;
                                SELECT * FROM POSACK WHERE ACTIVE=1;

                                SELECT FIS.ID, FIS.DRM, FIS.POS, FIS.FISNO, CONVERT(varchar,FIS.TARIH,104) + ' ' + CONVERT(varchar,FIS.TARIH,8) AS TARIH, FIS.ACK1, FIS.BELNO, FIS.ISYR, FIS.AMBAR, FIS.CKOD, FIS.UNVAN, FIS.PROFILID, FIS.NETTOT, FIS.ZNO,FIS.THSTIP,
                                THSLFISNO=ISNULL((SELECT TOP 1 LFISNO FROM TAHSILAT WHERE FATREF=FIS.ID),''),
                                THSFLAG=ISNULL((SELECT COUNT(ID) AS COUNT_ FROM TAHSILAT WHERE FATREF=FIS.ID),'0'),
                                THS_NAKIT=ISNULL((SELECT SUM(TUTAR) FROM TAHSILAT WHERE FATREF=FIS.ID AND FISTIP=1 AND TIP=3),'0'),
                                THS_KREDIKART=ISNULL((SELECT SUM(TUTAR) AS COUNT_ FROM TAHSILAT WHERE FATREF=FIS.ID AND FISTIP=1 AND TIP=2),'0'),
                                THS_VERESIYE=ISNULL((SELECT SUM(TUTAR) AS COUNT_ FROM TAHSILAT WHERE FATREF=FIS.ID AND FISTIP=1 AND TIP=4),'0'),
                                THS_HAVALE=ISNULL((SELECT SUM(TUTAR) AS COUNT_ FROM TAHSILAT WHERE FATREF=FIS.ID AND FISTIP=1 AND TIP=8),'0')  
                                FROM FATFIS FIS WHERE ID>0 AND DRM>0 " & Filtre & ordersql & ";

                                SELECT ID, FATFISREF, MKOD, MACK, MIKTAR, BIRIM, BRFIYAT, KDV, TUTAR, KDVTUTAR, NETTUTAR, VARYANTKOD 
                                FROM FATDETAY WHERE FATFISREF IN(SELECT ID FROM FATFIS WHERE ID>0 AND DRM>0 " & Filtre & ");
                                                            
                                "

            ' Every parameter is bound on each call, whether or not Filtre uses it, so any
            ' combination of placeholders in the filter resolves.
            Dim adapterrqry1 As SqlDataAdapter = New SqlDataAdapter(command.CommandText, sqlConnection1)
            adapterrqry1.SelectCommand.Parameters.AddWithValue("@carikod", Carikodtext_val)
            adapterrqry1.SelectCommand.Parameters.AddWithValue("@cariack", cariacktext_val)
            adapterrqry1.SelectCommand.Parameters.AddWithValue("@tarih1", satistop_tarih1_val & " " & satistop_time1_val)
            adapterrqry1.SelectCommand.Parameters.AddWithValue("@tarih2", satistop_tarih2_val & " " & satistop_time2_val)
            adapterrqry1.SelectCommand.Parameters.AddWithValue("@fisno", Fisnotex_val)
            ' Falls back to an empty string when the referrer has no faturano, so the parameter
            ' always has a value.
            adapterrqry1.SelectCommand.Parameters.AddWithValue("@faturano", If(urlparam_faturano, ""))
            ' The count matches the @isyrN names generated during parsing, because both use
            ' isyeri_degerler's index.
            For i As Integer = 0 To isyeri_degerler.Count - 1
                adapterrqry1.SelectCommand.Parameters.AddWithValue("@isyr" & i, isyeri_degerler(i))
            Next
            adapterrqry1.Fill(myDataSet)

            Dim jsonText = JsonConvert.SerializeObject(myDataSet)
            register = jsonText


        Catch ex As Exception
            logkayit("(Error): " & Err.Description)
            register = "(Error): " & Err.Description
        End Try
        Try
            sqlConnection1.Close()
        Catch ex As Exception

        End Try
        Return register
    End Function


    ''' <summary>
    ''' Converts Turkish-formatted number text to dot-decimal form by removing "." thousand
    ''' separators and then turning "," into ".", so "1.234,56" becomes "1234.56". Text that cannot
    ''' be converted to Double, or that converts to NaN or infinity, yields "0".
    ''' </summary>
    Public Shared Function rakamvn(rakam As String) As String
        Dim vn_rakam = "0"
        Try
            vn_rakam = rakam
        Catch
        End Try
        Try
            ' Order matters: swapping these two replacements would strip the new decimal point as
            ' well.
            vn_rakam = Replace(vn_rakam, ".", "")
            vn_rakam = Replace(vn_rakam, ",", ".")
        Catch
            vn_rakam = "0"
        End Try
        Try
            ' Passing the string to IsNaN forces a conversion to Double, so non-numeric text
            ' throws here and lands in the Catch.
            If Double.IsNaN(vn_rakam) Or Double.IsInfinity(vn_rakam) Then
                vn_rakam = 0
            End If
        Catch
            vn_rakam = "0"
        End Try
        Return vn_rakam
    End Function
    ''' <summary>
    ''' Reads one key with GetPrivateProfileString into a 1024-character buffer with an empty
    ''' default. A missing file, section or key gives "", longer values are cut to the buffer, and
    ''' any exception also returns "".
    ''' </summary>
    Public Shared Function ReadINI(iSection As String, iKeyName As String, iFileName As String)
        Try
            Dim lSize As Integer
            Dim lpReturnedString As New StringBuilder(1024)
            Dim lpDefault As String = ""
            ' The returned length is stored but not used, and the StringBuilder content is taken
            ' as the value.
            lSize = GetPrivateProfileString(iSection, iKeyName, lpDefault, lpReturnedString, lpReturnedString.Capacity, iFileName)
            ReadINI = lpReturnedString.ToString
        Catch ex As Exception
            ReadINI = ""
        End Try

    End Function

    ''' <summary>
    ''' Writes one key with WritePrivateProfileString. The return value is not checked and
    ''' exceptions are swallowed, so failures are silent.
    ''' </summary>
    Public Shared Sub WriteINI(iSection As String, iKeyName As String, iNewString As String, iFileName As String)
        Dim lReturnValue As String
        Try
            lReturnValue = WritePrivateProfileString(iSection, iKeyName, iNewString, iFileName)
        Catch

        End Try

    End Sub
    ''' <summary>
    ''' Logging failures are swallowed, so a log problem never interrupts the page method that
    ''' called it.
    ''' </summary>
    Public Shared Sub logkayit(ByVal log As String)
        Try
            ' The newline goes before each message, so the file starts with an empty line and
            ' every entry sits on its own line.
            IO.File.AppendAllText(HttpContext.Current.Server.MapPath("~") & "\Log.txt", Environment.NewLine & log)
        Catch
        End Try
    End Sub
End Class
