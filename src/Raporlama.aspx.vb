' Serves a reporting page through two page methods. Each method reads its SQL settings from
' setting.ini in the application root, opens its own connection and builds optional filters from
' tagged values in one string argument. It returns either JSON text or a string starting "(Error):
' ". GetAllData returns the summary: today's long date, the distinct workplaces, the active POSACK
' rows and per-POSREF totals of TAHSILAT for six FISTIP/TIP pairs. CellClickData returns the
' TAHSILAT rows behind one cell, chosen by a column index. ReadINI supplies every setting,
' logkayit appends queries and errors to Log.txt, and the Shared fields DataRefres and versiyon
' are rewritten by requests and seen by all of them.
Imports Newtonsoft
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Web
Imports System.Web.Script
Imports System.Web.Script.Serialization
Imports WebSocket4Net
Public Class Raporlama
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Refresh interval in milliseconds, rewritten from key saniye of section DataRefres on every
    ''' call of either page method. Being Shared, one value serves every user and request. It stays
    ''' 0 until a call reads a valid number, and a failed read keeps the previous value.
    ''' </summary>
    Public Shared DataRefres As Integer = 0
    ''' <summary>
    ''' File version of the assembly, set on each page load and shared by all requests; it is empty
    ''' until the first load.
    ''' </summary>
    Public Shared versiyon As String = ""
    ''' <summary>
    ''' Reads the file version resource of the assembly file that holds this code.
    ''' </summary>
    Public Function GetVersion() As String
        Dim currentAssembly As Assembly = Assembly.GetExecutingAssembly()
        Dim info As FileVersionInfo = FileVersionInfo.GetVersionInfo(currentAssembly.Location)
        Return info.FileVersion
    End Function
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Rewritten on every load of the page, postbacks included.
        versiyon = GetVersion()
    End Sub
    ''' <summary>
    ''' Page method returning the summary as JSON. Parsing fails softly: a missing tag only drops
    ''' filters. Any connection or SQL error comes back as "(Error): " plus the message, so the
    ''' caller must test for that prefix before parsing JSON.
    ''' </summary>
    <System.Web.Services.WebMethod()>
    Public Shared Function GetAllData(ByVal data As String) As String
        Dim rtnstr As String
        rtnstr = ""


        ' Each ReadINI call reads setting.ini anew, so a changed value is used by the next call.
        Dim serverhost As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim serverhostuser As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim serverhostpass As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim serverdb As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim logodatabase As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim logomaindatabase As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim firmanumarasi As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmali As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmalidonemli As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmalidonemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") + "\setting.ini")

        Try
            ' Example: saniye=30 gives 30000. A missing or non-numeric value throws in CInt. So
            ' does a value above 2147483, whose product overflows Integer. The exception is
            ' swallowed and DataRefres stays unchanged.
            DataRefres = CInt(ReadINI("DataRefres", "saniye", HttpContext.Current.Server.MapPath("~") + "\setting.ini")) * 1000
        Catch
        End Try

        ' Declared before the Try so the Close after it can reach the connection whichever way the
        ' Try ends.
        Dim conn As SqlClient.SqlConnection
        conn = New SqlClient.SqlConnection
        Dim sqlcmd As SqlClient.SqlCommand
        sqlcmd = New SqlClient.SqlCommand
        Dim reader As SqlClient.SqlDataReader
        Try

            ' Built by plain concatenation of the ini values; with user and password given, SQL
            ' Server authentication is used.
            conn.ConnectionString = "Server=" + serverhost + ";Database=" + serverdb + ";User ID=" + serverhostuser + ";Password=" + serverhostpass
            ' Open throws on failure, which jumps to the outer Catch with its error string. The
            ' Else below covers only a connection that opened but does not report Open.
            conn.Open()

            If conn.State = ConnectionState.Open = True Then
                sqlcmd.Connection = conn
                ' Run on the same connection as the report query. Because of it, the string
                ' parameters @tarih1 and @tarih2 convert to datetime with the day read before the
                ' month.
                sqlcmd.CommandText = "Set DateFormat dmy"
                sqlcmd.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
            End If

            Dim datalogolib As New DataSet
            Dim satistop_isyeri_val As String = ""
            Dim satistop_pos_val As String = ""
            Dim satistop_tarih1_val As String = ""
            Dim satistop_time1_val As String = ""
            Dim satistop_tarih2_val As String = ""
            Dim satistop_time2_val As String = ""
            Dim wherequery As String = ""
            Try
                ' Split on a tag takes the text between its first and second occurrence, so each
                ' value is wrapped in the same tag twice: "<satistop_pos_val>7<satistop_pos_val>"
                ' gives "7", and a tag given once yields everything after it. A missing tag raises
                ' an index error that the empty Catch swallows. That value and all later ones stay
                ' empty and their filters stay off, while filters already built are kept.
                satistop_isyeri_val = Split(data, "<satistop_isyeri_val>")(1)
                satistop_pos_val = Split(data, "<satistop_pos_val>")(1)
                satistop_tarih1_val = Split(data, "<satistop_tarih1_val>")(1)
                satistop_time1_val = Split(data, "<satistop_time1_val>")(1)
                satistop_tarih2_val = Split(data, "<satistop_tarih2_val>")(1)
                satistop_time2_val = Split(data, "<satistop_time2_val>")(1)

                ' Each workplace of the list is bound as a parameter, without its quotes, and is compared
                ' with the first three characters of ISYR. A value holding anything other than word
                ' characters, apostrophes, commas and spaces adds no workplace filter at all.
                If satistop_isyeri_val <> "" AndAlso Text.RegularExpressions.Regex.IsMatch(satistop_isyeri_val, "^[\w', ]*$") Then
                    Dim isyeri_liste As New List(Of String)
                    For Each parca As String In satistop_isyeri_val.Split(","c)
                        ' Names are numbered by list size before each Add. The list "'001', '002'"
                        ' binds @isyr0="001" and @isyr1="002" and appends " AND LEFT(ISYR,3)
                        ' IN(@isyr0,@isyr1)".
                        isyeri_liste.Add("@isyr" & isyeri_liste.Count)
                        sqlcmd.Parameters.AddWithValue(isyeri_liste.Last, parca.Trim().Trim("'"c))
                    Next
                    wherequery = wherequery & " AND LEFT(ISYR,3) IN(" & String.Join(",", isyeri_liste) & ")"
                End If
                If satistop_pos_val <> "" Then
                    wherequery = wherequery & " AND POSREF = @posref"
                    sqlcmd.Parameters.AddWithValue("@posref", satistop_pos_val)
                End If

                ' The range applies only when all four parts are non-empty. Each bound is the
                ' date, a space, then the time, read under the dmy setting above.
                If satistop_tarih1_val <> "" And satistop_time1_val <> "" And satistop_tarih2_val <> "" And satistop_time2_val <> "" Then
                    wherequery = wherequery & " AND (TARIH >= @tarih1 AND TARIH <= @tarih2)"
                    sqlcmd.Parameters.AddWithValue("@tarih1", satistop_tarih1_val & " " & satistop_time1_val)
                    sqlcmd.Parameters.AddWithValue("@tarih2", satistop_tarih2_val & " " & satistop_time2_val)
                End If
            Catch
            End Try


            ' BUGUN is added before Fill. Fill then adds one table per result set under the
            ' adapter's default names Table, Table1 and Table2: the ISYR list, the active POSACK
            ' rows and the union of totals.
            datalogolib.Tables.Add("BUGUN")
            datalogolib.Tables("BUGUN").Columns.Add("TARIH")

            Dim robj As DataRow
            robj = datalogolib.Tables("BUGUN").NewRow
            ' Format "D" is the long date pattern of the current culture, so wording and order
            ' follow the server's culture.
            robj("TARIH") = Now.ToString("D")
            datalogolib.Tables("BUGUN").Rows.Add(robj)

            ' One wherequery text and one set of parameters serve all six branches, since a SQL
            ' parameter may be referenced many times. Each branch totals TUTAR per POSREF for one
            ' FISTIP/TIP pair: (1,3), (1,2), (1,4), (1,8), (2,3), (2,2). FISTIP and TIP differ by
            ' branch, so UNION removes no rows across branches, and ISNULL turns an all-null sum
            ' into 0. The filters reach only TAHSILAT; the ISYR and POSACK result sets are never
            ' filtered.
            sqlcmd.Connection = conn
            sqlcmd.CommandText = "
                                SELECT ISYR FROM FATFIS GROUP BY ISYR;
                                SELECT * FROM POSACK WHERE ACTIVE=1;
                 
                                SELECT 
                                MAX(THS.FISTIP) AS FISTIP,
					            MAX(THS.TIP) AS TIP,
                                MAX(THS.ISYR) AS ISYR,
                                POSREF=THS.POSREF,
                                POSACK=(SELECT TOP 1 ACK FROM POSACK WHERE POSREF=THS.POSREF),
                                MAX(THS.POSREF) AS POSREF,
                                MAX(FORMAT(THS.TARIH, 'dd.MM.yyyy HH:mm')) AS TARIH,
                                ISNULL(SUM(THS.TUTAR),0) AS TUTAR
								FROM TAHSILAT THS 
                                WHERE FISTIP=1 AND TIP=3 " & wherequery & "
								GROUP BY POSREF
								
                                UNION SELECT
								MAX(THS.FISTIP) AS FISTIP,
					            MAX(THS.TIP) AS TIP,
                                MAX(THS.ISYR) AS ISYR,
                                POSREF=THS.POSREF,
								POSACK=(SELECT TOP 1 ACK FROM POSACK WHERE POSREF=THS.POSREF),
                                MAX(THS.POSREF) AS POSREF,
                                MAX(FORMAT(THS.TARIH, 'dd.MM.yyyy HH:mm')) AS TARIH,
                                ISNULL(SUM(THS.TUTAR),0) AS TUTAR
								FROM TAHSILAT THS 
                                WHERE FISTIP=1 AND TIP=2 " & wherequery & "
								GROUP BY POSREF
                                
                                UNION SELECT
								MAX(THS.FISTIP) AS FISTIP,
					            MAX(THS.TIP) AS TIP,
                                MAX(THS.ISYR) AS ISYR,
                                POSREF=THS.POSREF,
								POSACK=(SELECT TOP 1 ACK FROM POSACK WHERE POSREF=THS.POSREF),
                                MAX(THS.POSREF) AS POSREF,
                                MAX(FORMAT(THS.TARIH, 'dd.MM.yyyy HH:mm')) AS TARIH,
                                ISNULL(SUM(THS.TUTAR),0) AS TUTAR
								FROM TAHSILAT THS 
                                WHERE FISTIP=1 AND TIP=4 " & wherequery & "
								GROUP BY POSREF

                                UNION SELECT
								MAX(THS.FISTIP) AS FISTIP,
					            MAX(THS.TIP) AS TIP,
                                MAX(THS.ISYR) AS ISYR,
                                POSREF=THS.POSREF,
								POSACK=(SELECT TOP 1 ACK FROM POSACK WHERE POSREF=THS.POSREF),
                                MAX(THS.POSREF) AS POSREF,
                                MAX(FORMAT(THS.TARIH, 'dd.MM.yyyy HH:mm')) AS TARIH,
                                ISNULL(SUM(THS.TUTAR),0) AS TUTAR
								FROM TAHSILAT THS 
                                WHERE FISTIP=1 AND TIP=8 " & wherequery & "
								GROUP BY POSREF
  
                                UNION SELECT
								MAX(THS.FISTIP) AS FISTIP,
					            MAX(THS.TIP) AS TIP,
                                MAX(THS.ISYR) AS ISYR,
                                POSREF=THS.POSREF,
								POSACK=(SELECT TOP 1 ACK FROM POSACK WHERE POSREF=THS.POSREF),
                                MAX(THS.POSREF) AS POSREF,
                                MAX(FORMAT(THS.TARIH, 'dd.MM.yyyy HH:mm')) AS TARIH,
                                ISNULL(SUM(THS.TUTAR),0) AS TUTAR
								FROM TAHSILAT THS 
                                WHERE FISTIP=2 AND TIP IN(3) " & wherequery & "
								GROUP BY POSREF

                                UNION SELECT
								MAX(THS.FISTIP) AS FISTIP,
					            MAX(THS.TIP) AS TIP,
                                MAX(THS.ISYR) AS ISYR,
                                POSREF=THS.POSREF,
								POSACK=(SELECT TOP 1 ACK FROM POSACK WHERE POSREF=THS.POSREF),
                                MAX(THS.POSREF) AS POSREF,
                                MAX(FORMAT(THS.TARIH, 'dd.MM.yyyy HH:mm')) AS TARIH,
                                ISNULL(SUM(THS.TUTAR),0) AS TUTAR
								FROM TAHSILAT THS 
                                WHERE FISTIP=2 AND TIP IN(2) " & wherequery & "
								GROUP BY POSREF

                                ;"
            ' Only the SQL text with its placeholders is logged; bound values are not part of
            ' CommandText.
            logkayit("cmd.CommandText: " + sqlcmd.CommandText)
            ' The adapter uses conn, already open, and leaves it open, so the session's dmy
            ' setting is still in force when the query runs.
            Dim adapter As New SqlClient.SqlDataAdapter(sqlcmd)
            adapter.Fill(datalogolib)

            ' Newtonsoft writes the DataSet as one JSON object keyed by table name, each table an
            ' array of row objects.
            Dim serializedresult As String = Newtonsoft.Json.JsonConvert.SerializeObject(datalogolib)
            rtnstr = serializedresult


        Catch ex As Exception
            ' Err.Description holds the message of the exception just caught.
            logkayit("(Error): " + Err.Description)
            rtnstr = "(Error): " + Err.Description
        End Try
        Try
            ' Reached after success and failure alike, since the Catch above does not rethrow.
            conn.Close()
        Catch
        End Try


        Return rtnstr
    End Function

    ''' <summary>
    ''' Page method returning the TAHSILAT detail rows behind one clicked cell, as the single table
    ''' Table in the JSON. columnindex picks one query. Any value other than "5" to "14" runs none,
    ''' and the DataSet is serialized with no tables.
    ''' </summary>
    <System.Web.Services.WebMethod()>
    Public Shared Function CellClickData(ByVal data As String) As String
        Dim rtnstr As String
        rtnstr = ""

        Dim serverhost As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim serverhostuser As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim serverhostpass As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim serverdb As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim logodatabase As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim logomaindatabase As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim firmanumarasi As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmali As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmalidonemli As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmalidonemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") + "\setting.ini")

        Try
            ' As in GetAllData, this call also rewrites the shared DataRefres.
            DataRefres = CInt(ReadINI("DataRefres", "saniye", HttpContext.Current.Server.MapPath("~") + "\setting.ini")) * 1000
        Catch
        End Try

        Dim conn As SqlClient.SqlConnection
        conn = New SqlClient.SqlConnection
        Dim sqlcmd As SqlClient.SqlCommand
        sqlcmd = New SqlClient.SqlCommand
        Dim reader As SqlClient.SqlDataReader
        Try

            conn.ConnectionString = "Server=" + serverhost + ";Database=" + serverdb + ";User ID=" + serverhostuser + ";Password=" + serverhostpass
            conn.Open()

            If conn.State = ConnectionState.Open = True Then
                sqlcmd.Connection = conn
                sqlcmd.CommandText = "Set DateFormat dmy"
                sqlcmd.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
            End If

            Dim datalogolib As New DataSet
            Dim columnindex As String = ""
            Dim satistop_isyeri_val As String = ""
            Dim satistop_pos_val As String = ""
            Dim satistop_tarih1_val As String = ""
            Dim satistop_time1_val As String = ""
            Dim satistop_tarih2_val As String = ""
            Dim satistop_time2_val As String = ""
            Dim wherequery As String = ""
            Try
                satistop_isyeri_val = Split(data, "<satistop_isyeri_val>")(1)
                satistop_pos_val = Split(data, "<satistop_pos_val>")(1)
                ' columnindex is parsed after the workplace and POS tags. If either of those tags
                ' is missing, columnindex stays empty and no query runs.
                columnindex = Split(data, "<columnindex>")(1)
                satistop_tarih1_val = Split(data, "<satistop_tarih1_val>")(1)
                satistop_time1_val = Split(data, "<satistop_time1_val>")(1)
                satistop_tarih2_val = Split(data, "<satistop_tarih2_val>")(1)
                satistop_time2_val = Split(data, "<satistop_time2_val>")(1)

                ' Unlike GetAllData, the whole value is bound as one parameter and compared with
                ' all of ISYR. A comma list or a quoted value matches only an ISYR equal to that
                ' exact text.
                If satistop_isyeri_val <> "" Then
                    wherequery = wherequery & " AND ISYR = @isyr"
                    sqlcmd.Parameters.AddWithValue("@isyr", satistop_isyeri_val)
                End If
                If satistop_pos_val <> "" Then
                    wherequery = wherequery & " AND POSREF = @posref"
                    sqlcmd.Parameters.AddWithValue("@posref", satistop_pos_val)
                End If

                If satistop_tarih1_val <> "" And satistop_time1_val <> "" And satistop_tarih2_val <> "" And satistop_time2_val <> "" Then
                    wherequery = wherequery & " AND (TARIH >= @tarih1 AND TARIH <= @tarih2)"
                    sqlcmd.Parameters.AddWithValue("@tarih1", satistop_tarih1_val & " " & satistop_time1_val)
                    sqlcmd.Parameters.AddWithValue("@tarih2", satistop_tarih2_val & " " & satistop_time2_val)
                End If
            Catch
            End Try


            ' Each branch repeats one query shape and differs in its FISTIP/TIP filter, and in one
            ' branch CARDTYPE. Six of them match a union branch of GetAllData: 8 is (1,3), 9 is
            ' (1,2), 13 is (1,4), 10 is (1,8), 11 is (2,3) and 12 is (2,2).
            If columnindex = "5" Then
                sqlcmd.Connection = conn
                ' The bank name comes from a table named by two ini values, as
                ' "<logomaindatabase>..<sorgufirmali>_BANKACC". If either value is empty or wrong, the
                ' query fails and the error string is returned. THS.ID>0 gives the appended " AND"
                ' filters a condition to follow. Styles 104 and 8 make TARIH_ read "dd.mm.yyyy
                ' hh:mi:ss".
                sqlcmd.CommandText = "SELECT THS.*,
                                        BANKA=(SELECT TOP 1 DEFINITION_ FROM " & logomaindatabase & ".." & sorgufirmali & "_BANKACC WHERE CARDTYPE='5' AND CODE=THS.KKHSP),
                                        POSACK_=(SELECT TOP 1 ACK FROM POSACK WHERE POSREF=THS.POSREF),
                                        TARIH_= CONVERT(varchar,THS.TARIH,104) + ' ' + CONVERT(varchar,THS.TARIH,8) 
                                         FROM TAHSILAT THS WHERE THS.ID>0 AND THS.FISTIP=1 AND THS.TIP IN(1,2,3,4) " & wherequery
                ' As in GetAllData, Fill runs on the open connection that carries the dmy setting.
                Dim adapter As New SqlClient.SqlDataAdapter(sqlcmd)
                adapter.Fill(datalogolib)
            End If


            If columnindex = "6" Then
                sqlcmd.Connection = conn
                ' FISTIP=2 with TIP 2 or 3 covers the rows of cells 11 and 12 together.
                sqlcmd.CommandText = "SELECT THS.*,
                                        BANKA=(SELECT TOP 1 DEFINITION_ FROM " & logomaindatabase & ".." & sorgufirmali & "_BANKACC WHERE CARDTYPE='5' AND CODE=THS.KKHSP),
                                        POSACK_=(SELECT TOP 1 ACK FROM POSACK WHERE POSREF=THS.POSREF),
                                        TARIH_= CONVERT(varchar,THS.TARIH,104) + ' ' + CONVERT(varchar,THS.TARIH,8) 
                                         FROM TAHSILAT THS WHERE THS.ID>0 AND THS.FISTIP=2 AND THS.TIP IN(2,3) " & wherequery
                Dim adapter As New SqlClient.SqlDataAdapter(sqlcmd)
                adapter.Fill(datalogolib)
            End If


            If columnindex = "7" Then
                sqlcmd.Connection = conn
                ' With no FISTIP or TIP condition, every TAHSILAT row passing the request filters
                ' is returned.
                sqlcmd.CommandText = "SELECT THS.*,
                                        BANKA=(SELECT TOP 1 DEFINITION_ FROM " & logomaindatabase & ".." & sorgufirmali & "_BANKACC WHERE CARDTYPE='5' AND CODE=THS.KKHSP),
                                        POSACK_=(SELECT TOP 1 ACK FROM POSACK WHERE POSREF=THS.POSREF),
                                        TARIH_= CONVERT(varchar,THS.TARIH,104) + ' ' + CONVERT(varchar,THS.TARIH,8) 
                                         FROM TAHSILAT THS WHERE THS.ID>0 " & wherequery
                Dim adapter As New SqlClient.SqlDataAdapter(sqlcmd)
                adapter.Fill(datalogolib)
            End If

            If columnindex = "8" Then
                sqlcmd.Connection = conn
                sqlcmd.CommandText = "SELECT THS.*,
                                        BANKA=(SELECT TOP 1 DEFINITION_ FROM " & logomaindatabase & ".." & sorgufirmali & "_BANKACC WHERE CARDTYPE='5' AND CODE=THS.KKHSP),
                                        POSACK_=(SELECT TOP 1 ACK FROM POSACK WHERE POSREF=THS.POSREF),
                                        TARIH_= CONVERT(varchar,THS.TARIH,104) + ' ' + CONVERT(varchar,THS.TARIH,8) 
                                         FROM TAHSILAT THS WHERE THS.ID>0 AND THS.FISTIP=1 AND THS.TIP IN(3) " & wherequery
                Dim adapter As New SqlClient.SqlDataAdapter(sqlcmd)
                adapter.Fill(datalogolib)
            End If

            If columnindex = "9" Then
                sqlcmd.Connection = conn
                sqlcmd.CommandText = "SELECT THS.*,
                                        BANKA=(SELECT TOP 1 DEFINITION_ FROM " & logomaindatabase & ".." & sorgufirmali & "_BANKACC WHERE CARDTYPE='5' AND CODE=THS.KKHSP),
                                        POSACK_=(SELECT TOP 1 ACK FROM POSACK WHERE POSREF=THS.POSREF),
                                        TARIH_= CONVERT(varchar,THS.TARIH,104) + ' ' + CONVERT(varchar,THS.TARIH,8) 
                                         FROM TAHSILAT THS WHERE THS.ID>0 AND THS.FISTIP=1 AND THS.TIP IN(2) " & wherequery
                Dim adapter As New SqlClient.SqlDataAdapter(sqlcmd)
                adapter.Fill(datalogolib)
            End If

            '                                       TAHSILAT TABLOSU               
            If columnindex = "10" Then
                sqlcmd.Connection = conn
                ' Only this query looks up the bank name with CARDTYPE='1'; every other branch
                ' uses '5'.
                sqlcmd.CommandText = "SELECT THS.*,
                                        BANKA=(SELECT TOP 1 DEFINITION_ FROM " & logomaindatabase & ".." & sorgufirmali & "_BANKACC WHERE CARDTYPE='1' AND CODE=THS.KKHSP),
                                        POSACK_=(SELECT TOP 1 ACK FROM POSACK WHERE POSREF=THS.POSREF),
                                        TARIH_= CONVERT(varchar,THS.TARIH,104) + ' ' + CONVERT(varchar,THS.TARIH,8) 
                                         FROM TAHSILAT THS WHERE THS.ID>0 AND THS.FISTIP=1 AND THS.TIP IN(8) " & wherequery
                Dim adapter As New SqlClient.SqlDataAdapter(sqlcmd)
                adapter.Fill(datalogolib)
            End If

            If columnindex = "11" Then
                sqlcmd.Connection = conn
                sqlcmd.CommandText = "SELECT THS.*,
                                        BANKA=(SELECT TOP 1 DEFINITION_ FROM " & logomaindatabase & ".." & sorgufirmali & "_BANKACC WHERE CARDTYPE='5' AND CODE=THS.KKHSP),
                                        POSACK_=(SELECT TOP 1 ACK FROM POSACK WHERE POSREF=THS.POSREF),
                                        TARIH_= CONVERT(varchar,THS.TARIH,104) + ' ' + CONVERT(varchar,THS.TARIH,8) 
                                         FROM TAHSILAT THS WHERE THS.ID>0 AND THS.FISTIP=2 AND THS.TIP IN(3) " & wherequery
                Dim adapter As New SqlClient.SqlDataAdapter(sqlcmd)
                adapter.Fill(datalogolib)
            End If

            If columnindex = "12" Then
                sqlcmd.Connection = conn
                sqlcmd.CommandText = "SELECT THS.*,
                                        BANKA=(SELECT TOP 1 DEFINITION_ FROM " & logomaindatabase & ".." & sorgufirmali & "_BANKACC WHERE CARDTYPE='5' AND CODE=THS.KKHSP),
                                        POSACK_=(SELECT TOP 1 ACK FROM POSACK WHERE POSREF=THS.POSREF),
                                        TARIH_= CONVERT(varchar,THS.TARIH,104) + ' ' + CONVERT(varchar,THS.TARIH,8) 
                                         FROM TAHSILAT THS WHERE THS.ID>0 AND THS.FISTIP=2 AND THS.TIP IN(2) " & wherequery
                Dim adapter As New SqlClient.SqlDataAdapter(sqlcmd)
                adapter.Fill(datalogolib)
            End If

            If columnindex = "13" Then
                sqlcmd.Connection = conn
                sqlcmd.CommandText = "SELECT THS.*,
                                        BANKA=(SELECT TOP 1 DEFINITION_ FROM " & logomaindatabase & ".." & sorgufirmali & "_BANKACC WHERE CARDTYPE='5' AND CODE=THS.KKHSP),
                                        POSACK_=(SELECT TOP 1 ACK FROM POSACK WHERE POSREF=THS.POSREF),
                                        TARIH_= CONVERT(varchar,THS.TARIH,104) + ' ' + CONVERT(varchar,THS.TARIH,8) 
                                         FROM TAHSILAT THS WHERE THS.ID>0 AND THS.FISTIP=1 AND THS.TIP IN(4) " & wherequery
                Dim adapter As New SqlClient.SqlDataAdapter(sqlcmd)
                adapter.Fill(datalogolib)
            End If

            '                                            DİĞER BANKA TABLOSU
            If columnindex = "14" Then
                sqlcmd.Connection = conn
                ' A row whose TIP is NULL matches neither IN nor NOT IN, so among these branches
                ' only cell 7 returns it.
                sqlcmd.CommandText = "SELECT THS.*,
                                        BANKA=(SELECT TOP 1 DEFINITION_ FROM " & logomaindatabase & ".." & sorgufirmali & "_BANKACC WHERE CARDTYPE='5' AND CODE=THS.KKHSP),
                                        POSACK_=(SELECT TOP 1 ACK FROM POSACK WHERE POSREF=THS.POSREF),
                                        TARIH_= CONVERT(varchar,THS.TARIH,104) + ' ' + CONVERT(varchar,THS.TARIH,8) 
                                         FROM TAHSILAT THS WHERE THS.ID>0 AND THS.FISTIP=1 AND THS.TIP NOT IN(2,3,4,8) " & wherequery
                Dim adapter As New SqlClient.SqlDataAdapter(sqlcmd)
                adapter.Fill(datalogolib)
            End If

            Dim serializedresult As String = Newtonsoft.Json.JsonConvert.SerializeObject(datalogolib)
            rtnstr = serializedresult


        Catch ex As Exception
            logkayit("(Error): " + Err.Description)
            rtnstr = "(Error): " + Err.Description
        End Try
        Try
            conn.Close()
        Catch
        End Try


        Return rtnstr
    End Function

    ''' <summary>
    ''' Converts a number written with "." for thousands and "," for decimals into one with "." for
    ''' decimals: "1.234,56" becomes "1234,56", then "1234.56". The text is returned, not the
    ''' number.
    ''' </summary>
    Public Shared Function rakamvn(ByVal rakam As String) As String
        Dim result As String = "0"
        Try
            result = rakam
        Catch
        End Try
        Try
            result = Replace(result, ".", "")
            result = Replace(result, ",", ".")
        Catch
            result = "0"
        End Try
        Try
            ' Passing a String here makes Visual Basic convert it to Double under the current
            ' culture. Text that does not convert throws and gives "0". NaN or infinity gives 0,
            ' stored back as the text "0".
            If Double.IsNaN(result) = True Or Double.IsInfinity(result) = True Then
                result = 0
            End If
        Catch
            result = "0"
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Reads one value through the Windows GetPrivateProfileString call with an empty default, so a
    ''' missing file, section or key yields "". The 1024-character buffer cuts longer values. The
    ''' return type is undeclared, so the result is an Object holding a String.
    ''' </summary>
    Public Shared Function ReadINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iFileName As String)

        Try
            Dim BufChars As Integer
            Dim Buffer As New Text.StringBuilder(1024)
            Dim tempStr As String = ""

            BufChars = GetPrivateProfileString(iSection, iKeyName, tempStr, Buffer, Buffer.Capacity, iFileName)
            ReadINI = Buffer.ToString
        Catch ex As Exception
            ReadINI = ""
        End Try

    End Function

    Public Shared Sub WriteINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iNewString As String, ByVal iFileName As String)

        Try
            ' The call's result is discarded and any exception is swallowed, so a failed write
            ' goes unreported.
            Dim var As String = WritePrivateProfileString(iSection, iKeyName, iNewString, iFileName)
        Catch
        End Try

    End Sub
    Public Shared Sub logkayit(ByVal log As String)
        ' Each entry is preceded by a newline, so the file begins with an empty line. A failed
        ' write is ignored, so the report is answered all the same.
        Try
            ' HttpContext.Current exists only within a request. Outside one the lookup throws and
            ' the entry is dropped.
            File.AppendAllText(HttpContext.Current.Server.MapPath("~") + "\Log.txt", Environment.NewLine + log)
        Catch
        End Try
    End Sub

End Class
