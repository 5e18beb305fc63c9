' Serves a report page whose client calls GetAllData as a page web method to get collection
' totals, grouped by POS and by bank, as JSON. GetAllData reads connection settings and a table
' prefix from setting.ini through ReadINI. It opens a SQL Server connection, sets day-first date
' parsing, optionally adds a date-time range parsed from the tagged request text, runs two SELECTs
' in one batch and serializes the filled DataSet with Json.NET. Failures are written to Log.txt
' through logkayit and returned as text starting with "(Error): " instead of JSON.
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Web
Imports System.Web.Services
Imports System.Data.Common
Imports System.Reflection

Imports System.Diagnostics

Public Class bankatoplamrapor
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Shared by every request, so the last call of GetAllData sets it for all; it holds the
    ''' "saniye" setting in milliseconds, e.g. 30 becomes 30000.
    ''' </summary>
    Public Shared DataRefres As Integer = 0
    Public Shared versiyon As String = ""

    ''' <summary>
    ''' Reads the file version from the running assembly's file on disk.
    ''' </summary>
    Public Function GetVersion() As String
        Dim a As Assembly = Assembly.GetExecutingAssembly()
        Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(a.Location)
        Return fvi.FileVersion
    End Function

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        versiyon = GetVersion()

    End Sub


    <WebMethod()>
    Public Shared Function GetAllData(ByVal data As String) As String
        Dim json As String = ""
        ' Every setting is read again from setting.ini on each call; a missing key comes back as
        ' an empty string.
        Dim Server As String = ReadINI("SQL", "server", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim user As String = ReadINI("SQL", "user", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim pass As String = ReadINI("SQL", "password", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim db As String = ReadINI("SQL", "database", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim logodb As String = ReadINI("SQL", "logodatabase", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim logomaindb As String = ReadINI("SQL", "logomaindatabase", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")


        Dim firmano As String = ReadINI("SQL", "firmano", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgucalisacakfirmalar As String = ReadINI("SQL", "sorgufirmali", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgucalisacakfirmalardonemli As String = ReadINI("SQL", "sorgufirmalidonemli", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgucalisacakfirmalardonemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")

        Try
            ' The string is converted implicitly for the multiplication; text that is not numeric
            ' throws and DataRefres keeps its previous value.
            DataRefres = ReadINI("DataRefres", "saniye", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini") * 1000
        Catch
        End Try

        Dim Connect As New SqlConnection
        Dim Command As New SqlCommand()
        Dim Rs As SqlDataReader
        Try
            ' An open failure is swallowed here; the state check below only logs it, and any later
            ' failure of the query lands in the outer Catch.
            Connect.ConnectionString = "Server=" & Server & ";Database=" & db & ";User ID=" & user & ";Password=" & pass
            Connect.Open()
        Catch
        End Try
        Try
            If Connect.State = ConnectionState.Open Then
                Command.Connection = Connect
                ' The string parameters below are compared with TARIH under this session setting,
                ' so the client must send day before month; it must run on the same connection
                ' before the fill.
                Command.CommandText = "Set DateFormat dmy"
                Command.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
            End If


            Dim ds As New DataSet()
            Dim ssql As String = ""
            Dim tarih As String = ""
            Dim tarih1 As String = ""
            Dim time1 As String = ""
            Dim tarih2 As String = ""
            Dim time2 As String = ""
            Dim where_date As String = ""

            Try
                ' Element 1 is the text after the first marker up to the next identical marker, so
                ' each value must be wrapped in its tag; a missing marker throws, and the report
                ' then runs without a date filter.
                tarih1 = Split(data, "<satistop_tarih1_val>")(1)
                time1 = Split(data, "<satistop_time1_val>")(1)
                tarih2 = Split(data, "<satistop_tarih2_val>")(1)
                time2 = Split(data, "<satistop_time2_val>")(1)
                ' The range is applied only when all four parts are present; one empty part
                ' returns all dates.
                If Not tarih1 = "" And Not time1 = "" And Not tarih2 = "" And Not time2 = "" Then
                    where_date = where_date & " AND (TARIH >= @tarihbas AND TARIH <= @tarihbit)"
                    Command.Parameters.AddWithValue("@tarihbas", tarih1 & " " & time1)
                    Command.Parameters.AddWithValue("@tarihbit", tarih2 & " " & time2)
                End If
            Catch
            End Try


            Command.Connection = Connect
            ' The batch returns two tables over the same rows (FISTIP 1, TIP 2 or 8) and the same
            ' date parameters: the first grouped by POSREF and KKHSP with the POSACK text, the
            ' second grouped by KKBANKREF and KKHSP with the bank name from the _BNCARD table; the
            ' prefix from sorgufirmalidonemliwiev and logodb pick the account and bank tables.
            Command.CommandText = " SELECT 
                                THS.POSREF,THS.KKHSP,
                                POSACK=(SELECT TOP 1 ACK FROM POSACK WHERE POSREF=THS.POSREF), 
                                BANKA=THS.KKHSP,
                                BANKAHESAPTIP=ISNULL((SELECT TOP 1 CARDTYPE FROM " & logodb & ".." & sorgucalisacakfirmalardonemliwiev & "_BANKACC WHERE LOGICALREF=MAX(THS.KKHSPREF)),''),
                                ISNULL(SUM(THS.TUTAR),0) AS TUTAR 
                                FROM TAHSILAT THS 
                                WHERE FISTIP=1 AND TIP IN(2,8) " & where_date & " 
                                GROUP BY THS.POSREF,THS.KKHSP
                                ORDER BY THS.POSREF ASC;

                                SELECT 
                                BANKA=ISNULL((SELECT TOP 1 DEFINITION_ FROM " & logodb & ".." & sorgucalisacakfirmalardonemliwiev & "_BNCARD WHERE LOGICALREF=THS.KKBANKREF),''),
                                BANKAHESAPTIP=ISNULL((SELECT TOP 1 CARDTYPE FROM " & logodb & ".." & sorgucalisacakfirmalardonemliwiev & "_BANKACC WHERE LOGICALREF=MAX(THS.KKHSPREF)),''),
                                ISNULL(SUM(THS.TUTAR),0) AS TUTAR 
                                FROM TAHSILAT THS 
                                WHERE FISTIP=1 AND TIP IN(2,8) " & where_date & " 
                                GROUP BY THS.KKBANKREF,THS.KKHSP
                                ORDER BY THS.KKBANKREF ASC

                                "

            ' Each call appends the full query text to the log.
            logkayit(Command.CommandText)


            Dim da As New SqlDataAdapter(Command)
            da.Fill(ds)
            ' Json.NET writes the DataSet as an object keyed by table name, "Table" and "Table1",
            ' each an array of row objects.
            Dim JSONString As String = JsonConvert.SerializeObject(ds)
            json = JSONString

        Catch ex As Exception
            logkayit("(Error): " & Err.Description)
            json = "(Error): " & Err.Description
        End Try
        Try
            ' Closing has its own Try so a close failure does not replace the result already
            ' built.
            Connect.Close()
        Catch
        End Try
        Return json
    End Function

    ''' <summary>
    ''' Turns text with "." thousands and "," decimals into dot-decimal text, e.g. "1.234,50"
    ''' becomes "1234.50".
    ''' </summary>
    Public Shared Function rakamvn(rakam As String) As String
        rakamvn = "0"
        Try
            rakamvn = rakam
        Catch
        End Try
        Try
            rakamvn = Replace(rakamvn, ".", "")
            rakamvn = Replace(rakamvn, ",", ".")
        Catch
            rakamvn = "0"
        End Try
        Try
            ' The string is converted to Double for the checks; text that cannot convert throws
            ' and the result becomes "0".
            If Double.IsNaN(rakamvn) Or Double.IsInfinity(rakamvn) Then
                rakamvn = 0
            End If
        Catch
            rakamvn = "0"
        End Try
    End Function

    ''' <summary>
    ''' Values longer than the 1024-character buffer are cut off; any exception yields an empty
    ''' string.
    ''' </summary>
    Public Shared Function ReadINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iFileName As String)

        Try
            Dim lpLen As Integer
            Dim lpBuffer As Text.StringBuilder = New Text.StringBuilder(1024)
            Dim lpDefault As String = ""
            lpLen = GetPrivateProfileString(iSection, iKeyName, lpDefault, lpBuffer, lpBuffer.Capacity, iFileName)
            Return lpBuffer.ToString()
            REM Restituisce un valore del file .INI richiesto      
        Catch ex As Exception
            Return ""
            REM Effettua il trattamento dell'errore      
        End Try
    End Function

    Public Shared Sub WriteINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iNewString As String, ByVal iFileName As String)
        Try

            ' Writes the key through the Win32 profile API, which creates the section, key or file
            ' when it does not exist.
            Dim lngRes As String = WritePrivateProfileString(iSection, iKeyName, iNewString, iFileName)
            REM Ne vengono ignorati il risultato e l'eventuale errore.  
        Catch
        End Try
    End Sub

    REM LOG KAYIT
    Public Shared Sub logkayit(ByVal log As String)
        ' Each entry starts on a new line of Log.txt at the site root. A write failure is ignored.
        Try
            System.IO.File.AppendAllText(System.Web.HttpContext.Current.Server.MapPath("~") & "\Log.txt", Environment.NewLine & log)
        Catch
        End Try
    End Sub
    REM LOG KAYIT


End Class
