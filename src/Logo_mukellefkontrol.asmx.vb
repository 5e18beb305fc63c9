Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.IO
Imports Newtonsoft
Imports Newtonsoft.Json
Imports System.Text
Imports System.Runtime.InteropServices


Public Class Logo_mukellefkontrol
    Implements IDisposable


    ''' <summary>
    ''' Same INI reader as in CariKartListele: GetPrivateProfileString with an empty default and a
    ''' 1024-character buffer, returning "" on any exception.
    ''' </summary>
    Public Shared Function ReadINI(ByVal iSection As String,
    ByVal iKeyName As String, ByVal iFileName As String)
        Try
            Dim sb As New Text.StringBuilder(1024)
            Dim s As Integer
            s = GetPrivateProfileString(iSection, iKeyName, "",
            sb, sb.Capacity, iFileName)
            Return sb.ToString()
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Shared Sub WriteINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iNewString As String, ByVal iFileName As String)
        Try
            Dim pachange As String
            pachange = WritePrivateProfileString(iSection, iKeyName, iNewString, iFileName)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Checks a tax number with the PostBox service. When the service reports ISGIBUSER as 1, it
    ''' writes the returned aliases and flags to the matching _CLCARD row and its CARI row. Every
    ''' exit but the empty-VKN one returns the collected tag text as Base64 of its UTF-8 bytes.
    ''' </summary>
    <WebMethod()>
    Public Function elogomukellef(ByVal VKN As String) As String

        Dim donus As String
        donus = ""

        ' This early exit returns plain text, not Base64. Like every tag this method builds, the
        ' closing tag repeats the opening one.
        If VKN = "" Then
            Return "<err>Vergi Kimlik No Gerekli<err>"
        End If

        Dim efatura As String
        Dim efatura_gelenkutusu As String
        Dim postkutusu As String
        Dim efaturapostetiketi As String
        Dim eirsaliye As String
        Dim eirsaliyepostetiketi As String

        efatura = ""
        efatura_gelenkutusu = ""
        postkutusu = ""
        efaturapostetiketi = ""
        eirsaliye = ""
        eirsaliyepostetiketi = ""

        Try

            ' ServicePointManager is process-wide, so this affects every later outgoing connection
            ' in the application.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12 Or System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls

            ' VB sizes arrays by upper bound, so args has four slots; only the first is filled,
            ' with "VKN=" followed by the input.
            Dim args(3) As String
            args(0) = "VKN=" & VKN

            Dim result As New logowcf.eFaturaWebServiceResultType
            Dim postbox = New logowcf.PostBoxServiceClient("PostBoxServiceEndpoint")
            Dim sessionid As String = ""

            ' The same postbox client performs Login and later GetValidateGIBUser, with sessionid
            ' passed to both.
            Dim loginpostboxService = New logowcf.PostBoxServiceClient("Login")
            Dim userDetail = New logowcf.LoginType
            userDetail.userName = "YOUR_USERNAME"
            userDetail.passWord = "YOUR_PASSWORD"
            Dim login As Boolean = postbox.Login(userDetail, sessionid)
            loginpostboxService.Close()

            ' A failed login records an error tag, closes the client and jumps to DEVAM. This
            ' skips parsing, the Split step and all database work.
            If Not login Then
                donus &= "<err>Login Failed<err>"
                postbox.Close()
                GoTo DEVAM
            End If

            result = postbox.GetValidateGIBUser(sessionid, args)

            ' Each line is matched on its KEY= text anywhere in the line. The value is the trimmed
            ' line minus the key, wrapped in the same tag on both sides. Example: "ISGIBUSER=1"
            ' adds <ISGIBUSER>1<ISGIBUSER>. A key seen on two lines is appended twice.
            For Each line As String In result.outputList
                If line.IndexOf("LOGINFLAG=") > -1 Then
                    donus &= "<LOGINFLAG>" & line.Trim.Replace("LOGINFLAG=", "") & "<LOGINFLAG>"
                End If

                If line.IndexOf("ISGIBUSER=") > -1 Then
                    donus &= "<ISGIBUSER>" & line.Trim.Replace("ISGIBUSER=", "") & "<ISGIBUSER>"
                End If
                If line.IndexOf("EINVOICEPKALIAS=") > -1 Then
                    donus &= "<EINVOICEPKALIAS>" & line.Trim.Replace("EINVOICEPKALIAS=", "") & "<EINVOICEPKALIAS>"
                End If
                If line.IndexOf("EINVOICEGBALIAS=") > -1 Then
                    donus &= "<EINVOICEGBALIAS>" & line.Trim.Replace("EINVOICEGBALIAS=", "") & "<EINVOICEGBALIAS>"
                End If
                If line.IndexOf("EDESPATCHPKALIAS=") > -1 Then
                    donus &= "<EDESPATCHPKALIAS>" & line.Trim.Replace("EDESPATCHPKALIAS=", "") & "<EDESPATCHPKALIAS>"
                End If
                If line.IndexOf("EDESPATCHGBALIAS=") > -1 Then
                    donus &= "<EDESPATCHGBALIAS>" & line.Trim.Replace("EDESPATCHGBALIAS=", "") & "<EDESPATCHGBALIAS>"
                End If


            Next
            postbox.Close()
        Catch
            logkayit("GetValidateGIBUser: " & Err.Description)
            donus &= "<err>" & Err.Description & "<err>"

        End Try


        ' Identical opening and closing tags make element 1 of each Split the value. For example,
        ' "<ISGIBUSER>1<ISGIBUSER>..." split on "<ISGIBUSER>" gives "", "1" and the rest, so
        ' efatura is "1". A missing tag yields a one-element array and index 1 throws, ending the
        ' step. Values assigned earlier keep their text and later ones stay "", so an absent
        ' ISGIBUSER skips all database work.
        Try
            efatura = Split(donus, "<ISGIBUSER>")(1)
            postkutusu = Split(donus, "<EINVOICEPKALIAS>")(1)
            efaturapostetiketi = Split(donus, "<EINVOICEGBALIAS>")(1)

            eirsaliye = Split(donus, "<EDESPATCHPKALIAS>")(1)
            eirsaliyepostetiketi = Split(donus, "<EDESPATCHGBALIAS>")(1)

        Catch
            logkayit("Split: " & Err.Description)
        End Try

        Dim sqlobj As New SqlConnection
        Dim sqlsorgu As New SqlCommand

        ' setting.ini is re-read on each call; the connection values and the logodatabase,
        ' sorgufirmali and database names drive the statements below.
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

        Dim ref As Integer = 0
        Dim ACCEPTEINV As String = ""
        Dim PROFILEID As String = ""
        Dim ACCEPTEDESP As String = ""
        Dim PROFILEIDDESP As String = ""
        Dim POSTLABELCODE As String = ""
        Dim SENDERLABELCODE As String = ""
        Dim POSTLABELCODEDESP As String = ""
        Dim SENDERLABELCODEDESP As String = ""

        If efatura = "1" Then

            Try
                sqlobj.ConnectionString = "Server=" & server & ";User ID=" & user & ";Password=" & password
                sqlobj.Open()
                If sqlobj.State = ConnectionState.Open Then
                    sqlsorgu.Connection = sqlobj
                    ' Set DateFormat is a session setting, so it carries over to the later
                    ' statements on this open connection.
                    sqlsorgu.CommandText = "Set DateFormat dmy"
                    sqlsorgu.ExecuteNonQuery()

                    sqlsorgu.Connection = sqlobj
                    ' The card is matched by TCKNO or TAXNR against the one @VKN parameter.
                    ' Clearing the parameters first matters because sqlsorgu is reused for every
                    ' statement.
                    sqlsorgu.CommandText = "SELECT LOGICALREF,
                                              ACCEPTEINV,PROFILEID,
                                              ACCEPTEDESP,PROFILEIDDESP,
                                              POSTLABELCODE,SENDERLABELCODE,
                                              POSTLABELCODEDESP,SENDERLABELCODEDESP
                                    FROM " & logodatabase & ".." & sorgufirmali & "_CLCARD WHERE TCKNO=@VKN OR TAXNR=@VKN
                                       ;"
                    sqlsorgu.Parameters.Clear()
                    sqlsorgu.Parameters.AddWithValue("@VKN", VKN)

                    Dim rsLogo As SqlDataReader

                    rsLogo = sqlsorgu.ExecuteReader
                    ' If several cards match, each row overwrites the variables, so the last row
                    ' read decides ref and the flags. With no match, ref stays 0 and both updates
                    ' are skipped.
                    While rsLogo.Read

                        ref = rsLogo.Item("LOGICALREF").ToString
                        ACCEPTEINV = rsLogo.Item("ACCEPTEINV").ToString
                        PROFILEID = rsLogo.Item("PROFILEID").ToString
                        ACCEPTEDESP = rsLogo.Item("ACCEPTEDESP").ToString
                        PROFILEIDDESP = rsLogo.Item("PROFILEIDDESP").ToString
                        POSTLABELCODE = rsLogo.Item("POSTLABELCODE").ToString
                        SENDERLABELCODE = rsLogo.Item("SENDERLABELCODE").ToString
                        POSTLABELCODEDESP = rsLogo.Item("POSTLABELCODEDESP").ToString
                        SENDERLABELCODEDESP = rsLogo.Item("SENDERLABELCODEDESP").ToString

                    End While
                    rsLogo.Close()


                    If ref > 0 Then

                        ' The comparison converts the stored text to a number, so "0" matches and
                        ' a card already at 1 is left alone. POSTLABELCODE takes EINVOICEPKALIAS
                        ' and SENDERLABELCODE takes EINVOICEGBALIAS.
                        If ACCEPTEINV = 0 Then
                            sqlsorgu.Connection = sqlobj
                            sqlsorgu.CommandText = "UPDATE " & logodatabase & ".." & sorgufirmali & "_CLCARD 
                                                SET ACCEPTEINV=1,PROFILEID=2,
                                                POSTLABELCODE=@POSTLABELCODE,
                                                SENDERLABELCODE=@SENDERLABELCODE 
                                                WHERE LOGICALREF='" & ref & "'
                                       ;"
                            sqlsorgu.Parameters.Clear()
                            sqlsorgu.Parameters.AddWithValue("@POSTLABELCODE", postkutusu)
                            sqlsorgu.Parameters.AddWithValue("@SENDERLABELCODE", efaturapostetiketi)
                            sqlsorgu.ExecuteNonQuery()


                            ' The same flags are mirrored into CARI of the configured database,
                            ' keyed by REF equal to the card's LOGICALREF. The earlier parameters
                            ' stay attached, but this text uses none of them.
                            sqlsorgu.CommandText = "UPDATE " & database & "..CARI SET ACCEPTEINV=1,PROFILEID=2 WHERE REF='" & ref & "';"
                            sqlsorgu.ExecuteNonQuery()
                        End If

                        ' This update depends only on a non-empty EDESPATCHPKALIAS, not on
                        ' ACCEPTEINV or the stored ACCEPTEDESP, so it rewrites the despatch flags
                        ' on each such call. POSTLABELCODEDESP takes EDESPATCHPKALIAS and
                        ' SENDERLABELCODEDESP takes EDESPATCHGBALIAS.
                        If Not eirsaliye = "" Then
                            sqlsorgu.Connection = sqlobj
                            sqlsorgu.CommandText = "UPDATE " & logodatabase & ".." & sorgufirmali & "_CLCARD 
                                                SET ACCEPTEDESP=1,PROFILEIDDESP=1,
                                                POSTLABELCODEDESP=@POSTLABELCODEDESP,
                                                SENDERLABELCODEDESP=@SENDERLABELCODEDESP 
                                                WHERE LOGICALREF='" & ref & "'
                                       ;"
                            sqlsorgu.Parameters.Clear()
                            sqlsorgu.Parameters.AddWithValue("@POSTLABELCODEDESP", eirsaliye)
                            sqlsorgu.Parameters.AddWithValue("@SENDERLABELCODEDESP", eirsaliyepostetiketi)
                            sqlsorgu.ExecuteNonQuery()
                        End If

                    End If
                Else
                    logkayit("elogomukellef Sql Connection State: " & sqlobj.State)
                End If


            Catch
                ' Database errors are only logged; donus is not changed, so the caller gets the
                ' service tags with no sign of the failure.
                logkayit("elogomukellef Sql Connection: " & Err.Description)
            End Try

            Try
                ' Close stays inside the efatura branch because only that branch opens the
                ' connection.
                sqlobj.Close()
            Catch
            End Try
        End If

' Reached in order and from the failed-login jump; donus, error tags included, is returned as
' Base64 of its UTF-8 bytes.
DEVAM:

        Dim returnstring As String = ""
        Try
            returnstring = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(donus))
        Catch
        End Try
        Return returnstring


    End Function

    ''' <summary>
    ''' Appends each entry on a new line to mukellefkontrol_log.txt in the application root; write
    ''' errors are swallowed.
    ''' </summary>
    Public Sub logkayit(log As String)
        Try
            File.AppendAllText(HttpContext.Current.Server.MapPath("~") & "\mukellefkontrol_log.txt", Environment.NewLine & log)
        Catch
        End Try
    End Sub


#Region "IDisposable Support"
    Private disposedValue As Boolean ' IDisposable'ın fazladan çağrıları bulmak için

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Bu kod doğru Dispose desen uygulamak için eklendi.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Bu kod değiştirmeyin. Yukarıdaki Dispose(disposing As Boolean) içine erişimi için temizleyin kodu bu kodu'.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


End Class
