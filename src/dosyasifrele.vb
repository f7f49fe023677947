''' <summary>
''' Archive encryption in openssl's enc format: "Salted__", an 8-byte salt, then AES-256-CBC with
''' key and IV from PBKDF2-HMAC-SHA256 (10000 rounds), as openssl enc -aes-256-cbc -pbkdf2 writes.
''' </summary>
Public Class dosyasifrele
    ''' <summary>Encrypts the file in place with the passphrase anahtar.</summary>
    Public Sub sifrele(ByVal dosya As String, ByVal anahtar As String)
        Dim baslik(15) As Byte
        System.Text.Encoding.ASCII.GetBytes("Salted__").CopyTo(baslik, 0)
        Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider
            rng.GetBytes(baslik, 8, 8)
        End Using
        Using okunan As New System.IO.FileStream(dosya, System.IO.FileMode.Open)
            Using yazilan As New System.IO.FileStream(dosya & ".sifreli", System.IO.FileMode.Create)
                yazilan.Write(baslik, 0, 16)
                Using sifreleyici As New System.Security.Cryptography.CryptoStream(yazilan, aesolustur(anahtar, baslik).CreateEncryptor(), System.Security.Cryptography.CryptoStreamMode.Write)
                    okunan.CopyTo(sifreleyici)
                End Using
            End Using
        End Using
        System.IO.File.Delete(dosya)
        System.IO.File.Move(dosya & ".sifreli", dosya)
    End Sub

    ''' <summary>
    ''' AES with the key and IV that openssl derives from the passphrase and the salt in bytes 8-15
    ''' of baslik; throws when baslik does not start with "Salted__" and a salt.
    ''' </summary>
    Friend Shared Function aesolustur(ByVal anahtar As String, ByVal baslik() As Byte) As System.Security.Cryptography.Aes
        If baslik.Length < 16 OrElse System.Text.Encoding.ASCII.GetString(baslik, 0, 8) <> "Salted__" Then
            Throw New System.Security.Cryptography.CryptographicException("Şifreli veri değil")
        End If
        Dim tuz(7) As Byte
        Array.Copy(baslik, 8, tuz, 0, 8)
        Using turetici As New System.Security.Cryptography.Rfc2898DeriveBytes(anahtar, tuz, 10000, System.Security.Cryptography.HashAlgorithmName.SHA256)
            Dim aes As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create()
            aes.Key = turetici.GetBytes(32)
            aes.IV = turetici.GetBytes(16)
            Return aes
        End Using
    End Function
End Class
