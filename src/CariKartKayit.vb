Imports System.Data
Imports System.Data.SqlClient
Imports System.Text

''' <summary>
''' The only instance state is the dispose flag; each call to `g` builds and closes its own
''' connection, command and reader.
''' </summary>
Public Class CariKartKayit
    Implements IDisposable
    ''' <summary>
    ''' Set once `Dispose` has run; no other member reads it.
    ''' </summary>
    Private disposedValue As Boolean



    ''' <summary>
    ''' No resources are released here, because the class holds no connection or reader between
    ''' calls.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
            End If
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Tells the garbage collector not to run a finalizer for this instance once `Dispose` has
        ' been called.
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Reads one key through the Win32 `GetPrivateProfileString` call into a 1024-character buffer,
    ''' so longer values come back cut off. A missing key yields the empty default, and any
    ''' exception also returns an empty string. The return type is left undeclared, so callers
    ''' receive an Object holding a String.
    ''' </summary>
    Public Shared Function ReadINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iFileName As String)
        Try
            Dim rVal As Integer
            Dim Temp As New StringBuilder(1024)
            Dim def = ""
            rVal = GetPrivateProfileString(iSection, iKeyName, def, Temp, Temp.Capacity, iFileName)
            ReadINI = Temp.ToString()
        Catch ex As Exception
            ReadINI = ""
        End Try
    End Function
    ''' <summary>
    ''' Writes one key through the Win32 `WritePrivateProfileString` call and ignores every
    ''' exception, so callers get no sign of a failed write.
    ''' </summary>
    Public Shared Sub WriteINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iNewString As String, ByVal iFileName As String)
        Try
            Dim rVal As String
            rVal = WritePrivateProfileString(iSection, iKeyName, iNewString, iFileName)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Doubles each single quote so the text can sit inside a quoted SQL literal; for example,
    ''' O'Neil becomes O''Neil.
    ''' </summary>
    Private Shared Function SqlTirnak(ByVal deger As String) As String
        Return Replace(deger, "'", "''")
    End Function
    ''' <summary>
    ''' Exposed as a web service operation. It depends on `HttpContext.Current` for `MapPath`, and
    ''' those calls come before the first `Try`, so an error there reaches the caller instead of the
    ''' `&lt;err&gt;` result.
    ''' </summary>
    <System.Web.Services.WebMethod()>
    Function g(ByVal datasettex As String) As String
        Dim cn As New SqlConnection
        Dim cmd As New SqlCommand
        Dim dr As SqlDataReader
        Dim kayitsonuc As String = ""
        Dim ds As New DataSet
        Dim gun As String
        Dim ay As String
        Dim sorgu As String = ""
        Dim tarih As String

        ' Each setting is read from the file by its own call; a missing key gives an empty string,
        ' which later shows up as a failed connection or a bad table name.
        Dim sqlsunucu As String = ReadINI("SQL", "server", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqluser As String = ReadINI("SQL", "user", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqlpassword As String = ReadINI("SQL", "password", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqldatabase As String = ReadINI("SQL", "database", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogodatabase As String = ReadINI("SQL", "logodatabase", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogomaindatabase As String = ReadINI("SQL", "logomaindatabase", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqllogofirmano As String = ReadINI("SQL", "firmano", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqlfirmali As String = ReadINI("SQL", "sorgufirmali", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqlfirmalidonemli As String = ReadINI("SQL", "sorgufirmalidonemli", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sqlfirmalidonemliwiev As String = ReadINI("SQL", "sorgufirmalidonemliwiev", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")

        Dim ServerPort As String = ReadINI("VelmerixServis", "ServerPort", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim sirket As String = ReadINI("SQL", "firma", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim donem As String = ReadINI("SQL", "donem", System.Web.HttpContext.Current.Server.MapPath("~") & "\setting.ini")

        Try
            ' No database is named in the connection string, so every query uses the three-part
            ' form database..table with the default schema.
            cn.ConnectionString = "Server=" & sqlsunucu & ";User ID=" & sqluser & ";Password=" & sqlpassword
            cn.Open()
            If cn.State = ConnectionState.Open Then
                Dim varmi As Integer = 0
                ' Each field is read as element 1 of a split on its tag, which is the text between
                ' the first and second occurrence. For example, `<CODE>C1<CODE><NAME>A<NAME>`
                ' split on `<CODE>` gives "", "C1", "<NAME>A<NAME>", so CODE is C1. A missing tag
                ' makes index 1 out of range, and the outer `Catch` turns that into an `<err>`
                ' result.
                If Split(datasettex, "<LOGICALREF>")(1) = "" Then
                    cmd.Connection = cn
                    ' Only the database and table prefix are joined into the text; the code itself
                    ' is bound as a parameter.
                    cmd.CommandText = "SELECT * FROM " & sqllogodatabase & ".." & sqlfirmali & "_CLCARD WHERE CODE=@CODE"
                    cmd.Parameters.AddWithValue("@CODE", Split(datasettex, "<CODE>")(1))
                    dr = cmd.ExecuteReader()
                    ' Any returned row marks the code as taken; the row contents are not read.
                    While dr.Read
                        varmi = 1
                    End While
                    dr.Close()
                    ' Clearing the parameters here lets the same command run the insert template
                    ' later without stale bindings.
                    cmd.Parameters.Clear()
                    ' A duplicate code returns an error message and skips both the insert and the
                    ' update.
                    If varmi = 1 Then
                        kayitsonuc = kayitsonuc & "<err>" & Split(datasettex, "<CODE>")(1) & " Kodlu Cari Kart Zaten Kayıtlı" & "<err>"
                        GoTo cikis
                    End If
                End If
                ' Builds a dd.MM.yyyy string for the template; for example, day 5 and month 3 give
                ' "05.03." followed by the year.
                gun = Format(Now.Day, "00")
                ay = Format(Now.Month, "00")
                tarih = gun & "." & ay & "." & Now.Year

                If Split(datasettex, "<LOGICALREF>")(1) = "" Then
                    Try
                        ' The template comes from the project resources and is filled by plain
                        ' text replacement. Each placeholder includes its angle brackets, so
                        ' `<CODE>` never matches inside `<TAXOFFCODE>`, and `<PROFILEID>` never
                        ' matches inside `<PROFILEIDDESP>`.
                        Dim enyenikayit As String = My.Resources.carikart
                        enyenikayit = Replace(enyenikayit, "<VERITABANI>", sqllogodatabase)
                        enyenikayit = Replace(enyenikayit, "<FIRMADONEM>", sqlfirmali)
                        enyenikayit = Replace(enyenikayit, "<CODE>", SqlTirnak(Split(datasettex, "<CODE>")(1)))
                        enyenikayit = Replace(enyenikayit, "<DEFINITION_>", SqlTirnak(Split(datasettex, "<DEFINITION_>")(1)))
                        enyenikayit = Replace(enyenikayit, "<DEFINITION2>", SqlTirnak(Split(datasettex, "<DEFINITION2>")(1)))
                        enyenikayit = Replace(enyenikayit, "<ADDR1>", SqlTirnak(Split(datasettex, "<ADDR1>")(1)))
                        enyenikayit = Replace(enyenikayit, "<ADDR2>", "")
                        enyenikayit = Replace(enyenikayit, "<CITY>", SqlTirnak(Split(datasettex, "<CITY>")(1)))
                        enyenikayit = Replace(enyenikayit, "<COUNTRY>", "TÜRKİYE")
                        enyenikayit = Replace(enyenikayit, "<COUNTRYCODE>", "TR")
                        enyenikayit = Replace(enyenikayit, "<POSTCODE>", SqlTirnak(Split(datasettex, "<POSTCODE>")(1)))
                        enyenikayit = Replace(enyenikayit, "<TELNRS1>", SqlTirnak(Split(datasettex, "<TELNRS1>")(1)))
                        enyenikayit = Replace(enyenikayit, "<TELNRS2>", "")
                        enyenikayit = Replace(enyenikayit, "<TAXNR>", SqlTirnak(Split(datasettex, "<TAXNR>")(1)))
                        enyenikayit = Replace(enyenikayit, "<TAXOFFICE>", SqlTirnak(Split(datasettex, "<TAXOFFICE>")(1)))
                        enyenikayit = Replace(enyenikayit, "<INCHARGE>", SqlTirnak(Split(datasettex, "<INCHARGE>")(1)))
                        enyenikayit = Replace(enyenikayit, "<EMAILADDR>", SqlTirnak(Split(datasettex, "<EMAILADDR>")(1)))
                        enyenikayit = Replace(enyenikayit, "<WEBADDR>", "")
                        enyenikayit = Replace(enyenikayit, "<USERNO>", "1")

                        enyenikayit = Replace(enyenikayit, "<TARIH>", tarih)
                        ' Hour, minute and second are inserted without zero padding; for example,
                        ' 9:05:07 becomes 9, 5 and 7.
                        enyenikayit = Replace(enyenikayit, "<SAAT>", Now.Hour)
                        enyenikayit = Replace(enyenikayit, "<DAKIKA>", Now.Minute)
                        enyenikayit = Replace(enyenikayit, "<SANIYE>", Now.Second)

                        enyenikayit = Replace(enyenikayit, "<TAXOFFCODE>", SqlTirnak(Split(datasettex, "<TAXOFFCODE>")(1)))
                        enyenikayit = Replace(enyenikayit, "<TOWN>", SqlTirnak(Split(datasettex, "<TOWN>")(1)))
                        enyenikayit = Replace(enyenikayit, "<TCKNO>", SqlTirnak(Split(datasettex, "<TCKNO>")(1)))
                        enyenikayit = Replace(enyenikayit, "<GUID>", "")
                        enyenikayit = Replace(enyenikayit, "<NAME>", SqlTirnak(Split(datasettex, "<NAME>")(1)))
                        enyenikayit = Replace(enyenikayit, "<SURNAME>", SqlTirnak(Split(datasettex, "<SURNAME>")(1)))
                        ' A non-empty `TCKNO` forces `ISPERSCOMP` to 1; otherwise the value sent
                        ' for `ISPERSCOMP` is used.
                        If Split(datasettex, "<TCKNO>")(1) <> "" Then
                            enyenikayit = Replace(enyenikayit, "<ISPERSCOMP>", "1")
                        Else
                            enyenikayit = Replace(enyenikayit, "<ISPERSCOMP>", SqlTirnak(Split(datasettex, "<ISPERSCOMP>")(1)))
                        End If
                        enyenikayit = Replace(enyenikayit, "<ISPERSCOMP>", SqlTirnak(Split(datasettex, "<ISPERSCOMP>")(1)))

                        enyenikayit = Replace(enyenikayit, "<SPECODE>", SqlTirnak(Split(datasettex, "<SPECODE>")(1)))
                        enyenikayit = Replace(enyenikayit, "<SPECODE2>", SqlTirnak(Split(datasettex, "<SPECODE2>")(1)))
                        enyenikayit = Replace(enyenikayit, "<SPECODE3>", SqlTirnak(Split(datasettex, "<SPECODE3>")(1)))
                        enyenikayit = Replace(enyenikayit, "<SPECODE4>", SqlTirnak(Split(datasettex, "<SPECODE4>")(1)))
                        enyenikayit = Replace(enyenikayit, "<SPECODE5>", SqlTirnak(Split(datasettex, "<SPECODE5>")(1)))

                        enyenikayit = Replace(enyenikayit, "<CYPHCODE>", SqlTirnak(Split(datasettex, "<CYPHCODE>")(1)))

                        ' The electronic-document placeholders are filled only when `ISGIBUSER` is
                        ' exactly "1" and the matching alias is non-empty. The unconditional
                        ' replacements after this block then set every placeholder still left to 0
                        ' or empty, so this block must run first.
                        If Split(datasettex, "<ISGIBUSER>")(1) = "1" Then
                            If Split(datasettex, "<EINVOICEPKALIAS>")(1) <> "" Then
                                enyenikayit = Replace(enyenikayit, "<ACCEPTEINV>", "1")
                                enyenikayit = Replace(enyenikayit, "<PROFILEID>", "2")
                                enyenikayit = Replace(enyenikayit, "<POSTLABELCODE>", SqlTirnak(Split(datasettex, "<EINVOICEPKALIAS>")(1)))
                                enyenikayit = Replace(enyenikayit, "<SENDERLABELCODE>", SqlTirnak(Split(datasettex, "<EINVOICEGBALIAS>")(1)))
                            End If
                            If Split(datasettex, "<EDESPATCHPKALIAS>")(1) <> "" Then
                                enyenikayit = Replace(enyenikayit, "<ACCEPTEDESP>", "1")
                                enyenikayit = Replace(enyenikayit, "<PROFILEIDDESP>", "0")
                                enyenikayit = Replace(enyenikayit, "<POSTLABELCODEDESP>", SqlTirnak(Split(datasettex, "<EDESPATCHPKALIAS>")(1)))
                                enyenikayit = Replace(enyenikayit, "<SENDERLABELCODEDESP>", SqlTirnak(Split(datasettex, "<EDESPATCHGBALIAS>")(1)))
                            End If
                        End If
                        enyenikayit = Replace(enyenikayit, "<ACCEPTEINV>", "0")
                        enyenikayit = Replace(enyenikayit, "<PROFILEID>", "0")
                        enyenikayit = Replace(enyenikayit, "<POSTLABELCODE>", "")
                        enyenikayit = Replace(enyenikayit, "<SENDERLABELCODE>", "")
                        enyenikayit = Replace(enyenikayit, "<ACCEPTEDESP>", "0")
                        enyenikayit = Replace(enyenikayit, "<PROFILEIDDESP>", "0")
                        enyenikayit = Replace(enyenikayit, "<POSTLABELCODEDESP>", "")
                        enyenikayit = Replace(enyenikayit, "<SENDERLABELCODEDESP>", "")

                        ' The command still carries the connection assigned during the duplicate
                        ' check and has no parameters. All values are therefore embedded as
                        ' literal text in the template.
                        cmd.CommandText = enyenikayit
                        Try
                            ' Closes the reader from the duplicate check if it is still open; any
                            ' error from a reader that is already closed is ignored.
                            dr.Close()
                        Catch
                        End Try
                        Dim kayitid As String = ""
                        Try
                            ' The template must return a column named `SCOPE_ID_COLUMN`. The value
                            ' from the last row read becomes the result, and no rows leave an
                            ' empty result.
                            dr = cmd.ExecuteReader()
                            While dr.Read
                                kayitid = dr.Item("SCOPE_ID_COLUMN")
                            End While
                            dr.Close()
                            kayitsonuc = kayitid
                        Catch
                            logkayit("CariKartKayıt: " & Err.Description)
                            kayitsonuc = kayitsonuc & "<err>" & Err.Description & "<err>"
                            GoTo cikis
                        End Try


                    Catch
                        logkayit("CariKartKayıt: " & Err.Description)
                        kayitsonuc = kayitsonuc & "<err>" & Err.Description & "<err>"
                        GoTo cikis
                    End Try
                End If
                ' The update path is parameterized, so its values are bound as they arrive without
                ' quote doubling. Its electronic-document defaults follow the same rules as the
                ' insert template.
                If Split(datasettex, "<LOGICALREF>")(1) <> "" Then
                    Dim ACCEPTEINV As String = "0"
                    Dim PROFILEID As String = "0"
                    Dim POSTLABELCODE As String = ""
                    Dim SENDERLABELCODE As String = ""

                    Dim ACCEPTEDESP As String = "0"
                    Dim PROFILEIDDESP As String = "0"
                    Dim POSTLABELCODEDESP As String = ""
                    Dim SENDERLABELCODEDESP As String = ""

                    ' Same conditions as the insert path: both flags stay at 0 and the aliases
                    ' stay empty unless `ISGIBUSER` is "1" and the alias is present.
                    If Split(datasettex, "<ISGIBUSER>")(1) = "1" Then
                        If Split(datasettex, "<EINVOICEPKALIAS>")(1) <> "" Then
                            ACCEPTEINV = "1"
                            PROFILEID = "2"
                            POSTLABELCODE = Split(datasettex, "<EINVOICEPKALIAS>")(1)
                            SENDERLABELCODE = Split(datasettex, "<EINVOICEGBALIAS>")(1)
                        End If
                        If Split(datasettex, "<EDESPATCHPKALIAS>")(1) <> "" Then
                            ACCEPTEDESP = "1"
                            PROFILEIDDESP = "0"
                            POSTLABELCODEDESP = Split(datasettex, "<EDESPATCHPKALIAS>")(1)
                            SENDERLABELCODEDESP = Split(datasettex, "<EDESPATCHGBALIAS>")(1)
                        End If
                    End If

                    Try
                        cmd.Connection = cn
                        ' Clears any bindings left from an earlier step before this command's
                        ' parameters are added.
                        cmd.Parameters.Clear()
                        cmd.CommandText = "UPDATE " & sqllogodatabase & ".." & sqlfirmali & "_CLCARD SET 
                    CODE=@CODE,
                    DEFINITION_=@DEFINITION_,
                    DEFINITION2=@DEFINITION2,
                    ADDR1=@ADDR1,
                    CITY=@CITY,
                    POSTCODE=@POSTCODE,
                    TELNRS1=@TELNRS1,
                    TAXNR=@TAXNR,
                    TAXOFFICE=@TAXOFFICE,
                    INCHARGE=@INCHARGE,
                    TAXOFFCODE=@TAXOFFCODE,
                    TOWN=@TOWN,
                    TCKNO=@TCKNO,
                    NAME=@NAME,
                    SURNAME=@SURNAME,
                    ISPERSCOMP=@ISPERSCOMP,
                    EMAILADDR=@EMAILADDR,
                    SPECODE=@SPECODE,
                    SPECODE2=@SPECODE2,
                    SPECODE3=@SPECODE3,
                    SPECODE4=@SPECODE4,
                    SPECODE5=@SPECODE5,
                    CYPHCODE=@CYPHCODE,
                    ACCEPTEINV=@ACCEPTEINV,
                    PROFILEID=@PROFILEID,
                    POSTLABELCODE=@POSTLABELCODE,
                    SENDERLABELCODE=@SENDERLABELCODE,
                    ACCEPTEDESP=@ACCEPTEDESP,
                    PROFILEIDDESP=@PROFILEIDDESP,
                    POSTLABELCODEDESP=@POSTLABELCODEDESP,
                    SENDERLABELCODEDESP=@SENDERLABELCODEDESP
                    Where LOGICALREF=@LOGICALREF"
                        cmd.Parameters.AddWithValue("@CODE", Split(datasettex, "<CODE>")(1))
                        cmd.Parameters.AddWithValue("@DEFINITION_", Split(datasettex, "<DEFINITION_>")(1))
                        cmd.Parameters.AddWithValue("@DEFINITION2", Split(datasettex, "<DEFINITION2>")(1))
                        cmd.Parameters.AddWithValue("@ADDR1", Split(datasettex, "<ADDR1>")(1))
                        cmd.Parameters.AddWithValue("@CITY", Split(datasettex, "<CITY>")(1))
                        cmd.Parameters.AddWithValue("@POSTCODE", Split(datasettex, "<POSTCODE>")(1))
                        cmd.Parameters.AddWithValue("@TELNRS1", Split(datasettex, "<TELNRS1>")(1))
                        cmd.Parameters.AddWithValue("@TAXNR", Split(datasettex, "<TAXNR>")(1))
                        cmd.Parameters.AddWithValue("@TAXOFFICE", Split(datasettex, "<TAXOFFICE>")(1))
                        cmd.Parameters.AddWithValue("@INCHARGE", Split(datasettex, "<INCHARGE>")(1))
                        cmd.Parameters.AddWithValue("@TAXOFFCODE", Split(datasettex, "<TAXOFFCODE>")(1))
                        cmd.Parameters.AddWithValue("@TOWN", Split(datasettex, "<TOWN>")(1))
                        cmd.Parameters.AddWithValue("@TCKNO", Split(datasettex, "<TCKNO>")(1))
                        cmd.Parameters.AddWithValue("@NAME", Split(datasettex, "<NAME>")(1))
                        cmd.Parameters.AddWithValue("@SURNAME", Split(datasettex, "<SURNAME>")(1))
                        cmd.Parameters.AddWithValue("@ISPERSCOMP", Split(datasettex, "<ISPERSCOMP>")(1))
                        cmd.Parameters.AddWithValue("@EMAILADDR", Split(datasettex, "<EMAILADDR>")(1))
                        cmd.Parameters.AddWithValue("@SPECODE", Split(datasettex, "<SPECODE>")(1))
                        cmd.Parameters.AddWithValue("@SPECODE2", Split(datasettex, "<SPECODE2>")(1))
                        cmd.Parameters.AddWithValue("@SPECODE3", Split(datasettex, "<SPECODE3>")(1))
                        cmd.Parameters.AddWithValue("@SPECODE4", Split(datasettex, "<SPECODE4>")(1))
                        cmd.Parameters.AddWithValue("@SPECODE5", Split(datasettex, "<SPECODE5>")(1))
                        cmd.Parameters.AddWithValue("@CYPHCODE", Split(datasettex, "<CYPHCODE>")(1))
                        cmd.Parameters.AddWithValue("@ACCEPTEINV", ACCEPTEINV)
                        cmd.Parameters.AddWithValue("@PROFILEID", PROFILEID)
                        cmd.Parameters.AddWithValue("@POSTLABELCODE", POSTLABELCODE)
                        cmd.Parameters.AddWithValue("@SENDERLABELCODE", SENDERLABELCODE)
                        cmd.Parameters.AddWithValue("@ACCEPTEDESP", ACCEPTEDESP)
                        cmd.Parameters.AddWithValue("@PROFILEIDDESP", PROFILEIDDESP)
                        cmd.Parameters.AddWithValue("@POSTLABELCODEDESP", POSTLABELCODEDESP)
                        cmd.Parameters.AddWithValue("@SENDERLABELCODEDESP", SENDERLABELCODEDESP)
                        ' `LOGICALREF` is bound as the text received; the row to change is matched
                        ' only by this value.
                        cmd.Parameters.AddWithValue("@LOGICALREF", Split(datasettex, "<LOGICALREF>")(1))
                        cmd.ExecuteNonQuery()
                        ' On success the result is the reference sent in; zero matched rows still
                        ' count as success.
                        kayitsonuc = Split(datasettex, "<LOGICALREF>")(1)
                    Catch
                        logkayit("CariKartKayıt: " & Err.Description)
                        kayitsonuc = kayitsonuc & "<err>" & Err.Description & "<err>"
                        GoTo cikis
                    End Try
                End If

            Else
                ' Reaching here leaves the result empty, which encodes to an empty string.
                logkayit("CariKartKayıt Sql Connection State: " & cn.State)
            End If
        Catch
            ' Unlike the inner handlers, this one logs the stack trace while still returning the
            ' description between `<err>` markers.
            logkayit("CariKartKayıt: " & Err.GetException.StackTrace)
            kayitsonuc = kayitsonuc & "<err>" & Err.Description & "<err>"
        End Try
' Every path ends here: the connection is closed whatever its state, and the result is encoded.
cikis:
        Try
            cn.Close()
        Catch
        End Try
        Dim cevap As String = ""
        Try
            ' The result is returned as Base64 of its UTF-8 bytes; for example, "42" becomes
            ' "NDI=".
            cevap = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(kayitsonuc))
        Catch
        End Try
        Return cevap
    End Function
    ''' <summary>
    ''' Appends each entry after a newline to a log file in the application root, so the file begins
    ''' with a blank line. Write failures are ignored.
    ''' </summary>
    Sub logkayit(ByVal log As String)
        Try
            System.IO.File.AppendAllText(System.Web.HttpContext.Current.Server.MapPath("~") & "\CariKartKayıt_log.txt", Environment.NewLine & log)
        Catch
        End Try
    End Sub
End Class
