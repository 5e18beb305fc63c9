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


Public Class CariKartListele
    Implements IDisposable



    ''' <summary>
    ''' Reads one key from an INI file through the Windows GetPrivateProfileString call with an
    ''' empty default, so a missing section or key yields "". The 1024-character buffer caps the
    ''' value length, and any exception also returns "".
    ''' </summary>
    Public Shared Function ReadINI(ByVal iSection As String,
    ByVal iKeyName As String, ByVal iFileName As String)
        Try
            Dim sb As New Text.StringBuilder(1024)
            Dim s As Integer
            s = GetPrivateProfileString(iSection, iKeyName, "", sb, sb.Capacity, iFileName)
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
    ''' Runs a query over the configured _CLCARD table and returns the DataSet XML as Base64 of its
    ''' UTF-8 bytes. The where argument is appended verbatim after the FROM clause, so the caller
    ''' supplies the whole WHERE and any ORDER BY text. An empty value returns up to 100 rows
    ''' unfiltered.
    ''' </summary>
    <WebMethod()>
    Public Function CariListesi(ByVal where As String) As String

        Dim sqlobj As New SqlConnection
        Dim sqlsorgu As New SqlCommand
        Dim dr As SqlDataReader
        Dim xml As String = ""
        Dim ds As New DataSet

        ' Every value comes from setting.ini in the application root and is re-read on each call,
        ' so edits take effect on the next request.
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

        Try

            ' No database is named here; the query reaches its tables through logodatabase..table
            ' names built from the settings.
            sqlobj.ConnectionString = "Server=" & server & ";User ID=" & user & ";Password=" & password
            sqlobj.Open()
            If sqlobj.State = ConnectionState.Open Then
                sqlsorgu.Connection = sqlobj
                ' TLBAKIYE and DOVBAKIYE apply one rule to the card's _GNTOTCL rows with TOTTYP 1
                ' and 2. Each shows the larger of the debit and credit sums minus the smaller, as
                ' money text tagged (B) when debit is larger or (A) when credit is larger, else
                ' '0'. Example: debit 150 and credit 100 give '50.00 (B)'. A card without totals
                ' rows gives NULL, which ISNULL turns into '0'.
                sqlsorgu.CommandText = "Set DateFormat dmy; 
                                SELECT TOP 100 CL.*, 
                                TLBAKIYE=ISNULL((SELECT CASE when  SUM (GNCLTOT.DEBIT) > SUM (GNCLTOT.CREDIT) THEN CONVERT(VARCHAR(20),CONVERT(MONEY,SUM(GNCLTOT.DEBIT) - SUM(GNCLTOT.CREDIT))) + ' (B)' when  SUM (GNCLTOT.DEBIT) < SUM (GNCLTOT.CREDIT) THEN CONVERT(VARCHAR(20),CONVERT(MONEY,SUM (GNCLTOT.CREDIT) - SUM (GNCLTOT.DEBIT))) + ' (A)'  ELSE '0' END FROM " & logodatabase & ".." & sorgufirmalidonemliwiev & "_GNTOTCL GNCLTOT WITH(NOLOCK) WHERE (GNCLTOT.CARDREF =CL.LOGICALREF) AND (GNCLTOT.TOTTYP = 1) GROUP BY  GNCLTOT.CARDREF, GNCLTOT.TOTTYP),'0'),
                                DOVBAKIYE=ISNULL((SELECT CASE when  SUM (GNCLTOT.DEBIT) > SUM (GNCLTOT.CREDIT) THEN CONVERT(VARCHAR(20),CONVERT(MONEY,SUM (GNCLTOT.DEBIT) - SUM (GNCLTOT.CREDIT))) +' (B)' when  SUM (GNCLTOT.DEBIT) < SUM (GNCLTOT.CREDIT) THEN CONVERT(VARCHAR(20),CONVERT(MONEY,SUM (GNCLTOT.CREDIT) - SUM (GNCLTOT.DEBIT))) + ' (A)' ELSE '0' END FROM " & logodatabase & ".." & sorgufirmalidonemliwiev & "_GNTOTCL GNCLTOT WITH(NOLOCK) WHERE (GNCLTOT.CARDREF =CL.LOGICALREF) AND (GNCLTOT.TOTTYP = 2) GROUP BY  GNCLTOT.CARDREF, GNCLTOT.TOTTYP),'0')  
                                FROM " & logodatabase & ".." & sorgufirmali & "_CLCARD CL " & where

                Dim da As SqlDataAdapter
                da = New SqlDataAdapter(sqlsorgu.CommandText, sqlobj)
                ' Mapping the default table name to DATA makes each row a DATA element in the
                ' GetXml output.
                da.TableMappings.Add("Table", "DATA")

                da.Fill(ds)
                da.Dispose()
                xml = ds.GetXml
            Else
                logkayit("CariKartListele Sql Connection State: " & sqlobj.State)
            End If


        Catch
            ' xml is set only after Fill succeeds, so on failure the result holds just this err
            ' element. Escape keeps characters such as < and & in the message from breaking the
            ' markup.
            logkayit("CariKartListele: " & Err.GetException.StackTrace)
            xml &= "<err>" & System.Security.SecurityElement.Escape(Err.Description) & "</err>"
        End Try

        ' Close sits in its own Try so it runs after success and failure alike.
        Try
            sqlobj.Close()
        Catch
        End Try
        Dim returnstring As String = ""
        Try
            returnstring = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(xml))
        Catch
        End Try
        Return returnstring
    End Function

    ''' <summary>
    ''' Appends each entry on a new line to CariKartListele_log.txt in the application root; write
    ''' errors are swallowed.
    ''' </summary>
    Public Sub logkayit(log As String)
        Try
            File.AppendAllText(HttpContext.Current.Server.MapPath("~") & "\CariKartListele_log.txt", Environment.NewLine & log)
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
