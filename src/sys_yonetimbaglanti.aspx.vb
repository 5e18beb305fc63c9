Imports System.Data.SqlClient
Imports WebSocket4Net
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Text
Imports System.Drawing.Printing
Imports System.Web.UI
Imports Newtonsoft.Json
Imports System.Reflection
Imports System.Diagnostics
Imports System.ServiceProcess
Imports Microsoft.Win32


''' <summary>
''' Lets an operator point the application at a SQL Server instance, choose its databases, company
''' and period, and create or upgrade the application's own database, keeping these choices in
''' setting.ini under the site root. The first request and the connect button run dataload, which
''' tests the typed credentials, lists the server's databases, and then chains into firmayukle and
''' donemyukle. Those two read company and period tables from the database saved as logomaindatabase
''' and turn the selections into table-name prefixes such as LG_001 and LG_001_01, which are written
''' back to the INI file. No method shares fields with another; each one re-reads the INI file, so
''' the order of writes matters, because a later step sees only what an earlier step has already
''' saved. Creating a database runs a resource script inside it. rstdatabaseguncelle and
''' rstdatabaseguncelle1 then apply a long list of schema changes one statement at a time and stamp
''' the program version into the VERS table and the registry.
''' </summary>
Public Class sys_yonetimbaglanti
    Inherits System.Web.UI.Page
    Dim dataservispath As String = ""
    Public programversiyonu As String = GetVersion()
    Public databaseversiyon As String = GetVersion()
    Public Shared DataRefres As Integer = 0
    ''' <summary>
    ''' Shared, so every request and session sees one value. Page_Load overwrites it on each request
    ''' with the same assembly version.
    ''' </summary>
    Public Shared versiyon As String = ""



    ''' <summary>
    ''' Reads the FileVersion resource of the assembly that contains this page, found through the
    ''' assembly's file location on disk. FileVersion is Nothing when the file carries no version
    ''' resource.
    ''' </summary>
    Function GetVersion() As String
        Dim assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim fileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(assembly.Location)
        Return fileVersionInfo.FileVersion
    End Function

    ''' <summary>
    ''' Looks up one key through the Windows profile API, passing an empty default so that a missing
    ''' file, section or key yields "". The buffer holds 1024 characters and its capacity is passed
    ''' as the size, so longer values come back cut to fit. The character count in RetVal is not
    ''' examined. An exception also returns "", so a caller cannot tell a failure from an empty
    ''' setting.
    ''' </summary>
    Public Shared Function ReadINI(iSection As String, iKeyName As String, iFileName As String)
        Try
            Dim ReturnedString As New System.Text.StringBuilder(1024), RetVal As Integer
            RetVal = GetPrivateProfileString(iSection, iKeyName, "",
            ReturnedString,
            ReturnedString.Capacity,
            iFileName)
            Return ReturnedString.ToString

        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Writes or replaces one key through the Windows profile API, which creates the file, section
    ''' or key when needed. The API result and any exception are discarded, so a failed write is
    ''' silent and the next ReadINI still returns the old value.
    ''' </summary>
    Public Shared Sub WriteINI(iSection As String, iKeyName As String, iNewString As String, iFileName As String)
        Try
            Dim R As String = WritePrivateProfileString(iSection, iKeyName, iNewString, iFileName)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Appends one entry to Yonetim_Log.txt in the site root. The newline is written before the
    ''' text, so the file ends with the last entry and a newly created file starts with an empty
    ''' line. MapPath needs a live HttpContext; any failure, including a missing context, is
    ''' swallowed.
    ''' </summary>
    Public Shared Sub logkayit(log As String)
        Try
            IO.File.AppendAllText(System.Web.HttpContext.Current.Server.MapPath("~") & "\Yonetim_Log.txt", Environment.NewLine + log)
        Catch

        End Try
    End Sub
    ''' <summary>
    ''' Turns a number written with '.' as the thousands separator and ',' as the decimal mark into
    ''' one with '.' as the decimal mark, still returned as a string. Example: "1.234,56" becomes
    ''' "1234,56" and then "1234.56".
    ''' </summary>
    Public Shared Function rakamvn(rakam As String) As String
        Dim rakam1 As String = "0"
        Try
            rakam1 = rakam
        Catch
        End Try
        Try
            ' The order matters: dots are removed before commas become dots, otherwise the new
            ' decimal point would be removed as well.
            rakam1 = Replace(rakam1, ".", "")
            rakam1 = Replace(rakam1, ",", ".")
        Catch
            rakam1 = "0"
        End Try
        Try
            ' Passing the string to Double.IsNaN converts it to Double. If that conversion throws,
            ' the catch returns "0". A value that converts to NaN or infinity is also replaced by
            ' 0.
            If Double.IsNaN(rakam1) = True Or Double.IsInfinity(rakam1) Then
                rakam1 = 0
            End If
        Catch
            rakam1 = "0"
        End Try
        Return rakam1
    End Function
    ''' <summary>
    ''' versiyon is refreshed on every request, postbacks included, before the early exit. Only the
    ''' first GET loads the settings and lists; on postbacks the controls keep their view-state
    ''' values and the event handlers decide what to reload.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        versiyon = GetVersion()
        If IsPostBack Then Exit Sub

        dataload()

    End Sub


    ''' <summary>
    ''' Runs the full load again as a postback. Because of the IsPostBack guards in dataload, the
    ''' server, user and password boxes keep what the operator typed, and those typed values are
    ''' what the connection test uses.
    ''' </summary>
    Private Sub baglanbutton_Click(sender As Object, e As EventArgs) Handles baglanbutton.Click
        dataload()
    End Sub
    ''' <summary>
    ''' Reads the SQL settings from setting.ini and tests a connection built from the three text
    ''' boxes. On success it saves those credentials and fills both database lists with the server's
    ''' non-system databases. It then restores the stored selections and calls firmayukle, which in
    ''' turn reloads the period list.
    ''' </summary>
    Sub dataload()
        Dim SqlConnection As New SqlClient.SqlConnection
        Dim SqlCommand As New SqlClient.SqlCommand
        Dim SqlDtrd As SqlClient.SqlDataReader

        ' Each key is read from setting.ini under the application root, and ReadINI gives "" for a
        ' missing key. The same block of reads is repeated at the start of the other loaders.
        Dim server As String = ReadINI("SQL", "server", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim user As String = ReadINI("SQL", "user", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim password As String = ReadINI("SQL", "password", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim database As String = ReadINI("SQL", "database", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim logodatabase As String = ReadINI("SQL", "logodatabase", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim logomaindatabase As String = ReadINI("SQL", "logomaindatabase", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim firmano As String = ReadINI("SQL", "firmano", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmali As String = ReadINI("SQL", "sorgufirmali", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmalidonemli As String = ReadINI("SQL", "sorgufirmalidonemli", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmalidonemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")

        ' On a first run with no service port saved, the default port 37880 and the loopback
        ' address are written so later reads find them. A port that is already saved is left alone
        ' and shown in servisport.
        Dim serverport As String = ReadINI("VelmerixServis", "serverport", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        If serverport = "" Then
            serverport = "37880"
            WriteINI("VelmerixServis", "serverport", serverport, System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
            WriteINI("VelmerixServis", "serverip", "127.0.0.1", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        End If
        servisport.Text = serverport

        ' The company title comes from the FIRMA section, and unvantex_TextChanged writes edits
        ' back to the same key.
        Dim baslik As String = ReadINI("FIRMA", "FIRMA", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        unvantex.Text = baslik

        ' Saved credentials fill the boxes only on the first GET and only when they are non-empty.
        ' On a postback the values the operator typed stay in place.
        If server <> "" And Not IsPostBack Then servertex.Text = server
        If user <> "" And Not IsPostBack Then usertex.Text = user
        If password <> "" And Not IsPostBack Then paswordtex.Text = password

        ' Both lists are rebuilt from scratch, each with a leading blank item, so a stored value
        ' of "" can still be selected further down.
        logodatatex.Items.Clear()
        rposdatatex.Items.Clear()
        logodatatex.Items.Add("")
        rposdatatex.Items.Add("")


        ' Start in the failure state, so any path that does not reach an open connection, an
        ' exception included, leaves the page showing failure.
        baglantiok.Visible = False
        baglantierr.Visible = True
        Try
            ' No Database keyword is given, so the connection opens in the login's default
            ' database. The catalog query below names master explicitly and does not depend on
            ' that default.
            SqlConnection.ConnectionString = "Server=" & servertex.Text & ";User ID=" & usertex.Text & ";Password=" & paswordtex.Text
            SqlConnection.Open()

            ' Credentials are written back only inside this branch, after the connection has
            ' opened. A mistyped server or password therefore never replaces the saved working
            ' values.
            If SqlConnection.State = ConnectionState.Open Then
                WriteINI("SQL", "server", servertex.Text, System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
                WriteINI("SQL", "user", usertex.Text, System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
                WriteINI("SQL", "password", paswordtex.Text, System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")

                baglantiok.Visible = True
                baglantierr.Visible = False

                SqlCommand.Connection = SqlConnection
                ' System databases are left out by name and the rest are sorted by name. Each name
                ' goes into both lists, so the two dropdowns offer the same choices.
                SqlCommand.CommandText = "SELECT * FROM master..sysdatabases WHERE name NOT IN ('master', 'tempdb', 'model', 'msdb') ORDER BY name ASC"
                SqlDtrd = SqlCommand.ExecuteReader
                While SqlDtrd.Read
                    logodatatex.Items.Add(SqlDtrd("name"))
                    rposdatatex.Items.Add(SqlDtrd("name"))
                End While
                SqlDtrd.Close()
            End If
        Catch ex As Exception
            ' Only the stack trace is logged. Whatever items were added before the failure stay in
            ' the lists, and the code below still runs.
            logkayit("dataload: " & Err.GetException.StackTrace)
        End Try
        ' Placed outside the Try so it runs on both paths. Close on a connection that never opened
        ' has no effect.
        SqlConnection.Close()

        ' Setting Text to a value that is not in the list throws, so each restore is guarded. The
        ' stored database then simply stays unselected, for example when the connection failed and
        ' the lists hold only the blank item.
        Try
            logodatatex.Text = logodatabase
        Catch
        End Try
        Try
            rposdatatex.Text = database
        Catch
        End Try

        ' The company and period loaders build their connections from the INI values, not from the
        ' text boxes. The lists therefore reflect the last connection that succeeded.
        firmayukle()

        Dataservisinikaydet()

    End Sub
    
    ''' <summary>
    ''' The chosen database is stored as both logodatabase and logomaindatabase. firmayukle then
    ''' reads the company table from logomaindatabase and may overwrite logodatabase with the
    ''' selected company's DBNAME.
    ''' </summary>
    Private Sub logodatatex_SelectedIndexChanged(sender As Object, e As EventArgs) Handles logodatatex.SelectedIndexChanged
        logkayit("logodatatex_SelectedIndexChanged: " & logodatatex.Text)

        WriteINI("SQL", "logodatabase", logodatatex.Text, System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        WriteINI("SQL", "logomaindatabase", logodatatex.Text, System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")

        firmayukle()

    End Sub
    ''' <summary>
    ''' Only saves the choice; nothing is reloaded. yenidatabutton_Click writes the same key when it
    ''' creates a database.
    ''' </summary>
    Private Sub rposdatatex_SelectedIndexChanged(sender As Object, e As EventArgs) Handles rposdatatex.SelectedIndexChanged
        WriteINI("SQL", "database", rposdatatex.Text, System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
    End Sub

    ''' <summary>
    ''' Rebuilds the company list from L_CAPIFIRM in the database saved as logomaindatabase, using
    ''' the saved credentials. Each item's text and value are "NR- NAME", for example "1- ABC" for
    ''' NR 1, and the saved firma key is compared with that whole string. When no company is saved
    ''' yet, the first one is chosen and its number is stored as firmano and in the prefix
    ''' sorgufirmali. The method ends by loading that company's periods through donemyukle.
    ''' </summary>
    Sub firmayukle()
        Dim SqlConnection As New SqlClient.SqlConnection
        Dim SqlCommand As New SqlClient.SqlCommand
        Dim SqlDtrd As SqlClient.SqlDataReader

        Dim server As String = ReadINI("SQL", "server", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim user As String = ReadINI("SQL", "user", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim password As String = ReadINI("SQL", "password", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim database As String = ReadINI("SQL", "database", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim logodatabase As String = ReadINI("SQL", "logodatabase", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim logomaindatabase As String = ReadINI("SQL", "logomaindatabase", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim firmano As String = ReadINI("SQL", "firmano", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmali As String = ReadINI("SQL", "sorgufirmali", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmalidonemli As String = ReadINI("SQL", "sorgufirmalidonemli", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmalidonemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")

        Dim firma As String = ReadINI("SQL", "firma", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim donem As String = ReadINI("SQL", "donem", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")

        ' Cleared before connecting, so a failed connection leaves the list empty instead of
        ' showing an earlier server's companies.
        logofirmatex.Items.Clear()
        Try
            SqlConnection.ConnectionString = "Server=" & server & ";User ID=" & user & ";Password=" & password
            SqlConnection.Open()

            If SqlConnection.State = ConnectionState.Open Then
                SqlCommand.Connection = SqlConnection
                ' The company table is read through a three-part name made from the saved
                ' logomaindatabase, using the default schema, and sorted by NR.
                SqlCommand.CommandText = "SELECT * FROM " & logomaindatabase & "..L_CAPIFIRM ORDER BY NR ASC"
                SqlDtrd = SqlCommand.ExecuteReader
                While SqlDtrd.Read
                    logofirmatex.Items.Add(SqlDtrd("NR") & "- " & SqlDtrd("NAME"))
                    ' The item just added is the last one, hence Count - 1, and Count = 1 means
                    ' this is the first row. For the row matching the saved firma, or for the
                    ' first row when no firma is saved, a non-empty DBNAME replaces logodatabase.
                    If SqlDtrd("DBNAME").ToString <> "" And (logofirmatex.Items(logofirmatex.Items.Count - 1).Value = firma Or (firma = "" And logofirmatex.Items.Count = 1)) Then
                        WriteINI("SQL", "logodatabase", SqlDtrd("DBNAME").ToString, System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
                    End If
                End While
                SqlDtrd.Close()
            End If

            ' With no saved company, the first item becomes the selection. Example: value "1- ABC"
            ' is stored as firma, and the "1" before the dash gives firmaref 1, so sorgufirmali
            ' becomes "LG_001" and firmano becomes "1". If the list is empty, SelectedIndex = 0
            ' throws and the catch logs it, so donemyukle is skipped.
            If firma = "" Then
                logofirmatex.SelectedIndex = 0
                WriteINI("SQL", "firma", logofirmatex.SelectedItem.Value, System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
                Dim firmaref As Integer = 0
                Try
                    ' If the text before the dash is not a whole number, firmaref stays 0 and the
                    ' prefix becomes "LG_000".
                    firmaref = CInt(Split(logofirmatex.SelectedItem.Value, "-")(0))
                Catch

                End Try
                WriteINI("SQL", "sorgufirmali", "LG_" & firmaref.ToString("000"), System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
                WriteINI("SQL", "firmano", firmaref, System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
                firma = logofirmatex.SelectedItem.Value
            End If
            ' Selecting by text throws when the saved firma is not in the rebuilt list. Control
            ' then goes to the catch and the periods are not loaded.
            logofirmatex.Text = firma
            donemyukle()
        Catch ex As Exception
            logkayit("firmayukle: " & Err.GetException.StackTrace)
        End Try
        SqlConnection.Close()
    End Sub
    ''' <summary>
    ''' Saves the chosen company and rebuilds firmano and the sorgufirmali prefix the same way
    ''' firmayukle does for a first selection, then reloads the periods. The saved donem key is not
    ''' cleared here, so donemyukle keeps using the earlier period whenever it is non-empty.
    ''' </summary>
    Private Sub logofirmatex_SelectedIndexChanged(sender As Object, e As EventArgs) Handles logofirmatex.SelectedIndexChanged
        Try
            WriteINI("SQL", "firma", logofirmatex.SelectedItem.Value, System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
            Dim firmaref As Integer = 0
            Try
                firmaref = CInt(Split(logofirmatex.SelectedItem.Value, "-")(0))
            Catch

            End Try
            WriteINI("SQL", "sorgufirmali", "LG_" & firmaref.ToString("000"), System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
            WriteINI("SQL", "firmano", firmaref, System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
            donemyukle()
        Catch ex As Exception
            logkayit("logofirmatex_SelectedIndexChanged: " & Err.GetException.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the period list for the saved company from L_CAPIPERIOD in logomaindatabase, with
    ''' items shaped "NR- (BEGDATE-ENDDATE)". When no period is saved yet, the first one is selected
    ''' and stored. In that case the period-level prefixes sorgufirmalidonemli and
    ''' sorgufirmalidonemliwiev are also rebuilt from the company and period numbers.
    ''' </summary>
    Sub donemyukle()
        Dim SqlConnection As New SqlClient.SqlConnection
        Dim SqlCommand As New SqlClient.SqlCommand
        Dim SqlDtrd As SqlClient.SqlDataReader

        Dim server As String = ReadINI("SQL", "server", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim user As String = ReadINI("SQL", "user", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim password As String = ReadINI("SQL", "password", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim database As String = ReadINI("SQL", "database", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim logodatabase As String = ReadINI("SQL", "logodatabase", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim logomaindatabase As String = ReadINI("SQL", "logomaindatabase", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim firmano As String = ReadINI("SQL", "firmano", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmali As String = ReadINI("SQL", "sorgufirmali", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmalidonemli As String = ReadINI("SQL", "sorgufirmalidonemli", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmalidonemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")

        Dim firma As String = ReadINI("SQL", "firma", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim donem As String = ReadINI("SQL", "donem", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")

        logodonemtex.Items.Clear()

        ' The company number is the text before the first dash of the saved firma; for example,
        ' "3- ABC" gives 3. An empty or non-numeric value makes CInt throw, and the number falls
        ' back to 0 for the filter below.
        Dim firmaref As Integer = 0
        Try

            If firma = "" Then
                firmaref = CInt(Split(firma, "-")(0))
            Else
                firmaref = CInt(Split(firma, "-")(0))
            End If
        Catch
            firmaref = 0
        End Try

        Try
            SqlConnection.ConnectionString = "Server=" & server & ";User ID=" & user & ";Password=" & password
            SqlConnection.Open()

            If SqlConnection.State = ConnectionState.Open Then
                SqlCommand.Connection = SqlConnection
                ' firmaref is an Integer, so only digits go into the quoted FIRMNR filter.
                ' Ordering by NR puts the lowest period number first, and that first item is the
                ' default below.
                SqlCommand.CommandText = "SELECT * FROM " & logomaindatabase & "..L_CAPIPERIOD WHERE FIRMNR='" & firmaref & "' ORDER BY NR ASC"
                SqlDtrd = SqlCommand.ExecuteReader
                While SqlDtrd.Read
                    logodonemtex.Items.Add(SqlDtrd("NR") & "- (" & SqlDtrd("BEGDATE") & "-" & SqlDtrd("ENDDATE") & ")")
                End While
                SqlDtrd.Close()
            End If

            ' First-time default. Example: company 1 and period 1 give "LG_001_01" and
            ' "LV_001_01", with the numbers padded to three and two digits. Here the company
            ' number comes from the selected company item; if none is selected, the inner catch
            ' keeps the number parsed earlier. An empty period list makes SelectedIndex = 0 throw
            ' into the outer catch.
            If donem = "" Then
                logodonemtex.SelectedIndex = 0
                WriteINI("SQL", "donem", logodonemtex.SelectedItem.Value, System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
                Try
                    firmaref = CInt(Split(logofirmatex.SelectedItem.Value, "-")(0))
                Catch

                End Try
                Dim donemref As Integer = 0
                Try
                    donemref = CInt(Split(logodonemtex.SelectedItem.Value, "-")(0))
                Catch

                End Try

                WriteINI("SQL", "sorgufirmalidonemli", "LG_" & firmaref.ToString("000") & "_" & donemref.ToString("00"), System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
                WriteINI("SQL", "sorgufirmalidonemliwiev", "LV_" & firmaref.ToString("000") & "_" & donemref.ToString("00"), System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
                donem = logodonemtex.SelectedItem.Value
            End If
            ' As in firmayukle, a saved period that is missing from the new list makes this
            ' assignment throw into the catch.
            logodonemtex.Text = donem

            Dataservisinikaydet()
        Catch ex As Exception
            logkayit("donemyukle: " & Err.GetException.StackTrace)
        End Try
        SqlConnection.Close()
    End Sub


    ''' <summary>
    ''' Saves the chosen period and recomputes both period-level prefixes from the currently
    ''' selected company and period items. A number that fails to parse stays 0, giving for example
    ''' "LG_000_01".
    ''' </summary>
    Private Sub logodonemtex_SelectedIndexChanged(sender As Object, e As EventArgs) Handles logodonemtex.SelectedIndexChanged


        Try
            WriteINI("SQL", "donem", logodonemtex.SelectedItem.Value, System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
            Dim firmaref As Integer = 0
            Try
                firmaref = CInt(Split(logofirmatex.SelectedItem.Value, "-")(0))
            Catch

            End Try
            Dim donemref As Integer = 0
            Try
                donemref = CInt(Split(logodonemtex.SelectedItem.Value, "-")(0))
            Catch

            End Try

            WriteINI("SQL", "sorgufirmalidonemli", "LG_" & firmaref.ToString("000") & "_" & donemref.ToString("00"), System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
            WriteINI("SQL", "sorgufirmalidonemliwiev", "LV_" & firmaref.ToString("000") & "_" & donemref.ToString("00"), System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")

        Catch ex As Exception
            logkayit("logodonemtex_SelectedIndexChanged: " & Err.GetException.StackTrace)
        End Try
    End Sub

    Sub Dataservisinikaydet()

    End Sub
    ''' <summary>
    ''' Writes the key "ServerPort", while dataload reads "serverport". The Windows profile
    ''' functions match key names without regard to case, so both refer to the same entry.
    ''' </summary>
    Private Sub servisport_TextChanged(sender As Object, e As EventArgs) Handles servisport.TextChanged
        WriteINI("VelmerixServis", "ServerPort", servisport.Text, System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
    End Sub
    ''' <summary>
    ''' Saves the title on each change event. TextChanged is raised during the postback that follows
    ''' an edit.
    ''' </summary>
    Private Sub unvantex_TextChanged(sender As Object, e As EventArgs) Handles unvantex.TextChanged
        WriteINI("FIRMA", "FIRMA", unvantex.Text, System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
    End Sub
    ''' <summary>
    ''' Creates a new database named from dataadi using the saved credentials, runs the base table
    ''' script inside it, saves it as the selected database and applies the upgrade steps. Every
    ''' outcome, error or success, ends up in hatamesaj. That message is shown in a browser alert
    ''' followed by a reload of this page, so the lists are rebuilt on a fresh GET.
    ''' </summary>
    Private Sub yenidatabutton_Click(sender As Object, e As EventArgs) Handles yenidatabutton.Click
        Dim sqlcon As New SqlClient.SqlConnection
        Dim SqlCommand As New SqlClient.SqlCommand
        Dim SqlDtrd As SqlClient.SqlDataReader


        Dim server As String = ReadINI("SQL", "server", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim user As String = ReadINI("SQL", "user", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim password As String = ReadINI("SQL", "password", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim database As String = ReadINI("SQL", "database", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim logodatabase As String = ReadINI("SQL", "logodatabase", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim logomaindatabase As String = ReadINI("SQL", "logomaindatabase", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim firmano As String = ReadINI("SQL", "firmano", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmali As String = ReadINI("SQL", "sorgufirmali", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmalidonemli As String = ReadINI("SQL", "sorgufirmalidonemli", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmalidonemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")

        Dim firma As String = ReadINI("SQL", "firma", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim donem As String = ReadINI("SQL", "donem", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")

        Dim hatamesaj As String = ""
        Try
            sqlcon.ConnectionString = "Server=" + server + ";User ID=" + user + ";Password=" + password
            sqlcon.Open()
            If sqlcon.State = ConnectionState.Open Then
                ' Only the first character is checked: it must be one of these letters, Turkish
                ' letters included, and both sides are upper-cased before comparing. For example,
                ' "1DATA" is refused and "DATA1" passes. Exit Try leaves the whole outer block
                ' with the message set, so nothing is created.
                Dim myAlfabe As String = "qwertyuıopğüasdfghjklşizxcvbnmöç"
                If UCase(myAlfabe).IndexOf(Mid(UCase(dataadi.Text), 1, 1)) < 0 Then
                    hatamesaj = "İlk Karakter Harf Olmalıdır"
                    Exit Try
                End If

                Try
                    SqlCommand.Connection = sqlcon
                    ' The name is wrapped in brackets with each ']' doubled, which is how a
                    ' closing bracket is written inside a bracketed identifier; for example, a]b
                    ' becomes [a]]b].
                    SqlCommand.CommandText = "CREATE DATABASE [" & dataadi.Text.Replace("]", "]]") & "]"
                    SqlCommand.ExecuteNonQuery()
                Catch

                    logkayit("CREATE DATABASE: " & Err.Description)
                    hatamesaj = Err.Description
                    ' The error is logged and kept, then rethrown so the outer catch stops the
                    ' remaining steps. The outer catch logs it again and sets hatamesaj to the
                    ' same description.
                    Throw

                End Try
                Try
                    SqlCommand.Connection = sqlcon
                    ' The USE prefix makes the script's statements run inside the new database
                    ' rather than the connection's default one. rstdatabaseguncelle1 runs the same
                    ' script again later against the saved database.
                    SqlCommand.CommandText = "USE [" & dataadi.Text.Replace("]", "]]") & "] " & My.Resources.databasetablo2.ToString
                    SqlCommand.ExecuteNonQuery()
                Catch

                    logkayit("CREATE DATABASE: " & Err.Description)
                    hatamesaj = Err.Description
                    Throw

                End Try
                ' The new name is saved before rstdatabaseguncelle runs, because that method takes
                ' the database name from setting.ini and not from a parameter.
                WriteINI("SQL", "database", dataadi.Text, System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
                rstdatabaseguncelle()
                Try
                    sqlcon.Close()
                Catch
                End Try
                ' Reached only when both scripts succeeded. rstdatabaseguncelle catches and logs
                ' its own failures, so errors in the upgrade steps do not change this message.
                hatamesaj = "Yeni Database Oluşturuldu, Velmerix Database Listesinden Seçim Yapabilirsiniz."

            End If
        Catch
            logkayit("CREATE DATABASE: " & Err.Description)
            hatamesaj = Err.Description
        End Try

        Try
            sqlcon.Close()
        Catch
        End Try

        If hatamesaj <> "" Then
            ' JavaScriptStringEncode escapes quotes and line breaks, so a message containing an
            ' apostrophe cannot end the alert string early. The redirect then reloads the page as
            ' a GET.
            ClientScript.RegisterStartupScript(Me.GetType(), "callfunction", "alert('" & System.Web.HttpUtility.JavaScriptStringEncode(hatamesaj) & "');window.location.href = 'sys_yonetimbaglanti.aspx';", True)
        End If
    End Sub
    ''' <summary>
    ''' Opens the database saved as database and brings its schema and version stamp up to date. It
    ''' makes sure the VERS table and its DATAVERS column exist, reads the stored version, and runs
    ''' the schema steps of rstdatabaseguncelle1 on this same open connection. It then replaces the
    ''' VERS contents with the program version and copies the version to the registry. A failure to
    ''' connect, or an error that escapes the steps, is logged under "CREATE DATABASE".
    ''' </summary>
    Sub rstdatabaseguncelle()

        Dim sqlcon As New SqlClient.SqlConnection
        Dim SqlCommand As New SqlClient.SqlCommand
        Dim SqlDtrd As SqlClient.SqlDataReader


        Dim server As String = ReadINI("SQL", "server", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim user As String = ReadINI("SQL", "user", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim password As String = ReadINI("SQL", "password", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim database As String = ReadINI("SQL", "database", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim logodatabase As String = ReadINI("SQL", "logodatabase", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim logomaindatabase As String = ReadINI("SQL", "logomaindatabase", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim firmano As String = ReadINI("SQL", "firmano", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmali As String = ReadINI("SQL", "sorgufirmali", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmalidonemli As String = ReadINI("SQL", "sorgufirmalidonemli", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmalidonemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")

        Dim firma As String = ReadINI("SQL", "firma", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim donem As String = ReadINI("SQL", "donem", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Try
            sqlcon.ConnectionString = "Server=" + server + ";Database=" + database + ";User ID=" + user + ";Password=" + password
            sqlcon.Open()

            If sqlcon.State = ConnectionState.Open Then

                Try
                    SqlCommand.Connection = sqlcon
                    ' Fails without effect when VERS already exists. The ALTER below adds DATAVERS
                    ' to tables made before that column existed, and it fails without effect once
                    ' the column is there.
                    SqlCommand.CommandText = "CREATE TABLE [dbo].[VERS]([VERS] [varchar](20) NULL) ON [PRIMARY]"
                    SqlCommand.ExecuteNonQuery()
                Catch
                End Try

                Try
                    SqlCommand.Connection = sqlcon
                    SqlCommand.CommandText = "ALTER TABLE VERS ADD DATAVERS [varchar](20) NULL DEFAULT '' WITH VALUES"
                    SqlCommand.ExecuteNonQuery()
                Catch
                End Try

                Dim veritabaniversiyon As String = ""


                Dim deger1 As Long = 0
                Dim deger2 As Long = 0

                ' If several rows exist, the last one read wins. With no rows, or no table, the
                ' version stays "".
                Try ' veritabani versiyon okunuyor
                    SqlCommand.Connection = sqlcon
                    SqlCommand.CommandText = "SELECT * FROM VERS"
                    SqlDtrd = SqlCommand.ExecuteReader
                    While SqlDtrd.Read
                        veritabaniversiyon = SqlDtrd("VERS").ToString
                    End While
                    SqlDtrd.Close()
                Catch
                End Try
                Try
                    deger1 = CLng(veritabaniversiyon.Replace(".", ""))
                Catch
                End Try

                Try
                    deger2 = CLng(programversiyonu.Replace(".", ""))
                Catch
                End Try

                ' Must run while the connection is open, since rstdatabaseguncelle1 uses it
                ' without opening it. Its final user check is not guarded, so an error there lands
                ' in the catch below and the version stamp is skipped.
                rstdatabaseguncelle1(sqlcon)

                Try
                    SqlCommand.Connection = sqlcon
                    ' VERS is emptied and refilled so it ends with a single row holding the
                    ' program version in both VERS and DATAVERS.
                    SqlCommand.CommandText = "DELETE FROM VERS"
                    SqlCommand.ExecuteNonQuery()
                Catch
                End Try
                Try
                    SqlCommand.Connection = sqlcon
                    SqlCommand.CommandText = "INSERT INTO VERS VALUES('" & programversiyonu.ToString & "','" & programversiyonu.ToString & "')"
                    SqlCommand.ExecuteNonQuery()
                Catch
                End Try
                Try
                    ' Written under HKEY_CURRENT_USER of the account the web process runs as, and
                    ' SetValue creates the key if it is missing. versnumeric holds the dot-free
                    ' number from deger2, and vers holds the dotted string.
                    Registry.SetValue("HKEY_CURRENT_USER\software\velmerix\", "versnumeric", deger2)
                    Registry.SetValue("HKEY_CURRENT_USER\software\velmerix\", "vers", programversiyonu.ToString)
                Catch
                End Try
            End If
        Catch
            logkayit("CREATE DATABASE: " & Err.Description)


        End Try
        sqlcon.Close()
    End Sub

    ''' <summary>
    ''' Applies the schema in a fixed order on a connection that is already open: the base table
    ''' script, then new tables, added columns and widened columns. Each statement has its own Try
    ''' with an empty Catch. A step that fails, because its table or column already exists or
    ''' because its table is missing, is skipped and the next step still runs. Running the method
    ''' again repeats every step, and the ones already applied fail and are skipped. A new step
    ''' belongs after anything it depends on.
    ''' </summary>
    Sub rstdatabaseguncelle1(rcon As SqlClient.SqlConnection)
        Dim sqlcom As New SqlClient.SqlCommand

        Try
            sqlcom.Connection = rcon
            ' The base table script runs first so that the tables touched by the later ALTER
            ' statements can exist; any error in it is ignored.
            sqlcom.CommandText = My.Resources.databasetablo2.ToString
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            ' WITH VALUES makes SQL Server write the default into rows that already exist, so old
            ' rows get 0 here instead of NULL. DEFAULT '0' is a string literal that is converted
            ' to int.
            sqlcom.CommandText = "ALTER TABLE TAHSILAT ADD POSREF int NULL DEFAULT '0' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE TAHSILAT ADD POSACK varchar(10) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            ' Adding an IDENTITY column numbers the existing rows automatically. If KISAYOL does
            ' not exist yet, this fails, and the CREATE TABLE further down creates the table with
            ' ID already in it.
            sqlcom.CommandText = "ALTER TABLE KISAYOL ADD ID int IDENTITY(1,1) NOT NULL"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            ' POSACK is created with POSREF int and ACK varchar(100). The ALTER COLUMN steps
            ' further down restate these types for POSACK tables that already existed with other
            ' types.
            sqlcom.CommandText = "CREATE TABLE [dbo].[POSACK]([POSREF] [int] NULL,[ACK] [varchar](100) NULL) ON [PRIMARY]"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "CREATE TABLE [dbo].[DOVIZ]([REF] [int] NULL,[CURTYPE] [smallint] NULL,[CURCODE] [varchar](6) NULL,[CURNAME] [varchar](31) NULL,[CURSYMBOL] [varchar](6) NULL) ON [PRIMARY]"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            ' The named default of 0 for INDORN is added in the same batch, right after the table
            ' is created.
            sqlcom.CommandText = "CREATE TABLE [dbo].[KMUSTERI]([KODU] [varchar](50) NULL,[KARTKODU] [varchar](150) NULL,[ADI] [varchar](50) NULL,[GSM] [varchar](15) NULL,[TEL] [varchar](15) NULL,[VD] [varchar](50) NULL,[VNO] [varchar](50) NULL,[ADRES] [varchar](200) NULL,[SEHIR] [varchar](50) NULL,[INDORN] [float] NULL) ON [PRIMARY] ALTER TABLE [dbo].[KMUSTERI] ADD  CONSTRAINT [DF_KCARI_INDORN]  DEFAULT ((0)) FOR [INDORN]"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "CREATE TABLE [dbo].[BIRIMSET]([REF] [int] NULL,[CODE] [varchar](25) NULL,[NAME] [varchar](51) NULL) ON [PRIMARY]"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            ' The CARI address, phone, tax and identity columns are all added as varchar(201)
            ' defaulting to '', so existing rows get empty strings.
            sqlcom.CommandText = "ALTER TABLE CARI ADD ADDR1 varchar(201) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE CARI ADD ADDR2 varchar(201) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE CARI ADD TELNRS1 varchar(201) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE CARI ADD TAXOFFICE varchar(201) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE CARI ADD TAXOFFCODE varchar(201) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE CARI ADD TAXNR varchar(201) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE CARI ADD TCKNO varchar(201) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            ' MALZEME gets five special-code columns, SPECODE to SPECODE5, each varchar(11)
            ' defaulting to ''. CARI receives the same set further down.
            sqlcom.CommandText = "ALTER TABLE MALZEME ADD SPECODE varchar(11) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE MALZEME ADD SPECODE2 varchar(11) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE MALZEME ADD SPECODE3 varchar(11) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE MALZEME ADD SPECODE4 varchar(11) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE MALZEME ADD SPECODE5 varchar(11) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "CREATE TABLE [dbo].[FIYATGNC]([CARDREF] [int] NULL,[UPD] [smallint] NULL) ON [PRIMARY] ALTER TABLE [dbo].[FIYATGNC] ADD  CONSTRAINT [DF_FIYATGNC_UPD]  DEFAULT ((0)) FOR [UPD]"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "CREATE TABLE [dbo].[AMBARTOP]([REF] [int] NULL,[STOCKREF] [int] NULL,[INVENNO] [smallint] NULL,[ONHAND] [float] NULL) ON [PRIMARY] ALTER TABLE [dbo].[AMBARTOP] ADD  CONSTRAINT [DF_AMBARTOP_ONHAND]  DEFAULT ((0)) FOR [ONHAND]"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            ' Restates the types of POSACK's two columns. On a table created by the step above,
            ' this changes nothing.
            sqlcom.CommandText = "ALTER TABLE POSACK ALTER COLUMN POSREF [int]"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE POSACK ALTER COLUMN ACK varchar(100)"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            ' GSN is added as int defaulting to 0, and a later step restates it as int for tables
            ' where it existed with another type.
            sqlcom.CommandText = "ALTER TABLE TAHSILAT ADD GSN int NULL DEFAULT '0' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            ' Runs the resource script as one command. The GUNSONU columns below are added after
            ' it.
            sqlcom.CommandText = My.Resources.gunsonutablo.ToString 'gunsonu 
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE GUNSONU ADD EID int NULL DEFAULT '0' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            ' BANK4 to BANK6 are added in pairs: a varchar(50) name defaulting to '' and a float
            ' total defaulting to 0.
            sqlcom.CommandText = "ALTER TABLE GUNSONU ADD BANK4 varchar(50) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE GUNSONU ADD BANK4TOP float NULL DEFAULT '0' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE GUNSONU ADD BANK5 varchar(50) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE GUNSONU ADD BANK5TOP float NULL DEFAULT '0' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE GUNSONU ADD BANK6 varchar(50) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE GUNSONU ADD BANK6TOP float NULL DEFAULT '0' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE TAHSILAT ALTER COLUMN GSN int"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            ' Widens NAME2 to 201 characters; widening a varchar keeps the existing values.
            sqlcom.CommandText = "ALTER TABLE MALZEME ALTER COLUMN NAME2 varchar(201)"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE TAHSILAT ADD NKT float NULL DEFAULT '0' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE TAHSILAT ADD PUSTU float NULL DEFAULT '0' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE FATFIS ADD PSR varchar(50) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE FATFIS ADD UYEKOD varchar(50) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE FATFIS ADD MRKID int NULL DEFAULT '0' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE FATFIS ADD POSID int NULL DEFAULT '0' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try

            sqlcom.Connection = rcon
            ' Another resource script run as a single command; like every step here, its errors
            ' are ignored.
            sqlcom.CommandText = My.Resources.okctablo
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "CREATE TABLE [dbo].[BANKATAKSIT]([BANKA] [varchar](200) NOT NULL,[TAKSIT] [varchar](100) NULL) ON [PRIMARY]"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = My.Resources.logsql
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            ' LTARIH has no default, so existing rows get NULL.
            sqlcom.CommandText = "ALTER TABLE FATFIS ADD LTARIH datetime"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try

            sqlcom.Connection = rcon
            sqlcom.CommandText = My.Resources.sonfiyattablo
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE SONFIYAT ADD CARI varchar(201) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE SONFIYAT ALTER COLUMN TARIH datetime"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = My.Resources.kampanya
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE FATDETAY ADD KREF int NULL DEFAULT '0' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE FATDETAY ADD KTUR smallint NULL DEFAULT '0' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            ' KREF is first added as int defaulting to 0, and the next two steps turn it into
            ' varchar(20) in both KAMPANYA and FATDETAY. On a first run, the existing 0 values
            ' become the text '0'.
            sqlcom.CommandText = "ALTER TABLE KAMPANYA ADD KREF int NULL DEFAULT '0' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE KAMPANYA ALTER COLUMN KREF varchar(20)"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE FATDETAY ALTER COLUMN KREF varchar(20)"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE FATDETAY ADD ORJBRFIYAT float NULL DEFAULT '0' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            ' BAKIYE and DBAKIYE are restated as varchar(201). If SQL Server cannot convert the
            ' stored values, the step fails and is skipped.
            sqlcom.CommandText = "ALTER TABLE CARI ALTER COLUMN BAKIYE varchar(201)"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE CARI ALTER COLUMN DBAKIYE varchar(201)"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE FATFIS ALTER COLUMN UNVAN varchar(201)"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE MALZEME ADD ORIGIN varchar(25) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE FATFIS ADD ACK1 varchar(51) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE FATFIS ADD ACK2 varchar(51) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            ' SQL Server converts a datetime default of '' to 1900-01-01 00:00:00, and WITH VALUES
            ' writes that date into existing rows. The PTTARIH and PHTARIH columns further down
            ' work the same way.
            sqlcom.CommandText = "ALTER TABLE FIYAT ADD CAPIBLOCK_CREADEDDATE datetime NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE FIYAT ADD CAPIBLOCK_MODIFIEDDATE datetime NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            ' ACTIVE defaults to 1 here, so existing POSACK rows count as active. KMUSTERI.ACTIVE
            ' further down defaults to 0 instead.
            sqlcom.CommandText = "ALTER TABLE POSACK ADD ACTIVE smallint NULL DEFAULT 1 WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE FATDETAY ADD MANFLAG smallint NULL DEFAULT 0 WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE FRMDNM ADD EARSIV smallint NULL DEFAULT 0 WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE TAHSILAT ALTER COLUMN UNVAN varchar(201)"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE KMUSTERI ADD MAIL varchar(100) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE KAMPANYA ADD PUAN float NULL DEFAULT 0 WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE KAMPANYA ADD PTUTAR float NULL DEFAULT 0 WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = My.Resources.puantablo.ToString
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE KAMPANYA ADD PTTARIH1 datetime NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch ex As Exception

        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE KAMPANYA ADD PTTARIH2 datetime NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch ex As Exception

        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE KAMPANYA ADD PHTARIH1 datetime NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch ex As Exception

        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE KAMPANYA ADD PHTARIH2 datetime NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch ex As Exception

        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE KMUSTERI ADD ACTIVE smallint NULL DEFAULT '0' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch ex As Exception

        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE PUAN ADD PHTARIH1 datetime NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch ex As Exception

        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE PUAN ADD PHTARIH2 datetime NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch ex As Exception

        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE FATFIS ADD GUID varchar(50) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch ex As Exception

        End Try
        Try
            sqlcom.Connection = rcon
            ' If KISAYOL already exists, this fails. On a database without the table, it creates
            ' KISAYOL with ID as an IDENTITY column, matching the earlier ADD ID step.
            sqlcom.CommandText = "CREATE TABLE [dbo].[KISAYOL](
	[MREF] [int] NULL,
	[ACK] [varchar](50) NULL,
	[EXTACCESSFLAGS] [smallint] NULL,
	[ID] [int] IDENTITY(1,1) NOT NULL
) ON [PRIMARY]"
            sqlcom.ExecuteNonQuery()
        Catch ex As Exception

        End Try
        Try
            sqlcom.Connection = rcon
            ' GRUP and RESIM are added after the CREATE, so they reach KISAYOL however the table
            ' was created.
            sqlcom.CommandText = "ALTER TABLE KISAYOL ADD GRUP int NULL DEFAULT '0' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE KISAYOL ADD RESIM image"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE FATDETAY ADD LINEACK varchar(250) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try

            sqlcom.Connection = rcon
            sqlcom.CommandText = "CREATE TABLE [dbo].[POSLOG]([LOG] [varchar](1000) NULL) ON [PRIMARY]"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try


        Try
            sqlcom.Connection = rcon
            ' FATDETAY gets the variant reference, code and description columns that go with the
            ' VARIANT tables created below.
            sqlcom.CommandText = "ALTER TABLE FATDETAY ADD VARYANTREF int NULL DEFAULT '0' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE FATDETAY ADD VARYANTKOD varchar(25) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE FATDETAY ADD VARYANTACK varchar(51) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE MALZEME ADD CHARSETREF int NULL DEFAULT '0' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE MALZEME ADD CANCONFIGURE smallint NULL DEFAULT '0' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            ' VARIANT is created together with named defaults of 0 on REF, ITEMREF and ACTIVE, all
            ' in one batch.
            sqlcom.CommandText = "CREATE TABLE [dbo].[VARIANT](
	                                    [REF] [int] NULL,
	                                    [ITEMREF] [int] NULL,
	                                    [CODE] [varchar](25) NULL,
	                                    [NAME] [varchar](51) NULL,
	                                    [NAME2] [varchar](51) NULL,
	                                    [ACTIVE] [smallint] NULL
                                    ) ON [PRIMARY]
                                        ALTER TABLE [dbo].[VARIANT] ADD  CONSTRAINT [DF_VARIANT_REF]  DEFAULT ((0)) FOR [REF]
                                        ALTER TABLE [dbo].[VARIANT] ADD  CONSTRAINT [DF_VARIANT_ITEMREF]  DEFAULT ((0)) FOR [ITEMREF]
                                        ALTER TABLE [dbo].[VARIANT] ADD  CONSTRAINT [DF_VARIANT_ACTIVE]  DEFAULT ((0)) FOR [ACTIVE]"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "CREATE TABLE [dbo].[VRNTCHARASGN](
	                                    [REF] [int] NULL,
	                                    [ITEMREF] [int] NULL,
                                        [VARIANTREF] [int] NULL,
                                        [CHARCODEREF] [int] NULL,
                                        [CHARVALREF] [int] NULL,
	                                    [LINENR] [varchar](25) NULL
                                    ) ON [PRIMARY]"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "CREATE TABLE [dbo].[CHARCODE](
	                                    [REF] [int] NULL,
	                                    [CODE] [varchar](25) NULL,
                                        [NAME] [varchar](51) NULL,
                                        [NAME2] [varchar](51) NULL,
                                        [SPECODE] [varchar](11) NULL,
                                        [CYPHCODE] [varchar](11) NULL,
	                                    [APPROVED] [smallint] NULL,
                                        [ACTIVE] [smallint] NULL                                        
                                    ) ON [PRIMARY]"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "CREATE TABLE [dbo].[CHARVAL](
	                                    [REF] [int] NULL,
	                                    [CHARCODEREF] [int] NULL,
                                        [VALNO] [int] NULL,
                                        [CODE] [varchar](25) NULL,
                                        [NAME] [varchar](51) NULL,
                                        [NAME2] [varchar](51) NULL                                      
                                    ) ON [PRIMARY]"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "CREATE TABLE [dbo].[VARYANTTOP](
	                                    [REF] [int] NULL,
	                                    [STOCKREF] [int] NULL,
	                                    [VARIANTREF] [int] NULL,
	                                    [INVENNO] [smallint] NULL,
	                                    [ONHAND] [float] NULL
                                    ) ON [PRIMARY]"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "CREATE TABLE [dbo].[CARIEXTRE](
	                                            [DATE_] [datetime] NULL,
                                                [CARIREF] [int] NULL,
                                                [CARIKOD] [varchar](50) NULL,
                                                [UNVAN] [varchar](300) NULL,
	                                            [FICHENO] [varchar](17) NULL,
                                                [TRCODE] [smallint] NULL,
                                                [DOCODE] [varchar](50) NULL,
                                                [LINEEXP] [varchar](251) NULL,
                                                [SIGN] [smallint] NULL,
                                                [TRNET] [float] NULL
                                                ) ON [PRIMARY]"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            ' The VALUE column of POSAYAR is widened to 2000 characters. Later steps widen
            ' AYAR.VALUE to 500 and the SATEL columns to 200 in the same way.
            sqlcom.CommandText = "ALTER TABLE POSAYAR ALTER COLUMN VALUE varchar(2000)"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            ' ODMREF is a varchar, so its default '0' is stored as text.
            sqlcom.CommandText = "ALTER TABLE TAHSILAT ADD ODMREF varchar(16) NULL DEFAULT '0' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE TAHSILAT ADD ODMKOD varchar(16) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch 
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE CARI ADD SPECODE varchar(11) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE CARI ADD SPECODE2 varchar(11) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE CARI ADD SPECODE3 varchar(11) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE CARI ADD SPECODE4 varchar(11) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE CARI ADD SPECODE5 varchar(11) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE CARI ADD EMAILADDR varchar(251) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE FATFIS ADD TASIYICI varchar(13) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE FATDETAY ADD LINETYPE smallint NULL DEFAULT '0' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE FATDETAY ADD PREVLINEREF int NULL DEFAULT '0' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE FATDETAY ADD PREVLINENO int NULL DEFAULT '0' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            ' The same ZNO column is added to FATFIS and TAHSILAT.
            sqlcom.CommandText = "ALTER TABLE FATFIS ADD ZNO varchar(10) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE TAHSILAT ADD ZNO varchar(10) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE OKCDATA ADD SICIL varchar(50) NULL DEFAULT '' WITH VALUES"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try


        Try
            sqlcom.Connection = rcon
            ' STCOMPLN, FIRMDOC, MARKET and DEGISIM each get an IDENTITY key column numbered from
            ' 1.
            sqlcom.CommandText = "CREATE TABLE [dbo].[STCOMPLN](
	                                        [LOGICALREF] [int] IDENTITY(1,1) NOT NULL,
	                                        [STCREF] [int] NULL,
	                                        [AMNT] [float] NULL,
	                                        [PRICE] [float] NULL,
	                                        [PERC] [float] NULL,
	                                        [MAINCREF] [int] NULL,
	                                        [LINENO_] [smallint] NULL,
	                                        [LOSTFACTOR] [float] NULL,
	                                        [SOURCEINDEX] [smallint] NULL,
	                                        [UOMREF] [int] NULL,
	                                        [CARDTYPE] [smallint] NULL,
	                                        [DEPARTMENT] [smallint] NULL,
	                                        [QPROFCREF] [int] NULL,
	                                        [VRNTREF] [int] NULL,
	                                        [CLIENTREF] [int] NULL,
	                                        [COMPTYPE] [smallint] NULL,
	                                        [UINFO7] [float] NULL,
	                                        [UINFO6] [float] NULL,
	                                        [UINFO8] [float] NULL,
	                                        [GROSSUINFO2] [float] NULL,
	                                        [GROSSUINFO1] [float] NULL,
	                                        [UINFO5] [float] NULL,
	                                        [UINFO1] [float] NULL,
	                                        [ALTITEMUSE] [smallint] NULL,
	                                        [UINFO2] [float] NULL,
	                                        [UINFO4] [float] NULL,
	                                        [UINFO3] [float] NULL
                                            ) ON [PRIMARY]"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try
        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "CREATE TABLE [dbo].[FIRMDOC](
	                                        [LREF] [int] IDENTITY(1,1) NOT NULL,
	                                        [INFOTYP] [smallint] NULL,
	                                        [INFOREF] [int] NULL,
	                                        [DOCTYP] [int] NULL,
	                                        [DOCNR] [int] NULL,
	                                        [LDATA] [image] NULL
                                            ) ON [PRIMARY]"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "CREATE TABLE [dbo].[MARKET](
	                                        [LOGICALREF] [int] IDENTITY(1,1) NOT NULL,
	                                        [ITEMREF] [int] NULL,
	                                        [SCALES] [smallint] NULL,
	                                        [SCALENR] [smallint] NULL,
	                                        [KDVDEPNR] [smallint] NULL,
	                                        [REYONCODE] [varchar](17) NULL,
	                                        [SITEID] [smallint] NULL,
	                                        [ORGLOGICALREF] [int] NULL,
	                                        [RECSTATUS] [smallint] NULL,
	                                        [SUBSGOODCODE] [varchar](17) NULL,
                                            ) ON [PRIMARY]"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "CREATE TABLE [dbo].[DEPARTMAN](
                                             [TURU] [smallint] NULL,
                                             [GRUPKOD] [varchar](50) NULL,
                                            [OZELKOD] [varchar](50) NULL,
                                            [OZELKOD2] [varchar](50) NULL,
                                            [OZELKOD3] [varchar](50) NULL,
                                            [OZELKOD4] [varchar](50) NULL,
                                            [OZELKOD5] [varchar](50) NULL,
                                            [KDV] [varchar](5) NULL,
                                             [DEPNO] [smallint] NULL
                                            ) ON [PRIMARY]"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "CREATE TABLE [dbo].[DEGISIM](
	                                    [ID] [int] IDENTITY(1,1) NOT NULL,
                                        [FISNO] [varchar](50) NULL,
                                        [TARIH] [datetime] NULL,
	                                    [DRM] [smallint] NULL,
	                                    [FIS_TARIH] [datetime] NULL,
	                                    [FIS_FISNO] [varchar](50) NULL,
                                        [MREF] [int] NULL,
	                                    [BARKOD] [varchar](50) NULL,
	                                    [MKOD] [varchar](50) NULL,
	                                    [MACK] [varchar](80) NULL,
	                                    [MIKTAR] [float] NULL,
	                                    [BIRIM] [varchar](50) NULL,
	                                    [KDV] [float] NULL,
	                                    [FIYAT] [float] NULL,
	                                    [BREF] [int] NULL,
	                                    [FACT1] [float] NULL,
	                                    [FACT2] [float] NULL,
	                                    [MREF_2] [int] NULL,
	                                    [BARKOD_2] [varchar](50) NULL,
	                                    [MKOD_2] [varchar](50) NULL,
	                                    [MACK_2] [varchar](80) NULL,
	                                    [MIKTAR_2] [float] NULL,
	                                    [BIRIM_2] [varchar](50) NULL,
	                                    [KDV_2] [float] NULL,
	                                    [FIYAT_2] [float] NULL,
	                                    [BREF_2] [int] NULL,
	                                    [FACT1_2] [float] NULL,
	                                    [FACT2_2] [float] NULL,
                                        [ISYR] [varchar](50) NULL,
                                        [BLM] [varchar](50) NULL,
                                        [FBR] [varchar](50) NULL,
                                        [AMBAR] [varchar](50) NULL
                                    ) ON [PRIMARY]"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE AYAR ALTER COLUMN VALUE varchar(500)"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE TAHSILAT ALTER COLUMN SATEL varchar(200)"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "ALTER TABLE FATFIS ALTER COLUMN SATEL varchar(200)"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            ' Here the defaults for DRM and LINEREF are declared inline on the columns, not
            ' through separate ALTER statements as for VARIANT.
            sqlcom.CommandText = "CREATE TABLE [dbo].[FIYATDEGISIM](
	                                [ID] [int] IDENTITY(1,1) NOT NULL,
	                                [DRM] [smallint] NULL CONSTRAINT [DF_FIYATDEGISIM_DRM]  DEFAULT ((0)),
	                                [TARIH] [datetime] NULL,
	                                [FIRMANO] [int] NULL,
	                                [FISTUR] [smallint] NULL,
	                                [FISREF] [int] NULL,
	                                [FISNO] [varchar](16) NULL,
	                                [LINEREF] [int] NULL CONSTRAINT [DF_FIYATDEGISIM_LINEREF]  DEFAULT ((0)),
	                                [ISYR] [varchar](150) NULL,
	                                [ISYRNO] [int] NULL,
	                                [MALZEMEREF] [int] NULL,
	                                [BIRIMREF] [int] NULL,
	                                [BIRIM] [varchar](50) NULL,
	                                [ALFIYAT] [float] NULL,
	                                [ALFIYATESKI] [float] NULL,
	                                [KARORAN] [float] NULL,
	                                [SATFIYAT] [float] NULL,
	                                [SATFIYATESKI] [float] NULL,
	                                [USERREF] [int] NULL
                                ) ON [PRIMARY]"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            ' TEXTIMAGE_ON places the image column's data on the PRIMARY filegroup, like the rest
            ' of the table.
            sqlcom.CommandText = "CREATE TABLE [dbo].[KISAYOLGRUP](
	                            [ID] [int] IDENTITY(1,1) NOT NULL,
	                            [ACK] [varchar](50) NULL,
	                            [RESIM] [image] NULL
                            ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try

        Try
            sqlcom.Connection = rcon
            sqlcom.CommandText = "CREATE TABLE [dbo].[GUNLUKFISFLAG](
	                            [tarih] [datetime] NULL
                                ) ON [PRIMARY]"
            sqlcom.ExecuteNonQuery()
        Catch
        End Try


        ' Unlike the steps above, this part is not wrapped in Try. An error here, such as a
        ' missing KULLANICI table, propagates to rstdatabaseguncelle's catch, which logs it and
        ' skips the version stamp.
        Dim deger As String = ""
        Dim SqlDtrd As SqlClient.SqlDataReader
        sqlcom.Connection = rcon
        sqlcom.CommandText = "SELECT * FROM KULLANICI"
        SqlDtrd = sqlcom.ExecuteReader
        ' Any row at all sets the flag; the row contents are not examined.
        While SqlDtrd.Read
            deger = "1"
        End While
        SqlDtrd.Close()
        ' Runs only when KULLANICI is empty. It seeds user 1, named ADMIN, with sifrele output for
        ' the password and for a permission list of 42 entries, then resets POSUSER to the single
        ' row ('1','1'). The values are inserted by position, so they must follow the column order
        ' of both tables.
        If deger <> "1" Then
            sqlcom.Connection = rcon
            sqlcom.CommandText = "INSERT INTO KULLANICI VALUES('1','ADMIN','" & sifrele("") & "','" & sifrele("-1-,-2-,-3-,-4-,-5-,-6-,-7-,-8-,-9-,-10-,-11-,-12-,-13-,-14-,-15-,-16-,-17-,-18-,-19-,-20-,-21-,-22-,-23-,-24-,-25-,-26-,-27-,-28-,-29-,-30-,-31-,-32-,-33-,-34-,-35-,-36-,-37-,-38-,-39-,-40-,-41-,-42-") & "','0-')"
            sqlcom.ExecuteNonQuery()

            sqlcom.Connection = rcon
            sqlcom.CommandText = "DELETE FROM POSUSER"
            sqlcom.ExecuteNonQuery()

            sqlcom.Connection = rcon
            sqlcom.CommandText = "INSERT INTO POSUSER VALUES('1','1')"
            sqlcom.ExecuteNonQuery()
        End If
    End Sub
    ''' <summary>
    ''' Encrypts text through zyzt. The key, the Rijndael algorithm and base-64 output are set
    ''' first, then EncryptString runs and the result is read from Content. Empty input returns ""
    ''' without touching zyzt, and a false result from EncryptString also returns "". Because zyzt
    ''' is reached from a Shared method, its settings are shared by all callers, and Clear runs only
    ''' after the result has been copied out.
    ''' </summary>
    Public Shared Function sifrele(tex As String) As String
        If tex = "" Then Return ""
        Dim Content As String = String.Empty
        Dim Key As String = String.Empty
        Dim sonuc As String = ""

        'Sifrelenecek metin ve anahtar degerleri belirlenir
        Content = tex
        Key = "ENCRYPTION_KEY_PLACEHOLDER"

        'Kullanılacak algoritma Rijndael olarak ayarlanir
        zyzt.EncryptionAlgorithm = zyzt.Algorithm.Rijndael

        'Çıktı formatı base64
        zyzt.Encoding = zyzt.EncodingType.BASE_64

        'Anahtar verilir
        zyzt.Key = Key

        'Metin verilir şifreleme işlemi başlatılır
        If zyzt.EncryptString(Content) Then
            sonuc = zyzt.Content
        Else
            sonuc = ""
        End If

        'Ram üzerindeki veriler temizlenir.
        zyzt.Clear()
        Return sonuc
    End Function
    ''' <summary>
    ''' Reverses sifrele using the same key, algorithm and base-64 setting. Empty input or a failed
    ''' decryption returns "". Changing the key in only one of the two methods would make stored
    ''' values unreadable.
    ''' </summary>
    Public Shared Function sifrecoz(tex As String) As String
        If tex = "" Then Return ""
        Dim Content As String = String.Empty
        Dim Key As String = String.Empty
        Dim sonuc As String = ""


        'Sifrelenecek metin ve anahtar degerleri belirlenir
        Key = "ENCRYPTION_KEY_PLACEHOLDER"

        'Kullanılacak algoritma Rijndael olarak ayarlanir
        zyzt.EncryptionAlgorithm = zyzt.Algorithm.Rijndael

        'Çıktı formatı base64
        zyzt.Encoding = zyzt.EncodingType.BASE_64

        'Anahtar verilir
        zyzt.Key = Key
        ' Unlike sifrele, which passes the text to EncryptString, decryption takes its input from
        ' Content, so this assignment must come before DecryptString.
        zyzt.Content = tex

        If zyzt.DecryptString() Then
            sonuc = zyzt.Content
        Else
            sonuc = ""
        End If

        'Ram üzerindeki veriler temizlenir.
        zyzt.Clear()
        Return sonuc
    End Function
End Class
