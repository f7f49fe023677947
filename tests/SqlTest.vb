''' <summary>The SQL jobs against the SQL Server stand-in, with databases "stok" and "cari".</summary>
Public Class SqlTest
    ''' <summary>
    ''' Each instance gets a fresh root, so every test starts with its own target folder and SQL
    ''' data folder.
    ''' </summary>
    Private ReadOnly kok As String = Kur()
    Private ReadOnly hedef As String = Klasor(kok, "hedef")
    Private ReadOnly veri As String = Klasor(kok, "sql")

    Private Function SqlSunucusu() As Sunucu
        File.WriteAllText(Path.Combine(veri, "stok.mdf"), "stok verisi")
        File.WriteAllText(Path.Combine(veri, "cari.mdf"), "cari verisi")
        ' The server takes the port through {0}, then the sa login and the data folder holding the
        ' two .mdf files.
        Dim sunucu As New Sunucu("mono", "sqlserver.exe {0} sa Parola1 """ & veri & """")
        Genel(kok)
        ' Both databases are tied to job yref=1, the job that SqlIsi describes.
        Ekle("database", "yref=1", "name=stok")
        Ekle("database", "yref=1", "name=cari")
        Return sunucu
    End Function

    Private Function SqlIsi(ByVal sunucu As Sunucu, ByVal sifre As String, ByVal ParamArray alanlar() As String) As String()
        Return {"localon=1", "local=" & hedef, "sqlon=1", "sqlserver=127.0.0.1," & sunucu.Port, "sqluser=sa", "sqlpas=" & sifre}.Concat(alanlar).ToArray()
    End Function

    Private Function Icerik(ByVal zip As ZipFile, ByVal ad As String) As String
        Using okuyucu As New StreamReader(zip(ad).OpenReader())
            Return okuyucu.ReadToEnd()
        End Using
    End Function

    ''' <summary>The archive holds the job's file and nothing of SQL Server.</summary>
    Private Sub YalnizDosyaArsivde(ByVal tek As String)
        Using zip As ZipFile = ZipFile.Read(Arsiv(hedef))
            ' Assert.Single requires exactly one entry, so no .BAK or data file may be present.
            ' The leading slash is trimmed because entry names are relative.
            Assert.Equal(tek.TrimStart("/"c), Assert.Single(zip.EntryFileNames))
        End Using
    End Sub

    <Fact>
    Public Sub BakYedegiHerVeritabaniniArsiveKoyar()
        Using sunucu As Sunucu = SqlSunucusu()
            Yedek(SqlIsi(sunucu, "Parola1", "sqlbackup=1"))
            Calistir()
        End Using
        Using zip As ZipFile = ZipFile.Read(Arsiv(hedef))
            ' Each database gets its own NAME.BAK entry, and its content must match the seeded
            ' file of that database.
            Assert.Equal("stok verisi", Icerik(zip, "stok.BAK"))
            Assert.Equal("cari verisi", Icerik(zip, "cari.BAK"))
        End Using
        ' An empty tmp folder shows that the temporary backup files were removed after archiving.
        Assert.Empty(Directory.GetFiles(Path.Combine(kok, "tmp")))
    End Sub

    <Fact>
    Public Sub VeriDosyalariniVeritabanlariKapaliykenArsivlerSonraAcar()
        Using sunucu As Sunucu = SqlSunucusu()
            Yedek(SqlIsi(sunucu, "Parola1", "dosyabackup=1"))
            ' Type 3 rows list the data files themselves as the paths to archive.
            Ekle("dosya", "yref=1", "tur=3", "yol=" & Path.Combine(veri, "stok.mdf"))
            Ekle("dosya", "yref=1", "tur=3", "yol=" & Path.Combine(veri, "cari.mdf"))
            Calistir()
            ' After the run, the test asks the server directly: each database must be ONLINE
            ' again, and the log must show it was taken offline, so the files were copied while
            ' offline and then reopened.
            Using baglanti As New SqlConnection("Server=127.0.0.1," & sunucu.Port & ";User ID=sa;Password=Parola1")
                baglanti.Open()
                For Each ad As String In {"stok", "cari"}
                    Using komut As New SqlCommand("SELECT name, state_desc as durum FROM sys.databases WHERE name=@dbname", baglanti)
                        komut.Parameters.AddWithValue("@dbname", ad)
                        Using okuyucu As SqlDataReader = komut.ExecuteReader()
                            Assert.True(okuyucu.Read())
                            Assert.Equal("ONLINE", okuyucu("durum"))
                        End Using
                    End Using
                    Assert.Contains(ad & " Adındaki Database Offline Yapıldı", Log())
                Next
            End Using
        End Using
        Using zip As ZipFile = ZipFile.Read(Arsiv(hedef))
            Assert.Equal("stok verisi", Icerik(zip, "stok.mdf"))
            Assert.Equal("cari verisi", Icerik(zip, "cari.mdf"))
        End Using
    End Sub

    <Fact>
    Public Sub ServislerDurdurulamayincaVeriDosyalariArsiveGirmez()
        Dim tek As String = DosyaEkle(kok, "tek.txt")
        Using sunucu As Sunucu = SqlSunucusu()
            ' The Spooler service row is expected to fail to stop here. With dosyabackup=2 that
            ' failure must keep the data file out of the archive.
            Yedek(SqlIsi(sunucu, "Parola1", "dosyabackup=2", "servison=1"))
            Ekle("dosya", "yref=1", "tur=3", "yol=" & Path.Combine(veri, "stok.mdf"))
            Ekle("servis", "yref=1", "name=Spooler")
            Calistir()
        End Using
        ' The general stop failure is logged, and so is the message naming Spooler.
        Assert.Contains(" Servisi Durdurulamadı.", Log())
        Assert.Contains("Spooler Servisi Durdurulamadı.", Log())
        YalnizDosyaArsivde(tek)
    End Sub

    <Fact>
    Public Sub YanlisSifreyleDosyalarYineArsivlenir()
        Dim tek As String = DosyaEkle(kok, "tek.txt")
        Using sunucu As Sunucu = SqlSunucusu()
            ' A wrong password makes the server connection fail. The error is logged and
            ' hataolustubilgisi becomes 1, but the plain file must still be archived.
            Yedek(SqlIsi(sunucu, "yanlis", "sqlbackup=1"))
            Calistir()
        End Using
        Assert.Contains(".BAK Dosya Yedeklemesi İçin Server Bağlantısında Hata Oluştu", Log())
        Assert.Equal(1, degiskenler.hataolustubilgisi)
        YalnizDosyaArsivde(tek)
    End Sub
End Class
