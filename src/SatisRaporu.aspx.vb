' Serves a sales report page whose two shared web methods return invoice line data from SQL Server
' as JSON. Each method reads its connection settings from setting.ini at the application root
' through ReadINI, opens a connection, and sets the session date format to day-month-year. It then
' pulls filter values out of tag-delimited request text and fills a DataSet, which it serializes
' with Json.NET. GetAllData returns per-material totals and RowGetAllData returns the individual
' lines for one MREF, both limited by the same header filter and optional date range. Errors are
' written to Log.txt through logkayit and also returned to the caller as text starting with
' "(Error): ".
Imports System.Web
Imports Newtonsoft.Json

Public Class SatisRaporu
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Turns a comma-decimal number into a dot-decimal one: "1.234,56" loses its dot to become
    ''' "1234,56" and then "1234.56". The IsNaN check converts the string to Double implicitly, so
    ''' text that cannot convert ends in the Catch and comes back as "0".
    ''' </summary>
    Public Shared Function rakamvn(rakam As String) As String
        Dim ondalik As String = "0"
        Try
            ondalik = rakam
        Catch

        End Try
        Try
            ondalik = Replace(ondalik, ".", "")
            ondalik = Replace(ondalik, ",", ".")

        Catch
            ondalik = "0"
        End Try
        Try
            If Double.IsNaN(ondalik) Or Double.IsInfinity(ondalik) Then
                ondalik = 0
            End If
        Catch
            ondalik = "0"
        End Try
        Return ondalik
    End Function
    ''' <summary>
    ''' Reads one key through the Win32 GetPrivateProfileString call with an empty default and a
    ''' 1024-character buffer, so a missing key yields "". With no As clause the result is typed
    ''' Object, and any exception also yields "".
    ''' </summary>
    Public Shared Function ReadINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iFileName As String)
        Dim ret As Integer
        Try
            Dim temp As New System.Text.StringBuilder(1024)
            Dim default_string As String = ""
            ret = GetPrivateProfileString(iSection, iKeyName, default_string, temp, temp.Capacity, iFileName)
            ReadINI = temp.ToString
        Catch ex As Exception
            ReadINI = ""
        End Try
    End Function
    ''' <summary>
    ''' Writes one key with the Win32 WritePrivateProfileString call; any exception is swallowed, so
    ''' the caller gets no signal that the write failed.
    ''' </summary>
    Public Shared Sub WriteINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iNewString As String, ByVal iFileName As String)
        Try
            Dim Ret As String = WritePrivateProfileString(iSection, iKeyName, iNewString, iFileName)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Each entry is preceded by a newline in Log.txt at the application root. A failed write is
    ''' ignored.
    ''' </summary>
    Public Shared Sub logkayit(log As String)
        Try
            ' MapPath needs HttpContext.Current, so outside a request the call throws and the
            ' entry is silently lost.
            System.IO.File.AppendAllText(HttpContext.Current.Server.MapPath("~") + "\Log.txt", Environment.NewLine & log)
        Catch
        End Try
    End Sub
    Public Shared DataRefres As Integer = 0
    ''' <summary>
    ''' Shared, so every request and page instance sees the value set by the most recent Page_Load.
    ''' </summary>
    Public Shared versiyon As String = ""

    ''' <summary>
    ''' Reports the file version stamped on the assembly that holds this page, read from its file on
    ''' disk.
    ''' </summary>
    Public Function GetVersion() As String

        Dim assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim fileversion As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(assembly.Location)
        Return fileversion.FileVersion
    End Function
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        versiyon = GetVersion()
    End Sub
    <System.Web.Services.WebMethod()> _
    Public Shared Function GetAllData(data As String) As String

        Dim dataresult = ""
        ' The settings file is read again on every call, so edits to setting.ini take effect
        ' without a restart. Only server, database, user and password go into the connection
        ' string.
        Dim server As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim user As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim password As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim database As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") & "\setting.ini")

        Dim LogoDatabase As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim LogoMainDatabase As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim FIRMA_NO As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmali As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmalidonemli As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmalidonemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") & "\setting.ini")

        Dim DBsqlconnection1 As New SqlClient.SqlConnection
        Dim DBsqlcommand1 As New SqlClient.SqlCommand
        Dim DBsqldatareader1 As SqlClient.SqlDataReader
        Try
            DBsqlconnection1.ConnectionString = "Server=" & server & ";Database=" & database & ";User ID=" & user & ";Password=" & password
            DBsqlconnection1.Open()

            If DBsqlconnection1.State = ConnectionState.Open Then
                DBsqlcommand1.Connection = DBsqlconnection1
                ' SET DATEFORMAT lasts for the session. The query text below is appended after
                ' this statement, so the adapter sends both in one batch and the date parameters
                ' are read as day-month-year.
                DBsqlcommand1.CommandText = "Set DateFormat dmy"
                DBsqlcommand1.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
                Exit Function
            End If

            Dim dataset = New DataSet
            Dim where As String = ""
            Dim wheremin1 As String = ""
            Dim whereselect As String = " ORDER BY SUM(DET.MIKTAR) DESC "
            Dim tarih1_val = ""
            Dim time1_val = ""
            Dim tarih2_val = ""
            Dim time2_val = ""
            Dim topselect = ""
            Dim turselect = ""

            Try
                ' Split on the tag returns the text between its first and second occurrence. If
                ' the tag is absent, index 1 does not exist and the Catch leaves the value as "".
                tarih1_val = Split(data, "<tarih1_val>")(1)
            Catch

            End Try
            Try
                time1_val = Split(data, "<time1_val>")(1)
            Catch

            End Try
            Try
                tarih2_val = Split(data, "<tarih2_val>")(1)
            Catch

            End Try
            Try
                time2_val = Split(data, "<time2_val>")(1)
            Catch

            End Try

            ' "<topselect_val>50<topselect_val>" gives " TOP 50 ", while an empty or non-integer
            ' value gives " TOP 100 ". Only when the tag is missing entirely does topselect stay
            ' "", and then every group is returned.
            Try
                topselect = Split(data, "<topselect_val>")(1)
                Dim topsayi As Integer
                If topselect = "" Then
                    topselect = " TOP 100 "
                ElseIf Integer.TryParse(topselect, topsayi) Then
                    topselect = " TOP " & topsayi
                Else
                    topselect = " TOP 100 "
                End If
            Catch

            End Try
            ' Only "tutar" switches to ordering by gross amount; any other value or a missing tag
            ' keeps the quantity ordering set above.
            Try
                turselect = Split(data, "<turselect_val>")(1)
                If turselect = "miktar" Then
                    whereselect = " ORDER BY SUM(DET.MIKTAR) DESC "
                End If
                If turselect = "tutar" Then
                    whereselect = " ORDER BY (SUM(DET.NETTUTAR) + SUM(DET.KDVTUTAR)) DESC "
                End If

            Catch

            End Try

            ' The date range applies only when all four parts arrived. Each bound is sent as date
            ' and time joined by a space and bound as a parameter, so the text must match the dmy
            ' format set earlier.
            If Not tarih1_val = "" And Not time1_val = "" And Not tarih2_val = "" And Not time2_val = "" Then
                where += " AND (TARIH >= @tarih1 AND TARIH <= @tarih2)"
                DBsqlcommand1.Parameters.AddWithValue("@tarih1", tarih1_val + " " + time1_val)
                DBsqlcommand1.Parameters.AddWithValue("@tarih2", tarih2_val + " " + time2_val)
            End If



            ' Lines are taken only from FATFIS headers with DRM > 0 and TIP 1 or 2. They are
            ' grouped by MREF, and the other descriptive columns are taken through MAX because
            ' they are not in the GROUP BY.
            DBsqlcommand1.CommandText += " SELECT " & topselect & "
                                    MAX(DET.MREF) AS MREF,
                                    MAX(DET.MKOD) AS MKOD,
                                    MAX(DET.MACK) AS MACK,
                                    MAX(DET.BIRIM) AS BIRIM,
                                    TOPMIKTAR=SUM(DET.MIKTAR),
                                    TOPFIYAT=SUM(DET.NETTUTAR) + SUM(DET.KDVTUTAR) 
                                    FROM FATDETAY DET WHERE DET.ID>0 AND DET.FATFISREF IN (SELECT ID FROM FATFIS WHERE DRM>0  AND TIP IN(1,2) " & where & ") GROUP BY MREF " & whereselect & ";"
            Dim DBsqladapter1 As New SqlClient.SqlDataAdapter(DBsqlcommand1)
            DBsqladapter1.Fill(dataset)
            Dim json As String = JsonConvert.SerializeObject(dataset)
            dataresult = json
        Catch
            logkayit("(Error): " & Err.Description)
            dataresult = "(Error): " & Err.Description
        End Try
        Try
            ' Close runs on both the success and the error path; a failure while closing is
            ' ignored.
            DBsqlconnection1.Close()
        Catch
        End Try
        Return dataresult
    End Function
    <System.Web.Services.WebMethod()> _
    Public Shared Function RowGetAllData(data As String) As String

        Dim dataresult = ""
        Dim server As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim user As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim password As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim database As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") & "\setting.ini")

        Dim LogoDatabase As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim LogoMainDatabase As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim FIRMA_NO As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmali As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmalidonemli As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmalidonemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") & "\setting.ini")

        Dim DBsqlconnection1 As New SqlClient.SqlConnection
        Dim DBsqlcommand1 As New SqlClient.SqlCommand
        Dim DBsqldatareader1 As SqlClient.SqlDataReader
        Try
            DBsqlconnection1.ConnectionString = "Server=" & server & ";Database=" & database & ";User ID=" & user & ";Password=" & password
            DBsqlconnection1.Open()

            If DBsqlconnection1.State = ConnectionState.Open Then
                DBsqlcommand1.Connection = DBsqlconnection1
                DBsqlcommand1.CommandText = "Set DateFormat dmy"
                DBsqlcommand1.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
                Exit Function
            End If

            Dim dataset = New DataSet
            Dim where As String = ""
            Dim wheremin1 As String = ""

            Dim tarih1_val = ""
            Dim time1_val = ""
            Dim tarih2_val = ""
            Dim time2_val = ""
            ' If the MREF tag is missing, the parameter is still added with an empty string, and
            ' the query runs with that value.
            Dim MREF = ""


            Try
                tarih1_val = Split(data, "<tarih1_val>")(1)
            Catch

            End Try
            Try
                time1_val = Split(data, "<time1_val>")(1)
            Catch

            End Try
            Try
                tarih2_val = Split(data, "<tarih2_val>")(1)
            Catch

            End Try
            Try
                time2_val = Split(data, "<time2_val>")(1)
            Catch

            End Try
            Try
                MREF = Split(data, "<MREF_val>")(1)

            Catch

            End Try


            If Not tarih1_val = "" And Not time1_val = "" And Not tarih2_val = "" And Not time2_val = "" Then
                where += " AND (TARIH >= @tarih1 AND TARIH <= @tarih2)"
                DBsqlcommand1.Parameters.AddWithValue("@tarih1", tarih1_val + " " + time1_val)
                DBsqlcommand1.Parameters.AddWithValue("@tarih2", tarih2_val + " " + time2_val)
            End If

            DBsqlcommand1.Connection = DBsqlconnection1
            ' The material is bound as a parameter rather than concatenated into the SQL text.
            DBsqlcommand1.Parameters.AddWithValue("@MREF", MREF)


            ' TARIH is formatted as style 104 (dd.mm.yyyy) plus style 8 (hh:mi:ss), so it reaches
            ' the client as text rather than a date. POSACK_ takes the first POSACK row whose
            ' POSREF matches the line's header.
            DBsqlcommand1.CommandText += " SELECT 
                                    DET.MREF,
                                    DET.MKOD,
                                    DET.MACK,
                                    DET.MIKTAR,
                                    DET.BIRIM,
                                    FIYAT=DET.NETTUTAR + DET.KDVTUTAR,
                                    POS=(SELECT POS FROM FATFIS WHERE ID=DET.FATFISREF),
                                    POSACK_=(SELECT TOP 1 ACK FROM POSACK WHERE POSREF=(SELECT TOP 1 POSREF FROM FATFIS WHERE ID=DET.FATFISREF)),
                                    FISTIP=(SELECT TIP FROM FATFIS WHERE ID=DET.FATFISREF),
                                    FISNO=(SELECT FISNO FROM FATFIS WHERE ID=DET.FATFISREF),
                                    CKOD=(SELECT CKOD FROM FATFIS WHERE ID=DET.FATFISREF),
                                    UNVAN=(SELECT UNVAN FROM FATFIS WHERE ID=DET.FATFISREF),
                                    TARIH=(SELECT CONVERT(varchar,TARIH,104) + ' ' + CONVERT(varchar,TARIH,8) AS TARIH FROM FATFIS WHERE ID=DET.FATFISREF),
                                    BELNO=(SELECT BELNO FROM FATFIS WHERE ID=DET.FATFISREF),
                                    ISYR=(SELECT ISYR FROM FATFIS WHERE ID=DET.FATFISREF),
                                    AMBAR=(SELECT AMBAR FROM FATFIS WHERE ID=DET.FATFISREF),
                                    
                                    PROFILID=(SELECT PROFILID FROM FATFIS WHERE ID=DET.FATFISREF) 
                                   
                                    FROM FATDETAY DET WHERE DET.MREF=@MREF AND DET.FATFISREF IN (SELECT ID FROM FATFIS WHERE DRM>0 AND TIP IN(1,2) " & where & ");"
            Dim DBsqladapter1 As New SqlClient.SqlDataAdapter(DBsqlcommand1)
            DBsqladapter1.Fill(dataset)
            Dim json As String = JsonConvert.SerializeObject(dataset)
            dataresult = json
        Catch
            ' As in GetAllData, the error text is both logged and returned in place of JSON.
            logkayit("(Error): " & Err.Description)
            dataresult = "(Error): " & Err.Description
        End Try
        Try
            DBsqlconnection1.Close()
        Catch
        End Try
        Return dataresult
    End Function


End Class
