''' <summary>
''' Logging, INI reading and settings decryption used by yedekclas.
''' </summary>
Public Module fonksiyonlar
    ''' <summary>
    ''' Appends a dated line to logservis.txt (the whole log) and logservismsend.txt (this run's
    ''' log, the mail body). Errors are ignored so logging never stops a backup.
    ''' </summary>
    Public Sub logyaz(ByVal logtext As String)
        Dim satir As String = Format(Now, "dd.MM.yyyy HH:mm:ss") & " " & logtext & vbCrLf
        Try
            System.IO.File.AppendAllText(Application.StartupPath & "\logservis.txt", satir, System.Text.Encoding.UTF8)
        Catch
        End Try
        Try
            System.IO.File.AppendAllText(Application.StartupPath & "\logservismsend.txt", satir, System.Text.Encoding.UTF8)
        Catch
        End Try
    End Sub

    ''' <summary>Empties this run's log at the start of each run.</summary>
    Public Sub logyazsifirla()
        Try
            System.IO.File.WriteAllText(Application.StartupPath & "\logservismsend.txt", "", System.Text.Encoding.UTF8)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Value of key in [section] of an INI file; "" when the file, section or key is missing.
    ''' </summary>
    Public Function ReadINI(ByVal section As String, ByVal key As String, ByVal dosya As String) As String
        If Not System.IO.File.Exists(dosya) Then Return ""
        Dim bolum As String = ""
        For Each satir As String In System.IO.File.ReadAllLines(dosya)
            satir = satir.Trim()
            If satir.StartsWith("[") And satir.EndsWith("]") Then
                bolum = satir.Substring(1, satir.Length - 2).Trim()
            ElseIf String.Equals(bolum, section, StringComparison.OrdinalIgnoreCase) And satir.Contains("=") Then
                Dim esit As Integer = satir.IndexOf("=")
                If String.Equals(satir.Substring(0, esit).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                    Return satir.Substring(esit + 1).Trim()
                End If
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Decrypts a settings value written by
    ''' openssl enc -aes-256-cbc -pbkdf2 -pass pass:BRAROFEN_SETTINGS_KEY -a -A.
    ''' A value that does not decrypt, an empty one included, throws.
    ''' </summary>
    Public Function sifrecoz(ByVal sifreli As String) As String
        Dim veri() As Byte = Convert.FromBase64String(sifreli)
        Using cozucu As System.Security.Cryptography.ICryptoTransform = dosyasifrele.aesolustur("BRAROFEN_SETTINGS_KEY", veri).CreateDecryptor()
            Return System.Text.Encoding.UTF8.GetString(cozucu.TransformFinalBlock(veri, 16, veri.Length - 16))
        End Using
    End Function
End Module
