' Serves a report page whose two page methods (FirstLoad and GetAllData) each read SQL settings
' from setting.ini, open a SQL Server connection and return a DataSet serialized as JSON text.
' FirstLoad returns the lookup lists used to fill the filters. GetAllData parses a tagged filter
' string into WHERE fragments and parameters and returns up to 1000 detail lines with header
' fields attached. On failure both methods append the message to Log.txt and return text starting
' with "(Error): " instead of JSON, so callers must check for that prefix. Page_Load only records
' the assembly file version in a shared field.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Web
Imports System.Web.Services
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Runtime
Imports Newtonsoft.Json.Linq
Imports System.Dynamic
Imports Newtonsoft.Json.Serialization
Imports System.Web.Services.Protocols
Imports System.Reflection



Public Class MalzemeRapor
    Inherits System.Web.UI.Page
    Public Shared DataRefres As Integer = 0


    ''' <summary>
    ''' Shared, so one value is held per application domain and every request and session sees the
    ''' same text; each page load overwrites it.
    ''' </summary>
    Public Shared versiyon As String = ""
    ''' <summary>
    ''' Reads the version resource of the file the executing assembly was loaded from, so the result
    ''' follows the compiled file's version info rather than anything in the page.
    ''' </summary>
    Public Function GetVersion() As String
        Dim asm = Assembly.GetExecutingAssembly
        Dim Info = FileVersionInfo.GetVersionInfo(asm.Location)
        Return Info.FileVersion
    End Function

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        versiyon = GetVersion()

    End Sub


    ''' <summary>
    ''' The data argument is ignored. Fill turns the three result sets below into Table, Table1 and
    ''' Table2, in statement order.
    ''' </summary>
    <WebMethod()>
    Public Shared Function FirstLoad(ByVal data As String) As String
        Dim Sonuc As String = ""
        ' ReadINI passes "" as its default, so a missing key yields an empty part in the
        ' connection string or table names rather than an error here.
        Dim server As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqluser As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqlpassword As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim database As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim logodatabase As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim logomaindatabase As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim FirmaNo As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmali As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmalidonemli As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmalidonemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") + "\setting.ini")

        Dim Baglanti As New SqlConnection
        Dim Komut As New SqlCommand
        Dim SqlOku As SqlDataReader
        Try
            Baglanti.ConnectionString = "Server=" & server & ";Database=" & database & ";User ID=" & sqluser & ";Password=" & sqlpassword & ""
            Baglanti.Open()
            If Baglanti.State = ConnectionState.Open Then
                Komut.Connection = Baglanti
                ' A session setting on this open connection, so it must run before the report
                ' query on the same connection. Date strings sent later are then read day-first.
                Komut.CommandText = "Set DateFormat dmy"
                Komut.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
            End If
            Dim Oku As DataSet = New DataSet
            Komut.Connection = Baglanti
            ' NR is zero-padded to three digits, e.g. NR 5 with name X gives "005, X". That
            ' three-character prefix is what GetAllData's LEFT(ISYR,3) filter compares against.
            ' The other two statements return special-code rows of CODETYPE 1 or 4 and SPECODETYPE
            ' 0 or 1, and the active POSACK rows.
            Komut.CommandText = "
                                SELECT CONCAT(RIGHT(CONCAT('000',NR),3),', ', NAME) AS ISYR FROM " & logomaindatabase & "..L_CAPIDIV Where FIRMNR='" & FirmaNo & "' ORDER BY LOGICALREF ASC;
                                SELECT CODETYPE, SPECODETYPE, SPETYP1, SPECODE FROM " & logodatabase & ".." & sorgufirmali & "_SPECODES WHERE CODETYPE IN(1,4) AND SPECODETYPE IN(0,1);
                                SELECT * FROM POSACK WHERE ACTIVE=1;
                                                                
                                ;"
            Dim KomutAdaptor As SqlDataAdapter = New SqlDataAdapter(Komut.CommandText, Baglanti)
            KomutAdaptor.Fill(Oku)
            ' Newtonsoft writes a DataSet as an object keyed by table name, e.g.
            ' {"Table":[...],"Table1":[...],"Table2":[...]}, one array of row objects per table.
            Dim bitissonuc As String = JsonConvert.SerializeObject(Oku)
            Sonuc = bitissonuc

        Catch ex As Exception
            ' Err.Description holds the message of the exception just caught, and the same text
            ' goes back to the caller.
            logkayit("(Error): " & Err.Description)
            Sonuc = "(Error): " & Err.Description
        End Try
        ' Closing sits in its own Try so a failure there cannot replace Sonuc, which is already
        ' set by either branch above.
        Try
            Baglanti.Close()
        Catch ex As Exception

        End Try

        Return Sonuc
    End Function
    ''' <summary>
    ''' Expects data as values wrapped in named tags. Header conditions collect in
    ''' sorgukosullaristok, applied to FATFIS. Item conditions collect in sorgukosullaristokfatura,
    ''' applied to FATDETAY. Both are then spliced into one query.
    ''' </summary>
    <WebMethod()>
    Public Shared Function GetAllData(ByVal data As String) As String
        Dim Sonuc As String = ""
        Dim server As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqluser As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqlpassword As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim database As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim logodatabase As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim logomaindatabase As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim FirmaNo As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmali As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmalidonemli As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmalidonemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") + "\setting.ini")

        Dim Baglanti As New SqlConnection
        Dim Komut As New SqlCommand
        Dim SqlOku As SqlDataReader
        Try
            Baglanti.ConnectionString = "Server=" & server & ";Database=" & database & ";User ID=" & sqluser & ";Password=" & sqlpassword & ""
            Baglanti.Open()
            If Baglanti.State = ConnectionState.Open Then
                Komut.Connection = Baglanti
                Komut.CommandText = "Set DateFormat dmy"
                Komut.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
            End If
            Dim Oku As DataSet = New DataSet

            Dim sorgukosullaristokfatura As String = ""
            Dim sorgukosullaristok As String = ""
            Dim tarih1_val As String = ""
            Dim time1_val As String = ""
            Dim tarih2_val As String = ""
            Dim time2_val As String = ""
            Dim isyeri_select_val As String = ""
            Dim grup_select_val As String = ""
            Dim ozkod1_select_val As String = ""
            Dim ozkod2_select_val As String = ""
            Dim ozkod3_select_val As String = ""
            Dim ozkod4_select_val As String = ""
            Dim ozkod5_select_val As String = ""
            Dim barkodtex_val As String = ""
            Dim stokkodtext_val As String = ""
            Dim stokacktex_val As String = ""
            Dim carikodtext_val As String = ""
            Dim cariacktex_val As String = ""
            Try
                ' Split(...)(1) returns the text between the first and second occurrence of the
                ' tag, so each value must be wrapped on both sides. For example,
                ' "<stokkodtext_val>A1<stokkodtext_val>" gives "A1". If a tag is absent, indexing
                ' throws, the empty Catch below swallows it and no condition at all is added,
                ' since every tag is read before any condition is built.
                tarih1_val = Split(data, "<tarih1_val>")(1)
                time1_val = Split(data, "<time1_val>")(1)
                tarih2_val = Split(data, "<tarih2_val>")(1)
                time2_val = Split(data, "<time2_val>")(1)
                isyeri_select_val = Split(data, "<isyeri_select_val>")(1)
                grup_select_val = Split(data, "<grup_select_val>")(1)
                ozkod1_select_val = Split(data, "<ozkod1_select_val>")(1)
                ozkod2_select_val = Split(data, "<ozkod2_select_val>")(1)
                ozkod3_select_val = Split(data, "<ozkod3_select_val>")(1)
                ozkod4_select_val = Split(data, "<ozkod4_select_val>")(1)
                ozkod5_select_val = Split(data, "<ozkod5_select_val>")(1)
                barkodtex_val = Split(data, "<barkodtex_val>")(1)
                stokkodtext_val = Split(data, "<stokkodtext_val>")(1)
                stokacktex_val = Split(data, "<stokacktex_val>")(1)
                carikodtext_val = Split(data, "<carikodtext_val>")(1)
                cariacktex_val = Split(data, "<cariacktex_val>")(1)


                ' The list is spliced in as literal text, so it is accepted only when it holds
                ' digits, commas, apostrophes and spaces. For example, "'001','005'" becomes
                ' LEFT(ISYR,3) IN('001','005'). The <> "" test is needed because the pattern also
                ' matches an empty string.
                If isyeri_select_val <> "" And Regex.IsMatch(isyeri_select_val, "^[0-9,' ]*$") Then
                    sorgukosullaristok = sorgukosullaristok & " AND LEFT(ISYR,3) IN(" & isyeri_select_val & ")"
                End If

                ' Applied only when all four parts are present. Each bound is date and time joined
                ' by a space, and SQL Server converts it under the dmy format set earlier on this
                ' connection.
                If tarih1_val <> "" And time1_val <> "" And tarih2_val <> "" And time2_val <> "" Then
                    sorgukosullaristok = sorgukosullaristok & " AND (TARIH >= @tarih1 AND TARIH <= @tarih2)"
                    Komut.Parameters.AddWithValue("@tarih1", tarih1_val & " " & time1_val)
                    Komut.Parameters.AddWithValue("@tarih2", tarih2_val & " " & time2_val)
                End If
                If carikodtext_val <> "" Then
                    sorgukosullaristok = sorgukosullaristok & " AND CKOD =@carikod"
                    Komut.Parameters.AddWithValue("@carikod", carikodtext_val)
                End If
                If cariacktex_val <> "" Then
                    ' Starts-with match. Any % or _ in the typed text still acts as a LIKE
                    ' wildcard because it is concatenated before the '%'.
                    sorgukosullaristok = sorgukosullaristok & " AND UNVAN LIKE @cariack + '%'"
                    Komut.Parameters.AddWithValue("@cariack", cariacktex_val)
                End If

                If barkodtex_val <> "" Then
                    ' Uses only the first item that carries the barcode. If no barcode matches,
                    ' the subquery yields NULL and MREF = NULL selects no rows.
                    sorgukosullaristokfatura = sorgukosullaristokfatura & " AND MREF =(SELECT TOP 1 ITEMREF FROM " & logodatabase & ".." & sorgufirmali & "_UNITBARCODE WHERE BARCODE=@barkod)"
                    Komut.Parameters.AddWithValue("@barkod", barkodtex_val)
                End If
                If stokkodtext_val <> "" Then
                    sorgukosullaristokfatura = sorgukosullaristokfatura & " AND MKOD =@stokkod"
                    Komut.Parameters.AddWithValue("@stokkod", stokkodtext_val)
                End If
                If stokacktex_val <> "" Then
                    sorgukosullaristokfatura = sorgukosullaristokfatura & " AND MACK LIKE @stokack + '%'"
                    Komut.Parameters.AddWithValue("@stokack", stokacktex_val)
                End If
                If grup_select_val <> "" Then
                    ' Table names come from settings while the values are parameters. Every
                    ' selected filter is ANDed, so choosing the group and several special codes
                    ' narrows the result further.
                    sorgukosullaristokfatura = sorgukosullaristokfatura & " AND MREF IN(SELECT LOGICALREF FROM " & logodatabase & ".." & sorgufirmali & "_ITEMS WHERE STGRPCODE=@grup)"
                    Komut.Parameters.AddWithValue("@grup", grup_select_val)
                End If

                If ozkod1_select_val <> "" Then
                    sorgukosullaristokfatura = sorgukosullaristokfatura & " AND MREF IN(SELECT LOGICALREF FROM " & logodatabase & ".." & sorgufirmali & "_ITEMS WHERE SPECODE=@ozkod1)"
                    Komut.Parameters.AddWithValue("@ozkod1", ozkod1_select_val)
                End If
                If ozkod2_select_val <> "" Then
                    sorgukosullaristokfatura = sorgukosullaristokfatura & " AND MREF IN(SELECT LOGICALREF FROM " & logodatabase & ".." & sorgufirmali & "_ITEMS WHERE SPECODE2=@ozkod2)"
                    Komut.Parameters.AddWithValue("@ozkod2", ozkod2_select_val)
                End If
                If ozkod3_select_val <> "" Then
                    sorgukosullaristokfatura = sorgukosullaristokfatura & " AND MREF IN(SELECT LOGICALREF FROM " & logodatabase & ".." & sorgufirmali & "_ITEMS WHERE SPECODE3=@ozkod3)"
                    Komut.Parameters.AddWithValue("@ozkod3", ozkod3_select_val)
                End If
                If ozkod4_select_val <> "" Then
                    sorgukosullaristokfatura = sorgukosullaristokfatura & " AND MREF IN(SELECT LOGICALREF FROM " & logodatabase & ".." & sorgufirmali & "_ITEMS WHERE SPECODE4=@ozkod4)"
                    Komut.Parameters.AddWithValue("@ozkod4", ozkod4_select_val)
                End If
                If ozkod5_select_val <> "" Then
                    sorgukosullaristokfatura = sorgukosullaristokfatura & " AND MREF IN(SELECT LOGICALREF FROM " & logodatabase & ".." & sorgufirmali & "_ITEMS WHERE SPECODE5=@ozkod5)"
                    Komut.Parameters.AddWithValue("@ozkod5", ozkod5_select_val)
                End If

            Catch ex As Exception

            End Try

            Komut.Connection = Baglanti
            ' The ID>0 predicates let every appended fragment begin with AND. Each header column
            ' is fetched per detail row by a correlated subquery on FATFISREF. TARIH comes back as
            ' dd.MM.yyyy HH:mm text. POSACK is reached through the header's POSREF. TOPFIYAT adds
            ' net and tax, e.g. 100 + 18 = 118. TOP 1000 has no ORDER BY, so which rows are kept
            ' beyond that limit is left to the server.
            Komut.CommandText = " SELECT TOP 1000 DET.*,
                                TOPFIYAT=(DET.NETTUTAR + DET.KDVTUTAR),
                                TARIH=(SELECT TOP 1  FORMAT(TARIH, 'dd.MM.yyyy HH:mm') AS TARIH FROM FATFIS WHERE ID=DET.FATFISREF), 
                                TIP=(SELECT TOP 1  TIP FROM FATFIS WHERE ID=DET.FATFISREF),
                                FISNO=(SELECT TOP 1  FISNO FROM FATFIS WHERE ID=DET.FATFISREF),
                                BELNO=(SELECT TOP 1  BELNO FROM FATFIS WHERE ID=DET.FATFISREF),
                                ISYR=(SELECT TOP 1 ISYR FROM FATFIS WHERE ID=DET.FATFISREF),
                                POS=(SELECT TOP 1  POS FROM FATFIS WHERE ID=DET.FATFISREF),
                                POSACK=(SELECT TOP 1  ACK FROM POSACK WHERE POSREF=(SELECT TOP 1 POSREF FROM FATFIS WHERE ID=DET.FATFISREF)),
                                CKOD=(SELECT TOP 1  CKOD FROM FATFIS WHERE ID=DET.FATFISREF),
                                UNVAN=(SELECT TOP 1  UNVAN FROM FATFIS WHERE ID=DET.FATFISREF) 
                                FROM FATDETAY DET WHERE DET.ID>0 " & sorgukosullaristokfatura & " AND DET.FATFISREF IN (SELECT ID FROM FATFIS WHERE ID>0 " & sorgukosullaristok & ");"


            ' Built from Komut itself, unlike FirstLoad, so the parameters added above travel with
            ' the query. The single result set becomes "Table" in the JSON.
            Dim KomutAdaptor As SqlDataAdapter = New SqlDataAdapter(Komut)
            KomutAdaptor.Fill(Oku)
            Dim bitissonuc As String = JsonConvert.SerializeObject(Oku)
            Sonuc = bitissonuc

        Catch ex As Exception
            logkayit("(Error): " & Err.Description)
            Sonuc = "(Error): " & Err.Description
        End Try
        Try
            Baglanti.Close()
        Catch ex As Exception

        End Try


        Return Sonuc
    End Function


    ''' <summary>
    ''' Turns comma-decimal text into dot-decimal text. Dots are removed as thousands separators and
    ''' the comma becomes the decimal point, e.g. "1.234,56" becomes "1234.56".
    ''' </summary>
    Public Shared Function rakamvn(ByVal rakam As String) As String


        Dim rakamf As String = "0"
        Try
            rakamf = rakam
        Catch
        End Try

        Try
            rakamf = Replace(rakamf, ".", "")
            rakamf = Replace(rakamf, ",", ".")
        Catch
            rakamf = "0"
        End Try

        Try
            ' Double.IsNaN forces an implicit string-to-Double conversion. Text that cannot
            ' convert throws and yields "0", and a NaN or infinite value becomes 0, stored as "0".
            ' Otherwise the converted string is returned unchanged.
            If Double.IsNaN(rakamf) Or Double.IsInfinity(rakamf) Then rakamf = 0
        Catch
            rakamf = "0"
        End Try

        Return rakamf
    End Function


    ''' <summary>
    ''' The buffer holds 1024 characters, so longer values come back cut to fit. A missing section,
    ''' key or file returns the "" default, and any exception also returns "". The result is typed
    ''' Object, but callers assign it to String.
    ''' </summary>
    Public Shared Function ReadINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iFileName As String) As Object
        Try
            Dim NoOfCharCopied As Integer
            Dim RetVal As New StringBuilder(1024)
            Dim SDef As String
            SDef = ""
            NoOfCharCopied = GetPrivateProfileString(iSection, iKeyName, SDef, RetVal, RetVal.Capacity, iFileName)
            Return RetVal.ToString()
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The API result is stored and then dropped, and exceptions are swallowed, so the caller gets
    ''' no sign of whether the write happened.
    ''' </summary>
    Public Shared Sub WriteINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iNewString As String, ByVal iFileName As String)
        Try
            Dim r2 As String
            r2 = WritePrivateProfileString(iSection, iKeyName, iNewString, iFileName)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' The newline goes before each message, so entries sit on separate lines and the file starts
    ''' with an empty line. The path relies on HttpContext.Current, and any failure, including
    ''' outside a request, is swallowed so logging never breaks a page method.
    ''' </summary>
    Public Shared Sub logkayit(ByVal log As String)
        Try
            File.AppendAllText(HttpContext.Current.Server.MapPath("~") + "\Log.txt", System.Environment.NewLine & log)
        Catch
        End Try
    End Sub

End Class
