' Gathers sales figures from a SQL Server database and returns them as one JSON string to client
' script. GetAllData reads connection and filter settings from setting.ini in the site root
' through ReadINI. It cuts filter values out of tag-delimited segments of the incoming text and
' runs a batch of SELECTs into one DataSet. It then adds a FATDETAY table that it totals row by
' row from a second, reader-based query. ListeParametreleri turns comma lists into named
' parameters held in one dictionary that both queries share, and failures are appended to Log.txt
' by logkayit.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Text
Imports System.Web.Services
Imports System.Diagnostics
Imports System.Reflection
Imports System.Configuration
Imports System.Data.OleDb

Public Class AnaSayfa
    Inherits System.Web.UI.Page



    ''' <summary>
    ''' Shared by every request. GetAllData sets it to the ini value saniye times 1000, so 5 becomes
    ''' 5000.
    ''' </summary>
    Public Shared DataRefres As Integer = 0
    ''' <summary>
    ''' Overwritten on every page load, so all requests see the version read by the latest load.
    ''' </summary>
    Public Shared versiyon As String = ""
    Public Function GetVersion() As String
        Dim currentAssembly As Assembly = Assembly.GetExecutingAssembly()
        ' The version comes from the resource of the assembly file on disk, found through
        ' Assembly.Location.
        Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(currentAssembly.Location)
        Return fvi.FileVersion
    End Function

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        versiyon = GetVersion()

    End Sub

    ''' <summary>
    ''' Exposed as an ASP.NET page method, so it runs without a page instance and can reach only
    ''' shared members.
    ''' </summary>
    <System.Web.Services.WebMethod()>
    Public Shared Function GetAllData(ByVal data As String) As String
        Dim data2 As String = ""

        ' Each setting reopens the ini file; a missing key yields an empty string because ReadINI
        ' passes an empty default.
        Dim sunucu As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim user As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim pass As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim database As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim logodatabase As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim logoMainDatabase As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim LOGOrexfirmano As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim LOGOrexsorgufirmali As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim LOGOrexsorgufirmalidonemli As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim LOGOrexsorgufirmalidonemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim serverport As String = ReadINI("VelmerixServis", "ServerPort", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim firma As String = ReadINI("SQL", "firma", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim donem As String = ReadINI("SQL", "donem", HttpContext.Current.Server.MapPath("~") & "\setting.ini")

        Try

            ' A missing or non-numeric saniye makes the multiplication throw. The empty Catch then
            ' leaves DataRefres at its earlier value, which is 0 on first use.
            DataRefres = ReadINI("DataRefres", "saniye", HttpContext.Current.Server.MapPath("~") & "\setting.ini") * 1000
        Catch

        End Try

        Dim mySqlConnection As SqlConnection = New SqlConnection()
        Dim sqlComm As SqlCommand = New SqlCommand()

        Try
            mySqlConnection.ConnectionString = "Server=" & sunucu & ";Database=" & database & ";User ID=" & user & ";Password=" & pass
            mySqlConnection.Open()
            If mySqlConnection.State = ConnectionState.Open Then
                sqlComm.Connection = mySqlConnection
                ' This applies to the session of this open connection. The adapter below reuses
                ' the same connection, so date text such as @tarih1 is read day first.
                sqlComm.CommandText = "Set DateFormat dmy"
                sqlComm.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
            End If

            Dim sqldr As SqlDataReader
            Dim SalesDetailDataSet As New DataSet


            Dim tarih1 As String = ""
            Dim genel_isyeri_where As String = ""
            Dim sqlParametreler As New Dictionary(Of String, String)


            Try
                ' Element 1 of the split is the text between the first and second occurrence of
                ' the tag, so "a<genel_isyeri>001,002<genel_isyeri>b" gives "001,002". If the tag
                ' is absent, the index throws and the Catch leaves the filter empty.
                Dim genel_isyeri As String = Split(data, "<genel_isyeri>")(1)
                If genel_isyeri <> "" Then
                    ' For the list 001,002 this produces " AND LEFT(ISYR,3)
                    ' IN(@genel_isyeri0,@genel_isyeri1)", with the values stored in
                    ' sqlParametreler.
                    genel_isyeri_where = " AND LEFT(ISYR,3) IN(" & ListeParametreleri(genel_isyeri, "genel_isyeri", sqlParametreler) & ")"
                End If
            Catch

            End Try

            ' The default is the current year, kept unless the request carries a genel_tarihyil
            ' segment.
            Dim genel_tarihyil_where As String = Now.Year


            Try
                genel_tarihyil_where = Split(data, "<genel_tarihyil>")(1)
            Catch

            End Try
            ' Always set, so both the batch and the later reader query can reference
            ' @genel_tarihyil.
            sqlParametreler("@genel_tarihyil") = genel_tarihyil_where


            Try
                tarih1 = Split(data, "<tarih1_val>")(1)
            Catch

            End Try

            Dim tarih_where As String = ""
            ' With no date given, the 'bugun' query has no date condition and covers every row
            ' with DRM>0, limited only by the gunluk filter.
            If tarih1 <> "" Then
                sqlParametreler("@tarih1") = tarih1
                ' The day bounds are built by string concatenation inside SQL, so the date text is
                ' converted under the dmy format set above.
                tarih_where = tarih_where & " AND (FIS.TARIH >= @tarih1 + ' 00:00' AND FIS.TARIH <= @tarih1 + ' 23:59') "
            End If


            Dim gunluk_isyeri_where As String = ""


            Try
                Dim gunluk_isyeri As String = Split(data, "<gunluk_isyeri>")(1)
                If gunluk_isyeri <> "" Then
                    gunluk_isyeri_where = " AND LEFT(ISYR,3) IN(" & ListeParametreleri(gunluk_isyeri, "gunluk_isyeri", sqlParametreler) & ")"
                End If
            Catch

            End Try


            ' BUGUN is added before Fill, so it is the first table in the JSON and holds one row
            ' with the server culture's long date.
            SalesDetailDataSet.Tables.Add("BUGUN")
            SalesDetailDataSet.Tables("BUGUN").Columns.Add("TARIH")

            Dim myDataRowh As DataRow = SalesDetailDataSet.Tables("BUGUN").NewRow()

            myDataRowh("TARIH") = Now.ToString("D")
            SalesDetailDataSet.Tables("BUGUN").Rows.Add(myDataRowh)


            ' Four result sets in order: ISYR labels, warehouses, yearly totals per POSREF and
            ' month, and 'bugun' totals. An ISYR label pads the number to three digits and appends
            ' a comma and the name, so 7 with name X gives "007, X".
            sqlComm.CommandText = "
                                SELECT CONCAT(RIGHT(CONCAT('000',NR),3),', ', NAME) AS ISYR FROM " & logoMainDatabase & "..L_CAPIDIV Where FIRMNR='" & LOGOrexfirmano & "' ORDER BY LOGICALREF ASC;
                                
                                SELECT AMBAR FROM FATFIS GROUP BY AMBAR;

                                SELECT TIP='genel',
                                UZUNTARIH='" & Now.ToString("D") & "',
                                COUNT(FIS.ID) AS FISCOUNT,
                                MONTH(FIS.TARIH) AS MONTH,
                                MAX(FIS.POSREF) AS POSREF,
                                POS=(SELECT ACK FROM POSACK WHERE POSREF=MAX(FIS.POSREF)) , 
                                MAX(CONVERT(varchar(10), FIS.TARIH, 104)) AS TARIH,
                                SUM(FIS.NETTOT) AS NETTOT
                                FROM FATFIS FIS WHERE FIS.DRM>0 AND 
                                YEAR(FIS.TARIH) =@genel_tarihyil" & genel_isyeri_where & "
                                Group BY POSREF,MONTH(FIS.TARIH)
                                ORDER BY MONTH(FIS.TARIH),POSREF ASC;

                                SELECT TIP='bugun',
                                UZUNTARIH='" & Now.ToString("D") & "',
                                COUNT(FIS.ID) AS FISCOUNT,
                                MONTH(FIS.TARIH) AS MONTH,
                                MAX(FIS.POSREF) AS POSREF,
                                POS=(SELECT ACK FROM POSACK WHERE POSREF=MAX(FIS.POSREF)) , 
                                MAX(CONVERT(varchar(10), FIS.TARIH, 104)) AS TARIH,
                                SUM(FIS.NETTOT) AS NETTOT
                                FROM FATFIS FIS WHERE FIS.DRM>0  " & tarih_where & gunluk_isyeri_where & "
                                GROUP BY POSREF,MONTH(FIS.TARIH)
                                ORDER BY MONTH(FIS.TARIH),POSREF ASC
                                "

            ' The full command text is appended to Log.txt on every call.
            logkayit("cmd.CommandText: " & sqlComm.CommandText)

            ' The adapter builds its own command from the text, so parameters go to its
            ' SelectCommand. Fill names the four results Table, Table1, Table2 and Table3.
            Dim myDataAdapter As New SqlDataAdapter(sqlComm.CommandText, mySqlConnection)
            For Each parametre As KeyValuePair(Of String, String) In sqlParametreler
                myDataAdapter.SelectCommand.Parameters.AddWithValue(parametre.Key, parametre.Value)
            Next
            myDataAdapter.Fill(SalesDetailDataSet)


            SalesDetailDataSet.Tables.Add("FATDETAY")
            SalesDetailDataSet.Tables("FATDETAY").Columns.Add("POSREF")
            SalesDetailDataSet.Tables("FATDETAY").Columns.Add("POS")
            SalesDetailDataSet.Tables("FATDETAY").Columns.Add("MONTH")
            ' A typed Double column defaulting to 0 lets the += below add numerically.
            SalesDetailDataSet.Tables("FATDETAY").Columns.Add("MIKTARTOPLAM", Type.GetType("System.Double")).DefaultValue = "0"


            sqlComm.Connection = mySqlConnection
            ' Returns one row per receipt with the sum of its detail quantities. The outer ISNULL
            ' makes receipts with no detail rows count as 0.
            sqlComm.CommandText = "SELECT FIS.ID, MONTH(FIS.TARIH) AS MONTH, FIS.POSREF,
                                    POS=(SELECT ACK FROM POSACK WHERE POSREF=FIS.POSREF) , 
                                    MIKTARTOPLAM=ISNULL((SELECT ISNULL(SUM(MIKTAR),0) FROM FATDETAY WHERE FATFISREF=FIS.ID),0) 
                                    FROM FATFIS FIS WHERE FIS.DRM>0 AND YEAR(FIS.TARIH)=@genel_tarihyil" & genel_isyeri_where & " ORDER BY MONTH(FIS.TARIH),FIS.POSREF ASC"
            For Each parametre As KeyValuePair(Of String, String) In sqlParametreler
                ' sqlComm had no parameters until now, because Fill used the adapter's own
                ' command.
                sqlComm.Parameters.AddWithValue(parametre.Key, parametre.Value)
            Next

            sqldr = sqlComm.ExecuteReader()
            While sqldr.Read()

                ' Groups receipts in memory by POSREF and month, both stored as text. Receipts
                ' with POSREF 3 in month 1 holding 2 and 5 end up as one row with total 7.
                Dim foundRows() As DataRow = SalesDetailDataSet.Tables("FATDETAY").Select("POSREF='" & sqldr("POSREF").ToString() & "' AND MONTH='" & sqldr("MONTH").ToString() & "'")
                If foundRows.Count > 0 Then
                    For Each row As DataRow In foundRows
                        row("MIKTARTOPLAM") += sqldr("MIKTARTOPLAM")
                    Next
                Else

                    Dim myDataRowgrub As DataRow = SalesDetailDataSet.Tables("FATDETAY").NewRow()

                    myDataRowgrub("POSREF") = sqldr("POSREF").ToString()
                    myDataRowgrub("POS") = sqldr("POS").ToString()
                    myDataRowgrub("MONTH") = sqldr("MONTH").ToString()
                    myDataRowgrub("MIKTARTOPLAM") = sqldr("MIKTARTOPLAM")
                    SalesDetailDataSet.Tables("FATDETAY").Rows.Add(myDataRowgrub)
                End If
            End While
            sqldr.Close()


            ' Json.NET writes the DataSet as an object keyed by table name, each holding an array
            ' of row objects.
            Dim jsonVeri As String = JsonConvert.SerializeObject(SalesDetailDataSet)
            data2 = jsonVeri


        Catch ex As Exception
            logkayit("(Error): " & Err.Description.ToString)
            ' The error text replaces the JSON, so callers must check for the "(Error): " prefix.
            data2 = "(Error): " & Err.Description.ToString
        End Try

        Try
            ' Closing in its own Try runs whether or not the main block failed, and also ends an
            ' unclosed reader.
            mySqlConnection.Close()
        Catch

        End Try

        Return data2
    End Function

    Private Shared Function ListeParametreleri(ByVal liste As String, ByVal onek As String, ByVal parametreler As Dictionary(Of String, String)) As String
        Dim adlar As New List(Of String)
        For Each deger As String In Split(liste, ",")
            Dim ad As String = "@" & onek & adlar.Count
            parametreler(ad) = deger.Trim().Trim("'"c)
            adlar.Add(ad)
        Next
        Return Join(adlar.ToArray(), ",")
    End Function

    ''' <summary>
    ''' Turns text with dot thousands separators and a comma decimal into dot-decimal text, so
    ''' "1.234,5" becomes "1234.5".
    ''' </summary>
    Public Shared Function rakamvn(ByVal rakam As String) As String
        Dim rakam2 As String = "0"
        Try
            rakam2 = rakam
        Catch

        End Try

        Try
            rakam2 = Replace(rakam2, ".", "")
            rakam2 = Replace(rakam2, ",", ".")
        Catch ex As Exception
            rakam2 = "0"
        End Try


        Try

            ' Passing the string to Double.IsNaN converts it implicitly. Text that cannot convert
            ' lands in the Catch and yields "0", and NaN or infinity also becomes 0.
            If Double.IsNaN(rakam2) Or Double.IsInfinity(rakam2) Then
                rakam2 = 0
            End If
        Catch ex As Exception
            rakam2 = "0"
        End Try


        Return rakam2
    End Function

    ''' <summary>
    ''' Declared without a return type, so it returns Object holding a String. The 1024-character
    ''' buffer caps the value read, and the empty default makes a missing key return "".
    ''' </summary>
    Public Shared Function ReadINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iFileName As String)
        Try
            Dim length As Integer
            Dim retVal As New StringBuilder(1024)
            Dim tmp As String

            tmp = ""
            length = GetPrivateProfileString(iSection, iKeyName, tmp, retVal, retVal.Capacity, iFileName)
            Return retVal.ToString()

        Catch ex As Exception
            Return ""
        End Try

    End Function

    Public Shared Sub WriteINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iNewString As String, ByVal iFileName As String)
        Try
            Dim tmp As String

            ' The return value is discarded and any failure is swallowed, so callers get no sign
            ' that the write failed.
            tmp = WritePrivateProfileString(iSection, iKeyName, iNewString, iFileName)
        Catch

        End Try
    End Sub

    Public Shared Sub logkayit(ByVal log As String)

        Try
            ' The newline is written before each message, so the file starts with a blank line.
            ' Without a current HttpContext this throws, and the empty Catch keeps logging from
            ' ever breaking the caller.
            System.IO.File.AppendAllText(HttpContext.Current.Server.MapPath("~") + "\Log.txt", Environment.NewLine + log)
        Catch
        End Try

    End Sub


End Class
