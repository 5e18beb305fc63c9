' Stand-in for the two INI functions of Windows' kernel32.dll that the pages call to read and write
' setting.ini (GetPrivateProfileString, WritePrivateProfileString), with Windows' semantics: section and key
' compared without case, the default for a missing file, section or key, a write that creates what is missing
' and replaces a value in place. Paths may use \ as a separator. Files are read and written as UTF-8.
Imports System.Collections.Generic
Imports System.IO
Imports System.Text

Public Module Kernel32

    Private ReadOnly Kilit As New Object

    Private Function DosyaYolu(lpFileName As String) As String
        Return lpFileName.Replace("\", "/")
    End Function

    Private Function SatirlariOku(yol As String) As List(Of String)
        If Not File.Exists(yol) Then Return New List(Of String)
        Return New List(Of String)(File.ReadAllLines(yol, Encoding.UTF8))
    End Function

    ' Index of the section's header line, or -1.
    Private Function BolumBul(satirlar As List(Of String), bolum As String) As Integer
        For i = 0 To satirlar.Count - 1
            Dim s = satirlar(i).Trim()
            If s.StartsWith("[") AndAlso s.EndsWith("]") AndAlso
               String.Equals(s.Substring(1, s.Length - 2).Trim(), bolum, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    ' Index of the key's line inside the section that starts at bas, or -1; son is where the section ends.
    Private Function AnahtarBul(satirlar As List(Of String), bas As Integer, anahtar As String, ByRef son As Integer) As Integer
        son = satirlar.Count
        For i = bas + 1 To satirlar.Count - 1
            Dim s = satirlar(i).Trim()
            If s.StartsWith("[") Then son = i : Exit For
            Dim esit = s.IndexOf("="c)
            If esit > 0 AndAlso String.Equals(s.Substring(0, esit).Trim(), anahtar, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    Public Function GetPrivateProfileString(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String,
                                            ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        Dim deger As String = If(lpDefault, "")
        SyncLock Kilit
            Dim satirlar = SatirlariOku(DosyaYolu(lpFileName))
            Dim bas = BolumBul(satirlar, lpAppName)
            If bas >= 0 Then
                Dim son As Integer
                Dim i = AnahtarBul(satirlar, bas, lpKeyName, son)
                If i >= 0 Then deger = satirlar(i).Substring(satirlar(i).IndexOf("="c) + 1).Trim()
            End If
        End SyncLock
        If deger.Length > nSize - 1 Then deger = deger.Substring(0, Math.Max(nSize - 1, 0))
        lpReturnedString.Length = 0
        lpReturnedString.Append(deger)
        Return deger.Length
    End Function

    Public Function WritePrivateProfileString(ByVal lpApplicationname As String, ByVal lpKeyname As String,
                                              ByVal lpString As String, ByVal lpFileName As String) As Integer
        SyncLock Kilit
            Dim yol = DosyaYolu(lpFileName)
            Dim satirlar = SatirlariOku(yol)
            Dim satir = lpKeyname & "=" & lpString
            Dim bas = BolumBul(satirlar, lpApplicationname)
            If bas < 0 Then
                satirlar.Add("[" & lpApplicationname & "]")
                satirlar.Add(satir)
            Else
                Dim son As Integer
                Dim i = AnahtarBul(satirlar, bas, lpKeyname, son)
                If i >= 0 Then satirlar(i) = satir Else satirlar.Insert(son, satir)
            End If
            File.WriteAllLines(yol, satirlar, New UTF8Encoding(False))
        End SyncLock
        Return 1
    End Function

End Module
