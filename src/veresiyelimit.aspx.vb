Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Newtonsoft
Imports Newtonsoft.Json
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Security.Cryptography
Imports System.Text
Imports System.Net.Mail
Imports System.Web.Services
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Globalization

''' <summary>
''' Page whose shared WebMethods back a screen of LIMITTALEP requests: one lists every request with
''' figures pulled from the second database, one adds a request for a card picked from a searchable
''' card list, one approves a request by writing its amount into ACCRISKLIMIT of _CLRNUMS, and one
''' deletes a request. Each call reads its connection settings from setting.ini, opens its own
''' SqlConnection, switches the session to day-month-year dates, and answers with JSON, "ok" or a
''' string that starts with "(Error): ", which the client has to tell apart by that prefix.
''' </summary>
Public Class veresiyelimit
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Shared, so one value is held for the whole application, across all sessions and requests.
    ''' </summary>
    Public Shared DataRefres As Integer = 0
    ''' <summary>
    ''' Shared and overwritten on every page load, so all requests see the version read by the most
    ''' recent load.
    ''' </summary>
    Public Shared versiyon As String = ""
    ''' <summary>
    ''' Reads the FileVersion resource of the assembly file on disk, found through the location of
    ''' the executing assembly.
    ''' </summary>
    Public Function GetVersion() As String
        Dim ver As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim info As FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(ver.Location)
        Return info.FileVersion
    End Function
    ''' <summary>
    ''' Runs only for normal page requests; the shared WebMethods below are called without creating
    ''' the page, so they never pass through here.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        versiyon = GetVersion()

    End Sub
    ''' <summary>
    ''' Returns every LIMITTALEP row as a JSON DataSet. The main query adds last-purchase,
    ''' last-payment, yearly totals and balance columns, then a per-row pass runs the vadesql
    ''' resource query to fill the three average-term columns and computes the collection
    ''' percentage.
    ''' </summary>
    <WebMethod()>
    Public Shared Function veresiyeyukle(ByVal data As String) As String
        Dim result As String = ""
        ' Settings are read again on every call, so edits to setting.ini apply without a restart;
        ' a missing key comes back empty and leaves a blank name inside the SQL text built below.
        Dim sqlserver As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqluser As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqlpassword As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqlveritaban As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogoveritabani As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogomainveritabani As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogofirmano As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogofirmalistesorgulama As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogofirmadonemlistesorgulama As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogofirmadonemliwiewlistesorgulama As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") & "\setting.ini")


        Dim connection_sql As New System.Data.SqlClient.SqlConnection
        Dim command_sql As New System.Data.SqlClient.SqlCommand
        Dim dr_sql As SqlDataReader
        ' Template with #CARIREF#, #LOGODATABASE# and #LOGODATABASEFIRMADONEM# markers, filled
        ' separately for each row inside the loop.
        Dim sql_komut As String = My.Resources.vadesql
        ' Collection amount as a percentage of sales amount for the row being processed; reset for
        ' every row.
        Dim tahsilatoran As Double = 0

        Try

            ' Open throws when the server cannot be reached, so that case goes straight to the
            ' Catch below rather than to the Else branch.
            connection_sql.ConnectionString = "Server=" & sqlserver & ";Database=" & sqlveritaban & ";User ID=" & sqluser & ";Password=" & sqlpassword
            connection_sql.Open()
            If connection_sql.State = ConnectionState.Open Then
                command_sql.Connection = connection_sql
                ' Session setting on this connection; the '01.01.YYYY' and '31.12.YYYY' literals
                ' in the next query depend on it being read as day-month-year.
                command_sql.CommandText = "Set DateFormat dmy"
                command_sql.ExecuteNonQuery()
            Else

                logkayit("Sql Bağlanmadı")

            End If

            Dim dst As New DataSet
            command_sql.Connection = connection_sql
            ' Columns set to '' or '0' are text placeholders: the loop below overwrites the three
            ' average-term columns and the percentage, while ALISVERISTOPLAM and ODEMETOPLAM keep
            ' '0'. Sales use (TOTAL - PAID) * (1 - SIGN) and collections use (TOTAL - PAID) *
            ' SIGN, so a SIGN 0 line with TOTAL 100 and PAID 30 adds 70 to sales and 0 to
            ' collections. Both sums cover only the current calendar year, uncancelled lines and
            ' TRCURR 0. CARIBAKIYE gives the net as "amount (B)" when debit is larger, "amount
            ' (A)" when credit is larger, and '0' when equal or when no rows exist.
            command_sql.CommandText = "  SELECT LMT.ID,LMT.DRM,LMT.POS,LMT.KASIYER,LMT.KULLANICI,LMT.CARIREF,LMT.CARIKOD,LMT.CARI,LMT.VERESIYELIMIT,
                                        LMT.ALISVERISLIMITI,LMT.TALEPTUTAR,
                                        GenelOrtalamaVade='',
                                        KapandiOrtalamaVade='',
                                        KapanmadiOrtalamaVade='',
                                        topsatistahsilatorani='',
                                        ALISVERISTOPLAM='0',
                                        ODEMETOPLAM='0',
                                        sonalisveristarihi=ISNULL((SELECT TOP 1 CONVERT(varchar,DATE_,104) FROM " & sqllogoveritabani & ".." & sqllogofirmadonemlistesorgulama & "_INVOICE WHERE TRCODE IN(7,8) AND CLIENTREF=LMT.CARIREF ORDER BY LOGICALREF DESC),''), 
                                        sonalisveristutari=ISNULL((SELECT TOP 1 TRNET FROM " & sqllogoveritabani & ".." & sqllogofirmadonemlistesorgulama & "_INVOICE WHERE TRCODE IN(7,8) AND CLIENTREF=LMT.CARIREF ORDER BY LOGICALREF DESC),0), 
                                        sonodemetarihi=ISNULL((SELECT TOP 1 CONVERT(varchar,DATE_,104) FROM " & sqllogoveritabani & ".." & sqllogofirmadonemlistesorgulama & "_CLFLINE WHERE SIGN=1 AND CLIENTREF=LMT.CARIREF ORDER BY LOGICALREF DESC),''), 
                                        sonodemetutari=ISNULL((SELECT TOP 1 TRNET FROM " & sqllogoveritabani & ".." & sqllogofirmadonemlistesorgulama & "_CLFLINE WHERE SIGN=1 AND CLIENTREF=LMT.CARIREF ORDER BY LOGICALREF DESC),0), 
                                        toplamsatistutari=ISNULL((SELECT SUM((PTRNS.TOTAL - PTRNS.PAID)*(1- PTRNS.SIGN)) FROM " & sqllogoveritabani & ".." & sqllogofirmadonemlistesorgulama & "_PAYTRANS PTRNS WITH(NOLOCK) " &
                                    " WHERE (PTRNS.CARDREF = LMT.CARIREF) AND (PTRNS.DATE_ >= '01.01." & Now.Year & "') AND (PTRNS.DATE_ <= '31.12." & Now.Year & "') AND (PTRNS.CANCELLED = 0 ) AND TRCURR=0 GROUP BY PTRNS.TRCURR),0), 
                                        toplamtahsilattutari=ISNULL((SELECT SUM((PTRNS.TOTAL - PTRNS.PAID) * PTRNS.SIGN) FROM " & sqllogoveritabani & ".." & sqllogofirmadonemlistesorgulama & "_PAYTRANS PTRNS WITH(NOLOCK) " &
                                    " WHERE (PTRNS.CARDREF = LMT.CARIREF) AND (PTRNS.DATE_ >= '01.01." & Now.Year & "') AND (PTRNS.DATE_ <= '31.12." & Now.Year & "') AND (PTRNS.CANCELLED = 0 ) AND TRCURR=0 GROUP BY PTRNS.TRCURR),0),
                                        TARIH = CONVERT(varchar,LMT.TARIH,104) + ' ' + CONVERT(varchar,LMT.TARIH,8),
                                        CARIBAKIYE=ISNULL((SELECT CASE when  SUM (GNCLTOT.DEBIT) > SUM (GNCLTOT.CREDIT) THEN CONVERT(VARCHAR(20),CONVERT(MONEY,SUM(GNCLTOT.DEBIT) - SUM(GNCLTOT.CREDIT))) + ' (B)' when  SUM (GNCLTOT.DEBIT) < SUM (GNCLTOT.CREDIT) THEN CONVERT(VARCHAR(20),CONVERT(MONEY,SUM (GNCLTOT.CREDIT) - SUM (GNCLTOT.DEBIT))) + ' (A)'  ELSE '0' END FROM " & sqllogoveritabani & ".." & sqllogofirmadonemliwiewlistesorgulama & "_GNTOTCL GNCLTOT WITH(NOLOCK) WHERE (GNCLTOT.CARDREF =LMT.CARIREF) AND (GNCLTOT.TOTTYP = 1) GROUP BY  GNCLTOT.CARDREF, GNCLTOT.TOTTYP),'0') 
                                        FROM " & sqlveritaban & "..LIMITTALEP LMT"
            ' The adapter is given the same open connection, so the dmy session setting still
            ' applies when it runs the text taken from the command.
            Dim da = New SqlDataAdapter(command_sql.CommandText, connection_sql)
            ' With no table name supplied, Fill names the result "Table", which is the key the
            ' loop reads.
            da.Fill(dst)

            For Each dtr As DataRow In dst.Tables("Table").Rows
                command_sql.Connection = connection_sql
                command_sql.CommandText = sql_komut
                ' CARIREF is parsed to Long and written back in invariant form, so only an integer
                ' reaches the SQL text; a non-numeric value throws here and the whole list call
                ' ends in the Catch.
                command_sql.CommandText = Replace(command_sql.CommandText, "#CARIREF#", Long.Parse(CStr(dtr.Item("CARIREF")), NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture), 1, -1, CompareMethod.Binary)
                command_sql.CommandText = Replace(command_sql.CommandText, "#LOGODATABASE#", sqllogoveritabani, 1, -1, CompareMethod.Binary)
                command_sql.CommandText = Replace(command_sql.CommandText, "#LOGODATABASEFIRMADONEM#", sqllogoveritabani & ".." & sqllogofirmadonemlistesorgulama, 1, -1, CompareMethod.Binary)

                ' If the template returns several rows, the values of the last one win; if it
                ' returns none, the three columns keep their empty text.
                dr_sql = command_sql.ExecuteReader
                While dr_sql.Read

                    ' CDbl fails on a DBNull from the template query, which sends the whole call
                    ' to the Catch; "n2" formats with the server's current culture.
                    dtr.Item("KapandiOrtalamaVade") = CDbl(dr_sql.Item("KapandiOrtalamaVade")).ToString("n2") & " Gün"
                    dtr.Item("KapanmadiOrtalamaVade") = CDbl(dr_sql.Item("KapanmadiOrtalamaVade")).ToString("n2") & " Gün"
                    dtr.Item("GenelOrtalamaVade") = CDbl(dr_sql.Item("GenelOrtalamaVade")).ToString("n2") & " Gün"

                End While
                ' The reader must be closed before the next row's ExecuteReader on the same
                ' connection, which allows one open reader at a time.
                dr_sql.Close()
                tahsilatoran = 0
                ' Double division never throws: 250 collected on 1000 sold gives 25, while 0 / 0
                ' gives NaN and 250 / 0 gives Infinity, both reset to 0 just below.
                tahsilatoran = CDbl(dtr.Item("toplamtahsilattutari")) / CDbl(dtr.Item("toplamsatistutari")) * 100
                If Double.IsNaN(tahsilatoran) Or Double.IsInfinity(tahsilatoran) Then
                    tahsilatoran = 0
                End If
                ' "0.##" drops trailing zeros, so 25 becomes "25 %" and 33.3333 becomes "33.33 %".
                dtr.Item("topsatistahsilatorani") = Format(tahsilatoran, "0.##") & " %"

            Next
            ' Marks the rows edited in the loop as unchanged before the set is serialized.
            dst.AcceptChanges()
            ' Json.NET writes a DataSet as an object keyed by table name, so the client reads the
            ' rows under "Table".
            result = JsonConvert.SerializeObject(dst)
        Catch ex As Exception

            ' Err.Description holds the message of the caught exception; it is logged and also
            ' returned with the "(Error): " prefix the client checks for.
            logkayit("(Error): " & Err.Description)
            result = "(Error): " & Err.Description

        End Try

        ' Closing happens in its own Try after both the success and error paths, so a failing
        ' Close cannot replace the result already chosen.
        Try
            connection_sql.Close()
        Catch : End Try
        Return result
    End Function
    ''' <summary>
    ''' Deletes the LIMITTALEP row whose ID equals the raw data string. It answers "ok" even when no
    ''' row matched, because the affected-row count is not checked.
    ''' </summary>
    <WebMethod()>
    Public Shared Function kayitsil(ByVal data As String) As String
        Dim result As String = ""
        Dim sqlserver As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqluser As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqlpassword As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqlveritaban As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogoveritabani As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogomainveritabani As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogofirmano As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogofirmalistesorgulama As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogofirmadonemlistesorgulama As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogofirmadonemliwiewlistesorgulama As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") & "\setting.ini")


        Dim connection_sql As New System.Data.SqlClient.SqlConnection
        Dim command_sql As New System.Data.SqlClient.SqlCommand
        Dim dr As SqlDataReader
        Try

            connection_sql.ConnectionString = "Server=" & sqlserver & ";Database=" & sqlveritaban & ";User ID=" & sqluser & ";Password=" & sqlpassword
            connection_sql.Open()
            If connection_sql.State = ConnectionState.Open Then
                command_sql.Connection = connection_sql
                command_sql.CommandText = "Set DateFormat dmy"
                command_sql.ExecuteNonQuery()
            Else

                logkayit("Sql Bağlanmadı")

            End If

            Dim ds As New DataSet
            Dim ID As String = ""
            Dim onayvalue As String = ""

            command_sql.Connection = connection_sql
            command_sql.CommandText = "DELETE FROM " & sqlveritaban & "..LIMITTALEP WHERE ID=@ID"
            ' The ID is sent as a string parameter and the server converts it to the column's
            ' type; a value it cannot convert raises an error that ends in the Catch.
            command_sql.Parameters.AddWithValue("@ID", data)
            command_sql.ExecuteNonQuery()

            result = "ok"
        Catch ex As Exception

            logkayit("(Error): " & Err.Description)
            result = "(Error): " & Err.Description

        End Try

        Try
            connection_sql.Close()
        Catch : End Try
        Return result
    End Function
    ''' <summary>
    ''' Approves a request: writes the requested amount as the card's ACCRISKLIMIT in _CLRNUMS,
    ''' updating the row if one exists or inserting one from the CLRNUMS resource if not, then
    ''' stores the decision, user and amount on the LIMITTALEP row.
    ''' </summary>
    <WebMethod()>
    Public Shared Function kayitonay(ByVal data As String) As String
        Dim result As String = ""
        Dim sqlserver As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqluser As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqlpassword As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqlveritaban As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogoveritabani As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogomainveritabani As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogofirmano As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogofirmalistesorgulama As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogofirmadonemlistesorgulama As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogofirmadonemliwiewlistesorgulama As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") & "\setting.ini")


        Dim connection_sql As New System.Data.SqlClient.SqlConnection
        Dim command_sql As New System.Data.SqlClient.SqlCommand
        Try

            connection_sql.ConnectionString = "Server=" & sqlserver & ";Database=" & sqlveritaban & ";User ID=" & sqluser & ";Password=" & sqlpassword
            connection_sql.Open()
            If connection_sql.State = ConnectionState.Open Then
                command_sql.Connection = connection_sql
                command_sql.CommandText = "Set DateFormat dmy"
                command_sql.ExecuteNonQuery()
            Else

                logkayit("Sql Bağlanmadı")

            End If

            Dim dr As SqlDataReader
            ' Each value must sit between two copies of its tag: for
            ' "<ID>5<ID><onayvalue>1<onayvalue>..." the split on "<ID>" gives "", "5" and the
            ' rest, so index 1 is "5". A missing tag makes index 1 out of range, which throws and
            ' ends in the Catch before anything is written.
            Dim ID As String = Split(data, "<ID>")(1)
            Dim onayvalue As String = Split(data, "<onayvalue>")(1)
            Dim KULLANICI As String = Split(data, "<KULLANICI>")(1)
            Dim TALEPTUTAR As String = Split(data, "<TALEPTUTAR>")(1)
            Dim CARIREF As String = Split(data, "<CARIREF>")(1)
            ' Set to 1 when the card already has a _CLRNUMS row, which picks UPDATE over INSERT
            ' below.
            Dim risklimiteklemek As Integer = 0

            command_sql.Connection = connection_sql
            command_sql.CommandText = "SELECT * FROM " & sqllogoveritabani & ".." & sqllogofirmadonemlistesorgulama & "_CLRNUMS WHERE CLCARDREF=@CARIREF"
            command_sql.Parameters.Clear()
            command_sql.Parameters.AddWithValue("@CARIREF", CARIREF)
            dr = command_sql.ExecuteReader
            ' Any returned row is enough; how many rows there are does not matter.
            While dr.Read
                risklimiteklemek = 1
            End While
            ' Closed before the same connection runs the next statement.
            dr.Close()
            If risklimiteklemek = 1 Then
                command_sql.Connection = connection_sql
                command_sql.CommandText = "UPDATE " & sqllogoveritabani & ".." & sqllogofirmadonemlistesorgulama & "_CLRNUMS SET ACCRISKLIMIT=@ACCRISKLIMIT WHERE CLCARDREF=@CARIREF"
                command_sql.Parameters.Clear()
                ' The normalised amount goes in as a string parameter, for example "1.250,50"
                ' becomes "1250.50", and the server converts it to the column type.
                command_sql.Parameters.AddWithValue("@ACCRISKLIMIT", rakamvn(TALEPTUTAR))
                command_sql.Parameters.AddWithValue("@CARIREF", CARIREF)
                command_sql.ExecuteNonQuery()
            End If

            If risklimiteklemek = 0 Then
                ' Both values are parsed before they are put into the SQL text, so only an integer
                ' and a decimal in invariant form reach the template; text that will not parse
                ' throws and ends in the Catch.
                Dim cariRefDeger As Long = Long.Parse(CARIREF, NumberStyles.Integer, CultureInfo.InvariantCulture)
                Dim limitDeger As Decimal = Decimal.Parse(rakamvn(TALEPTUTAR), NumberStyles.Float, CultureInfo.InvariantCulture)
                ' Resource template whose <VERITABANI>, <FIRMADONEM>, <CLCARDREF> and
                ' <ACCRISKLIMIT> markers are all replaced below.
                Dim clrnumsekle As String = My.Resources.CLRNUMS
                clrnumsekle = Replace(clrnumsekle, "<VERITABANI>", sqllogoveritabani, 1, -1, CompareMethod.Binary)
                clrnumsekle = Replace(clrnumsekle, "<FIRMADONEM>", sqllogofirmadonemlistesorgulama, 1, -1, CompareMethod.Binary)
                clrnumsekle = Replace(clrnumsekle, "<CLCARDREF>", cariRefDeger.ToString(CultureInfo.InvariantCulture), 1, -1, CompareMethod.Binary)
                clrnumsekle = Replace(clrnumsekle, "<ACCRISKLIMIT>", limitDeger.ToString(CultureInfo.InvariantCulture), 1, -1, CompareMethod.Binary)

                command_sql.Connection = connection_sql
                command_sql.CommandText = clrnumsekle & "; "
                ' Parameters from the earlier statement are cleared because the filled template
                ' carries its values inline.
                command_sql.Parameters.Clear()
                command_sql.ExecuteNonQuery()
            End If

            command_sql.Connection = connection_sql
            ' The steps run without a transaction, so if this update fails the _CLRNUMS change
            ' made above stays in place while the request keeps its old state.
            command_sql.CommandText = "UPDATE " & sqlveritaban & "..LIMITTALEP SET DRM=@DRM, KULLANICI=@KULLANICI, TALEPTUTAR=@TALEPTUTAR WHERE ID=@ID"
            command_sql.Parameters.Clear()
            command_sql.Parameters.AddWithValue("@DRM", onayvalue)
            command_sql.Parameters.AddWithValue("@KULLANICI", KULLANICI)
            command_sql.Parameters.AddWithValue("@TALEPTUTAR", rakamvn(TALEPTUTAR))
            command_sql.Parameters.AddWithValue("@ID", ID)
            command_sql.ExecuteNonQuery()

            result = "ok"
        Catch ex As Exception

            logkayit("(Error): " & Err.Description)
            result = "(Error): " & Err.Description

        End Try

        Try
            connection_sql.Close()
        Catch : End Try
        Return result
    End Function
    ''' <summary>
    ''' Returns as JSON up to 500 cards from _CLCARD, excluding CARDTYPE '22' and keeping only
    ''' ACTIVE '0', each with its RISKLIMIT and its TOTTYP 1 and TOTTYP 2 balances, optionally
    ''' filtered by code or name.
    ''' </summary>
    <WebMethod()>
    Public Shared Function carikartlar(ByVal data As String) As String
        Dim result As String = ""
        Dim sqlserver As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqluser As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqlpassword As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqlveritaban As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogoveritabani As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogomainveritabani As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogofirmano As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogofirmalistesorgulama As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogofirmadonemlistesorgulama As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogofirmadonemliwiewlistesorgulama As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") & "\setting.ini")


        Dim connection_sql As New System.Data.SqlClient.SqlConnection
        Dim command_sql As New System.Data.SqlClient.SqlCommand
        Dim dr As SqlDataReader
        Dim uzsart As String = ""
        Dim filtreaciklama As String = ""
        Try
            ' A missing <cariaramatex> tag throws on index 1; the error is swallowed and the list
            ' is returned unfiltered.
            filtreaciklama = Split(data, "<cariaramatex>")(1)
        Catch : End Try
        ' The filter clause is added only for non-empty text; the @filtre parameter is supplied in
        ' either case.
        If filtreaciklama <> "" Then
            ' The user text is wrapped in % on the server side, so any % or _ it contains still
            ' works as a LIKE wildcard.
            uzsart = " AND (CL.CODE LIKE '%' + @filtre + '%' OR CL.DEFINITION_ LIKE '%' + @filtre + '%')"
        End If
        Try

            connection_sql.ConnectionString = "Server=" & sqlserver & ";Database=" & sqlveritaban & ";User ID=" & sqluser & ";Password=" & sqlpassword
            connection_sql.Open()
            If connection_sql.State = ConnectionState.Open Then
                command_sql.Connection = connection_sql
                command_sql.CommandText = "Set DateFormat dmy"
                command_sql.ExecuteNonQuery()
            Else

                logkayit("Sql Bağlanmadı")

            End If

            Dim dst As New DataSet
            command_sql.Connection = connection_sql
            ' RISKLIMIT falls back to '0' when the card has no _CLRNUMS row, but TLBAKIYE and
            ' DOVBAKIYE have no ISNULL and come back null when the card has no total rows. With
            ' TOP 500 and ascending LOGICALREF, the cards returned are the first 500 matching
            ' references.
            command_sql.CommandText = "SELECT TOP 500 CL.*, 
                                RISKLIMIT=ISNULL((SELECT ACCRISKLIMIT FROM " & sqllogoveritabani & ".." & sqllogofirmadonemlistesorgulama & "_CLRNUMS WHERE CLCARDREF=CL.LOGICALREF),'0'),
                                TLBAKIYE= (SELECT CASE 
                                when  SUM (GNCLTOT.DEBIT) > SUM (GNCLTOT.CREDIT) THEN CONVERT(VARCHAR(20),CONVERT(MONEY,SUM(GNCLTOT.DEBIT) - SUM(GNCLTOT.CREDIT))) + ' (B)' 
                                when  SUM (GNCLTOT.DEBIT) < SUM (GNCLTOT.CREDIT) THEN CONVERT(VARCHAR(20),CONVERT(MONEY,SUM (GNCLTOT.CREDIT) - SUM (GNCLTOT.DEBIT))) + ' (A)' 
                                ELSE '0' END FROM " & sqllogoveritabani & ".." & sqllogofirmadonemliwiewlistesorgulama & "_GNTOTCL GNCLTOT WITH(NOLOCK) 
                                WHERE (GNCLTOT.CARDREF =CL.LOGICALREF) AND (GNCLTOT.TOTTYP = 1) GROUP BY  GNCLTOT.CARDREF, GNCLTOT.TOTTYP),
                                DOVBAKIYE= (SELECT CASE 
                                when  SUM (GNCLTOT.DEBIT) > SUM (GNCLTOT.CREDIT) THEN CONVERT(VARCHAR(20),CONVERT(MONEY,SUM (GNCLTOT.DEBIT) - SUM (GNCLTOT.CREDIT))) +' (B)' 
                                when  SUM (GNCLTOT.DEBIT) < SUM (GNCLTOT.CREDIT) THEN CONVERT(VARCHAR(20),CONVERT(MONEY,SUM (GNCLTOT.CREDIT) - SUM (GNCLTOT.DEBIT))) + ' (A)' 
                                ELSE '0' END FROM " & sqllogoveritabani & ".." & sqllogofirmadonemliwiewlistesorgulama & "_GNTOTCL GNCLTOT WITH(NOLOCK) 
                                WHERE (GNCLTOT.CARDREF =CL.LOGICALREF) AND (GNCLTOT.TOTTYP = 2) GROUP BY  GNCLTOT.CARDREF, GNCLTOT.TOTTYP) 
                                FROM " & sqllogoveritabani & ".." & sqllogofirmalistesorgulama & "_CLCARD CL WITH(NOLOCK) 
                                WHERE CL.CARDTYPE<>'22' AND CL.ACTIVE='0' " & uzsart & " ORDER BY CL.LOGICALREF ASC"

            ' The parameter is attached to the adapter's own SelectCommand, because the adapter
            ' builds a fresh command from the text and does not reuse command_sql.
            Dim da = New SqlDataAdapter(command_sql.CommandText, connection_sql)
            da.SelectCommand.Parameters.AddWithValue("@filtre", filtreaciklama)
            da.Fill(dst)

            result = JsonConvert.SerializeObject(dst)
        Catch ex As Exception

            ' This method also logs the stack trace; the client receives only the message.
            logkayit("(Error): " & Err.Description & Environment.NewLine & Err.GetException.StackTrace)
            result = "(Error): " & Err.Description

        End Try

        Try
            connection_sql.Close()
        Catch : End Try
        Return result
    End Function
    ''' <summary>
    ''' Inserts a new LIMITTALEP row for the card sent in data, with state '0', the current server
    ''' time, the user, and the card's code, name, risk limit and TL balance.
    ''' </summary>
    <WebMethod()>
    Public Shared Function carisecim(ByVal data As String) As String
        Dim result As String = ""
        Dim sqlserver As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqluser As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqlpassword As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqlveritaban As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogoveritabani As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogomainveritabani As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogofirmano As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogofirmalistesorgulama As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogofirmadonemlistesorgulama As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogofirmadonemliwiewlistesorgulama As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") & "\setting.ini")


        Dim connection_sql As New System.Data.SqlClient.SqlConnection
        Dim command_sql As New System.Data.SqlClient.SqlCommand
        Dim dr As SqlDataReader
        Dim uzsart As String = ""
        Dim filtreaciklama As String = ""
        Dim CARIREF As String = ""
        Dim CODE As String = ""
        Dim DEFINITION_ As String = ""
        Dim RISKLIMIT As String = ""
        Dim TLBAKIYE As String = ""
        Dim KULLANICI As String = ""
        ' Each tag is optional on its own; a missing one leaves its value empty instead of failing
        ' the call.
        Try
            CARIREF = Split(data, "<CARIREF>")(1)
        Catch : End Try
        Try
            CODE = Split(data, "<CODE>")(1)
        Catch : End Try
        Try
            DEFINITION_ = Split(data, "<DEFINITION_>")(1)
        Catch : End Try
        Try
            RISKLIMIT = Split(data, "<RISKLIMIT>")(1)
        Catch : End Try
        Try
            TLBAKIYE = Split(data, "<TLBAKIYE>")(1)
        Catch : End Try
        Try
            KULLANICI = Split(data, "<KULLANICI>")(1)
        Catch : End Try
        ' Only a "(B)" balance is kept, with the marker and spaces removed, so "1234.56 (B)"
        ' becomes "1234.56"; an "(A)" balance, "0" or an empty value is stored as "0".
        If InStr(TLBAKIYE, "(B)") > 0 Then
            TLBAKIYE = Replace(Replace(TLBAKIYE, "(B)", "", 1, -1, CompareMethod.Binary), " ", "", 1, -1, CompareMethod.Binary)

        Else
            TLBAKIYE = "0"
        End If
        ' dd.MM.yyyy HH:mm:ss text in server local time, read correctly by the server because of
        ' the dmy setting applied below.
        Dim TARIH As String = Format(Now.Day, "00") & "." & Format(Now.Month, "00") & "." & Now.Year & " " & Format(Now.Hour, "00") & ":" & Format(Now.Minute, "00") & ":" & Format(Now.Second, "00")
        Try

            connection_sql.ConnectionString = "Server=" & sqlserver & ";Database=" & sqlveritaban & ";User ID=" & sqluser & ";Password=" & sqlpassword
            connection_sql.Open()
            If connection_sql.State = ConnectionState.Open Then
                command_sql.Connection = connection_sql
                command_sql.CommandText = "Set DateFormat dmy"
                command_sql.ExecuteNonQuery()
            Else

                logkayit("Sql Bağlanmadı")

            End If

            Dim dst As New DataSet
            command_sql.Connection = connection_sql
            ' The VALUES list is positional with twelve entries, so it must match the column order
            ' of LIMITTALEP exactly. The table name has no database prefix and so resolves in the
            ' connection's Database, sqlveritaban.
            command_sql.CommandText = "INSERT INTO LIMITTALEP VALUES('0','" & TARIH & "','" & "',@KULLANICI,'',@CARIREF,@CODE,@DEFINITION_,@RISKLIMIT,@TLBAKIYE,'0','0')"
            command_sql.Parameters.AddWithValue("@KULLANICI", KULLANICI)
            command_sql.Parameters.AddWithValue("@CARIREF", CARIREF)
            command_sql.Parameters.AddWithValue("@CODE", CODE)
            command_sql.Parameters.AddWithValue("@DEFINITION_", DEFINITION_)
            ' Both amounts go through rakamvn first, so "1.500,00" is stored from "1500.00".
            command_sql.Parameters.AddWithValue("@RISKLIMIT", rakamvn(RISKLIMIT))
            command_sql.Parameters.AddWithValue("@TLBAKIYE", rakamvn(TLBAKIYE))
            command_sql.ExecuteNonQuery()

            result = "ok"
        Catch ex As Exception

            logkayit("(Error): " & Err.Description & Environment.NewLine & Err.GetException.StackTrace)
            result = "(Error): " & Err.Description

        End Try

        Try
            connection_sql.Close()
        Catch : End Try
        Return result
    End Function
    ''' <summary>
    ''' Normalises a number typed with comma decimals into dot-decimal text by counting separators.
    ''' "1.250,75" (one dot, one comma) becomes "1250.75" and "12,5" becomes "12.5"; any other mix,
    ''' such as "1.250.000,00" with two dots, is returned unchanged.
    ''' </summary>
    Shared Function rakamduzelt(ByVal rakam As String) As String
        Dim sonuc As String = "0"
        Dim NoktaSayi As Integer = 0
        Dim VirgulSayi As Integer = 0
        Try
            sonuc = rakam
        Catch : End Try
        Try
            ' Split count minus one is the number of separators: "1.250,75" splits on "." into two
            ' parts, giving one dot.
            Dim ha As String() = sonuc.Split(".")
            NoktaSayi = ha.Length - 1
        Catch
            NoktaSayi = 0
        End Try
        Try
            Dim hb As String() = sonuc.Split(",")
            VirgulSayi = hb.Length - 1
        Catch
            VirgulSayi = 0
        End Try
        Try
            If NoktaSayi = 1 And VirgulSayi = 1 Then
                sonuc = Replace(sonuc, ".", "")
                sonuc = Replace(sonuc, ",", ".")
            ElseIf NoktaSayi = 0 And VirgulSayi = 1 Then
                sonuc = Replace(sonuc, ",", ".")
            Else
            End If
        Catch : sonuc = "0"
        End Try
        Return sonuc
    End Function
    ''' <summary>
    ''' Same separator counting as rakamduzelt, but it also accepts several thousands dots before a
    ''' comma and dot-grouped integers. "1.250.000,50" gives "1250000.50", "12,5" gives "12.5",
    ''' "1.250.000" gives "1250000", and "1234.56" stays as it is.
    ''' </summary>
    Shared Function rakamvn(ByVal rakam As String) As String
        Dim sonuc As String = "0"
        Dim NoktaSayi As Integer = 0
        Dim VirgulSayi As Integer = 0
        Try
            sonuc = rakam
        Catch : End Try
        Try
            Dim ha As String() = sonuc.Split(".")
            NoktaSayi = ha.Length - 1
        Catch
            NoktaSayi = 0
        End Try
        Try
            Dim hb As String() = sonuc.Split(",")
            VirgulSayi = hb.Length - 1
        Catch
            VirgulSayi = 0
        End Try
        Try
            ' With a single comma present, every dot is taken as a thousands separator and removed
            ' before the comma becomes the decimal point.
            If NoktaSayi >= 1 And VirgulSayi = 1 Then
                sonuc = Replace(sonuc, ".", "")
                sonuc = Replace(sonuc, ",", ".")
            ElseIf NoktaSayi = 0 And VirgulSayi = 1 Then
                sonuc = Replace(sonuc, ",", ".")
            ElseIf VirgulSayi = 0 And Text.RegularExpressions.Regex.IsMatch(sonuc, "^-?\d{1,3}(\.\d{3})+$") Then
                sonuc = Replace(sonuc, ".", "")
            Else
            End If
        Catch : sonuc = "0"
        End Try
        Return sonuc
    End Function
    ''' <summary>
    ''' Declared without a return type, so it returns Object; callers assign the result to String.
    ''' The value is read into a 1024-character buffer, and any exception yields an empty string.
    ''' </summary>
    Shared Function ReadINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iFileName As String)
        Try
            Dim buff As New System.Text.StringBuilder(1024)
            Dim uzunluk As Integer
            uzunluk = GetPrivateProfileString(iSection, iKeyName, "", buff, buff.Capacity, iFileName)

            Return buff.ToString()
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' The write result is stored but not checked, and exceptions are swallowed, so a failed write
    ''' gives no sign to the caller.
    ''' </summary>
    Shared Sub WriteINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iNewString As String, ByVal iFileName As String)
        Try
            Dim sonuc As String
            sonuc = WritePrivateProfileString(iSection, iKeyName, iNewString, iFileName)
        Catch
            'hata
        End Try
    End Sub
    ''' <summary>
    ''' Adds a newline before each message, so every entry starts on its own line. Errors are
    ''' swallowed so a failed log write, for example when concurrent requests hold the file, cannot
    ''' replace the error being reported.
    ''' </summary>
    Shared Sub logkayit(ByVal log As String)
        Try
            File.AppendAllText(HttpContext.Current.Server.MapPath("~") & "\Log.txt", Environment.NewLine & log)
        Catch
        End Try
    End Sub

End Class
