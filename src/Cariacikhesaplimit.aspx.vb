Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Text.RegularExpressions
Imports System.Data.Common
Imports Newtonsoft.Json.Converters
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.Services
Imports System.Globalization

Public Class Cariacikhesaplimit
    Inherits System.Web.UI.Page
    Public Shared DataRefres As Integer = 0
    ''' <summary>
    ''' Shared across every request in the application, so each page load overwrites it with the
    ''' same assembly file version.
    ''' </summary>
    Public Shared versiyon As String = ""
    ''' <summary>
    ''' Reads the file version resource of the assembly file this code runs from, located through
    ''' its Location path.
    ''' </summary>
    Function GetVersion() As String

        Dim q As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
        Dim v As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(q.Location)

        Return v.FileVersion


    End Function

    ''' <summary>
    ''' Refreshes the shared version value on each load so the page can show it.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        versiyon = GetVersion()
    End Sub
    ''' <summary>
    ''' Returns the lookup lists for the page's filters as one JSON object with two keys,
    ''' "_SPECODES" and "_SECTORMAIN", each holding an array of row objects; on any failure it
    ''' returns a plain string starting with "(Error): " instead, so the caller has to test for that
    ''' prefix before parsing.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function FirstLoad(ByVal data As String) As String
        Dim conn As New SqlConnection()
        Dim com As New SqlCommand()
        Dim rdr As SqlDataReader
        Dim jsonresult As String = ""
        ' Each setting is re-read from setting.ini in the site root on every call; ReadINI yields
        ' an empty string for a missing key.
        Dim SERVER As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim DBUSER As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim PASSWORD As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim DBNAME As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim LOGODB As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim LOGOMAINDB As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim FIRMANO As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SORGUFIRMALI As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SORGUFIRMALIDONEMLI As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SORGUFIRMALIDONEMLIWIEV As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim PORT As String = ReadINI("VelmerixServis", "ServerPort", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim firma As String = ReadINI("SQL", "firma", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim donem As String = ReadINI("SQL", "donem", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim ds As New DataSet
        Try
            ' No Database is named here, so the login's default database is used and every table
            ' is reached through a three-part name built from LOGODB.
            conn.ConnectionString = "Server=" & SERVER & ";User ID=" & DBUSER & ";Password=" & PASSWORD
            conn.Open()
            If conn.State = ConnectionState.Open Then
                com.Connection = conn
                ' DATEFORMAT is a session setting, so it governs how date strings are read by
                ' every later command on this same open connection.
                com.CommandText = "Set DateFormat dmy"
                com.ExecuteNonQuery()

                com.Connection = conn
                ' Two SELECT statements in one batch come back as two result sets, which the
                ' adapter fills as two tables.
                com.CommandText = "SELECT SPECODE,CODETYPE,SPECODETYPE,SPETYP1,SPETYP2,SPETYP3,SPETYP4,SPETYP5 FROM " & LOGODB & ".." & SORGUFIRMALI & "_SPECODES;
                                   SELECT LOGICALREF,CODE,EXPLANATION,SPECODE,CYPHCODE FROM " & LOGODB & ".." & SORGUFIRMALI & "_SECTORMAIN;

                                    "
                Dim da As SqlDataAdapter = New SqlDataAdapter(com.CommandText, conn) ' Bağlantıyı oluşturduk.
                ' Without these mappings the tables would be named "Table" and "Table1", and those
                ' would become the JSON keys the client reads.
                da.TableMappings.Add("Table", "_SPECODES")
                da.TableMappings.Add("Table1", "_SECTORMAIN")
                da.Fill(ds)
                da.Dispose()
                ' Json.NET writes a DataSet as an object whose property names are the table names
                ' and whose values are arrays of row objects.
                jsonresult = JsonConvert.SerializeObject(ds)
            Else
                jsonresult = "(Error): Sql Bağlantı Sorunu"
            End If
        Catch ex As Exception
            logkayit("FirstLoad: " & ex.StackTrace)
            jsonresult = "(Error): " & ex.StackTrace
        End Try
        ' Closing sits in its own Try after the main block so a close failure can never replace
        ' the result already chosen.
        Try
            conn.Close()
        Catch
        End Try
        Return jsonresult
    End Function
    <WebMethod()> _
    Public Shared Function GetAllData(ByVal data As String) As String

        Dim jsonresult As String = ""
        Dim SERVER As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim DBUSER As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim PASSWORD As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim DBNAME As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim LOGODB As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim LOGOMAINDB As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim FIRMANO As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SORGUFIRMALI As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SORGUFIRMALIDONEMLI As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SORGUFIRMALIDONEMLIWIEV As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") & "\setting.ini")

        Dim conn As New SqlConnection()
        Dim com As New SqlCommand()
        Dim rdr As SqlDataReader
        Dim vadesql = My.Resources.vadesql
        Dim genelortalamavade As Double = 0
        Dim kapandiortalamavade As Double = 0
        Try
            ' Database sets only the default database; the queries below still address their
            ' tables through LOGODB three-part names.
            conn.ConnectionString = "Server=" & SERVER & ";Database=" & DBNAME & ";User ID=" & DBUSER & ";Password=" & PASSWORD
            conn.Open()
            If conn.State = ConnectionState.Open Then
                com.Connection = conn
                com.CommandText = "Set DateFormat dmy"
                com.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
            End If

            ' Each value sits between two copies of its own tag, so index 1 of the split is the
            ' text between the first and second copy, e.g. "<RowStart>0<RowStart>" gives "0". If a
            ' tag is absent, index 1 does not exist and the resulting exception makes the method
            ' return an error string.
            Dim r1 As String = Split(data, "<RowStart>")(1)
            Dim r2 As String = Split(data, "<RowEnd>")(1)
            Dim carikodtex As String = Split(data, "<carikodtex>")(1)
            Dim cariacktex As String = Split(data, "<cariacktex>")(1)
            Dim ozkod_select As String = Split(data, "<ozkod_select>")(1)
            Dim ozkod2_select As String = Split(data, "<ozkod2_select>")(1)
            Dim ozkod3_select As String = Split(data, "<ozkod3_select>")(1)
            Dim ozkod4_select As String = Split(data, "<ozkod4_select>")(1)
            Dim ozkod5_select As String = Split(data, "<ozkod5_select>")(1)
            Dim sektor_select As String = Split(data, "<sektor_select>")(1)
            Dim risklimiti_select As String = Split(data, "<risklimiti_select>")(1)
            Dim caribakiye As String = Split(data, "<caribakiye>")(1)

            ' Each non-empty filter appends one " AND (...)" fragment and, where it has a value, a
            ' matching parameter; the same fragment is used in both the count and the page query,
            ' so both see the same filter and the same parameter list.
            Dim where_Clause As String = ""
            Dim prms As New List(Of SqlParameter)

            If carikodtex <> "" Then
                ' '%' on both sides makes this a substring match anywhere in the code.
                where_Clause &= " AND (CL.CODE LIKE '%' + @carikodtex + '%') "
                prms.Add(New SqlParameter("@carikodtex", carikodtex))
            End If

            If cariacktex <> "" Then
                where_Clause &= " AND (CL.DEFINITION_ LIKE '%' + @cariacktex + '%') "
                prms.Add(New SqlParameter("@cariacktex", cariacktex))
            End If

            If ozkod_select <> "" Then
                where_Clause &= " AND (CL.SPECODE=@ozkod_select) "
                prms.Add(New SqlParameter("@ozkod_select", ozkod_select))
            End If

            If ozkod2_select <> "" Then
                where_Clause &= " AND (CL.SPECODE2=@ozkod2_select) "
                prms.Add(New SqlParameter("@ozkod2_select", ozkod2_select))
            End If

            If ozkod3_select <> "" Then
                where_Clause &= " AND (CL.SPECODE3=@ozkod3_select) "
                prms.Add(New SqlParameter("@ozkod3_select", ozkod3_select))
            End If

            If ozkod4_select <> "" Then
                where_Clause &= " AND (CL.SPECODE4=@ozkod4_select) "
                prms.Add(New SqlParameter("@ozkod4_select", ozkod4_select))
            End If

            If ozkod5_select <> "" Then
                where_Clause &= " AND (CL.SPECODE5=@ozkod5_select) "
                prms.Add(New SqlParameter("@ozkod5_select", ozkod5_select))
            End If

            If sektor_select <> "" Then
                where_Clause &= " AND (CL.SECTORMAINREF=@sektor_select) "
                prms.Add(New SqlParameter("@sektor_select", sektor_select))
            End If

            ' "1" keeps cards whose _CLRNUMS row has a positive limit and "0" keeps cards whose
            ' row has a zero limit, so with "0" a card with no _CLRNUMS row is dropped; any other
            ' value adds no filter.
            If risklimiti_select = "1" Then
                where_Clause &= " AND (CL.LOGICALREF IN(SELECT CLCARDREF FROM " & LOGODB & ".." & SORGUFIRMALIDONEMLI & "_CLRNUMS WHERE ACCRISKLIMIT >0)) "
            ElseIf risklimiti_select = "0" Then
                where_Clause &= " AND (CL.LOGICALREF IN(SELECT CLCARDREF FROM " & LOGODB & ".." & SORGUFIRMALIDONEMLI & "_CLRNUMS WHERE ACCRISKLIMIT =0)) "
            End If

            ' The text is converted to Double under the current culture; text that does not
            ' convert leaves 0, and 0 or less adds no balance filter.
            Dim caribakiyeint As Double = 0
            Try
                caribakiyeint = caribakiye
            Catch
            End Try


            ' The Double is turned back into text under the current culture before rakamvn, so if
            ' that culture writes 1500.5 as "1500,5", rakamvn turns it into "1500.5" for the SQL
            ' text. Cards are kept only when their TOTTYP 1 total has debit above credit by at
            ' least that amount.
            If caribakiyeint > 0 Then
                where_Clause &= " AND (CL.LOGICALREF IN(SELECT CARDREF FROM " & LOGODB & ".." & SORGUFIRMALIDONEMLIWIEV & "_GNTOTCL WHERE CARDREF =CL.LOGICALREF AND TOTTYP = 1 AND DEBIT>CREDIT AND (DEBIT-CREDIT)>=" & rakamvn(caribakiyeint) & ")) "
            End If

            ' The page bounds travel as parameters and become Int values through the DECLAREs
            ' inside the batch.
            prms.Add(New SqlParameter("@RowStartValue", r1))
            prms.Add(New SqlParameter("@RowEndValue", r2))

            Dim ds As New DataSet
            com.Connection = conn
            ' This timeout applies to the per-row queries run through com below; the page query
            ' runs through the adapter's own command.
            com.CommandTimeout = 380
            ' RowEnd is an end index, not a count: FETCH takes RowEnd minus RowStart rows, so 0
            ' and 50 give the first 50 cards by name, and 50 and 100 give the next 50. RowCOUNT_
            ' is repeated on every row for the pager. The empty and '0' columns are placeholders,
            ' some filled in the loop below. CARIBAKIYE is the difference with " (B)" when debit
            ' is larger, " (A)" when credit is larger, and '0' when they are equal or no total
            ' exists. Style 104 formats dates as dd.mm.yyyy.
            com.CommandText = "     DECLARE @RowCOUNT Int = (SELECT COUNT(*) FROM " & LOGODB & ".." & SORGUFIRMALI & "_CLCARD CL WHERE CL.CARDTYPE<>22 " & where_Clause & ")
                                    DECLARE @RowStart Int = @RowStartValue
                                    DECLARE @RowEnd   Int = @RowEndValue
                                    SELECT @RowCOUNT AS RowCOUNT_,
	                                    CL.LOGICALREF AS CARIREF,CL.CODE AS CARIKOD,CL.DEFINITION_ AS CARI,
                                        GenelOrtalamaVade='',
                                        KapandiOrtalamaVade='',
                                        KapanmadiOrtalamaVade='',
                                        topsatistahsilatorani='',
                                        ALISVERISTOPLAM='0',
                                        ODEMETOPLAM='0',
                                        sonalisveristarihi=ISNULL((SELECT TOP 1 CONVERT(varchar,DATE_,104) FROM " & LOGODB & ".." & SORGUFIRMALIDONEMLI & "_INVOICE WHERE TRCODE IN(7,8) AND CLIENTREF=CL.LOGICALREF AND DATE_=(SELECT MAX(DATE_) FROM " & LOGODB & ".." & SORGUFIRMALIDONEMLI & "_INVOICE WHERE TRCODE IN(7,8) AND CLIENTREF=CL.LOGICALREF)),''), 
                                        sonalisveristutari=ISNULL((SELECT TOP 1 TRNET FROM " & LOGODB & ".." & SORGUFIRMALIDONEMLI & "_INVOICE WHERE TRCODE IN(7,8) AND CLIENTREF=CL.LOGICALREF  AND DATE_=(SELECT MAX(DATE_) FROM " & LOGODB & ".." & SORGUFIRMALIDONEMLI & "_INVOICE WHERE TRCODE IN(7,8) AND CLIENTREF=CL.LOGICALREF)),'0'), 
                                        sonodemetarihi=ISNULL((SELECT TOP 1 CONVERT(varchar,DATE_,104) FROM " & LOGODB & ".." & SORGUFIRMALIDONEMLI & "_CLFLINE WHERE SIGN=1 AND CLIENTREF=CL.LOGICALREF  AND DATE_=(SELECT MAX(DATE_) FROM " & LOGODB & ".." & SORGUFIRMALIDONEMLI & "_CLFLINE WHERE SIGN=1 AND CLIENTREF=CL.LOGICALREF)),''), 
                                        sonodemetutari=ISNULL((SELECT TOP 1 TRNET FROM " & LOGODB & ".." & SORGUFIRMALIDONEMLI & "_CLFLINE WHERE SIGN=1 AND CLIENTREF=CL.LOGICALREF  AND DATE_=(SELECT MAX(DATE_) FROM " & LOGODB & ".." & SORGUFIRMALIDONEMLI & "_CLFLINE WHERE SIGN=1 AND CLIENTREF=CL.LOGICALREF)),'0'), 
                                        toplamsatistutari=ISNULL((SELECT TOP 1 DEBIT FROM " & LOGODB & ".." & SORGUFIRMALIDONEMLIWIEV & "_GNTOTCL WHERE CARDREF = CL.LOGICALREF AND TOTTYP=1 ORDER BY LOGICALREF DESC),0), 
                                        toplamtahsilattutari=ISNULL((SELECT TOP 1 CREDIT FROM " & LOGODB & ".." & SORGUFIRMALIDONEMLIWIEV & "_GNTOTCL WHERE CARDREF = CL.LOGICALREF AND TOTTYP=1 ORDER BY LOGICALREF DESC),0),
                                        RISKLIMIT=ISNULL((SELECT ACCRISKLIMIT FROM " & LOGODB & ".." & SORGUFIRMALIDONEMLI & "_CLRNUMS WHERE CLCARDREF=CL.LOGICALREF),'0'), 
                                        CARIBAKIYE=ISNULL((SELECT CASE when  SUM (GNCLTOT.DEBIT) > SUM (GNCLTOT.CREDIT) THEN CONVERT(VARCHAR(20),CONVERT(MONEY,SUM(GNCLTOT.DEBIT) - SUM(GNCLTOT.CREDIT))) + ' (B)' when  SUM (GNCLTOT.DEBIT) < SUM (GNCLTOT.CREDIT) THEN CONVERT(VARCHAR(20),CONVERT(MONEY,SUM (GNCLTOT.CREDIT) - SUM (GNCLTOT.DEBIT))) + ' (A)'  ELSE '0' END FROM " & LOGODB & ".." & SORGUFIRMALIDONEMLIWIEV & "_GNTOTCL GNCLTOT WITH(NOLOCK) WHERE (GNCLTOT.CARDREF =CL.LOGICALREF) AND (GNCLTOT.TOTTYP = 1) GROUP BY  GNCLTOT.CARDREF, GNCLTOT.TOTTYP),'0') 
                                        FROM " & LOGODB & ".." & SORGUFIRMALI & "_CLCARD CL WHERE CL.CARDTYPE<>22 " & where_Clause & " 
                                        ORDER BY CL.DEFINITION_
                                        OFFSET @RowStart ROWS
                                        FETCH NEXT (@RowEnd - @RowStart) ROWS ONLY "
            ' The whole SQL text is appended to Log.txt on every call.
            logkayit("(CommandText): " & com.CommandText)
            ' The adapter builds its own command from the text, so the parameters and the 1800
            ' second timeout must be set on da.SelectCommand; nothing set on com reaches this
            ' query.
            Dim da As SqlDataAdapter = New SqlDataAdapter(com.CommandText, conn) ' Bağlantıyı oluşturduk.
            da.SelectCommand.Parameters.AddRange(prms.ToArray())
            da.SelectCommand.CommandTimeout = 1800
            ' The DECLARE statements produce no result set, so the only table is the page, named
            ' "Table" by default.
            da.Fill(ds)
            Try
                ' Any exception inside this loop ends the enrichment for the rest of the rows,
                ' which keep their placeholder values, while the page is still returned.
                For Each row As DataRow In ds.Tables("Table").Rows
                    com.Connection = conn
                    ' The vadesql resource is a template whose placeholders are replaced as plain
                    ' text for each row; "#LOGODATABASE#" never matches inside
                    ' "#LOGODATABASEFIRMADONEM#" because that one has "F" where the first has "#",
                    ' so the order of the replacements does not matter.
                    com.CommandText = vadesql
                    com.CommandText = Replace(com.CommandText, "#CARIREF#", CStr(row("CARIREF")))
                    com.CommandText = Replace(com.CommandText, "#LOGODATABASE#", LOGODB)
                    com.CommandText = Replace(com.CommandText, "#LOGODATABASEFIRMADONEM#", LOGODB & ".." & SORGUFIRMALIDONEMLI)
                    rdr = com.ExecuteReader()
                    ' If the query returns more than one row, the values from the last row remain.
                    While rdr.Read()
                        Try
                            ' A null or non-numeric value makes CDbl throw, which this Try
                            ' swallows and which leaves the placeholder ''; the format rounds to
                            ' whole days, e.g. 37.6 becomes "38 Gün".
                            row("GenelOrtalamaVade") = Format(CDbl(rdr("GenelOrtalamaVade").ToString), "##########0") & " Gün"
                        Catch
                        End Try

                        Try
                            row("KapandiOrtalamaVade") = Format(CDbl(rdr("KapandiOrtalamaVade").ToString), "##########0") & " Gün"
                        Catch
                        End Try

                        Try
                            row("KapanmadiOrtalamaVade") = Format(CDbl(rdr("KapanmadiOrtalamaVade").ToString), "##########0") & " Gün"
                        Catch
                        End Try
                    End While
                    ' The reader must be closed before the next row's ExecuteReader, since the
                    ' connection string does not allow more than one open reader per connection.
                    rdr.Close()

                    'satis tahsilat orani

                    Dim toplamsatistahsilatoran As Double = 0
                    ' Double division does not throw on a zero divisor: 0/0 gives NaN and x/0
                    ' gives Infinity, both reset to 0 below. Example: 7500 collected against 10000
                    ' sold gives 75, written as "75 %"; one third gives "33.33 %".
                    toplamsatistahsilatoran = CDbl(row("toplamtahsilattutari")) / CDbl(row("toplamsatistutari")) * 100
                    If (Double.IsNaN(toplamsatistahsilatoran) Or Double.IsInfinity(toplamsatistahsilatoran)) Then
                        toplamsatistahsilatoran = 0
                    End If
                    row("topsatistahsilatorani") = Format(toplamsatistahsilatoran, "0.##") & " %"

                Next
            Catch ex As Exception
                logkayit("(Error): " & ex.StackTrace & System.Environment.NewLine & ex.Message & System.Environment.NewLine & ex.InnerException?.StackTrace & System.Environment.NewLine & ex.Source)
            End Try

            ' Commits the edited values as the rows' current state before serialising.
            ds.AcceptChanges()
            Dim jsonresult2 As String = JsonConvert.SerializeObject(ds)

            jsonresult = jsonresult2

        Catch ex As Exception
            logkayit("(Error): " & ex.StackTrace & System.Environment.NewLine & ex.Message & System.Environment.NewLine & ex.InnerException?.StackTrace & System.Environment.NewLine & ex.Source)
            ' The client receives the stack trace here, while the message and source go only to
            ' the log.
            jsonresult = "(Error): " & ex.StackTrace
        End Try
        Try
            conn.Close()
        Catch
        End Try
        Return jsonresult
    End Function

    <WebMethod()> _
    Public Shared Function kayitonay(ByVal data As String) As String

        Dim jsonresult As String = ""
        Dim SERVER As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim DBUSER As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim PASSWORD As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim DBNAME As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim LOGODB As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim LOGOMAINDB As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim FIRMANO As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SORGUFIRMALI As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SORGUFIRMALIDONEMLI As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SORGUFIRMALIDONEMLIWIEV As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") & "\setting.ini")

        Dim conn As New SqlConnection()
        Dim com As New SqlCommand()

        Try
            conn.ConnectionString = "Server=" & SERVER & ";Database=" & DBNAME & ";User ID=" & DBUSER & ";Password=" & PASSWORD
            conn.Open()
            If conn.State = ConnectionState.Open Then
                com.Connection = conn
                com.CommandText = "Set DateFormat dmy"
                com.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
            End If

            Dim rdr As SqlDataReader


            ' Both values use the same paired-tag format as GetAllData, e.g.
            ' "<CARIREF>15<CARIREF><RISKLIMIT>1.250,50<RISKLIMIT>".
            Dim CARIREF As String = Split(data, "<CARIREF>")(1)
            Dim RISKLIMIT As String = Split(data, "<RISKLIMIT>")(1)


            Dim kac As Integer = 0
            com.Connection = conn
            ' @CLCARDREF stays in the command's parameter collection, so the UPDATE below reuses
            ' it alongside @ACCRISKLIMIT.
            com.Parameters.AddWithValue("@CLCARDREF", CARIREF)
            com.CommandText = "SELECT * FROM " & LOGODB & ".." & SORGUFIRMALIDONEMLI & "_CLRNUMS WHERE CLCARDREF=@CLCARDREF"
            rdr = com.ExecuteReader() ' Komutu çalıştırdık Veri okuyucuOlay'a atadık.
            ' kac is just an existence flag: one or many matching rows both set it to 1.
            While rdr.Read()
                kac = 1
            End While
            rdr.Close()

            If kac = 1 Then
                com.Connection = conn
                ' rakamvn turns "1.250,50" into "1250.50", so the server reads the dot as the
                ' decimal separator when it converts the text to the column's type.
                com.Parameters.AddWithValue("@ACCRISKLIMIT", rakamvn(RISKLIMIT))
                com.CommandText = "UPDATE " & LOGODB & ".." & SORGUFIRMALIDONEMLI & "_CLRNUMS SET ACCRISKLIMIT=@ACCRISKLIMIT WHERE CLCARDREF=@CLCARDREF"
                com.ExecuteNonQuery()
            End If

            ' The template is filled by text replacement, so both values are parsed first with the
            ' invariant culture: CARIREF must be a whole number or Long.Parse throws, and the
            ' limit is normalised then parsed as Decimal, e.g. "1.250,50" gives "1250.50". Their
            ' ToString output can hold only digits, a minus sign and a dot.
            If kac = 0 Then
                Dim CLRNUMS = My.Resources.CLRNUMS
                CLRNUMS = Replace(CLRNUMS, "<VERITABANI>", LOGODB)
                CLRNUMS = Replace(CLRNUMS, "<FIRMADONEM>", SORGUFIRMALIDONEMLI)
                CLRNUMS = Replace(CLRNUMS, "<CLCARDREF>", Long.Parse(CARIREF.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture))
                CLRNUMS = Replace(CLRNUMS, "<ACCRISKLIMIT>", Decimal.Parse(rakamvn(RISKLIMIT).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture))
                com.Connection = conn
                com.CommandText = CLRNUMS & "; "
                com.ExecuteNonQuery()
            End If

            jsonresult = "ok"

        Catch
            ' A bare Catch uses Err.Description, so only the exception message reaches the log and
            ' the client.
            logkayit("(Error): " & Err.Description)
            jsonresult = "(Error): " & Err.Description
        End Try
        Try
            conn.Close()
        Catch
        End Try
        Return jsonresult

    End Function
    <WebMethod()> _
    Public Shared Function TumunuGuncelle(ByVal data As String) As String

        Dim jsonresult As String = ""
        Dim SERVER As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim DBUSER As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim PASSWORD As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim DBNAME As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim LOGODB As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim LOGOMAINDB As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim FIRMANO As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SORGUFIRMALI As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SORGUFIRMALIDONEMLI As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SORGUFIRMALIDONEMLIWIEV As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") & "\setting.ini")

        Dim conn As New SqlConnection()
        Dim com As New SqlCommand()

        Try
            conn.ConnectionString = "Server=" & SERVER & ";Database=" & DBNAME & ";User ID=" & DBUSER & ";Password=" & PASSWORD
            conn.Open()
            If conn.State = ConnectionState.Open Then
                com.Connection = conn
                com.CommandText = "Set DateFormat dmy"
                com.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
            End If


            Dim rdr As SqlDataReader

            Dim json As JObject = JObject.Parse(data)

            For Each row In json("data")
                Dim kac As Integer = 0
                com.Connection = conn
                ' Clearing is needed because the command is reused for every item; otherwise
                ' @CLCARDREF and @ACCRISKLIMIT from the previous item would be declared again and
                ' the next statement would fail.
                com.Parameters.Clear()
                com.Parameters.AddWithValue("@CLCARDREF", row("CARIREF").ToString)
                com.CommandText = "SELECT * FROM " & LOGODB & ".." & SORGUFIRMALIDONEMLI & "_CLRNUMS WHERE CLCARDREF=@CLCARDREF"
                rdr = com.ExecuteReader() ' Komutu çalıştırdık Veri okuyucuOlay'a atadık.
                While rdr.Read()
                    kac = 1
                End While
                rdr.Close()

                If kac = 1 Then
                    com.Connection = conn
                    com.Parameters.AddWithValue("@ACCRISKLIMIT", rakamvn(row("RISKLIMIT").ToString))
                    com.CommandText = "UPDATE " & LOGODB & ".." & SORGUFIRMALIDONEMLI & "_CLRNUMS SET ACCRISKLIMIT=@ACCRISKLIMIT WHERE CLCARDREF=@CLCARDREF"
                    com.ExecuteNonQuery()
                End If

                If kac = 0 Then
                    Dim CLRNUMS = My.Resources.CLRNUMS
                    CLRNUMS = Replace(CLRNUMS, "<VERITABANI>", LOGODB)
                    CLRNUMS = Replace(CLRNUMS, "<FIRMADONEM>", SORGUFIRMALIDONEMLI)
                    ' Same invariant parsing as kayitonay: a non-integer CARIREF throws and ends
                    ' the whole batch.
                    CLRNUMS = Replace(CLRNUMS, "<CLCARDREF>", Long.Parse(row("CARIREF").ToString.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture))
                    CLRNUMS = Replace(CLRNUMS, "<ACCRISKLIMIT>", Decimal.Parse(rakamvn(row("RISKLIMIT").ToString).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture))
                    com.Connection = conn
                    com.CommandText = CLRNUMS & "; "
                    com.ExecuteNonQuery()
                End If
            Next

            jsonresult = "ok"

        Catch
            logkayit("(Error): " & Err.Description)
            jsonresult = "(Error): " & Err.Description
        End Try
        Try
            conn.Close()
        Catch
        End Try
        Return jsonresult

    End Function

    <WebMethod()> _
    Public Shared Function Extre(ByVal data As String) As String

        Dim jsonresult As String = ""
        Dim SERVER As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim DBUSER As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim PASSWORD As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim DBNAME As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim LOGODB As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim LOGOMAINDB As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim FIRMANO As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SORGUFIRMALI As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SORGUFIRMALIDONEMLI As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SORGUFIRMALIDONEMLIWIEV As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") & "\setting.ini")

        Dim conn As New SqlConnection()
        Dim com As New SqlCommand()
        Dim rdr As SqlDataReader
        Dim vadesql = My.Resources.vadesql
        Dim genelortalamavade As Double = 0
        Dim kapandiortalamavade As Double = 0
        Try
            conn.ConnectionString = "Server=" & SERVER & ";Database=" & DBNAME & ";User ID=" & DBUSER & ";Password=" & PASSWORD
            conn.Open()
            If conn.State = ConnectionState.Open Then
                com.Connection = conn
                com.CommandText = "Set DateFormat dmy"
                com.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
            End If

            ' The card reference arrives between two "<CARIREF>" tags, as in kayitonay.
            Dim CARIREF As String = Split(data, "<CARIREF>")(1)

            Dim ds As New DataSet
            com.Connection = conn
            com.CommandTimeout = 380
            com.CommandText = " SELECT CLIENTREF,SOURCEFREF,CONVERT(varchar,DATE_,104) AS DATE_,TRANNO,TRCODE,LINEEXP,MODULENR,FTIME,AMOUNT ,CYPHCODE,DEBIT,CREDIT,TRCURR,TRNET,DOCODE,CANCELLED,PAIDINCASH 
                                 FROM " & LOGODB & ".." & SORGUFIRMALIDONEMLIWIEV & "_CLEKSTRE WHERE CLIENTREF = @CARIREF
                                  "
            logkayit("(CommandText): " & com.CommandText)

            ' As in GetAllData, the adapter runs its own command, so the parameter and the 1800
            ' second timeout are set on it rather than on com.
            Dim da As SqlDataAdapter = New SqlDataAdapter(com.CommandText, conn) ' Bağlantıyı oluşturduk.
            da.SelectCommand.Parameters.AddWithValue("@CARIREF", CARIREF)
            da.SelectCommand.CommandTimeout = 1800
            da.Fill(ds)

            Dim jsonresult2 As String = JsonConvert.SerializeObject(ds)

            jsonresult = jsonresult2


        Catch ex As Exception
            logkayit("(Error): " & ex.StackTrace & System.Environment.NewLine & ex.Message & System.Environment.NewLine & ex.InnerException?.StackTrace & System.Environment.NewLine & ex.Source)
            jsonresult = "(Error): " & ex.StackTrace
        End Try
        Try
            conn.Close()
        Catch
        End Try
        Return jsonresult

    End Function

    ''' <summary>
    ''' Applies the same steps as rakamvn below, turning comma-decimal text into dot-decimal text:
    ''' "1.250,75" becomes "1250.75", "12,5" becomes "12.5", and input with more than one dot or
    ''' comma is returned unchanged.
    ''' </summary>
    Public Shared Function rakamduzelt(rakam As String) As String
        Dim sonuc As String = "0"
        Dim rakamNokta As Integer = 0
        Dim rakamVir As Integer = 0

        Try
            sonuc = rakam
        Catch
        End Try
        Try
            Dim dizi As String() = sonuc.Split(".")
            rakamNokta = dizi.Length - 1
        Catch
            rakamNokta = 0
        End Try
        Try
            Dim dizi As String() = sonuc.Split(",")
            rakamVir = dizi.Length - 1
        Catch
            rakamVir = 0
        End Try

        Try
            If rakamNokta = 1 And rakamVir = 1 Then
                sonuc = Replace(sonuc, ".", "")
                sonuc = Replace(sonuc, ",", ".")
            ElseIf rakamNokta = 0 And rakamVir = 1 Then
                sonuc = Replace(sonuc, ",", ".")
            End If
        Catch
            sonuc = "0"
        End Try

        Return sonuc

    End Function
    ''' <summary>
    ''' Normalises a number typed with a comma decimal separator into the dot form SQL and invariant
    ''' parsing expect; it is used for risk limits and the balance filter.
    ''' </summary>
    Public Shared Function rakamvn(rakam As String) As String
        Dim sonuc As String = "0"
        Dim rakamNokta As Integer = 0
        Dim rakamVir As Integer = 0

        Try
            sonuc = rakam
        Catch
        End Try
        Try
            ' Splitting on a character gives one more piece than there are occurrences, so Length
            ' - 1 is the count, e.g. "1.250,50" gives two pieces on "." and a count of 1.
            Dim dizi As String() = sonuc.Split(".")
            rakamNokta = dizi.Length - 1
        Catch
            rakamNokta = 0
        End Try
        Try
            Dim dizi As String() = sonuc.Split(",")
            rakamVir = dizi.Length - 1
        Catch
            rakamVir = 0
        End Try

        Try
            ' Exactly one dot and one comma are read as a thousands dot plus a decimal comma, so
            ' "1.250,50" becomes "1250.50"; a single comma with no dot is read as a decimal comma,
            ' so "12,5" becomes "12.5". Any other mix, such as "1.250" or "1.250.000,5", is
            ' returned as given.
            If rakamNokta = 1 And rakamVir = 1 Then
                sonuc = Replace(sonuc, ".", "")
                sonuc = Replace(sonuc, ",", ".")
            ElseIf rakamNokta = 0 And rakamVir = 1 Then
                sonuc = Replace(sonuc, ",", ".")
            End If
        Catch
            sonuc = "0"
        End Try

        Return sonuc

    End Function
    ''' <summary>
    ''' Reads one key into a 1024-character buffer, so longer values come back cut short; a missing
    ''' file or key yields the empty default. No return type is declared, so the value is returned
    ''' as Object and callers convert it to String.
    ''' </summary>
    Public Shared Function ReadINI(iSection As String, iKeyName As String, iFileName As String)
        Try
            Dim uzunluk As Integer
            Dim str As New System.Text.StringBuilder(1024)
            uzunluk = GetPrivateProfileString(iSection, iKeyName, "", str, str.Capacity, iFileName)
            Return str.ToString
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Writes one key to the given INI file; any exception is swallowed, so the caller gets no sign
    ''' of failure.
    ''' </summary>
    Public Shared Sub WriteINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iNewString As String, ByVal iFileName As String)
        Dim writ As String

        Try
            writ = WritePrivateProfileString(iSection, iKeyName, iNewString, iFileName)
        Catch
        End Try

    End Sub
    ''' <summary>
    ''' Appends a newline and then the text to Log.txt in the site root; any write failure, such as
    ''' the file being held by another request, is swallowed, so logging never interrupts the caller
    ''' and the entry is simply lost.
    ''' </summary>
    Public Shared Sub logkayit(log As String)
        Try
            System.IO.File.AppendAllText(HttpContext.Current.Server.MapPath("~") & "\Log.txt", System.Environment.NewLine & log)
        Catch
        End Try
    End Sub
End Class
