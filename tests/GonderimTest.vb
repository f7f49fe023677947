''' <summary>Deliveries of the archive and pruning of old archives, with adet = 7.</summary>
Public Class GonderimTest
    ''' <summary>
    ''' xUnit builds a new instance for each Fact, so every test starts from its own data.dbs,
    ''' cleared logs and INI files, and work folder.
    ''' </summary>
    Private ReadOnly kok As String = Kur()

    Public Sub New()
        ' tek.txt becomes job 1's only file, and the genel row sends temporary files to kok/tmp;
        ' each test then adds the yedek row it needs.
        DosyaEkle(kok, "tek.txt")
        Genel(kok)
    End Sub

    ''' <summary>An archive past adet days, a recent one, an undated zip and another file.</summary>
    Private Function Eskiler(ByVal klasor As String) As String
        Directory.CreateDirectory(klasor)
        ' With adet = 7, only the 2020 archive is old enough to go: the one dated six days back
        ' stays, and the undated zip and the text file carry no date to judge.
        For Each ad As String In {"eski #01-01-2020 10-00#.zip", "yakin #" & Format(Now.AddDays(-6), "dd-MM-yyyy") & " 10-00#.zipx", "tarihsiz.zip", "notlar.txt"}
            File.WriteAllText(Path.Combine(klasor, ad), ad)
        Next
        Return klasor
    End Function

    Private Sub EskilerSilindi(ByVal klasor As String)
        ' The expected names are in ordinal order (n, t, y), and the new archives of job "ack" are
        ' left out of the comparison.
        Assert.Equal({"notlar.txt", "tarihsiz.zip", "yakin #" & Format(Now.AddDays(-6), "dd-MM-yyyy") & " 10-00#.zipx"}, Directory.GetFiles(klasor).Select(Function(d) Path.GetFileName(d)).Where(Function(d) Not d.StartsWith("ack ")).OrderBy(Function(d) d, StringComparer.Ordinal))
    End Sub

    <Fact>
    Public Sub YerelKlasorlereKopyalarEskileriSiler()
        Dim hedef1 As String = Eskiler(Path.Combine(kok, "hedef1"))
        Dim hedef2 As String = Eskiler(Path.Combine(kok, "hedef2"))
        Yedek("localon=1", "local=" & hedef1, "local1=" & hedef2)
        Calistir()
        For Each hedef As String In {hedef1, hedef2}
            Assert.True(ZipFile.IsZipFile(Arsiv(hedef)))
            EskilerSilindi(hedef)
        Next
    End Sub

    <Fact>
    Public Sub YerelKopyaSonBaytiDaYazar()
        Dim kaynak As String = Path.Combine(kok, "kaynak.rtmp")
        ' 1025 bytes is one past 1024, so a copy in 1024-byte blocks needs a last one-byte block;
        ' i Mod 251 keeps the byte pattern off any power-of-two stride.
        File.WriteAllBytes(kaynak, Enumerable.Range(0, 1025).Select(Function(i) CByte(i Mod 251)).ToArray())
        Dim yedekleme As New yedekclas
        yedekleme.localgonder(kaynak, Path.Combine(kok, "kopya.zip"))
        Assert.Equal(File.ReadAllBytes(kaynak), File.ReadAllBytes(Path.Combine(kok, "kopya.zip")))
    End Sub

    <Fact>
    Public Sub AgKlasorunaKopyalarEskileriSiler()
        Dim ag As String = Eskiler(Path.Combine(kok, "ag"))
        Yedek("agon=1", "sifagon=0", "ag=" & ag)
        Calistir()
        Assert.True(ZipFile.IsZipFile(Arsiv(ag)))
        EskilerSilindi(ag)
    End Sub

    <Fact>
    Public Sub HesapliAgKopyasiWindowsDisindaYapilamazCalismaSurer()
        Dim hedef As String = Klasor(kok, "hedef")
        Yedek("agon=1", "sifagon=1", "paypc=sunucu", "paykls=yedek", "payuser=kul", "paypas=sifre", "localon=1", "local=" & hedef)
        Calistir()
        Assert.True(ZipFile.IsZipFile(Arsiv(hedef)))
        ' The test expects that the share with user and password can't be used off Windows, yet
        ' the run still makes the local copy, logs no network completion and leaves no temporary
        ' file.
        Assert.DoesNotContain("Ağ Paylaşım Klasörü Kopyalama Tamamlandı", Log())
        Assert.Empty(Directory.GetFiles(Path.Combine(kok, "tmp")))
    End Sub

    <Fact>
    Public Sub FtpyeGonderirEskileriSilerSunucuFtpyeLisanssizGondermez()
        Using ftp As Sunucu = FtpSunucusu(kok)
            Dim uzak As String = Eskiler(Path.Combine(kok, "ftp", "yedekler"))
            SunucuFtpAyari(ftp)
            ' rstftpon=1 asks for the server FTP copy too, but the Lisans stub gives "" for the
            ' program information and refuses every control log, so no sunucu folder may appear.
            Yedek("ftpon=1", "ftpserver=127.0.0.1", "port=" & ftp.Port, "ftpaltkls=yedekler", "ftpuser=kul", "ftppas=sifre", "rstftpon=1")
            Calistir()
            Assert.True(ZipFile.IsZipFile(Arsiv(uzak)))
            EskilerSilindi(uzak)
            Assert.False(Directory.Exists(Path.Combine(kok, "ftp", "sunucu")))
        End Using
    End Sub

    <Fact>
    Public Sub FtpPortuBosVeyaArsivYoksaGonderimHataylaBiterCalismaKilitlenmez()
        Using ftp As Sunucu = FtpSunucusu(kok)
            Yedek("ftpon=1", "ftpserver=127.0.0.1", "port=", "ftpaltkls=yedekler", "ftpuser=kul", "ftppas=sifre")
            Dim yedekleme As yedekclas = Calistir()
            ' With an empty port the connection fails, yet the running flag must be cleared
            ' afterwards and the failure logged.
            Assert.False(yedekleme.yedeklemecalisiyormu)
            Assert.Contains("Ftp Bağlantısı Yapılamadı", Log())
            ' A direct call with an archive that doesn't exist must log a failed upload; an
            ' exception here would fail the test.
            yedekleme.ftpgonder(Path.Combine(kok, "yok.rtmp"), "yok.zip", "127.0.0.1", ftp.Port, "yedekler", "kul", "sifre")
            Assert.Contains("Ftp Gönderme Başarısız", Log())
        End Using
    End Sub

    <Fact>
    Public Sub SifreliArsivZipxOlurOpensslIleAcilir()
        Dim hedef As String = Klasor(kok, "hedef")
        Sql("update genel set dsifrele = '1'")
        Yedek("localon=1", "local=" & hedef)
        Calistir()
        Dim zipx As String = Arsiv(hedef, ".zipx")
        Assert.False(ZipFile.IsZipFile(zipx))
        ' The .zipx must open with openssl's own enc command and the backup passphrase, giving a
        ' zip that holds job 1's one file.
        Process.Start("openssl", "enc -d -aes-256-cbc -pbkdf2 -pass pass:BACKUP_ENCRYPTION_KEY -in """ & zipx & """ -out """ & kok & "/x.zip""").WaitForExit()
        Using zip As ZipFile = ZipFile.Read(Path.Combine(kok, "x.zip"))
            Assert.Single(zip.EntryFileNames)
        End Using
    End Sub

    <Fact>
    Public Sub LogDosyasiniSunucuFtpyeGonderir()
        Using ftp As Sunucu = FtpSunucusu(kok)
            SunucuFtpAyari(ftp)
            Yedek("ftpon=1", "ftpserver=127.0.0.1", "port=" & ftp.Port, "ftpaltkls=yedekler", "ftpuser=kul", "ftppas=sifre")
            Dim yedekleme As yedekclas = Calistir()
            yedekleme.Logdosyagonder()
            ' The log lands on the server FTP under sunucu/YedeklemeLog as a file named just .txt,
            ' with the same text as logservis.txt.
            Assert.Equal(Log(), File.ReadAllText(Path.Combine(kok, "ftp", "sunucu", "YedeklemeLog", ".txt")))
        End Using
    End Sub
End Class
