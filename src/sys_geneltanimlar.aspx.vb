Imports System.Data.SqlClient
Imports ZYZTEncryption
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports Microsoft.Win32
Imports System.IO
Imports UnityObjects
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Web

Public Class sys_geneltanimlar
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Shared across every request and user of the application; Page_Load overwrites it on each
    ''' page load with the executing assembly's file version.
    ''' </summary>
    Public Shared DataRefres As Integer = 0
    Public Shared versiyon As String = ""
    ''' <summary>
    ''' Resolved once when the type is initialised: two directory levels above the site root, plus
    ''' "\DataServer\". Page_Load recomputes the same value. Kaydet writes ObjectSys.ini beneath it.
    ''' </summary>
    Private Shared dataservispath As String = System.IO.Path.GetDirectoryName(System.IO.Path.GetDirectoryName(HttpContext.Current.Server.MapPath("~"))) + "\DataServer\"
    Public Shared mukstr As String = ""
    ''' <summary>
    ''' Reads the FileVersion resource of the assembly file on disk through FileVersionInfo, which
    ''' is not the same as the assembly's AssemblyVersion.
    ''' </summary>
    Public Function GetVersion() As String
        Dim myAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim myFileVersionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(myAssembly.Location)
        Return myFileVersionInfo.FileVersion
    End Function
    ''' <summary>
    ''' Reads one key from an INI file into a 1024-character buffer, so longer values come back
    ''' truncated. The default passed is "", so a missing section, key or file gives an empty
    ''' string, and any exception is also turned into "". With no declared return type, it returns
    ''' Object, and callers assign that to String.
    ''' </summary>
    Public Shared Function ReadINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iFileName As String)
        Try
            Dim Buffer As New System.Text.StringBuilder(1024)
            ' The character count returned here is not used; the buffer's contents are the result.
            Dim tmp As Integer = GetPrivateProfileString(iSection, iKeyName, "", Buffer, Buffer.Capacity, iFileName)
            Return Buffer.ToString
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' A "0" result from WritePrivateProfileString is treated as a failed write and raised as an
    ''' IOException naming the file. The Catch rethrows it unchanged, so callers such as Kaydet
    ''' receive it.
    ''' </summary>
    Public Shared Sub WriteINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iNewString As String, ByVal iFileName As String)
        Try
            Dim tmp As String = WritePrivateProfileString(iSection, iKeyName, iNewString, iFileName)
            If tmp = "0" Then Throw New IOException(iFileName)
        Catch
            Throw
        End Try

    End Sub
    ''' <summary>
    ''' Appends to Yonetim_Log.txt in the site root, putting the newline before the entry so each
    ''' entry starts on its own line. Any write failure is swallowed so logging can never make the
    ''' caller fail.
    ''' </summary>
    Public Shared Sub logkayit(ByVal log As String)
        Try
            File.AppendAllText(System.Web.HttpContext.Current.Server.MapPath("~") + "\Yonetim_Log.txt", Environment.NewLine + log)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Turns comma-decimal text into dot-decimal text by removing every "." and then changing ","
    ''' to ".". For example, "1.234,56" becomes "1234,56" and then "1234.56". Text that cannot be
    ''' converted to Double at the NaN check, such as "abc", ends as "0".
    ''' </summary>
    Public Shared Function rakamvn(ByVal rakam As String) As String
        Dim data1 As String = "0"
        Try
            data1 = rakam

        Catch
        End Try
        Try
            data1 = Replace(data1, ".", "")
            data1 = Replace(data1, ",", ".")

        Catch
            data1 = "0"
        End Try
        Try
            ' Passing the String to Double.IsNaN forces an implicit conversion; if that conversion
            ' throws, the Catch below returns "0".
            If Double.IsNaN(data1) Or Double.IsInfinity(data1) Then
                data1 = 0
            End If
        Catch
            data1 = "0"
        End Try
        Return data1
    End Function

    ''' <summary>
    ''' Runs on every request to the page and writes two Shared fields, so all sessions see the
    ''' values from the latest load.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        versiyon = GetVersion()
        Dim path As String = HttpContext.Current.Server.MapPath("~")
        Dim parent As String = System.IO.Path.GetDirectoryName(path)

        Dim dataPath As String = System.IO.Path.GetDirectoryName(parent)

        dataservispath = dataPath + "\DataServer\"
    End Sub

    ''' <summary>
    ''' Page method that reads connection and naming settings from setting.ini and runs one batch of
    ''' eleven SELECTs, in order: AYAR, L_CAPIDIV, L_CAPIDEPT, L_CAPIFACTORY, L_CAPIWHOUSE,
    ''' _SPECODES, _CLCARD (first row only), _BANKACC, L_CURRENCYLIST, _BNCARD and _SECTORMAIN. It
    ''' returns the resulting DataSet as JSON, or "(Error): " followed by a stack trace.
    ''' </summary>
    <System.Web.Services.WebMethod()>
    Public Shared Function yukledata() As String
        Dim connect As New SqlConnection
        Dim CMD As New SqlCommand
        Dim dr As SqlDataReader

        Dim donendeger As String = ""
        ' setting.ini is read again for every key on every call, with no caching, so edits to the
        ' file apply from the next request.
        Dim sqlserver As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqluser As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqlpassword As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqldatabase As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqllogodatabase As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqllogomaindatabase As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim firmano As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmali As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmalidonemli As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmalidonemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim ServerPort As String = ReadINI("VelmerixServis", "ServerPort", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqlfirma As String = ReadINI("SQL", "firma", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqldonem As String = ReadINI("SQL", "donem", HttpContext.Current.Server.MapPath("~") + "\setting.ini")

        Dim ds As New DataSet
        Try
            ' No Database is given here, so every table in the batch is reached through a
            ' database..table name built from the settings.
            connect.ConnectionString = "Server=" + sqlserver + ";User ID=" + sqluser + ";Password=" + sqlpassword
            connect.Open()
            If connect.State = ConnectionState.Open Then
                CMD.Connection = connect
                ' Sets the session's date format to day-month-year before the batch runs. The
                ' adapter below reuses this same open connection, so the setting is still in
                ' effect for the SELECTs.
                CMD.CommandText = "Set DateFormat dmy"
                CMD.ExecuteNonQuery()

                CMD.Connection = connect
                ' firmano and the table-name prefixes come straight from setting.ini and are
                ' joined into the text. The bank-account rows are limited to ACTIVE='0' and
                ' CARDTYPE='1'.
                CMD.CommandText = "SELECT TIP,VALUE FROM " + sqldatabase + "..AYAR;
                                SELECT NR, NAME FROM " + sqllogomaindatabase + "..L_CAPIDIV Where FIRMNR='" + firmano + "' ORDER BY LOGICALREF ASC;
                                SELECT NR, NAME FROM " + sqllogomaindatabase + "..L_CAPIDEPT Where FIRMNR='" + firmano + "' ORDER BY LOGICALREF ASC;
                                SELECT NR, NAME FROM " + sqllogomaindatabase + "..L_CAPIFACTORY Where FIRMNR='" + firmano + "' ORDER BY LOGICALREF ASC;
                                SELECT NR, NAME,DIVISNR,FACTNR FROM " + sqllogomaindatabase + "..L_CAPIWHOUSE Where FIRMNR='" + firmano + "' ORDER BY LOGICALREF ASC;
                                SELECT SPECODE,CODETYPE,SPECODETYPE,SPETYP1,SPETYP2,SPETYP3,SPETYP4,SPETYP5 FROM " + sqllogodatabase + ".." + sorgufirmali + "_SPECODES;
                                SELECT TOP 1 LOGICALREF,CODE,DEFINITION_ FROM " + sqllogodatabase + ".." + sorgufirmali + "_CLCARD WHERE CARDTYPE<>'22' AND ACTIVE='0' ORDER BY LOGICALREF ASC;
                                SELECT CODE,BANKREF,LOGICALREF FROM " + sqllogodatabase + ".." + sorgufirmali + "_BANKACC WHERE ACTIVE='0' AND CARDTYPE='1';
                                SELECT CURCODE,CURTYPE FROM " + sqllogomaindatabase + "..L_CURRENCYLIST WHERE FIRMNR='" + firmano + "';
                                SELECT LOGICALREF,DEFINITION_ FROM " + sqllogodatabase + ".." + sorgufirmali + "_BNCARD;
                                SELECT LOGICALREF,CODE,EXPLANATION,SPECODE,CYPHCODE FROM " + sqllogodatabase + ".." + sorgufirmali + "_SECTORMAIN;
                              ;"
                ' Filling from a batch creates one DataTable per result set, named Table, Table1
                ' through Table10 in statement order. A client has to read them by that position.
                Dim da As SqlDataAdapter = New SqlDataAdapter(CMD.CommandText, connect)
                da.Fill(ds)
                da.Dispose()
                ' Json.NET writes a DataSet as an object keyed by table name, each key holding an
                ' array of row objects.
                Dim jsondata As String = JsonConvert.SerializeObject(ds)
                donendeger = jsondata
            Else
                ' Open throws when it cannot connect rather than leaving the state closed, so
                ' connection failures normally reach the Catch and return a stack trace instead of
                ' this message.
                donendeger = "(Error): Sql Bağlantı Sorunu"
            End If

        Catch : logkayit("kullaniciyukle: " + Err.GetException.StackTrace)
            donendeger = "(Error): " & Err.GetException.StackTrace
        End Try
        ' Close runs whether or not the query succeeded, and any error it raises is ignored.
        Try
            connect.Close()
        Catch
        End Try
        Return donendeger
    End Function


    <System.Web.Services.WebMethod()>
    Public Shared Function Kaydet(ByVal data As String) As String
        Dim connect As New SqlConnection
        Dim CMD As New SqlCommand
        Dim dr As SqlDataReader

        Dim donendeger As String = ""
        Dim sqlserver As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqluser As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqlpassword As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqldatabase As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqllogodatabase As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqllogomaindatabase As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim firmano As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmali As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmalidonemli As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmalidonemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim ServerPort As String = ReadINI("VelmerixServis", "ServerPort", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqlfirma As String = ReadINI("SQL", "firma", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqldonem As String = ReadINI("SQL", "donem", HttpContext.Current.Server.MapPath("~") + "\setting.ini")


        Try
            connect.ConnectionString = "Server=" + sqlserver + ";User ID=" + sqluser + ";Password=" + sqlpassword
            connect.Open()
            If connect.State = ConnectionState.Open Then
                ' If the JSON has no "data" key, the For Each receives Nothing and throws, which
                ' ends in the error return below.
                Dim jsonO = JObject.Parse(data)

                For Each user As JToken In jsonO("data")
                    If user("TIP").ToString = "objuser" Then
                        WriteINI("Object", "ObjUser", user("VALUE").ToString, dataservispath + "\ObjectSys.ini")
                    End If
                    If user("TIP").ToString = "objpasword" Then
                        WriteINI("Object", "ObjPassword", user("VALUE").ToString, dataservispath + "\ObjectSys.ini")
                    End If
                    ' Runs on every item whatever its TIP, writing the part of the firma and donem
                    ' settings before the first "-". For example, "001-Merkez" gives "001". An
                    ' empty data array means these keys are never written.
                    WriteINI("Object", "ObjFirma", Split(sqlfirma, "-")(0), dataservispath + "\ObjectSys.ini")
                    WriteINI("Object", "ObjDonem", Split(sqldonem, "-")(0), dataservispath + "\ObjectSys.ini")

                    If user("TIP").ToString = "objcek" Then
                        WriteINI("Object", "Flag", user("VALUE").ToString, dataservispath + "\ObjectSys.ini")
                    End If
                    If user("TIP").ToString = "fisnosabloncek" Then
                        WriteINI("Object", "Sablon", user("VALUE").ToString, dataservispath + "\ObjectSys.ini")
                    End If
                    CMD.Connection = connect
                    ' Deleting and then inserting keeps at most one row per TIP. The two
                    ' statements run in no transaction, so an exception between them leaves that
                    ' TIP without a row.
                    CMD.CommandText = "USE " + sqldatabase + " DELETE FROM AYAR WHERE TIP=@TIP"
                    ' CMD is reused for every statement and every item, so the parameters must be
                    ' cleared each time, or a second @TIP would be added.
                    CMD.Parameters.Clear()
                    CMD.Parameters.AddWithValue("@TIP", user("TIP").ToString)
                    CMD.ExecuteNonQuery()

                    CMD.Connection = connect
                    ' The INSERT names no columns, so it relies on AYAR having exactly two
                    ' columns, in TIP then VALUE order.
                    CMD.CommandText = "USE " + sqldatabase + " INSERT INTO AYAR VALUES(@TIP,@VALUE)"
                    CMD.Parameters.Clear()
                    CMD.Parameters.AddWithValue("@TIP", user("TIP").ToString)
                    CMD.Parameters.AddWithValue("@VALUE", user("VALUE").ToString)
                    CMD.ExecuteNonQuery()
                Next
            End If

        Catch : logkayit("geneltanımKaydet: " + Err.GetException.StackTrace)
            ' Items handled before the failure stay written to AYAR and ObjectSys.ini; nothing is
            ' rolled back.
            donendeger = "Error: " & Err.GetException.StackTrace
            connect.Close()
            ' Jumps past the "ok" assignment so the error text is what gets returned.
            GoTo devam
        End Try
        Try
            connect.Close()
        Catch
        End Try
        ' Also reached when the connection state was not Open, in which case no item was
        ' processed.
        donendeger = "ok"
devam:
        Return donendeger
    End Function

    <System.Web.Services.WebMethod()>
    Public Shared Function ObjectTest(ByVal data As String) As String
        Dim sqlfirma As String = ReadINI("SQL", "firma", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqldonem As String = ReadINI("SQL", "donem", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim firmano As Integer = 0
        Try
            ' The text before the first "-" is converted to Integer; "3-ABC" gives 3. If there is
            ' no "-", the whole string is converted, and a non-numeric or empty value throws,
            ' leaving 0.
            firmano = Split(sqlfirma, "-")(0)
        Catch
        End Try
        Dim donemno As Integer = 0
        Try
            donemno = Split(sqldonem, "-")(0)
        Catch
        End Try
        Dim donen As String = ""
        Try
            Dim m_oApp As UnityApplication = New UnityApplication

            m_oApp = New UnityApplication

            Dim jsonO = JObject.Parse(data)

            ' Each item overwrites donen, so only the last item's outcome is returned, and an
            ' empty array returns "".
            For Each user As JToken In jsonO("data")

                If m_oApp.Login(user("objuser").ToString, user("objpasword").ToString, firmano, donemno) Then
                    donen = "ok"
                Else
                    ' On a failed login, the message is followed by the library's own last-error
                    ' text on a new line.
                    donen = "Bağlantı Sağlanamadı" + vbNewLine + m_oApp.GetLastErrorString
                End If
            Next
        Catch ex As Exception
            logkayit("ObjectTest: " + Err.GetException.StackTrace)
            ' Unlike the other methods, this one returns the exception description rather than a
            ' stack trace; the stack trace goes only to the log.
            donen = "Error: " & Err.Description
        End Try
        Return donen
    End Function

    <System.Web.Services.WebMethod()>
    Public Shared Function carikartlar(ByVal data As String) As String
        Dim donen As String = ""

        Dim sqlserver As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqluser As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqlpassword As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqldatabase As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqllogodatabase As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sqllogomaindatabase As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim firmano As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmali As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmalidonemli As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmalidonemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") + "\setting.ini")

        Dim connect As New SqlConnection
        Dim CMD As New SqlCommand
        Dim dr As SqlDataReader
        Dim WHRSTR As String = ""
        Dim cariaramatex As String = ""
        Try
            ' The search text is whatever lies after the first "<cariaramatex>" marker, up to a
            ' second marker if there is one. For example, "<cariaramatex>ab<cariaramatex>" gives
            ' "ab". With no marker, index 1 does not exist, and the Catch leaves the text empty,
            ' so no filter is applied.
            cariaramatex = Split(data, "<cariaramatex>")(1)
        Catch
        End Try
        If cariaramatex <> "" Then
            ' The single @ara value is used against all three columns. Wrapping it in % makes each
            ' test a substring match, and LOGICALREF is compared as text.
            WHRSTR = " AND (CL.CODE LIKE @ara OR CL.DEFINITION_ LIKE @ara OR CL.LOGICALREF LIKE @ara)"
        End If
        Try
            ' Unlike the other methods, this connection names a Database, although the query still
            ' uses database..table names for its tables.
            connect.ConnectionString = "Server=" + sqlserver + ";Database=" + sqldatabase + ";User ID=" + sqluser + ";Password=" + sqlpassword
            connect.Open()

            If connect.State = ConnectionState.Open Then
                CMD.Connection = connect
                CMD.CommandText = "Set DateFormat dmy"
                CMD.ExecuteNonQuery()
            Else
                ' When the state is not Open, this only logs and carries on, so the query below
                ' then fails into the Catch.
                logkayit("Sql Bağlanmadı")
            End If
            Dim ds As New DataSet
            CMD.Connection = connect

            ' RISKLIMIT falls back to '0' when there is no _CLRNUMS row. TLBAKIYE and DOVBAKIYE
            ' use the TOTTYP 1 and TOTTYP 2 totals: debit 150 and credit 100 gives "50.00 (B)",
            ' the reverse gives "50.00 (A)", equal totals give '0', and a card with no total rows
            ' gets NULL.
            CMD.CommandText = "SELECT TOP 100 CL.*, 
                                RISKLIMIT=ISNULL((SELECT ACCRISKLIMIT FROM " + sqllogodatabase + ".." + sorgufirmalidonemli + "_CLRNUMS WHERE CLCARDREF=CL.LOGICALREF),'0'),
                                TLBAKIYE= (SELECT CASE 
                                when  SUM (GNCLTOT.DEBIT) > SUM (GNCLTOT.CREDIT) THEN CONVERT(VARCHAR(20),CONVERT(MONEY,SUM(GNCLTOT.DEBIT) - SUM(GNCLTOT.CREDIT))) + ' (B)' 
                                when  SUM (GNCLTOT.DEBIT) < SUM (GNCLTOT.CREDIT) THEN CONVERT(VARCHAR(20),CONVERT(MONEY,SUM (GNCLTOT.CREDIT) - SUM (GNCLTOT.DEBIT))) + ' (A)' 
                                ELSE '0' END FROM " + sqllogodatabase + ".." + sorgufirmalidonemliwiev + "_GNTOTCL GNCLTOT WITH(NOLOCK) 
                                WHERE (GNCLTOT.CARDREF =CL.LOGICALREF) AND (GNCLTOT.TOTTYP = 1) GROUP BY  GNCLTOT.CARDREF, GNCLTOT.TOTTYP),
                                DOVBAKIYE= (SELECT CASE 
                                when  SUM (GNCLTOT.DEBIT) > SUM (GNCLTOT.CREDIT) THEN CONVERT(VARCHAR(20),CONVERT(MONEY,SUM (GNCLTOT.DEBIT) - SUM (GNCLTOT.CREDIT))) +' (B)' 
                                when  SUM (GNCLTOT.DEBIT) < SUM (GNCLTOT.CREDIT) THEN CONVERT(VARCHAR(20),CONVERT(MONEY,SUM (GNCLTOT.CREDIT) - SUM (GNCLTOT.DEBIT))) + ' (A)' 
                                ELSE '0' END FROM " + sqllogodatabase + ".." + sorgufirmalidonemliwiev + "_GNTOTCL GNCLTOT WITH(NOLOCK) 
                                WHERE (GNCLTOT.CARDREF =CL.LOGICALREF) AND (GNCLTOT.TOTTYP = 2) GROUP BY  GNCLTOT.CARDREF, GNCLTOT.TOTTYP) 
                                FROM " + sqllogodatabase + ".." + sorgufirmali + "_CLCARD CL WITH(NOLOCK) 
                                WHERE CL.CARDTYPE<>'22' AND CL.ACTIVE='0' " + WHRSTR + " ORDER BY CL.LOGICALREF ASC"
            ' The parameter is added only when the text is non-empty, matching the condition that
            ' put @ara into WHRSTR.
            If cariaramatex <> "" Then
                CMD.Parameters.AddWithValue("@ara", "%" + cariaramatex + "%")
            End If
            ' Building the adapter from CMD itself, rather than from its text, carries the @ara
            ' parameter and the already-open connection into the fill.
            Dim da As SqlDataAdapter = New SqlDataAdapter(CMD)
            da.Fill(ds)


            Dim jsondata As String = JsonConvert.SerializeObject(ds)
            donen = jsondata

        Catch
            logkayit("(Error): " + Err.Description + Environment.NewLine + Err.GetException.StackTrace)
            ' The caller receives only the description, while the log also records the stack
            ' trace.
            donen = "(Error): " & Err.Description
        End Try
        Try
            connect.Close()
        Catch
        End Try
        Return donen
    End Function

    ''' <summary>
    ''' Encrypts text with zyzt configured for Rijndael and Base64 output, returning the encrypted
    ''' Content. It returns "" for empty input, without touching zyzt, and "" when EncryptString
    ''' reports failure.
    ''' </summary>
    Public Shared Function sifrele(ByVal tex As String) As String
        If tex = "" Then
            sifrele = ""
        Else
            Dim sfreindex As String = String.Empty
            Dim cryptedstr As String = String.Empty
            Dim passw As String = String.Empty
            sfreindex = tex
            passw = "ENCRYPTION_KEY_PLACEHOLDER"
            ' The algorithm, encoding and key are set on every call before use, so the result does
            ' not depend on any earlier configuration of zyzt.
            zyzt.EncryptionAlgorithm = zyzt.Algorithm.Rijndael
            zyzt.Encoding = zyzt.EncodingType.BASE_64
            zyzt.Key = passw

            'encrypt
            If (zyzt.EncryptString(sfreindex) = True) Then
                sifrele = zyzt.Content
            Else
                sifrele = ""
            End If

            'clear the buffer
            zyzt.Clear()
        End If
    End Function

    ''' <summary>
    ''' Reverses sifrele using the same algorithm, encoding and key. It loads the input into
    ''' Content, decrypts in place and returns the new Content, or "" for empty input or a failed
    ''' decryption.
    ''' </summary>
    Public Shared Function sifrecoz(ByVal tex As String) As String
        If tex = "" Then
            sifrecoz = ""
        Else
            Dim sfreindex As String = String.Empty
            Dim cryptedstr As String = String.Empty
            Dim passw As String = String.Empty
            passw = "ENCRYPTION_KEY_PLACEHOLDER"
            zyzt.EncryptionAlgorithm = zyzt.Algorithm.Rijndael
            zyzt.Encoding = zyzt.EncodingType.BASE_64
            zyzt.Key = passw
            zyzt.Content = tex
            'Decrypt
            If (zyzt.DecryptString() = True) Then
                sifrecoz = zyzt.Content
            Else
                sifrecoz = ""
            End If

            'clear the buffer
            zyzt.Clear()
        End If
    End Function

End Class
