' Serves a page-level web method that returns customer account cards as JSON, each card carrying
' its risk limit and its local and foreign currency balances, read from a SQL Server database
' whose connection details and table prefixes come from setting.ini in the site root. GetAllData
' reads its settings through ReadINI, opens the connection, switches the date format, builds and
' runs the query, then serialises the filled DataSet. Failures are appended to Log.txt through
' logkayit and also returned to the caller as an "(Error): " string.
Imports System.Text
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.SqlClient
Imports System.Web.Script.Services
Imports System.Web.Services
Imports System.Configuration
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Runtime.Serialization.Formatters


Public Class caribakiyeraporu
    Inherits System.Web.UI.Page
    Public Shared DataRefres As Integer = 0
    ''' <summary>
    ''' Shared, so every request in the application sees one value, overwritten on each page load.
    ''' </summary>
    Public Shared versiyon As String = ""
    ''' <summary>
    ''' Reads the Win32 file version resource of the assembly file on disk, not the assembly version
    ''' attribute.
    ''' </summary>
    Public Function GetVersion() As String
        Dim assemb As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()

        Dim fileinfo As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(assemb.Location)
        Return fileinfo.FileVersion
    End Function
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        versiyon = GetVersion()
    End Sub
    <WebMethod()>
    Public Shared Function GetAllData(ByVal data As String) As String

        Dim result As String = ""
        ' A missing key comes back as an empty string because ReadINI passes "" as its default.
        ' The sorgufirmali values become table name prefixes in the query.
        Dim logoserver As String = ReadINI("SQL", "server", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim logouser As String = ReadINI("SQL", "user", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim logopassword As String = ReadINI("SQL", "password", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim logodatabase As String = ReadINI("SQL", "database", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim logologodatabase As String = ReadINI("SQL", "logodatabase", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim logomaindatabase As String = ReadINI("SQL", "logomaindatabase", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim logofirmano As String = ReadINI("SQL", "firmano", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim logosorgufirmali As String = ReadINI("SQL", "sorgufirmali", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim logosorgufirmalidonemli As String = ReadINI("SQL", "sorgufirmalidonemli", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim logosorgufirmalidonemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")

        Dim serverConnection As New SqlClient.SqlConnection
        Dim serverCommand As New SqlClient.SqlCommand
        'LOGO Baglantisi

        Dim serverReader As SqlClient.SqlDataReader
        Try
            serverConnection.ConnectionString = "Server=" + logoserver + ";Database=" + logodatabase + ";User ID=" + logouser + ";Password=" + logopassword
            serverConnection.Open() ' open connection
            If serverConnection.State = ConnectionState.Open Then
                serverCommand.Connection = serverConnection
                ' CommandText keeps this statement after it runs, and the SELECT below is appended
                ' with +=, so the adapter sends "Set DateFormat dmy SELECT ..." as one batch.
                serverCommand.CommandText = "Set DateFormat dmy"
                serverCommand.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
            End If


            Dim dsdatas As New DataSet()


            Dim ekparam As String = ""
            Dim cariaramatext As String = ""
            Try
                ' Takes the text between the first and second "<cariaramatex>" markers, so
                ' "x<cariaramatex>ABC<cariaramatex>" gives "ABC". Without a marker, index 1 is out
                ' of range, the exception is swallowed, and the search stays empty so no filter is
                ' added.
                cariaramatext = Split(data, "<cariaramatex>")(1)
            Catch ex As Exception

            End Try
            If cariaramatext <> "" Then
                ' Matches the search text anywhere in the code or the definition, passed as a
                ' parameter rather than spliced into the SQL.
                ekparam = " AND (CL.CODE LIKE '%' + @cariarama + '%' OR CL.DEFINITION_ LIKE '%' + @cariarama + '%')"
            End If
            ' TLBAKIYE nets debit against credit over rows with TOTTYP 1 and DOVBAKIYE over TOTTYP
            ' 2. Debit 150 with credit 100 gives "50.00 (B)", the reverse gives "50.00 (A)", and
            ' equal sums give '0'. A card with no total rows gets NULL. RISKLIMIT falls back to
            ' '0'. Type 22 cards are excluded, and only cards with ACTIVE='0' are returned.
            serverCommand.CommandText += " SELECT CL.*, 
                                RISKLIMIT=ISNULL((SELECT ACCRISKLIMIT FROM " + logologodatabase + ".." + logosorgufirmalidonemli + "_CLRNUMS WHERE CLCARDREF=CL.LOGICALREF),'0'),
                                TLBAKIYE= (SELECT CASE 
                                when  SUM (GNCLTOT.DEBIT) > SUM (GNCLTOT.CREDIT) THEN CONVERT(VARCHAR(20),CONVERT(MONEY,SUM(GNCLTOT.DEBIT) - SUM(GNCLTOT.CREDIT))) + ' (B)' 
                                when  SUM (GNCLTOT.DEBIT) < SUM (GNCLTOT.CREDIT) THEN CONVERT(VARCHAR(20),CONVERT(MONEY,SUM (GNCLTOT.CREDIT) - SUM (GNCLTOT.DEBIT))) + ' (A)' 
                                ELSE '0' END FROM " + logologodatabase + ".." + logosorgufirmalidonemliwiev + "_GNTOTCL GNCLTOT WITH(NOLOCK) 
                                WHERE (GNCLTOT.CARDREF =CL.LOGICALREF) AND (GNCLTOT.TOTTYP = 1) GROUP BY  GNCLTOT.CARDREF, GNCLTOT.TOTTYP),
                                DOVBAKIYE= (SELECT CASE 
                                when  SUM (GNCLTOT.DEBIT) > SUM (GNCLTOT.CREDIT) THEN CONVERT(VARCHAR(20),CONVERT(MONEY,SUM (GNCLTOT.DEBIT) - SUM (GNCLTOT.CREDIT))) +' (B)' 
                                when  SUM (GNCLTOT.DEBIT) < SUM (GNCLTOT.CREDIT) THEN CONVERT(VARCHAR(20),CONVERT(MONEY,SUM (GNCLTOT.CREDIT) - SUM (GNCLTOT.DEBIT))) + ' (A)' 
                                ELSE '0' END FROM " + logologodatabase + ".." + logosorgufirmalidonemliwiev + "_GNTOTCL GNCLTOT WITH(NOLOCK) 
                                WHERE (GNCLTOT.CARDREF =CL.LOGICALREF) AND (GNCLTOT.TOTTYP = 2) GROUP BY  GNCLTOT.CARDREF, GNCLTOT.TOTTYP) 
                                FROM " + logologodatabase + ".." + logosorgufirmali + "_CLCARD CL WITH(NOLOCK) 
                                WHERE CL.CARDTYPE<>'22' AND CL.ACTIVE='0' " + ekparam + " ORDER BY CL.LOGICALREF ASC"


            ' The adapter builds its own command from the same text on the already open
            ' connection. The parameter is always added, even when the filter is absent.
            Dim LOGOAdapter = New SqlDataAdapter(serverCommand.CommandText, serverConnection)
            LOGOAdapter.SelectCommand.Parameters.AddWithValue("@cariarama", cariaramatext)
            LOGOAdapter.Fill(dsdatas)
            ' A DataSet serialises as an object keyed by table name, here "Table", holding an
            ' array of row objects.
            Dim jsonValue1 = JsonConvert.SerializeObject(dsdatas)
            result = jsonValue1
        Catch exp As Exception
            logkayit("(Error): " + Err.Description)
            result = "(Error): " + Err.Description
        End Try
        Try
            ' Kept in its own Try so the connection is closed after both success and error.
            serverConnection.Close() 'sql baglantisini kapat
        Catch ex As Exception

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Converts Turkish-formatted number text to dot-decimal form: "1.234,56" loses "." to give
    ''' "1234,56", then "," becomes "." to give "1234.56".
    ''' </summary>
    Public Shared Function rakamvn(ByVal rakam As String) As String
        Dim sonuc As String = "0"
        Try
            sonuc = rakam
        Catch ex As Exception

        End Try

        Try
            sonuc = Replace(sonuc, ".", "")
            sonuc = Replace(sonuc, ",", ".")
        Catch ex As Exception
            sonuc = "0"
        End Try


        Try
            ' The string converts implicitly to Double here, so non-numeric text throws and the
            ' result becomes "0". NaN or infinity also become 0.
            If Double.IsNaN(sonuc) Or Double.IsInfinity(sonuc) Then
                sonuc = 0
            End If
        Catch ex As Exception
            sonuc = "0"
        End Try


        Return sonuc
    End Function
    ''' <summary>
    ''' The 1024-character buffer truncates longer values. Any exception yields an empty string.
    ''' </summary>
    Public Shared Function ReadINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iFileName As String)
        Dim iVal As New System.Text.StringBuilder(1024)
        Dim iRes As Int32
        Dim iDefault As String = ""
        Try
            iRes = GetPrivateProfileString(iSection, iKeyName, iDefault, iVal, iVal.Capacity, iFileName)
            Return iVal.ToString()
        Catch e As Exception
            Return ""
        End Try
    End Function
    Public Shared Sub WriteINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iNewString As String, ByVal iFileName As String)
        Try
            Dim iRes As String = WritePrivateProfileString(iSection, iKeyName, iNewString, iFileName)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' A newline is written before each entry rather than after it. Write failures are ignored.
    ''' </summary>
    Public Shared Sub logkayit(ByVal log As String)
        Try
            File.AppendAllText(System.Web.HttpContext.Current.Server.MapPath("~") + "\Log.txt", Environment.NewLine + log)
        Catch
        End Try
    End Sub
End Class
