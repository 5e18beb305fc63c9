Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Global.ZYZTEncryption

    ''' <summary>
    ''' Şifreleme sınıfı: Content metnini Key ile şifreler (EncryptString) ve çözer (DecryptString).
    ''' Anahtar ve IV, Key metninden türetilir; aynı Key ile şifrelenen metin aynı sonucu verir.
    ''' </summary>
    Public Class zyzt

        ''' <summary>
        ''' Encrypts and decrypts text through shared fields. The caller sets Key, then
        ''' EncryptString stores the Base64 ciphertext of a UTF-8 string in Content, and
        ''' DecryptString replaces Content with its plain text. Both build their cipher with
        ''' Olustur, so the same text and Key always give the same Content, and only that Key turns
        ''' it back. Clear empties Key and Content.
        ''' </summary>
        Public Enum Algorithm
            Rijndael
        End Enum

        Public Enum EncodingType
            BASE_64
        End Enum

        Public Shared EncryptionAlgorithm As Algorithm = Algorithm.Rijndael
        Public Shared Encoding As EncodingType = EncodingType.BASE_64
        Public Shared Key As String = ""
        Public Shared Content As String = ""

        ''' <summary>
        ''' Key is the SHA-256 of Key's UTF-8 bytes (32 bytes) and IV is their MD5 (16 bytes, one
        ''' Rijndael block); a Nothing Key is hashed as empty.
        ''' </summary>
        Private Shared Function Olustur() As RijndaelManaged
            Dim r As New RijndaelManaged()
            Dim anahtar = System.Text.Encoding.UTF8.GetBytes(If(Key, ""))
            Using sha As SHA256 = SHA256.Create()
                r.Key = sha.ComputeHash(anahtar)
            End Using
            Using md5 As MD5 = MD5.Create()
                r.IV = md5.ComputeHash(anahtar)
            End Using
            Return r
        End Function

        ''' <summary>
        ''' Content changes only after the transform succeeds. PKCS7 padding rounds up to the next
        ''' 16 bytes: "hello" gives 16 bytes, which is 24 Base64 characters.
        ''' </summary>
        Public Shared Function EncryptString(ByVal text As String) As Boolean
            Try
                Using r = Olustur(), donustur = r.CreateEncryptor()
                    Dim veri = System.Text.Encoding.UTF8.GetBytes(If(text, ""))
                    Content = Convert.ToBase64String(donustur.TransformFinalBlock(veri, 0, veri.Length))
                End Using
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Bad Base64, a Nothing Content or bad padding throws, which gives False with Content
        ''' unchanged.
        ''' </summary>
        Public Shared Function DecryptString() As Boolean
            Try
                Using r = Olustur(), donustur = r.CreateDecryptor()
                    Dim veri = Convert.FromBase64String(Content)
                    Content = System.Text.Encoding.UTF8.GetString(donustur.TransformFinalBlock(veri, 0, veri.Length))
                End Using
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Shared Sub Clear()
            Key = ""
            Content = ""
        End Sub

    End Class

End Namespace
