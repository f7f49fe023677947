''' <summary>The run's log mailed, the stops that mail, and the shutdown after the day's last job.</summary>
Public Class PostaTest
    ''' <summary>
    ''' xUnit creates a new instance for each Fact, so every test gets its own root folder and its
    ''' own mail server with an empty Mesajlar.
    ''' </summary>
    Private ReadOnly kok As String = Kur()
    Private ReadOnly posta As New PostaSunucusu

    ''' <summary>The customer's mail row: tip, two recipients and an empty entry, SMTP on the test's server.</summary>
    Private Sub MusteriPostasi(ByVal tip As String)
        ' The recipient list holds a blank entry between two addresses, and Mesaj asserts that
        ' only a@ and b@ get RCPT TO. The server's port and a "-False" suffix share one field.
        Ekle("mail", "tip=" & tip, "mailon=1", "konu=Yedek raporu", "gonmail=firma@ornek.com", "almail=a@ornek.com; ;b@ornek.com", "smtp=127.0.0.1", "port=" & posta.Port & "-False", "user=firma", "sifre=" & Sifrele("parola"))
    End Sub

    ''' <summary>The one message sent: its envelope and headers, then its base64 body decoded.</summary>
    Private Function Mesaj() As String
        Dim tek As String = Assert.Single(posta.Mesajlar)
        Assert.Contains("MAIL FROM:<firma@ornek.com>", tek)
        Assert.Contains("RCPT TO:<a@ornek.com>", tek)
        Assert.Contains("RCPT TO:<b@ornek.com>", tek)
        ' The first blank line splits the headers from the body, and every line after it is joined
        ' into one base64 string. For example, "Subject: x\n\nw7Z0\n" gives the headers "Subject:
        ' x", then a newline, then the decoded UTF-8 text.
        Dim bos As Integer = tek.IndexOf(vbLf & vbLf)
        Return tek.Substring(0, bos) & vbLf & Text.Encoding.UTF8.GetString(Convert.FromBase64String(tek.Substring(bos).Replace(vbLf, "")))
    End Function

    ''' <summary>The run stopped with this log line and mailed it.</summary>
    Private Sub DurduVePostaladi(ByVal satir As String)
        Assert.Contains(satir, Log())
        Assert.Contains(satir, Mesaj())
    End Sub

    <Fact>
    Public Sub HerCalismadaLogPostalanirKontrolLoguSaklanir()
        ' The check log is seeded first so the test can show that the run appends to it instead of
        ' replacing it.
        File.WriteAllText(ProgramDosyasi("SolretorYedeklemeKontrolLog.txt"), "önceki satır")
        MusteriPostasi("0")
        Genel(kok)
        Yedek("localon=1", "local=" & Klasor(kok, "hedef"))
        Calistir()
        Dim tek As String = Mesaj()
        Assert.Contains("Subject: Yedek raporu", tek)
        Assert.Contains("ack (", tek)
        Assert.Contains("Yedeklemesi Tamamlandı", tek)
        Assert.Contains("Log Maili Gönderildi", Log())
        Assert.StartsWith("önceki satır", File.ReadAllText(ProgramDosyasi("SolretorYedeklemeKontrolLog.txt")))
        Assert.Contains("Solretor Log Kontrol: Lisans servisi reddetti", Log())
    End Sub

    <Fact>
    Public Sub HataPostasiYalnizHatadaGiderGeciciKlasorYoksaCalismaDurur()
        MusteriPostasi("1")
        Genel(kok)
        Yedek("localon=1", "local=" & Klasor(kok, "hedef"))
        Calistir()
        ' With tip "1", a run that succeeds sends no mail.
        Assert.Empty(posta.Mesajlar)
        Sql("update genel set gecdizin = @p0", Path.Combine(kok, "yok"))
        degiskenler.programsimdiacildi = True
        Calistir()
        DurduVePostaladi("Geçici Yedek Konumu Klasörü Bulunamadı.")
        ' The second run stopped before archiving, so the only file in hedef is the archive from
        ' the first run.
        Assert.Single(Directory.GetFiles(Path.Combine(kok, "hedef")))
    End Sub

    <Fact>
    Public Sub YedeklemeKapaliysaCalismaDururPostalanir()
        MusteriPostasi("0")
        Genel(kok, "winstart=0")
        Yedek("localon=1", "local=" & Klasor(kok, "hedef"))
        Calistir()
        DurduVePostaladi("Yedekleme Kapalı.")
        ' The run stopped before archiving, so nothing reaches the target folder.
        Assert.Empty(Directory.GetFiles(Path.Combine(kok, "hedef")))
    End Sub

    <Fact>
    Public Sub SunucuPostasiIniDosyasindanGider()
        ' No mail row is added here, so every mail setting, the SSL flag included, comes only from
        ' this INI section.
        IniYaz("SolretorMcon.solretor", "SolretorMcon", "mailtip=0", "mailon=1", "mkonu=Sunucu raporu", "mgonmail=firma@ornek.com", "malmail=a@ornek.com;b@ornek.com", "msmtp=127.0.0.1", "mport=" & posta.Port, "ssl=False", "muser=firma", "mpas=parola")
        Genel(kok)
        Yedek("localon=1", "local=" & Klasor(kok, "hedef"))
        Calistir()
        Assert.Contains("() Sunucu raporu", Mesaj())
    End Sub

    <Fact>
    Public Sub SonIstenSonraBilgisayarKapatilir()
        Dim kayit As String = Path.Combine(Environment.CurrentDirectory, "shutdown.log")
        File.Delete(kayit)
        ' Waiting while the second is past 50 keeps the minute from rolling over between writing
        ' saat and running the job, so the job still matches the current HH:mm.
        While Now.Second > 50
            Threading.Thread.Sleep(1000)
        End While
        Genel(kok, "shut=1")
        Yedek("saat=" & Format(Now, "HH:mm"), "start=0", "localon=1", "local=" & Klasor(kok, "hedef"))
        ' A second job at 23:59 keeps the current one from being the day's last, so the first run
        ' must not shut down.
        Ekle("yedek", "id=2", "saat=23:59")
        Calistir()
        Arsiv(Path.Combine(kok, "hedef"))
        ' Deleting the later job makes the current one the last, so the second run should call
        ' shutdown.
        Sql("delete from yedek where id = '2'")
        Calistir()
        ' Shutdown.log is polled for up to about 5 seconds (50 × 100 ms).
        For i As Integer = 1 To 50
            If File.Exists(kayit) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' A single "-s -f" line proves that only the second run called shutdown.
        Assert.Equal({"-s -f"}, File.ReadAllLines(kayit))
    End Sub
End Class
