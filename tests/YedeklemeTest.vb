''' <summary>
''' Both tests check a whole backup job, from setup with Kur, Genel and Yedek through to a zip in
''' the target folder. The first calls Calistir in-process with a folder and a single file, then
''' checks the archive entries, the completion lines in the log and an emptied tmp folder. The
''' second starts the program as a separate mono process and polls every 100 ms, up to 300 times
''' (about 30 seconds), until the log reports the local send. It then kills the program and checks
''' that the scheduler ran the startup job by itself.
''' </summary>
Public Class YedeklemeTest
    <Fact>
    Public Sub BaslangicIsiDosyaVeKlasoruYerelKlasoreArsivler()
        Dim kok As String = Kur()
        Dim kaynak As String = Klasor(kok, "veri")
        File.WriteAllText(Path.Combine(kaynak, "a.txt"), "a")
        Ekle("dosya", "yref=1", "tur=2", "yol=" & kaynak)
        Dim tek As String = DosyaEkle(kok, "tek.txt")
        Dim hedef As String = Klasor(kok, "hedef")
        Genel(kok)
        Yedek("localon=1", "local=" & hedef)
        Calistir()
        Using zip As ZipFile = ZipFile.Read(Arsiv(hedef))
            Assert.True(zip.ContainsEntry("veri/a.txt"))
            Assert.True(zip.ContainsEntry(tek.TrimStart("/"c)))
        End Using
        Assert.Contains("ack (", Log())
        Assert.Contains("Yedeklemesi Tamamlandı", Log())
        Assert.Empty(Directory.GetFiles(Path.Combine(kok, "tmp")))
    End Sub

    <Fact>
    Public Sub ProgramBaslayincaZamanlayiciBaslangicIsiniYapar()
        Dim kok As String = Kur()
        DosyaEkle(kok, "tek.txt")
        Dim hedef As String = Klasor(kok, "hedef")
        Genel(kok)
        Yedek("localon=1", "local=" & hedef)
        Using program As Process = Process.Start(New ProcessStartInfo("mono", "BRAROFEN.exe") With {.UseShellExecute = False})
            For i As Integer = 1 To 300
                If File.Exists(ProgramDosyasi("logservis.txt")) AndAlso Log().Contains("Lokal Gönderme Tamamlandı") Then Exit For
                Thread.Sleep(100)
            Next
            program.Kill()
        End Using
        Assert.True(ZipFile.IsZipFile(Arsiv(hedef)))
        Assert.Contains("Yedekleme Servisi Çalıştı.", Log())
    End Sub
End Class
