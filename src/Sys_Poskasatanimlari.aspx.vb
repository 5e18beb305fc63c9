Imports System.Data.SqlClient
Imports System.Web
Imports Newtonsoft.Json.Linq
Imports System.Web.Services
Imports System.IO
Imports System.Reflection
Imports System.Text

''' <summary>
''' Page whose shared WebMethods load and save POS definitions for client script, each returning a
''' plain string (JSON or a message) rather than throwing; every call reads its SQL settings from
''' setting.ini in the site root again and opens and closes its own SqlConnection.
''' </summary>
Public Class sys_poskasatanimlari
    Inherits System.Web.UI.Page

    Public Shared DataRefres As Integer = 0
    ''' <summary>
    ''' Shared across all requests and users of the application, so each Page_Load overwrites the
    ''' same value with the executing assembly's file version.
    ''' </summary>
    Public Shared versiyon As String = ""
    ''' <summary>
    ''' Per-page path of a DataServer folder next to the site folder, filled in by Page_Load.
    ''' </summary>
    Dim dataservispath As String = ""
    ''' <summary>
    ''' Reads the file version from the executing assembly's file on disk, not the assembly version
    ''' attribute.
    ''' </summary>
    Function GetVersion() As String
        Dim thisAssemply = Assembly.GetExecutingAssembly 'Geçerli assembliye erişim
        Dim ver = FileVersionInfo.GetVersionInfo(thisAssemply.Location) 'Bunu kullanmak ismin geçtiği dll gibi diğer assembliler için
        Return ver.FileVersion
    End Function

    ''' <summary>
    ''' Declared without a return type, so callers get an Object that holds a String.
    ''' GetPrivateProfileString copies the value into a 1024-character buffer, so longer values come
    ''' back cut short; a missing section or key yields the empty default held in temp, and any
    ''' exception also yields "", so a missing setting reads as "".
    ''' </summary>
    Public Shared Function ReadINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iFileName As String)
        Try
            Dim sb As New StringBuilder(1024)
            Dim temp As String = ""
            Dim i As Integer = GetPrivateProfileString(iSection, iKeyName, temp, sb, sb.Capacity, iFileName)
            Return sb.ToString
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Writes a key with the Win32 profile API; any exception is swallowed, so the caller gets no
    ''' sign that a write failed.
    ''' </summary>
    Public Shared Sub WriteINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iNewString As String, ByVal iFileName As String)
        Try
            Dim i As String = WritePrivateProfileString(iSection, iKeyName, iNewString, iFileName)
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Appends to Yonetim_Log.txt in the site root and puts the newline before each entry, not
    ''' after it. It needs HttpContext.Current, so it only works inside a request, and a failed
    ''' write is silently ignored.
    ''' </summary>
    Public Shared Sub logkayit(ByVal log As String)
        Try
            System.IO.File.AppendAllText(HttpContext.Current.Server.MapPath("~") & "\" & "Yonetim_Log.txt", Environment.NewLine & log)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Turns a number written with "." for thousands and "," for decimals into one with "." for
    ''' decimals and returns it as a string. For example "1.234,56" becomes "1234,56" and then
    ''' "1234.56".
    ''' </summary>
    Public Shared Function rakamvn(ByVal rakam As String) As String
        Dim donusturulen As String = "0"
        Try
            donusturulen = rakam
        Catch ex As Exception
        End Try
        Try
            ' Thousands dots must be removed before the comma is changed, otherwise the new
            ' decimal point would be stripped as well.
            donusturulen = Replace(donusturulen, ".", "")
            donusturulen = Replace(donusturulen, ",", ".")
        Catch ex As Exception
            donusturulen = "0"
        End Try
        Try
            ' CDbl only checks the converted text; the string itself is returned, and any text
            ' CDbl cannot parse becomes "0".
            If Double.IsNaN(CDbl(donusturulen)) = True Or Double.IsInfinity(CDbl(donusturulen)) = True Then donusturulen = "0"
        Catch ex As Exception
            donusturulen = "0"
        End Try
        Return donusturulen
    End Function
    ''' <summary>
    ''' Runs on every page request, so the shared versiyon is refreshed on each load.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        versiyon = GetVersion()
        Dim currentdir As String = HttpContext.Current.Server.MapPath("~")
        ' If the mapped root ends in a backslash, as in "C:\web\site\", the first GetDirectoryName
        ' only strips it ("C:\web\site") and the second gives "C:\web", so the result is
        ' "C:\web\DataServer\", next to the site folder.
        Dim updir As String = Path.GetDirectoryName(currentdir)
        Dim updir2 As String = Path.GetDirectoryName(updir)
        dataservispath = updir2 & "\DataServer\"
    End Sub
    <WebMethod()>
    Public Shared Function PosListLoad() As String
        Dim Sqlcon As New SqlConnection
        Dim Sqlcom As New SqlCommand
        Dim dr As SqlDataReader

        Dim dbhata As String = ""

        Dim SqlServer As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim SqlUser As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim SqlPassword As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim SqlDatabase As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim SqlLogoDatabase As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim SqlLogoMainDatabase As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim SqlFirmNo As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim sorgufirmali As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim sorgufirmalidonemli As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim sorgufirmalidonemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim serverport As String = ReadINI("VelmerixServis", "ServerPort", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim sqlfirma As String = ReadINI("SQL", "firma", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim sqldonem As String = ReadINI("SQL", "donem", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")

        Dim ds As New DataSet

        Dim jsons As String = ""
        Try
            ' The connection string has no Database, so each query names its database explicitly
            ' as "db..table", using the default schema.
            Sqlcon.ConnectionString = "Server=" & SqlServer & ";User ID=" & SqlUser & ";Password=" & SqlPassword

            Sqlcon.Open()
            If Sqlcon.State = ConnectionState.Open Then
                Sqlcom.Connection = Sqlcon
                ' Runs first on the same connection, so day-month-year date parsing holds for the
                ' session in which the later statements run.
                Sqlcom.CommandText = "Set DateFormat dmy"
                Sqlcom.ExecuteNonQuery()

                Sqlcom.Connection = Sqlcon
                Sqlcom.CommandText = "SELECT * FROM " & SqlDatabase & "..POSACK;"
                ' veri yapısını olşturuyoruz
                Dim adt10 As New SqlDataAdapter(Sqlcom.CommandText, Sqlcon)
                ' Renames the adapter's default "Table" result so the JSON has the shape
                ' {"POSACK":[{...row...}]}.
                adt10.TableMappings.Add("Table", "POSACK")
                adt10.Fill(ds)
                adt10.Dispose()
                ' bunu metin tipine serileştiriyoruz.    
                jsons = Newtonsoft.Json.JsonConvert.SerializeObject(ds)
            Else
                jsons = "(Error): Sql Bağlantı Sorunu"
            End If

        Catch
            logkayit("kullaniciyukle: " & Err.GetException.StackTrace)
            jsons = "(Error): " & Err.GetException.StackTrace
        End Try
        ' Close sits in its own Try so that a failure while closing cannot replace the JSON or
        ' error text already built.
        Try
            Sqlcon.Close()
        Catch

        End Try
        Return jsons
    End Function
    <WebMethod()>
    Public Shared Function Posyukle(data As String) As String
        Dim Sqlcon As New SqlConnection
        Dim Sqlcom As New SqlCommand
        Dim dr As SqlDataReader

        Dim dbhata As String = ""

        Dim SqlServer As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim SqlUser As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim SqlPassword As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim SqlDatabase As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim SqlLogoDatabase As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim SqlLogoMainDatabase As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim SqlFirmNo As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim sorgufirmali As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim sorgufirmalidonemli As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim sorgufirmalidonemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim serverport As String = ReadINI("VelmerixServis", "ServerPort", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim sqlfirma As String = ReadINI("SQL", "firma", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim sqldonem As String = ReadINI("SQL", "donem", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")

        Dim ds As New DataSet

        Dim jsons As String = ""
        Try
            Sqlcon.ConnectionString = "Server=" & SqlServer & ";User ID=" & SqlUser & ";Password=" & SqlPassword

            Sqlcon.Open()
            If Sqlcon.State = ConnectionState.Open Then
                Sqlcom.Connection = Sqlcon
                Sqlcom.CommandText = "Set DateFormat dmy"
                Sqlcom.ExecuteNonQuery()

                Sqlcom.Connection = Sqlcon
                ' The tables from the ERP database use the sorgufirmali setting as a name prefix,
                ' and the firm number is placed in the SQL as a quoted literal. Only POSAYAR,
                ' POSACK and POSUSER filter on the @p0 POSREF; every other list is unfiltered or
                ' filtered by firm only.
                Sqlcom.CommandText = "SELECT POSREF,TIP,VALUE FROM " & SqlDatabase & "..POSAYAR WHERE POSREF=@p0;
                                SELECT NR, NAME FROM " & SqlLogoMainDatabase & "..L_CAPIDIV Where FIRMNR='" & SqlFirmNo & "' ORDER BY LOGICALREF ASC;
                                SELECT NR, NAME FROM " & SqlLogoMainDatabase & "..L_CAPIDEPT Where FIRMNR='" & SqlFirmNo & "' ORDER BY LOGICALREF ASC;
                                SELECT NR, NAME FROM " & SqlLogoMainDatabase & "..L_CAPIFACTORY Where FIRMNR='" & SqlFirmNo & "' ORDER BY LOGICALREF ASC;
                                SELECT NR, NAME,DIVISNR,FACTNR FROM " & SqlLogoMainDatabase & "..L_CAPIWHOUSE Where FIRMNR='" & SqlFirmNo & "' ORDER BY LOGICALREF ASC;
                                SELECT SPECODE,CODETYPE,SPECODETYPE,SPETYP1,SPETYP2,SPETYP3,SPETYP4,SPETYP5 FROM " & SqlLogoDatabase & ".." & sorgufirmali & "_SPECODES;
                                SELECT CODE,BANKREF,LOGICALREF,CARDTYPE,DEFINITION_,ACCOUNTNO,IBAN FROM " & SqlLogoDatabase & ".." & sorgufirmali & "_BANKACC WHERE ACTIVE='0';
                                SELECT LOGICALREF,DEFINITION_ FROM " & SqlLogoDatabase & ".." & sorgufirmali & "_BNCARD;
                                SELECT * FROM " & SqlDatabase & "..POSACK WHERE POSREF=@p0;
                                SELECT * FROM " & SqlDatabase & "..KULLANICI;
                                SELECT LOGICALREF,CODE FROM " & SqlLogoDatabase & ".." & sorgufirmali & "_PAYPLANS WHERE ACTIVE='0';
                                SELECT TITLE,CODE FROM " & SqlLogoMainDatabase & "..L_SHPAGENT ORDER BY LOGICALREF ASC;
                                SELECT LOGICALREF,CODE,NAME FROM " & SqlLogoDatabase & ".." & sorgufirmali & "_KSCARD WHERE ACTIVE='0';
                                SELECT POSREF,USERREF FROM " & SqlDatabase & "..POSUSER WHERE POSREF=@p0;
                                SELECT CURCODE,CURTYPE FROM " & SqlLogoMainDatabase & "..L_CURRENCYLIST WHERE FIRMNR='" & SqlFirmNo & "';

                                    "
                ' Binds data to @p0; the adapter built next from Sqlcom runs the command with this
                ' parameter.
                SqlParametreEkle(Sqlcom, data)

                ' veri yapısını olşturuyoruz
                Dim adt10 As New SqlDataAdapter(Sqlcom)

                ' The adapter names the result sets "Table", "Table1", … by position, so these
                ' fifteen mappings must stay in the same order as the SELECTs above; adding or
                ' moving a query shifts every later name.
                adt10.TableMappings.Add("Table", "POSAYAR")
                adt10.TableMappings.Add("Table1", "L_CAPIDIV")
                adt10.TableMappings.Add("Table2", "L_CAPIDEPT")
                adt10.TableMappings.Add("Table3", "L_CAPIFACTORY")
                adt10.TableMappings.Add("Table4", "L_CAPIWHOUSE")
                adt10.TableMappings.Add("Table5", "_SPECODES")
                adt10.TableMappings.Add("Table6", "_BANKACC")
                adt10.TableMappings.Add("Table7", "_BNCARD")
                adt10.TableMappings.Add("Table8", "POSACK")
                adt10.TableMappings.Add("Table9", "KULLANICI")
                adt10.TableMappings.Add("Table10", "_PAYPLANS")
                adt10.TableMappings.Add("Table11", "L_SHPAGENT")
                adt10.TableMappings.Add("Table12", "_KSCARD")
                adt10.TableMappings.Add("Table13", "POSUSER")
                adt10.TableMappings.Add("Table14", "L_CURRENCYLIST")

                adt10.Fill(ds)
                adt10.Dispose()
                ' bunu metin tipine serileştiriyoruz.    
                jsons = Newtonsoft.Json.JsonConvert.SerializeObject(ds)
            Else
                jsons = "(Error): Sql Bağlantı Sorunu"
            End If

        Catch
            logkayit("kullaniciyukle: " & Err.GetException.StackTrace)
            jsons = "(Error): " & Err.GetException.StackTrace
        End Try
        Try
            Sqlcon.Close()
        Catch

        End Try
        Return jsons
    End Function


    <WebMethod()>
    Public Shared Function Kaydet(ByVal data As String) As String
        Dim Sqlcon As New SqlConnection
        Dim Sqlcom As New SqlCommand
        Dim dr As SqlDataReader

        Dim SqlServer As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SqlUser As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SqlPassword As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SqlDatabase As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SqlLogoDatabase As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim SqlFirma As String = ReadINI("SQL", "firma", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim SqlDonem As String = ReadINI("SQL", "donem", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Try
            Sqlcon.ConnectionString = "Server=" & SqlServer & ";User ID=" & SqlUser & ";Password=" & SqlPassword

            Sqlcon.Open()
            If Sqlcon.State = ConnectionState.Open Then
                Dim response_obj As JObject = JObject.Parse(data)
                ' No transaction is used, so if an item fails, the items before it stay saved and
                ' the rest are skipped.
                For Each prop In response_obj("data")
                    Sqlcom.Connection = Sqlcon
                    ' Deleting before inserting makes the save an upsert: sending the same POSREF
                    ' and TIP twice leaves one row holding the last VALUE.
                    Sqlcom.CommandText = "USE " & SqlDatabase & " DELETE FROM POSAYAR WHERE POSREF=@p0 AND TIP=@p1"
                    SqlParametreEkle(Sqlcom, prop("POSREF").ToString, prop("TIP").ToString)
                    Sqlcom.ExecuteNonQuery()

                    Sqlcom.Connection = Sqlcon
                    ' VALUES has no column list, so the three parameters fill POSAYAR's columns in
                    ' their declared order (POSREF, TIP, VALUE as read by Posyukle).
                    Sqlcom.CommandText = "USE " & SqlDatabase & " INSERT INTO POSAYAR VALUES(@p0,@p1,@p2)"
                    SqlParametreEkle(Sqlcom, prop("POSREF").ToString, prop("TIP").ToString, prop("VALUE").ToString)
                    Sqlcom.ExecuteNonQuery()
                Next

            End If

        Catch
            logkayit("Pos Tanımları Kaydet: " & Err.GetException.StackTrace)
            Sqlcon.Close()
            Return "Error: " & Err.GetException.StackTrace
        End Try
        Try
            Sqlcon.Close()
        Catch

        End Try
        Return "ok"
    End Function
    <WebMethod()>
    Public Shared Function KaydetPoslist(ByVal data As String) As String
        Dim Sqlcon As New SqlConnection
        Dim Sqlcom As New SqlCommand
        Dim dr As SqlDataReader

        Dim SqlServer As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SqlUser As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SqlPassword As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SqlDatabase As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SqlLogoDatabase As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim SqlFirma As String = ReadINI("SQL", "firma", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim SqlDonem As String = ReadINI("SQL", "donem", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Try
            Sqlcon.ConnectionString = "Server=" & SqlServer & ";User ID=" & SqlUser & ";Password=" & SqlPassword

            Sqlcon.Open()
            If Sqlcon.State = ConnectionState.Open Then

                Sqlcom.Connection = Sqlcon
                ' While a local transaction is open, SqlCommand requires its Transaction property
                ' to be set, so the same command object carries it through the delete and every
                ' insert.
                Sqlcom.Transaction = Sqlcon.BeginTransaction()
                Sqlcom.CommandText = "USE " & SqlDatabase & " DELETE FROM POSACK"
                Sqlcom.ExecuteNonQuery()

                Dim response_obj As JObject = JObject.Parse(data)
                For Each prop In response_obj("data")
                    Sqlcom.Connection = Sqlcon
                    Sqlcom.CommandText = "USE " & SqlDatabase & " INSERT INTO POSACK VALUES(@p0,@p1,@p2)"
                    SqlParametreEkle(Sqlcom, prop("POSREF").ToString, prop("ACK").ToString, prop("ACTIVE").ToString)
                    Sqlcom.ExecuteNonQuery()
                Next
                ' If anything before the commit throws, the catch closes the connection, and
                ' closing a connection with an uncommitted transaction rolls it back, so POSACK
                ' keeps its earlier rows.
                Sqlcom.Transaction.Commit()

            End If

        Catch
            logkayit("KaydetPoslist: " & Err.GetException.StackTrace)
            Sqlcon.Close()
            Return "Error: " & Err.GetException.StackTrace
        End Try
        Try
            Sqlcon.Close()
        Catch

        End Try
        Return "ok"
    End Function
    <WebMethod()>
    Public Shared Function Kaydetuserlist(ByVal data As String) As String
        Dim Sqlcon As New SqlConnection
        Dim Sqlcom As New SqlCommand
        Dim dr As SqlDataReader

        Dim SqlServer As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SqlUser As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SqlPassword As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SqlDatabase As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim SqlLogoDatabase As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim SqlFirma As String = ReadINI("SQL", "firma", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim SqlDonem As String = ReadINI("SQL", "donem", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Try
            Sqlcon.ConnectionString = "Server=" & SqlServer & ";User ID=" & SqlUser & ";Password=" & SqlPassword

            Sqlcon.Open()
            If Sqlcon.State = ConnectionState.Open Then


                Dim response_obj As JObject = JObject.Parse(data)
                For Each prop In response_obj("data")
                    Sqlcom.Connection = Sqlcon
                    Sqlcom.CommandText = "USE " & SqlDatabase & " DELETE FROM POSUSER WHERE POSREF=@p0 AND USERREF=@p1"
                    SqlParametreEkle(Sqlcom, prop("POSREF").ToString, prop("USERREF").ToString)
                    Sqlcom.ExecuteNonQuery()
                    ' The comparison uses the JSON value's text, so a boolean true or a numeric 1
                    ' with different text would count as unchecked; only the exact string "1"
                    ' inserts.
                    If prop("CHECKED").ToString = "1" Then
                        Sqlcom.Connection = Sqlcon
                        Sqlcom.CommandText = "USE " & SqlDatabase & " INSERT INTO POSUSER VALUES(@p0,@p1)"
                        SqlParametreEkle(Sqlcom, prop("POSREF").ToString, prop("USERREF").ToString)
                        Sqlcom.ExecuteNonQuery()
                    End If
                Next

            End If

        Catch
            logkayit("KaydetPoslist: " & Err.GetException.StackTrace)
            Sqlcon.Close()
            Return "Error: " & Err.GetException.StackTrace
        End Try
        Try
            Sqlcon.Close()
        Catch

        End Try
        Return "ok"
    End Function
    <WebMethod()>
    Public Shared Function CopyPastePosdata(data As String) As String
        Dim Sqlcon As New SqlConnection
        Dim Sqlcom As New SqlCommand
        Dim dr As SqlDataReader

        Dim SqlServer As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim SqlUser As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim SqlPassword As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim SqlDatabase As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim SqlLogoDatabase As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim SqlFirma As String = ReadINI("SQL", "firma", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim SqlDonem As String = ReadINI("SQL", "donem", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim ds As New DataSet
        Try
            Sqlcon.ConnectionString = "Server=" & SqlServer & ";User ID=" & SqlUser & ";Password=" & SqlPassword

            Sqlcon.Open()
            If Sqlcon.State = ConnectionState.Open Then


                Dim response_obj As JObject = JObject.Parse(data)
                For Each prop In response_obj("data")
                    If prop("TYPE").ToString = "CopyPaste" Then
                        Sqlcom.Connection = Sqlcon
                        ' The target's settings are removed first so that only the source's TIP
                        ' rows exist on it after the inserts below.
                        Sqlcom.CommandText = "USE " & SqlDatabase & " DELETE FROM POSAYAR WHERE POSREF=@p0"
                        SqlParametreEkle(Sqlcom, prop("PastePOSREF").ToString)
                        Sqlcom.ExecuteNonQuery()

                        Sqlcom.Connection = Sqlcon
                        Sqlcom.CommandText = "USE " & SqlDatabase & " SELECT * FROM POSAYAR WHERE POSREF=@p0;
                                                                SELECT * FROM POSUSER WHERE POSREF=@p0;
                                                                SELECT * FROM POSACK WHERE POSREF=@p0;
                                                                "
                        SqlParametreEkle(Sqlcom, prop("CopyPOSREF").ToString)
                        Dim adt10 As New SqlDataAdapter(Sqlcom)
                        adt10.TableMappings.Add("Table", "POSAYAR")
                        adt10.TableMappings.Add("Table1", "POSUSER")
                        adt10.TableMappings.Add("Table2", "POSACK")
                        ' The DataSet is reused for every item; Clear empties the rows of the
                        ' tables it already holds so that Fill, which appends, leaves only the
                        ' current source's rows.
                        ds.Clear()
                        adt10.Fill(ds)
                        adt10.Dispose()


                        ' An empty filter in Select returns every row of the table.
                        For Each row As DataRow In ds.Tables("POSAYAR").Select("")

                            Sqlcom.Connection = Sqlcon
                            Sqlcom.CommandText = "USE " & SqlDatabase & " INSERT INTO POSAYAR VALUES(@p0,@p1,@p2)"
                            SqlParametreEkle(Sqlcom, prop("PastePOSREF").ToString, row("TIP").ToString, row("VALUE").ToString)
                            Sqlcom.ExecuteNonQuery()

                        Next

                        Sqlcom.Connection = Sqlcon
                        ' The target's users are deleted and rebuilt from the source, so after the
                        ' copy both POS share the same user set.
                        Sqlcom.CommandText = "USE " & SqlDatabase & " DELETE FROM POSUSER WHERE POSREF=@p0"
                        SqlParametreEkle(Sqlcom, prop("PastePOSREF").ToString)
                        Sqlcom.ExecuteNonQuery()

                        For Each row As DataRow In ds.Tables("POSUSER").Select("")

                            Sqlcom.Connection = Sqlcon
                            Sqlcom.CommandText = "USE " & SqlDatabase & " INSERT INTO POSUSER VALUES(@p0,@p1)"
                            SqlParametreEkle(Sqlcom, prop("PastePOSREF").ToString, row("USERREF").ToString)
                            Sqlcom.ExecuteNonQuery()

                        Next

                        ' POSACK is updated, not inserted, so the target must already have a
                        ' POSACK row. The source's ACK gets "-Kopya" appended, for example "Kasa1"
                        ' becomes "Kasa1-Kopya", and when the source has no POSACK row the
                        ' target's text stays the same.
                        For Each row As DataRow In ds.Tables("POSACK").Select("")

                            Sqlcom.Connection = Sqlcon
                            Sqlcom.CommandText = "USE " & SqlDatabase & " UPDATE POSACK SET ACK=@p0, ACTIVE=@p1 WHERE POSREF=@p2"
                            SqlParametreEkle(Sqlcom, row("ACK").ToString & "-Kopya", row("ACTIVE").ToString, prop("PastePOSREF").ToString)
                            Sqlcom.ExecuteNonQuery()
                        Next
                    End If

                    ' Clearing keeps the POSACK row but blanks its ACK and sets ACTIVE to '0',
                    ' while settings and users are deleted outright.
                    If prop("TYPE").ToString = "CLear" Then
                        Sqlcom.Connection = Sqlcon
                        Sqlcom.CommandText = "USE " & SqlDatabase & " DELETE FROM POSAYAR WHERE POSREF=@p0"
                        SqlParametreEkle(Sqlcom, prop("PastePOSREF").ToString)
                        Sqlcom.ExecuteNonQuery()

                        Sqlcom.Connection = Sqlcon
                        Sqlcom.CommandText = "USE " & SqlDatabase & " DELETE FROM POSUSER WHERE POSREF=@p0"
                        SqlParametreEkle(Sqlcom, prop("PastePOSREF").ToString)
                        Sqlcom.ExecuteNonQuery()

                        Sqlcom.Connection = Sqlcon
                        Sqlcom.CommandText = "USE " & SqlDatabase & " UPDATE POSACK SET ACK='', ACTIVE='0' WHERE POSREF=@p0"
                        SqlParametreEkle(Sqlcom, prop("PastePOSREF").ToString)
                        Sqlcom.ExecuteNonQuery()

                    End If

                Next

            End If

        Catch
            logkayit("KaydetPoslist: " & Err.GetException.StackTrace)
            Sqlcon.Close()
            Return "Error: " & Err.GetException.StackTrace
        End Try
        Try
            Sqlcon.Close()
        Catch

        End Try
        Return "ok"
    End Function

    <WebMethod()>
    Public Shared Function carikartlar(data As String) As String
        Dim Sqlcon As New SqlConnection
        Dim Sqlcom As New SqlCommand
        Dim dr As SqlDataReader
        Dim ds As New DataSet

        Dim datatex As String = ""

        Dim SqlServer As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim SqlUser As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim SqlPassword As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim SqlDatabase As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim SqlLogoDatabase As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim SqlLogoMainDatabase As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim SqlFirmNo As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim sorgufirmali As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim sorgufirmalidonemli As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")
        Dim sorgufirmalidonemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") & "\" & "setting.ini")

        Dim searchtext As String = ""

        Dim aramasql As String = ""
        Try
            ' The search text is the part of data after the first "<cariaramatex>" marker, up to a
            ' second marker if there is one, so "x<cariaramatex>ABC<cariaramatex>" gives "ABC".
            ' Without a marker, index 1 does not exist, the exception is swallowed and no filter
            ' is applied.
            searchtext = Split(data, "<cariaramatex>")(1)
        Catch
        End Try

        If searchtext <> "" Then
            ' The same @p0 is matched as a substring of code, name and LOGICALREF.
            aramasql = " AND (CL.CODE LIKE '%' + @p0 + '%' OR CL.DEFINITION_ LIKE '%' + @p0 + '%' OR CL.LOGICALREF LIKE '%' + @p0 + '%')"
        End If

        Try
            ' Unlike the other methods, this connection names a Database, although the query still
            ' qualifies every table with its database.
            Sqlcon.ConnectionString = "Server=" & SqlServer & ";Database=" & SqlDatabase & ";User ID=" & SqlUser & ";Password=" & SqlPassword

            Sqlcon.Open()
            If Sqlcon.State = ConnectionState.Open Then
                Sqlcom.Connection = Sqlcon
                Sqlcom.CommandText = "Set DateFormat dmy"
                Sqlcom.ExecuteNonQuery()

            Else
                logkayit("Sql Bağlanmadı")
            End If

            ds = New DataSet
            Sqlcom.Connection = Sqlcon
            ' Each balance is the total debit minus the total credit for type 1 (TLBAKIYE) and
            ' type 2 (DOVBAKIYE), formatted as text. With debit 150 and credit 100 the result is
            ' "50.00 (B)"; with the amounts reversed it is "50.00 (A)"; when they are equal it is
            ' '0'. A card with no total rows gets NULL, because the grouped subquery returns no
            ' row. RISKLIMIT falls back to '0' when no limit row exists.
            Sqlcom.CommandText = "SELECT TOP 100 CL.*, 
                                RISKLIMIT=ISNULL((SELECT ACCRISKLIMIT FROM " & SqlLogoDatabase & ".." & sorgufirmalidonemli & "_CLRNUMS WHERE CLCARDREF=CL.LOGICALREF),'0'),
                                TLBAKIYE= (SELECT CASE 
                                when  SUM (GNCLTOT.DEBIT) > SUM (GNCLTOT.CREDIT) THEN CONVERT(VARCHAR(20),CONVERT(MONEY,SUM(GNCLTOT.DEBIT) - SUM(GNCLTOT.CREDIT))) + ' (B)' 
                                when  SUM (GNCLTOT.DEBIT) < SUM (GNCLTOT.CREDIT) THEN CONVERT(VARCHAR(20),CONVERT(MONEY,SUM (GNCLTOT.CREDIT) - SUM (GNCLTOT.DEBIT))) + ' (A)' 
                                ELSE '0' END FROM " & SqlLogoDatabase & ".." & sorgufirmalidonemliwiev & "_GNTOTCL GNCLTOT WITH(NOLOCK) 
                                WHERE (GNCLTOT.CARDREF =CL.LOGICALREF) AND (GNCLTOT.TOTTYP = 1) GROUP BY  GNCLTOT.CARDREF, GNCLTOT.TOTTYP),
                                DOVBAKIYE= (SELECT CASE 
                                when  SUM (GNCLTOT.DEBIT) > SUM (GNCLTOT.CREDIT) THEN CONVERT(VARCHAR(20),CONVERT(MONEY,SUM (GNCLTOT.DEBIT) - SUM (GNCLTOT.CREDIT))) +' (B)' 
                                when  SUM (GNCLTOT.DEBIT) < SUM (GNCLTOT.CREDIT) THEN CONVERT(VARCHAR(20),CONVERT(MONEY,SUM (GNCLTOT.CREDIT) - SUM (GNCLTOT.DEBIT))) + ' (A)' 
                                ELSE '0' END FROM " & SqlLogoDatabase & ".." & sorgufirmalidonemliwiev & "_GNTOTCL GNCLTOT WITH(NOLOCK) 
                                WHERE (GNCLTOT.CARDREF =CL.LOGICALREF) AND (GNCLTOT.TOTTYP = 2) GROUP BY  GNCLTOT.CARDREF, GNCLTOT.TOTTYP) 
                                FROM " & SqlLogoDatabase & ".." & sorgufirmali & "_CLCARD CL WITH(NOLOCK) 
                                WHERE CL.CARDTYPE<>'22' AND CL.ACTIVE='0' " & aramasql & " ORDER BY CL.LOGICALREF ASC"
            ' @p0 is always bound, even when the query does not refer to it, because an unused
            ' parameter does not affect the command.
            SqlParametreEkle(Sqlcom, searchtext)
            Dim adt10 As New SqlDataAdapter(Sqlcom)
            adt10.Fill(ds)

            Dim jsondata As String = Newtonsoft.Json.JsonConvert.SerializeObject(ds)
            datatex = jsondata

        Catch
            logkayit("(Error): " & Err.Description & Environment.NewLine & Err.GetException.StackTrace)
            datatex = "(Error): " & Err.Description
        End Try
        Try
            Sqlcon.Close()
        Catch

        End Try
        Return datatex
    End Function

    ''' <summary>
    ''' Empty input returns "" at once. Otherwise it configures zyzt, returns its Content when
    ''' EncryptString reports success and "" when it does not, then calls Clear. A failure therefore
    ''' looks the same as an empty input.
    ''' </summary>
    Public Shared Function sifrele(ByVal tex As String) As String
        If tex = "" Then Return ""
        Dim key As String = String.Empty
        key = "ENCRYPTION_KEY_PLACEHOLDER"
        zyzt.EncryptionAlgorithm = zyzt.Algorithm.Rijndael
        zyzt.Encoding = zyzt.EncodingType.BASE_64
        zyzt.Key = key
        If zyzt.EncryptString(tex) = True Then
            sifrele = zyzt.Content
        Else
            sifrele = ""
        End If
        zyzt.Clear()
    End Function

    ''' <summary>
    ''' Mirrors sifrele: it loads the text into Content, returns the result of DecryptString, or ""
    ''' when it reports failure, and calls Clear afterwards.
    ''' </summary>
    Public Shared Function sifrecoz(ByVal tex As String) As String
        If tex = "" Then Return ""
        Dim key As String = String.Empty
        key = "ENCRYPTION_KEY_PLACEHOLDER"
        zyzt.EncryptionAlgorithm = zyzt.Algorithm.Rijndael
        zyzt.Encoding = zyzt.EncodingType.BASE_64
        zyzt.Key = key
        zyzt.Content = tex
        If zyzt.DecryptString() = True Then
            sifrecoz = zyzt.Content
        Else
            sifrecoz = ""
        End If
        zyzt.Clear()
    End Function

    Private Shared Sub SqlParametreEkle(ByVal cmd As SqlCommand, ByVal ParamArray degerler() As String)
        ' Commands are reused across loop iterations, so the parameters from the last call are
        ' cleared first; without this, AddWithValue would fail when it meets a name that already
        ' exists.
        cmd.Parameters.Clear()
        For i As Integer = 0 To degerler.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, If(degerler(i), ""))
        Next
    End Sub

End Class
