' Test data: SQL run through the SQL Server stand-in, as the application's own connections do, and the
' RPOS and Logo databases that the tests share, made through the setup page.
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO

Public Class Veri

    Public Shared ReadOnly Sunucu As String = Uygulama.AyarOku("SQL", "server")
    Public Shared ReadOnly Kullanici As String = Uygulama.AyarOku("SQL", "user")
    Public Shared ReadOnly Sifre As String = Uygulama.AyarOku("SQL", "password")

    Private Shared Function Baglanti(database As String) As SqlConnection
        Dim b As New SqlConnection($"Server={Sunucu};Database={database};User ID={Kullanici};Password={Sifre};Pooling=false")
        b.Open()
        Return b
    End Function

    Private Shared Function Komut(b As SqlConnection, sql As String, degerler() As Object) As SqlCommand
        Dim k As New SqlCommand(sql, b)
        For i = 0 To degerler.Length - 1
            k.Parameters.AddWithValue("@p" & i, If(degerler(i), DBNull.Value))
        Next
        Return k
    End Function

    Public Shared Function Calistir(database As String, sql As String, ParamArray degerler() As Object) As Integer
        Using b = Baglanti(database), k = Komut(b, sql, degerler)
            Return k.ExecuteNonQuery()
        End Using
    End Function

    Public Shared Function Tablo(database As String, sql As String, ParamArray degerler() As Object) As DataTable
        Using b = Baglanti(database), k = Komut(b, sql, degerler)
            Dim dt As New DataTable()
            Using a As New SqlDataAdapter(k)
                a.Fill(dt)
            End Using
            Return dt
        End Using
    End Function

    Public Shared Function Deger(database As String, sql As String, ParamArray degerler() As Object) As Object
        Dim dt = Tablo(database, sql, degerler)
        Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0)(0))
    End Function

    ''' <summary>A new Logo database from stubs/logo/logo.sql, named ad.</summary>
    Public Shared Sub LogoOlustur(ad As String)
        Calistir("master", "CREATE DATABASE [" & ad & "]")
        Dim betik = File.ReadAllText(Path.Combine(Uygulama.Kok, "stubs", "logo", "logo.sql")).Replace("$(DBNAME)", ad)
        Calistir(ad, betik)
    End Sub

    Private Shared hazir As Boolean
    Private Shared hata As Exception
    ' VELRERIO_HAZIR=1 keeps the databases that setting.ini names, already set up, instead of new ones.
    Private Shared ReadOnly Mevcut As Boolean = Environment.GetEnvironmentVariable("VELRERIO_HAZIR") = "1"
    Public Shared ReadOnly Rpos As String = If(Mevcut, Uygulama.AyarOku("SQL", "database"), "RPOS" & DateTime.Now.ToString("MMddHHmmss"))
    Public Shared ReadOnly Logo As String = If(Mevcut, Uygulama.AyarOku("SQL", "logodatabase"), "LOGO" & DateTime.Now.ToString("MMddHHmmss"))

    ''' <summary>
    ''' Once per run: a Logo database, and an RPOS database created through the setup page with that Logo
    ''' database, firm and period chosen there, as a user sets them up. setting.ini then points at both.
    ''' </summary>
    Public Shared Sub Hazirla()
        If hata IsNot Nothing Then Throw hata
        If hazir OrElse Mevcut Then Return
        hata = New Exception("Kurulum yapılamadı")
        LogoOlustur(Logo)
        Dim t As New Tarayici()
        t.Ac("sys_yonetimbaglanti.aspx")
        t.Gonder("!yenidatabutton", "dataadi", Rpos)
        t.Ac("sys_yonetimbaglanti.aspx")
        t.Gonder("logodatatex", "logodatatex", Logo)
        If Uygulama.AyarOku("SQL", "database") <> Rpos OrElse Uygulama.AyarOku("SQL", "sorgufirmalidonemli") <> "LG_001_01" Then
            Throw hata
        End If
        hata = Nothing
        hazir = True
    End Sub
End Class
