Imports System
Imports System.Linq
Imports System.Web
Imports System.Web.Services
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Web.Script.Services
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data

Public Class sys_fatura
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Per-instance path, filled in by Page_Load. The shared web methods cannot read it because
    ''' they have no page instance.
    ''' </summary>
    Private dataservispath As String = ""


    ''' <summary>
    ''' Shared fields live once per application domain, so every request and every user sees the
    ''' same value.
    ''' </summary>
    Public Shared DataRefres As Integer = 0
    Public Shared versiyon As String = ""


    ''' <summary>
    ''' Reads the FileVersion resource from the file on disk that holds the executing assembly, not
    ''' the assembly's version attribute.
    ''' </summary>
    Function GetVersion() As String 'UYGULAMANIN VERSİYONUNU AL
        Dim mainAsm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim mainInfo As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(mainAsm.Location)
        Return mainInfo.FileVersion
    End Function

    ''' <summary>
    ''' Reads one key through the Windows GetPrivateProfileString API. A missing key or file yields
    ''' "" because that is the default passed in. A value is cut to fit the 1024-character buffer,
    ''' and any exception also gives "".
    ''' </summary>
    Public Shared Function ReadINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iFileName As String)
        Try
            Dim sRet As New Text.StringBuilder(1024) : Dim iI As Integer
            iI = GetPrivateProfileString(iSection, iKeyName, "", sRet, sRet.Capacity, iFileName)
            Return sRet.ToString()
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Writes one key through WritePrivateProfileString. Every failure is swallowed, so callers get
    ''' no sign that the write did not happen.
    ''' </summary>
    Public Shared Sub WriteINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iNewString As String, ByVal iFileName As String)
        Try
            Dim iI As String : iI = WritePrivateProfileString(iSection, iKeyName, iNewString, iFileName)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Appends to Yonetim_Log.txt in the web root. The newline goes before each entry, so entries
    ''' start on separate lines. Errors are ignored so that logging can never break the web method
    ''' calling it.
    ''' </summary>
    Public Shared Sub logkayit(ByVal log As String)
        Try
            File.AppendAllText(HttpContext.Current.Server.MapPath("~") + "\Yonetim_Log.txt", Environment.NewLine + log)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Turns Turkish-style number text into dot-decimal text. For example, "1.234,56" loses its
    ''' thousands dots to become "1234,56", then the comma becomes a dot, giving "1234.56".
    ''' </summary>
    Public Shared Function rakamvn(ByVal rakam As String) As String
        Dim donus As String = "0"
        Try
            donus = rakam
        Catch
        End Try
        Try
            donus = Replace(donus, ".", "")
            donus = Replace(donus, ",", ".")
        Catch
            donus = "0"
        End Try
        Try
            ' Passing the string to Double.IsNaN makes VB convert it to Double implicitly. If that
            ' conversion throws, the result becomes "0", and NaN or infinity also become 0.
            If Double.IsNaN(donus) = True Or Double.IsInfinity(donus) = True Then donus = 0
        Catch
            donus = "0"
        End Try
        Return donus
    End Function


    ''' <summary>
    ''' Runs on every page request and overwrites the shared versiyon, so every request that loads
    ''' the page sets it to the executing assembly's file version. It also sets dataservispath from
    ''' the web root by calling Path.GetDirectoryName twice, which gives a folder next to the
    ''' application root with "\DataServer\" appended.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        versiyon = GetVersion()
        Dim dirinfo As String = HttpContext.Current.Server.MapPath("~")
        Dim parent1 As String = System.IO.Path.GetDirectoryName(dirinfo)
        Dim parent2 As String = System.IO.Path.GetDirectoryName(parent1)
        dataservispath = parent2 + "\DataServer\"
    End Sub

    ''' <summary>
    ''' Web method that lists FATFIS rows matching the filters encoded in data. It returns the rows
    ''' as DataSet JSON, or text starting with "(Error):". Settings are re-read from setting.ini on
    ''' every call, so edits to the file apply without a restart.
    ''' </summary>
    <WebMethod()>
    Public Shared Function fisyukle(ByVal data As String) As String
        Dim baglanti As New SqlConnection
        Dim cmdd As New SqlCommand
        Dim dr As SqlDataReader
        Dim donus As String = ""
        Dim usql As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim usqluser As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim usqlpas As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim usqldatabase As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim ulogodatabase As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim ulogomaindatabase As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim uFirmaNo As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorguFirmali As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorguFirmaliDonemli As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorguFirmaliDonemliWiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim ulogoServerport As String = ReadINI("VelmerixServis", "ServerPort", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim ufirma As String = ReadINI("SQL", "firma", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim udonem As String = ReadINI("SQL", "donem", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim dset As New DataSet

        Dim where_Clause As String = ""
        Dim tarih1 As String = ""
        Dim time1 As String = ""
        Dim tarih2 As String = ""
        Dim time2 As String = ""
        Dim drmselect As String = ""
        Dim fisno As String = ""
        Dim cariref As String = ""

        Try
            ' Split(...)(1) takes the text between the first and second occurrence of each tag, or
            ' up to the end of the string. A missing tag throws here, before any clause is built,
            ' so the query then runs with no filters at all.
            tarih1 = Split(data, "<tarih1_val>")(1)
            time1 = Split(data, "<time1_val>")(1)
            tarih2 = Split(data, "<tarih2_val>")(1)
            time2 = Split(data, "<time2_val>")(1)
            drmselect = Split(data, "<drm_select_val>")(1)
            fisno = Split(data, "<fisnotex_val>")(1)
            cariref = Split(data, "<caritex_val>")(1)

            ' The date range applies only when all four date and time parts are non-empty. Each
            ' bound is sent as "date time" text.
            If tarih1 <> "" And time1 <> "" And tarih2 <> "" And time2 <> "" Then
                where_Clause &= " AND (TARIH >= @tarih1 AND TARIH <= @tarih2)"
            End If

            ' "1" keeps only DRM 1 rows and "0" keeps every other DRM. Any other value, including
            ' "", adds no DRM filter.
            If drmselect = "1" Then
                where_Clause &= " AND DRM ='1'"
            ElseIf drmselect = "0" Then
                where_Clause &= " AND DRM <>'1'"
            End If

            If fisno <> "" Then
                ' The value is matched as a substring through the @fisno parameter, so "12"
                ' matches fiche numbers such as "A120" and "012".
                where_Clause &= " AND FISNO LIKE '%' + @fisno + '%'"
            End If

            If cariref <> "" Then
                where_Clause &= " AND (CKOD LIKE '%' + @cariref + '%' OR UNVAN LIKE '%' + @cariref + '%')"
            End If
        Catch
        End Try


        Try
            ' The connection string names no database. Each command text instead selects one with
            ' a USE prefix.
            baglanti.ConnectionString = "Server=" + usql + ";User ID=" + usqluser + ";Password=" + usqlpas
            baglanti.Open()
            If baglanti.State = ConnectionState.Open Then

                cmdd.Connection = baglanti
                ' This runs on the same open connection before the query, so the text date
                ' parameters compared with TARIH are read as day-month-year.
                cmdd.CommandText = "Set DateFormat dmy"
                cmdd.ExecuteNonQuery()

                cmdd.Connection = baglanti
                ' TARIH_ uses style 104 (dd.mm.yyyy) and SAAT_ uses style 8 (hh:mi:ss). Both are
                ' added to every column from SELECT *.
                cmdd.CommandText = "USE " + usqldatabase + " SELECT *,
                                                        TARIH_=CONVERT(varchar,TARIH,104),
                                                        SAAT_=CONVERT(varchar,TARIH,8)
                                                        FROM FATFIS WHERE ID>0 " + where_Clause + " ORDER BY ID ASC"
                ' All four parameters are added whether or not their clause is in the text. A
                ' parameter with no clause is simply unused.
                cmdd.Parameters.AddWithValue("@tarih1", tarih1 + " " + time1)
                cmdd.Parameters.AddWithValue("@tarih2", tarih2 + " " + time2)
                cmdd.Parameters.AddWithValue("@fisno", fisno)
                cmdd.Parameters.AddWithValue("@cariref", cariref)
                ' Logs the full query text on every call.
                logkayit("CommandText: " + cmdd.CommandText)
                Dim da As New SqlDataAdapter(cmdd)

                ' Renaming the default "Table" to "FATFIS" makes the JSON an object whose key is
                ' FATFIS, holding the array of rows.
                da.TableMappings.Add("Table", "FATFIS")
                da.Fill(dset)
                da.Dispose()

                donus = JsonConvert.SerializeObject(dset)
            Else
                donus = "(Error): Sql Bağlantı Sorunu"
            End If

        Catch
            ' The caller receives the stack trace after the "(Error): " prefix and can detect a
            ' failure by that prefix.
            logkayit("kullaniciyukle: " + Err.GetException().StackTrace())
            donus = "(Error): " + Err.GetException().StackTrace()
        End Try
        ' The close has its own Try so that a failure while closing cannot replace the result
        ' already in donus.
        Try
            baglanti.Close()
        Catch
        End Try
        Return donus
    End Function

    <WebMethod()>
    Public Shared Function fisislem(ByVal data As String) As String
        Dim baglanti As New SqlConnection
        Dim cmdd As New SqlCommand
        Dim dr As SqlDataReader
        Dim usql As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim usqluser As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim usqlpas As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim usqldatabase As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim ulogodatabase As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim ulogomaindatabase As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim uFirmaNo As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorguFirmali As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorguFirmaliDonemli As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim sorguFirmaliDonemliWiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim ulogoServerport As String = ReadINI("VelmerixServis", "ServerPort", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim ufirma As String = ReadINI("SQL", "firma", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim udonem As String = ReadINI("SQL", "donem", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Try
            baglanti.ConnectionString = "Server=" & usql & ";User ID=" & usqluser & ";Password=" & usqlpas
            baglanti.Open()
            If baglanti.State = ConnectionState.Open Then
                Dim jsonveri As JObject = JObject.Parse(data)

                For Each kayit In jsonveri.Item("data")
                    If kayit.Item("TIP").ToString = "islenmediyap" Then
                        Dim gunlukfiscek As String = ""
                        Dim cariref As String = ""
                        cmdd.Connection = baglanti
                        ' The AYAR settings are read again for every "islenmediyap" item.
                        ' gunlukfiscek takes the last matching row, and every non-empty vcariref
                        ' is wrapped in dashes.
                        cmdd.CommandText = "USE " + usqldatabase + " SELECT * FROM AYAR"
                        dr = cmdd.ExecuteReader
                        Do While dr.Read
                            If dr.Item("TIP").ToString = "gunlukfiscek" Then
                                gunlukfiscek = dr.Item("VALUE").ToString
                            End If
                            If dr.Item("TIP").ToString = "vcariref" And dr.Item("VALUE").ToString <> "" Then
                                ' With vcariref values 12 and 45, cariref becomes "-12--45-".
                                ' Searching for "-45-" finds 45, but searching for "-4-" does not
                                ' find 4, so the dashes prevent partial-number matches.
                                cariref = cariref + "-" + dr.Item("VALUE").ToString + "-"
                            End If
                        Loop
                        dr.Close()

                        ' gunlukfiscek "0" always marks the item DRM 3. If the setting is missing
                        ' or holds any value other than "0" or "1", the item is left unchanged.
                        If (gunlukfiscek = "0") Then
                            cmdd.Connection = baglanti
                            ' cmdd is reused across items, so its parameters are cleared first.
                            ' Otherwise a second @ID would be added to the same command.
                            cmdd.Parameters.Clear()
                            cmdd.Parameters.AddWithValue("@ID", kayit.Item("ID").ToString)
                            cmdd.CommandText = "USE " + usqldatabase + " UPDATE FATFIS SET DRM='3' WHERE ID=@ID"
                            cmdd.ExecuteNonQuery()
                        End If

                        If (gunlukfiscek = "1") Then
                            ' With gunlukfiscek "1", a CARIREF listed in the vcariref rows gets
                            ' DRM 8 and any other CARIREF gets DRM 3.
                            If cariref.IndexOf("-" + kayit.Item("CARIREF").ToString + "-") > -1 Then
                                cmdd.Connection = baglanti
                                cmdd.Parameters.Clear()
                                cmdd.Parameters.AddWithValue("@ID", kayit.Item("ID").ToString)
                                cmdd.CommandText = "USE " + usqldatabase + " UPDATE FATFIS SET DRM='8' WHERE ID=@ID"
                                cmdd.ExecuteNonQuery()
                            Else
                                cmdd.Connection = baglanti
                                cmdd.Parameters.Clear()
                                cmdd.Parameters.AddWithValue("@ID", kayit.Item("ID").ToString)
                                cmdd.CommandText = "USE " + usqldatabase + " UPDATE FATFIS SET DRM='3' WHERE ID=@ID"
                                cmdd.ExecuteNonQuery()
                            End If
                        End If
                    End If
                    ' "sil" deletes the row by ID. An item whose TIP matches neither branch is
                    ' skipped.
                    If kayit.Item("TIP").ToString = "sil" Then
                        cmdd.Connection = baglanti
                        cmdd.Parameters.Clear()
                        cmdd.Parameters.AddWithValue("@ID", kayit.Item("ID").ToString)
                        cmdd.CommandText = "USE " + usqldatabase + " DELETE FROM FATFIS WHERE ID=@ID"
                        cmdd.ExecuteNonQuery()
                    End If

                Next

                ' This close is only reached when Open left the connection open. If the state is
                ' not Open, nothing is processed and "ok" is still returned.
                baglanti.Close()
            End If
        Catch
            logkayit("kullaniciKaydet: " + Err.GetException().StackTrace())
            baglanti.Close()
            Return "Error: " + Err.GetException().StackTrace()
        End Try
        Return "ok"
    End Function

    ''' <summary>
    ''' Returns "" for empty input. Otherwise it sets the shared zyzt members (Rijndael, Base64,
    ''' Key) before calling EncryptString and returns Content, or "" when EncryptString returns
    ''' False.
    ''' </summary>
    Shared Function sifrele(ByVal tex As String) As String
        If tex = "" Then
            sifrele = ""
        Else
            Dim source As String = String.Empty
            Dim target As String = String.Empty
            Dim pass As String = String.Empty

            source = tex
            pass = "ENCRYPTION_KEY_PLACEHOLDER"

            'Set values of the zyzt class.
            zyzt.EncryptionAlgorithm = zyzt.Algorithm.Rijndael
            zyzt.Encoding = zyzt.EncodingType.BASE_64
            zyzt.Key = pass
            'Encrypt string to string.
            If zyzt.EncryptString(source) Then
                'Get output.
                target = zyzt.Content
                sifrele = target
            Else
                sifrele = ""
            End If

            ' Clear runs after the result has been read, since the result comes from zyzt.Content.
            zyzt.Clear()

        End If

    End Function

    ''' <summary>
    ''' Reverses sifrele and must use the same algorithm, encoding and key. The input goes into
    ''' Content before DecryptString, which leaves the output in Content; a False result gives "".
    ''' </summary>
    Shared Function sifrecoz(ByVal tex As String) As String
        If tex = "" Then
            sifrecoz = ""
        Else
            Dim source As String = String.Empty
            Dim target As String = String.Empty
            Dim pass As String = String.Empty

            pass = "ENCRYPTION_KEY_PLACEHOLDER"

            'Set values of the zyzt class.
            zyzt.EncryptionAlgorithm = zyzt.Algorithm.Rijndael
            zyzt.Encoding = zyzt.EncodingType.BASE_64
            zyzt.Key = pass
            zyzt.Content = tex

            If zyzt.DecryptString() Then
                sifrecoz = zyzt.Content
            Else
                sifrecoz = ""
            End If

            zyzt.Clear()

        End If

    End Function

End Class
