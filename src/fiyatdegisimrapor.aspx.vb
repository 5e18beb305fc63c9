' Serves a price-change report page through two page web methods. Both read connection and naming
' settings from setting.ini at the site root, query SQL Server, and return DataSets serialized to
' JSON strings. FirstLoad returns the lookup lists for the page's filters. GetAllData returns rows
' from FIYATDEGISIM, filtered by values the client packs into one tagged string. Both open a
' connection and set the session date format to day-month-year before querying; on any failure
' they log the message through logkayit and return a string starting with "(Error): " instead of
' JSON.
Imports System.Web.Services
Imports System.Data
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO

Public Class Fiyatdegisimrapor
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Shared, so one value is held for the whole application and is overwritten on every page load
    ''' rather than kept per request.
    ''' </summary>
    Public Shared versiyon As String = ""
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Refreshes the shared version string each time the page loads.
        versiyon = GetVersion()
    End Sub



    ''' <summary>
    ''' Takes the file version resource of the assembly file that contains this code, found through
    ''' Assembly.Location.
    ''' </summary>
    Public Function GetVersion() As String
        Dim iAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim ver As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(iAssembly.Location)
        Return ver.FileVersion
    End Function
    ''' <summary>
    ''' Returns the filter lookups as one JSON DataSet whose tables are named Table, Table1 and
    ''' Table2, in the order of the three queries: division list, special codes and active POSACK
    ''' rows.
    ''' </summary>
    <WebMethod()>
    Public Shared Function FirstLoad(ByVal data As String) As String
        Dim sonuc As String = ""
        ' Every setting comes from setting.ini in the site root, and a missing key comes back as
        ' an empty string.
        Dim server As String = ReadINI("SQL", "server", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim user As String = ReadINI("SQL", "user", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim password As String = ReadINI("SQL", "password", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim database As String = ReadINI("SQL", "database", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim logodatabase As String = ReadINI("SQL", "logodatabase", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim logomaindatabase As String = ReadINI("SQL", "logomaindatabase", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim firmano As String = ReadINI("SQL", "firmano", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgudbfirmalidonem As String = ReadINI("SQL", "sorgufirmali", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgudbfirmalidonemli As String = ReadINI("SQL", "sorgufirmalidonemli", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgudbfirmalidonemliWiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim serverport As String = ReadINI("VelmerixServis", "ServerPort", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim firma As String = ReadINI("SQL", "firma", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim donem As String = ReadINI("SQL", "donem", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")

        Dim myConn As New SqlConnection
        Dim myComm As New SqlCommand
        Dim Reader As SqlDataReader
        Try
            ' The server, database and login all come from the settings above, so the target
            ' database changes with the INI file and needs no rebuild.
            myConn.ConnectionString = "Server=" & server & ";Database=" & database & ";User ID=" & user & ";Password=" & password
            myConn.Open()
            If myConn.State = ConnectionState.Open Then
                myComm.Connection = myConn
                ' DATEFORMAT dmy lasts for this connection's session, so any later
                ' string-to-datetime conversion on the same connection reads the day first.
                myComm.CommandText = "Set DateFormat dmy"
                myComm.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
            End If

            Dim data_set As New Data.DataSet
            myComm.Connection = myConn
            ' Three statements run in one batch, and the adapter fills one DataTable per result
            ' set. The first pads NR to three digits, so NR 7 with NAME X gives "007, X". The
            ' second keeps special-code rows whose CODETYPE is 1 or 4 and SPECODETYPE is 0 or 1,
            ' read from the table named by the sorgufirmali prefix.
            myComm.CommandText = "
                                SELECT CONCAT(RIGHT(CONCAT('000',NR),3),', ', NAME) AS ISYR FROM " & logomaindatabase & "..L_CAPIDIV Where FIRMNR='" & firmano & "' ORDER BY LOGICALREF ASC;
                                SELECT CODETYPE, SPECODETYPE, SPETYP1, SPECODE FROM " & logodatabase & ".." & sorgudbfirmalidonem & "_SPECODES WHERE CODETYPE IN(1,4) AND SPECODETYPE IN(0,1);
                                SELECT * FROM POSACK WHERE ACTIVE=1;
                                                                
                                ;"
            ' The adapter builds its own command from the text but reuses the connection that is
            ' already open, so Fill leaves it open and the dmy session setting still applies.
            Dim data_adapter As New SqlDataAdapter(myComm.CommandText, myConn)
            data_adapter.Fill(data_set)
            ' Newtonsoft writes the DataSet as an object keyed by table name, and each key holds
            ' an array of row objects.
            Dim jsonstring As String = JsonConvert.SerializeObject(data_set)
            sonuc = jsonstring
        Catch
            logkayit("(Error): " & Err.Description)
            sonuc = "(Error): " & Err.Description
        End Try
        ' Closing sits in its own Try after the main block, so it runs on both the success and
        ' failure paths and cannot replace the result.
        Try
            myConn.Close()
        Catch
        End Try
        Return sonuc
    End Function
    ''' <summary>
    ''' Builds the report rows. It parses filter values from data, adds one WHERE condition per
    ''' non-empty filter, runs a single parameterized query over FIYATDEGISIM, and copies each
    ''' reader row into a fixed-schema table that is serialized as JSON.
    ''' </summary>
    <WebMethod()>
    Public Shared Function GetAllData(ByVal data As String) As String
        Dim sonuc As String = ""
        Dim server As String = ReadINI("SQL", "server", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim user As String = ReadINI("SQL", "user", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim password As String = ReadINI("SQL", "password", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim database As String = ReadINI("SQL", "database", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim logodatabase As String = ReadINI("SQL", "logodatabase", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim logomaindatabase As String = ReadINI("SQL", "logomaindatabase", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim firmano As String = ReadINI("SQL", "firmano", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgudbfirmalidonem As String = ReadINI("SQL", "sorgufirmali", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgudbfirmalidonemli As String = ReadINI("SQL", "sorgufirmalidonemli", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgudbfirmalidonemliWiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim oncelik_perakende As String = ReadINI("SQL", "oncelik_perakende", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim siralama_perakende As String = ReadINI("SQL", "siralama_perakende", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim oncelik_toptan As String = ReadINI("SQL", "oncelik_toptan", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim siralama_toptan As String = ReadINI("SQL", "siralama_toptan", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")

        Dim myConn As New SqlConnection
        Dim myComm As New SqlCommand
        Try
            myConn.ConnectionString = "Server=" & server & ";Database=" & database & ";User ID=" & user & ";Password=" & password
            myConn.Open()
            If myConn.State = ConnectionState.Open Then
                myComm.Connection = myConn
                myComm.CommandText = "Set DateFormat dmy"
                myComm.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
            End If

            Dim Reader As SqlDataReader
            Dim data_set As New Data.DataSet
            ' The table is defined by hand, so every call yields the same columns and types even
            ' when no rows match; the price columns are Double and the rest are strings.
            data_set.Tables.Add("Table")
            data_set.Tables("Table").Columns.Add("FIRMANO", GetType(System.String))
            data_set.Tables("Table").Columns.Add("MALZEMEREF", GetType(System.String))
            data_set.Tables("Table").Columns.Add("MKOD", GetType(System.String))
            data_set.Tables("Table").Columns.Add("MACK", GetType(System.String))
            data_set.Tables("Table").Columns.Add("BIRIMREF", GetType(System.String))
            data_set.Tables("Table").Columns.Add("BIRIM", GetType(System.String))
            data_set.Tables("Table").Columns.Add("FISTUR", GetType(System.String))
            data_set.Tables("Table").Columns.Add("FISREF", GetType(System.String))
            data_set.Tables("Table").Columns.Add("FISNO", GetType(System.String))
            data_set.Tables("Table").Columns.Add("LINEREF", GetType(System.String))
            data_set.Tables("Table").Columns.Add("TARIH", GetType(System.String))
            data_set.Tables("Table").Columns.Add("DEGISIMID", GetType(System.String))
            data_set.Tables("Table").Columns.Add("ALFIYAT", GetType(System.Double))
            data_set.Tables("Table").Columns.Add("ALFIYATESKI", GetType(System.Double))
            data_set.Tables("Table").Columns.Add("KARORAN", GetType(System.Double))
            data_set.Tables("Table").Columns.Add("SATFIYAT", GetType(System.Double))
            data_set.Tables("Table").Columns.Add("SATFIYATESKI", GetType(System.Double))
            data_set.Tables("Table").Columns.Add("USERREF", GetType(System.String))
            data_set.Tables("Table").Columns.Add("KULADI", GetType(System.String))
            Dim newRows As DataRow

            Dim where_adet As String = ""
            Dim where_tarih As String = ""
            Dim tarih1_val As String = ""
            Dim time1_val As String = ""
            Dim tarih2_val As String = ""
            Dim time2_val As String = ""
            Dim tarih_val As String = ""
            Dim grup_select_val As String = ""
            Dim ozkod1_select_val As String = ""
            Dim ozkod2_select_val As String = ""
            Dim ozkod3_select_val As String = ""
            Dim ozkod4_select_val As String = ""
            Dim ozkod5_select_val As String = ""
            Dim barkodtex_val As String = ""
            Dim stokkodtext_val As String = ""
            Dim stokacktex_val As String = ""
            Try
                ' Each value sits between two copies of its tag, and element 1 is the text between
                ' the first and second copies, so "<barkodtex_val>123<barkodtex_val>" gives "123".
                ' If any tag is absent, the index throws and the inner Catch ends parsing.
                ' Conditions are built only after all thirteen reads, so the query then runs with
                ' no filters at all.
                tarih1_val = Split(data, "<tarih1_val>")(1)
                time1_val = Split(data, "<time1_val>")(1)
                tarih2_val = Split(data, "<tarih2_val>")(1)
                time2_val = Split(data, "<time2_val>")(1)
                grup_select_val = Split(data, "<grup_select_val>")(1)
                ozkod1_select_val = Split(data, "<ozkod1_select_val>")(1)
                ozkod2_select_val = Split(data, "<ozkod2_select_val>")(1)
                ozkod3_select_val = Split(data, "<ozkod3_select_val>")(1)
                ozkod4_select_val = Split(data, "<ozkod4_select_val>")(1)
                ozkod5_select_val = Split(data, "<ozkod5_select_val>")(1)
                barkodtex_val = Split(data, "<barkodtex_val>")(1)
                stokkodtext_val = Split(data, "<stokkodtext_val>")(1)
                stokacktex_val = Split(data, "<stokacktex_val>")(1)
                ' The date range applies only when all four date and time parts are present. It
                ' includes both ends, and its bounds are string parameters converted under the dmy
                ' session format.
                If tarih1_val <> "" And time1_val <> "" And tarih2_val <> "" And time2_val <> "" Then
                    where_tarih = where_tarih & " AND (DEG.TARIH >= @tarih1 AND DEG.TARIH <= @tarih2)"
                End If
                ' When the barcode matches no row, the subquery yields NULL, the comparison is
                ' never true and the report comes back empty; when several rows match, only one
                ' item from TOP 1 is used.
                If barkodtex_val <> "" Then where_tarih = where_tarih & " AND DEG.MALZEMEREF =(SELECT TOP 1 ITEMREF FROM " & logodatabase & ".." & sorgudbfirmalidonem & "_UNITBARCODE WHERE BARCODE=@barkod)"
                ' The code and name filters match substrings anywhere because the value is wrapped
                ' in % wildcards. Conditions are joined with AND, so each added filter narrows the
                ' result.
                If stokkodtext_val <> "" Then where_tarih = where_tarih & " AND DEG.MALZEMEREF IN(SELECT LOGICALREF FROM " & logodatabase & ".." & sorgudbfirmalidonem & "_ITEMS WHERE CODE LIKE '%' + @stokkod + '%')"
                If stokacktex_val <> "" Then where_tarih = where_tarih & " AND DEG.MALZEMEREF IN(SELECT LOGICALREF FROM " & logodatabase & ".." & sorgudbfirmalidonem & "_ITEMS WHERE NAME LIKE '%' + @stokack + '%')"
                If grup_select_val <> "" Then where_tarih = where_tarih & " AND DEG.MALZEMEREF IN(SELECT LOGICALREF FROM " & logodatabase & ".." & sorgudbfirmalidonem & "_ITEMS WHERE STGRPCODE=@grup)"
                If ozkod1_select_val <> "" Then where_tarih = where_tarih & " AND DEG.MALZEMEREF IN(SELECT LOGICALREF FROM " & logodatabase & ".." & sorgudbfirmalidonem & "_ITEMS WHERE SPECODE=@ozkod1)"
                If ozkod2_select_val <> "" Then where_tarih = where_tarih & " AND DEG.MALZEMEREF IN(SELECT LOGICALREF FROM " & logodatabase & ".." & sorgudbfirmalidonem & "_ITEMS WHERE SPECODE2=@ozkod2)"
                If ozkod3_select_val <> "" Then where_tarih = where_tarih & " AND DEG.MALZEMEREF IN(SELECT LOGICALREF FROM " & logodatabase & ".." & sorgudbfirmalidonem & "_ITEMS WHERE SPECODE3=@ozkod3)"
                If ozkod4_select_val <> "" Then where_tarih = where_tarih & " AND DEG.MALZEMEREF IN(SELECT LOGICALREF FROM " & logodatabase & ".." & sorgudbfirmalidonem & "_ITEMS WHERE SPECODE4=@ozkod4)"
                If ozkod5_select_val <> "" Then where_tarih = where_tarih & " AND DEG.MALZEMEREF IN(SELECT LOGICALREF FROM " & logodatabase & ".." & sorgudbfirmalidonem & "_ITEMS WHERE SPECODE5=@ozkod5)"
            Catch
            End Try

            myComm.Connection = myConn
            ' Subqueries add the item code and name and the user name to each change row, and
            ' styles 104 and 8 format the date as dd.mm.yyyy hh:mi:ss. SATISFIYATESKI is the sale
            ' price of the latest earlier change with DRM=1 for the same item and unit, or 0 when
            ' none exists; prior DRM=1 rows ID 5 at 10 and ID 8 at 12 give 12 for row ID 9. The
            ' ID>0 anchor lets every appended condition start with AND.
            myComm.CommandText = "SELECT DEG.*,
                                TARIH_=CONVERT(varchar,DEG.TARIH,104) + ' ' + CONVERT(varchar,DEG.TARIH,8) ,
                                MKOD=(SELECT CODE FROM " & logodatabase & ".." & sorgudbfirmalidonem & "_ITEMS WHERE LOGICALREF=DEG.MALZEMEREF),
                                MACK=(SELECT NAME FROM " & logodatabase & ".." & sorgudbfirmalidonem & "_ITEMS WHERE LOGICALREF=DEG.MALZEMEREF),
                                KULADI=(SELECT ADI FROM " & database & "..KULLANICI WHERE ID=DEG.USERREF),
                                SATISFIYATESKI=ISNULL((SELECT TOP 1 ISNULL(SATFIYAT,0) FROM " & database & "..FIYATDEGISIM WHERE DRM=1 AND MALZEMEREF=DEG.MALZEMEREF AND BIRIMREF=DEG.BIRIMREF AND ID < DEG.ID ORDER BY ID DESC),0) 
                                FROM " & database & "..FIYATDEGISIM DEG WHERE ID>0 " & where_tarih & " ORDER BY DEG.TARIH ASC;"
            ' Every parameter is added whether or not its condition was appended, and each date
            ' bound is its date and time joined by a space.
            myComm.Parameters.AddWithValue("@tarih1", tarih1_val & " " & time1_val)
            myComm.Parameters.AddWithValue("@tarih2", tarih2_val & " " & time2_val)
            myComm.Parameters.AddWithValue("@barkod", barkodtex_val)
            myComm.Parameters.AddWithValue("@stokkod", stokkodtext_val)
            myComm.Parameters.AddWithValue("@stokack", stokacktex_val)
            myComm.Parameters.AddWithValue("@grup", grup_select_val)
            myComm.Parameters.AddWithValue("@ozkod1", ozkod1_select_val)
            myComm.Parameters.AddWithValue("@ozkod2", ozkod2_select_val)
            myComm.Parameters.AddWithValue("@ozkod3", ozkod3_select_val)
            myComm.Parameters.AddWithValue("@ozkod4", ozkod4_select_val)
            myComm.Parameters.AddWithValue("@ozkod5", ozkod5_select_val)
            Reader = myComm.ExecuteReader()
            ' Columns are read by name, so the query must keep returning these aliases. TARIH
            ' takes the formatted TARIH_ text and DEGISIMID takes the row's ID, while the price
            ' strings go into Double columns through DataRow conversion.
            Do While Reader.Read
                newRows = data_set.Tables("Table").NewRow
                newRows("FIRMANO") = (Reader.Item("FIRMANO").ToString())
                newRows("MALZEMEREF") = (Reader.Item("MALZEMEREF").ToString())
                newRows("MKOD") = (Reader.Item("MKOD").ToString())
                newRows("MACK") = (Reader.Item("MACK").ToString())
                newRows("BIRIMREF") = (Reader.Item("BIRIMREF").ToString())
                newRows("BIRIM") = (Reader.Item("BIRIM").ToString())
                newRows("FISTUR") = (Reader.Item("FISTUR").ToString())
                newRows("FISREF") = (Reader.Item("FISREF").ToString())
                newRows("FISNO") = (Reader.Item("FISNO").ToString())
                newRows("LINEREF") = (Reader.Item("LINEREF").ToString())
                newRows("TARIH") = (Reader.Item("TARIH_").ToString())
                newRows("DEGISIMID") = (Reader.Item("ID").ToString())
                newRows("ALFIYAT") = (Reader.Item("ALFIYAT").ToString())
                newRows("ALFIYATESKI") = (Reader.Item("ALFIYATESKI").ToString())
                newRows("KARORAN") = (Reader.Item("KARORAN").ToString())
                newRows("SATFIYAT") = (Reader.Item("SATFIYAT").ToString())
                newRows("SATFIYATESKI") = (Reader.Item("SATISFIYATESKI").ToString())
                newRows("USERREF") = (Reader.Item("USERREF").ToString())
                newRows("KULADI") = (Reader.Item("KULADI").ToString())
                data_set.Tables("Table").Rows.Add(newRows)
            Loop
            ' The reader is closed here, before the connection is closed in the cleanup block
            ' below.
            Reader.Close()

            Dim jsonstring As String = JsonConvert.SerializeObject(data_set)
            sonuc = jsonstring
        Catch
            logkayit("(Error): " & Err.Description)
            sonuc = "(Error): " & Err.Description
        End Try
        Try
            myConn.Close()
        Catch
        End Try
        Return sonuc
    End Function
    ''' <summary>
    ''' Converts a number string to dot-decimal form by counting separators. One dot plus one comma,
    ''' as in "1.100,50", gives "1100.50"; one comma and no dot, as in "100,50", gives "100.50". Any
    ''' other mix, such as "100.50" or "1.100.200,50", is returned unchanged. A Nothing input makes
    ''' both Split calls throw into their Catch blocks, so Nothing is returned.
    ''' </summary>
    Public Shared Function rakamduzelt(ByVal rakam As String) As String
        rakamduzelt = "0"
        Dim nokta As Integer = 0
        Dim virgul As Integer = 0
        Try
            rakamduzelt = rakam
        Catch

        End Try
        Try
            Dim col = rakamduzelt.Split(".")
            nokta = col.Length - 1
        Catch
            nokta = 0
        End Try
        Try
            Dim col = rakamduzelt.Split(",")
            virgul = col.Length - 1
        Catch
            virgul = 0
        End Try
        Try
            ' The thousands dot is removed before the comma becomes the decimal point; reversing
            ' the two steps would leave two dots and then strip both.
            If nokta = 1 And virgul = 1 Then '1.100,50
                rakamduzelt = Replace(rakamduzelt, ".", "")
                rakamduzelt = Replace(rakamduzelt, ",", ".")
            ElseIf nokta = 0 And virgul = 1 Then '100,50
                rakamduzelt = Replace(rakamduzelt, ",", ".")
            End If
        Catch
            rakamduzelt = "0"
        End Try
    End Function
    ''' <summary>
    ''' Applies the same separator counting and conversion as rakamduzelt and gives the same result
    ''' for every input.
    ''' </summary>
    Public Shared Function rakamvn(ByVal rakam As String) As String
        rakamvn = "0"
        Dim nokta As Integer = 0
        Dim virgul As Integer = 0
        Try
            rakamvn = rakam
        Catch

        End Try
        Try
            Dim col = rakamvn.Split(".")
            nokta = col.Length - 1
        Catch
            nokta = 0
        End Try
        Try
            Dim col = rakamvn.Split(",")
            virgul = col.Length - 1
        Catch
            virgul = 0
        End Try
        Try
            If nokta = 1 And virgul = 1 Then '1.100,50
                rakamvn = Replace(rakamvn, ".", "")
                rakamvn = Replace(rakamvn, ",", ".")
            ElseIf nokta = 0 And virgul = 1 Then '100,50
                rakamvn = Replace(rakamvn, ",", ".")
            End If
        Catch
            rakamvn = "0"
        End Try
    End Function
    ''' <summary>
    ''' Reads one key through GetPrivateProfileString into a 1024-character buffer. A missing key or
    ''' file returns the empty default, and longer values are cut to fit the buffer. The result is
    ''' returned as an Object holding a String.
    ''' </summary>
    Public Shared Function ReadINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iFileName As String) As Object
        Try
            Dim iStrSize As Integer
            Dim objResult As New System.Text.StringBuilder(1024)
            Dim iDefaultValue As String = ""
            iStrSize = GetPrivateProfileString(iSection, iKeyName, iDefaultValue, objResult, objResult.Capacity, iFileName)
            ReadINI = objResult.ToString()
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Writes or replaces one key in the INI file, and any failure is ignored, so the caller gets
    ''' no sign that the write failed.
    ''' </summary>
    Public Shared Sub WriteINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iNewString As String, ByVal iFileName As String)
        Try
            Dim iRes As String
            iRes = WritePrivateProfileString(iSection, iKeyName, iNewString, iFileName)
        Catch

        End Try
    End Sub
    ''' <summary>
    ''' Appends the message to Log.txt in the site root with a newline in front, so each entry takes
    ''' one line. It needs HttpContext.Current, and any write failure is ignored.
    ''' </summary>
    Public Shared Sub logkayit(ByVal log As String)
        Try
            File.AppendAllText(System.Web.HttpContext.Current.Server.MapPath("~") & "\Log.txt", Environment.NewLine & log)
        Catch
        End Try
    End Sub
End Class
