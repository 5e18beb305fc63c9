Imports System.Data.SqlClient
Imports System.Data
Imports System.Web
Imports System.Reflection
Imports System.Diagnostics
Imports System.Windows
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Page whose shared web methods serve the collections (TAHSILAT) table to client script as JSON
''' and apply batched status changes and deletions to its rows; every method reads its connection
''' settings from setting.ini in the application root.
''' </summary>
Public Class sys_tahsilat
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set by Page_Load on each page request; the shared web methods below run without a page
    ''' instance, so they cannot read this field.
    ''' </summary>
    Dim dataservispath As String = ""

    Public Shared DataRefres As Integer = 0
    ''' <summary>
    ''' Shared, so every page load overwrites it and every request in the application sees the last
    ''' written value.
    ''' </summary>
    Public Shared versiyon As String = ""
    ''' <summary>
    ''' Reads the file version stamped on the assembly file found at its Location on disk, rather
    ''' than the assembly's own version attribute.
    ''' </summary>
    Function GetVersion() As String
        Dim assembly As Assembly = Assembly.GetExecutingAssembly()
        Dim fileVersion As FileVersionInfo = FileVersionInfo.GetVersionInfo(assembly.Location)
        Return fileVersion.FileVersion
    End Function
    ''' <summary>
    ''' Returns "" both when the key is missing, through the empty default passed to the API, and
    ''' when any exception occurs, so callers cannot tell a missing key from an empty value.
    ''' </summary>
    Public Shared Function ReadINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iFileName As String)
        Try
            Dim lenght As Integer
            Dim temp As New System.Text.StringBuilder(1024)
            ' The buffer holds 1024 characters, so a longer value comes back cut to fit; the
            ' returned length is not used.
            lenght = GetPrivateProfileString(iSection, iKeyName, "", temp, temp.Capacity, iFileName)
            ReadINI = temp.ToString
        Catch err As Exception
            ReadINI = ""
        End Try
    End Function
    ''' <summary>
    ''' Any failure to write is swallowed, so the caller gets no signal that the setting was not
    ''' saved.
    ''' </summary>
    Public Shared Sub WriteINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iNewString As String, ByVal iFileName As String)
        Try
            Dim retVal As String
            retVal = WritePrivateProfileString(iSection, iKeyName, iNewString, iFileName)
        Catch
        End Try
    End Sub
    Public Shared Sub logkayit(ByVal log As String)
        Try
            ' A newline is written before each entry, not after, so the file starts with an empty
            ' line and each entry sits on its own line; write failures are ignored so that logging
            ' never breaks the caller.
            System.IO.File.AppendAllText(HttpContext.Current.Server.MapPath("~") & "\Yonetim_Log.txt", Environment.NewLine & log)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Turns a number written with dots for thousands and a comma for decimals into dot-decimal
    ''' text, returning "0" when the text cannot be handled.
    ''' </summary>
    Public Shared Function rakamvn(ByVal rakam As String) As String
        rakamvn = "0"
        Try
            rakamvn = rakam
        Catch
        End Try
        Try
            ' Dots go first, then the comma becomes the decimal point: "1.234,56" becomes
            ' "1234,56" and then "1234.56".
            rakamvn = Replace(rakamvn, ".", "")
            rakamvn = Replace(rakamvn, ",", ".")
        Catch
            rakamvn = "0"
        End Try
        Try
            ' Passing the string to Double.IsNaN forces a conversion to Double; text that cannot
            ' convert, such as "" or "12a", throws and drops to the Catch, which returns "0".
            If Double.IsNaN(rakamvn) Or Double.IsInfinity(rakamvn) Then
                rakamvn = 0
            End If
        Catch
            rakamvn = "0"
        End Try
    End Function
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        versiyon = GetVersion()

        Dim Path As String = HttpContext.Current.Server.MapPath("~")
        Dim str1 As String = System.IO.Path.GetDirectoryName(Path)
        Dim str2 As String = System.IO.Path.GetDirectoryName(str1)

        ' Two GetDirectoryName steps climb from the application root, then DataServer is appended;
        ' if the root ends in a backslash, as in "C:\web\app\", the first step only strips it,
        ' giving "C:\web\app" and then "C:\web\DataServer\".
        dataservispath = str2 & "\DataServer\"
    End Sub

    <System.Web.Services.WebMethod()>
    Public Shared Function fisyukle() As String
        Dim cnInfo As New SqlConnection
        Dim cm As New SqlCommand
        Dim rdr As SqlDataReader
        Dim result As String = ""

        ' Each value is read separately from setting.ini on every call; the SQL section supplies
        ' the server, credentials and database used below.
        Dim server As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim user As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim password As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim database As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim logodatabase As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim logomaindatabase As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim firmano As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmali As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmalidonemli As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sorgufirmalidonemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim ServerPort As String = ReadINI("VelmerixServis", "ServerPort", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim firma As String = ReadINI("SQL", "firma", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim donem As String = ReadINI("SQL", "donem", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim TumTablo As DataSet = New DataSet
        Try
            ' The connection string names no database; each command starts with USE so that it
            ' runs against the configured database.
            cnInfo.ConnectionString = "Server=" & server & ";User ID=" & user & ";Password=" & password
            cnInfo.Open()
            If cnInfo.State = ConnectionState.Open Then
                cm.Connection = cnInfo
                ' CONVERT style 104 renders TARIH as dd.mm.yyyy and style 8 as hh:mi:ss, giving
                ' the client separate date and time text next to the raw column.
                cm.CommandText = "USE " & database & " SELECT *,
                                                        TARIH_=CONVERT(varchar,TARIH,104),
                                                        SAAT_=CONVERT(varchar,TARIH,8)
                                                        FROM TAHSILAT ORDER BY ID ASC"
                Dim da As New SqlClient.SqlDataAdapter(cm.CommandText, cnInfo)
                ' Mapping the default "Table" name makes the serialized DataSet come out as an
                ' object keyed "TAHSILAT" that holds the array of rows.
                da.TableMappings.Add("Table", "TAHSILAT")
                da.Fill(TumTablo)
                da.Dispose()
                result = (Newtonsoft.Json.JsonConvert.SerializeObject(TumTablo))
            Else
                result = ("(Error): Sql Bağlantı Sorunu")
            End If
        Catch ex As Exception
            ' Err.GetException returns the exception being handled here; the client gets its stack
            ' trace behind the "(Error): " prefix, which marks failure in place of JSON.
            logkayit("kullaniciyukle: " & Err.GetException().StackTrace)
            result = ("(Error): " & Err.GetException().StackTrace)
        End Try
        ' Closing sits in its own Try after the main block so that it runs on both the success
        ' path and the error path.
        Try
            cnInfo.Close()
        Catch ex As Exception
        End Try
        Return result
    End Function

    <System.Web.Services.WebMethod()>
    Public Shared Function fisislem(ByVal data As String) As String
        Dim cnInfo As New SqlConnection
        Dim cm As New SqlCommand
        Dim rdr As SqlDataReader

        Dim server As String = ReadINI("SQL", "server", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim user As String = ReadINI("SQL", "user", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim password As String = ReadINI("SQL", "password", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim database As String = ReadINI("SQL", "database", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim logodatabase As String = ReadINI("SQL", "logodatabase", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim logomaindatabase As String = ReadINI("SQL", "logomaindatabase", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim firmano As String = ReadINI("SQL", "firmano", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmali As String = ReadINI("SQL", "sorgufirmali", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmalidonemli As String = ReadINI("SQL", "sorgufirmalidonemli", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorgufirmalidonemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim ServerPort As String = ReadINI("VelmerixServis", "ServerPort", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim firma As String = ReadINI("SQL", "firma", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim donem As String = ReadINI("SQL", "donem", System.Web.HttpContext.Current.Server.MapPath("~") + "\setting.ini")

        Try
            cnInfo.ConnectionString = "Server=" & server & ";User ID=" & user & ";Password=" & password
            cnInfo.Open()
            If cnInfo.State = ConnectionState.Open Then
                Dim json As JObject = JObject.Parse(data)
                For Each a In json("data")
                    If a("TIP").ToString = "islenmediyap" Then
                        Dim gunlukfiscek As String = ""
                        Dim subeler As String = ""
                        cm.Connection = cnInfo
                        ' The AYAR settings are reread for every "islenmediyap" item, so each item
                        ' sees the settings as they stand at that moment.
                        cm.CommandText = "USE " & database & " SELECT * FROM AYAR"
                        cm.Parameters.Clear()
                        rdr = cm.ExecuteReader()
                        While rdr.Read()
                            If rdr("TIP").ToString = "gunlukfiscek" Then
                                gunlukfiscek = rdr("VALUE").ToString
                            End If
                            If rdr("TIP").ToString = "vcariref" And rdr("VALUE").ToString <> "" Then
                                ' Each reference gets its own dashes, as in "-12--40-", so the
                                ' lookup below matches whole values only: CARIREF 1 does not match
                                ' "-12-".
                                subeler += "-" & rdr("VALUE").ToString & "-"
                            End If
                        End While
                        rdr.Close()
                        ' With gunlukfiscek "0" every row goes to DRM 0; with "1" only rows whose
                        ' CARIREF is listed get DRM 2; any other value, including a missing
                        ' setting, leaves the row unchanged.
                        If gunlukfiscek = "0" Then
                            cm.Connection = cnInfo
                            cm.CommandText = "USE " & database & " UPDATE TAHSILAT SET DRM='0' WHERE ID=@ID"
                            cm.Parameters.Clear()
                            cm.Parameters.AddWithValue("@ID", a("ID").ToString)
                            cm.ExecuteNonQuery()
                        End If
                        If gunlukfiscek = "1" Then
                            If subeler.IndexOf("-" & a("CARIREF").ToString() & "-") > -1 Then
                                cm.Connection = cnInfo
                                cm.CommandText = "USE " & database & " UPDATE TAHSILAT SET DRM='2' WHERE ID=@ID"
                                cm.Parameters.Clear()
                                cm.Parameters.AddWithValue("@ID", a("ID").ToString)
                                cm.ExecuteNonQuery()
                            Else
                                cm.Connection = cnInfo
                                cm.CommandText = "USE " & database & " UPDATE TAHSILAT SET DRM='0' WHERE ID=@ID"
                                cm.Parameters.Clear()
                                cm.Parameters.AddWithValue("@ID", a("ID").ToString)
                                cm.ExecuteNonQuery()
                            End If
                        End If
                    End If
                    ' Deletes by ID alone; the row's other fields are not checked.
                    If a("TIP").ToString = "sil" Then
                        cm.Connection = cnInfo
                        cm.CommandText = "USE " & database & " DELETE FROM TAHSILAT WHERE ID=@ID"
                        cm.Parameters.Clear()
                        cm.Parameters.AddWithValue("@ID", a("ID").ToString)
                        cm.ExecuteNonQuery()
                    End If
                Next
                cnInfo.Close()
            End If
        Catch ex As Exception
            logkayit("kullaniciKaydet: " & Err.GetException().StackTrace)
            cnInfo.Close()
            Return ("Error: " & Err.GetException().StackTrace)
        End Try
        Return "ok"
    End Function
    ''' <summary>
    ''' Returns "" both for empty input and when EncryptString reports failure, so an empty result
    ''' does not by itself show which case occurred.
    ''' </summary>
    Shared Function sifrele(ByVal tex As String) As String
        If tex = "" Then Return ""
        Dim anahtar As String = String.Empty
        anahtar = "ENCRYPTION_KEY_PLACEHOLDER"
        ' Algorithm, encoding and key are set on the shared zyzt members before every call,
        ' because Clear at the end of each call resets them.
        zyzt.EncryptionAlgorithm = zyzt.Algorithm.Rijndael
        zyzt.Encoding = zyzt.EncodingType.BASE_64
        zyzt.Key = anahtar

        If zyzt.EncryptString(tex) = True Then
            sifrele = zyzt.Content
        Else
            sifrele = ""
        End If
        zyzt.Clear()
    End Function
    Shared Function sifrecoz(ByVal tex As String) As String
        If tex = "" Then Return ""
        Dim anahtar As String = String.Empty
        anahtar = "ENCRYPTION_KEY_PLACEHOLDER"
        zyzt.EncryptionAlgorithm = zyzt.Algorithm.Rijndael
        zyzt.Encoding = zyzt.EncodingType.BASE_64
        zyzt.Key = anahtar
        ' Decryption reads its input from Content and writes the plain text back into the same
        ' property.
        zyzt.Content = tex

        If zyzt.DecryptString() = True Then
            sifrecoz = zyzt.Content
        Else
            sifrecoz = ""
        End If
        zyzt.Clear()
    End Function

End Class
