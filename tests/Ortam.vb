''' <summary>
''' What every test sets up: a fresh data.dbs beside the program, a work folder, and one run of
''' the program's timer step.
''' </summary>
Public Module Ortam
    ''' <summary>
    ''' Makes data.dbs from the shipped schema, removes the logs and INI files, resets the start-up
    ''' state and returns a new work folder holding the temp folder "tmp".
    ''' </summary>
    Public Function Kur() As String
        For Each ad As String In {"data.dbs", "logservis.txt", "logservismsend.txt", "SolretorYedeklemeKontrolLog.txt", "SolretorMcon.solretor", "SolretorScon.solretor"}
            File.Delete(ProgramDosyasi(ad))
        Next
        Sql(File.ReadAllText(ProgramDosyasi("data.sql")))
        degiskenler.programsimdiacildi = True
        degiskenler.hataolustubilgisi = 0
        degiskenler.bilgisayarikapatabilir = False
        degiskenler.sonyedeksaati = 0
        Dim kok As String = Path.Combine(Path.GetTempPath(), "brarofen-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(kok, "tmp"))
        Return kok
    End Function

    Public Function ProgramDosyasi(ByVal ad As String) As String
        Return Path.Combine(Application.StartupPath, ad)
    End Function

    Public Function Klasor(ByVal kok As String, ByVal ad As String) As String
        Return Directory.CreateDirectory(Path.Combine(kok, ad)).FullName
    End Function

    Public Sub Sql(ByVal komut As String, ByVal ParamArray degerler() As Object)
        Using baglanti As New SqliteConnection("Data Source=" & ProgramDosyasi("data.dbs"))
            baglanti.Open()
            Using k As SqliteCommand = baglanti.CreateCommand()
                k.CommandText = komut
                For i As Integer = 0 To degerler.Length - 1
                    k.Parameters.AddWithValue("@p" & i, degerler(i))
                Next
                k.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Inserts a row from "column=value" pairs; a later pair overrides an earlier one.</summary>
    Public Sub Ekle(ByVal tablo As String, ByVal ParamArray alanlar() As String)
        Dim satir As New Dictionary(Of String, String)
        For Each alan As String In alanlar
            satir(alan.Substring(0, alan.IndexOf("="))) = alan.Substring(alan.IndexOf("=") + 1)
        Next
        Dim adlar As New List(Of String)(satir.Keys)
        Sql("insert into " & tablo & " (""" & String.Join(""",""", adlar) & """) values (" & String.Join(",", adlar.Select(Function(a, i) "@p" & i)) & ")", satir.Values.ToArray())
    End Sub

    ''' <summary>The genel row: temp folder kok/tmp, backup on.</summary>
    Public Sub Genel(ByVal kok As String, ByVal ParamArray alanlar() As String)
        Ekle("genel", {"gecdizin=" & Path.Combine(kok, "tmp"), "winstart=1"}.Concat(alanlar).ToArray())
    End Sub

    ''' <summary>Job 1, "ack", on, a start-up job at 00:00 that archives its files.</summary>
    Public Sub Yedek(ByVal ParamArray alanlar() As String)
        Ekle("yedek", {"id=1", "genelon=1", "dosyaon=1", "ack=ack", "saat=00:00", "start=1"}.Concat(alanlar).ToArray())
    End Sub

    ''' <summary>Adds a file (tur 1) to job 1 and returns its path.</summary>
    Public Function DosyaEkle(ByVal klasor As String, ByVal ad As String) As String
        Dim yol As String = Path.Combine(klasor, ad)
        File.WriteAllText(yol, ad)
        Ekle("dosya", "yref=1", "tur=1", "yol=" & yol)
        Return yol
    End Function

    ''' <summary>The program's start (mailoku) and one timer step: dataayarla, yedeklemeyukle, yedeklemeyap.</summary>
    Public Function Calistir() As yedekclas
        Dim yedekleme As New yedekclas
        yedekleme.mailoku()
        yedekleme.dataayarla()
        yedekleme.yedeklemeyukle()
        yedekleme.yedeklemeyap()
        Return yedekleme
    End Function

    ''' <summary>The one archive of job "ack" in the folder, named "ack #dd-MM-yyyy HH-mm#" and uzanti.</summary>
    Public Function Arsiv(ByVal klasor As String, Optional ByVal uzanti As String = ".zip") As String
        Dim dosya As String = Assert.Single(Directory.GetFiles(klasor, "ack #*#" & uzanti))
        Assert.Matches("^ack #" & Format(Now, "dd-MM-yyyy") & " \d\d-\d\d#" & uzanti.Replace(".", "\.") & "$", Path.GetFileName(dosya))
        Return dosya
    End Function

    ''' <summary>A settings value encrypted with the README's openssl command.</summary>
    Public Function Sifrele(ByVal deger As String) As String
        Dim bilgi As New ProcessStartInfo("openssl", "enc -aes-256-cbc -pbkdf2 -pass pass:BRAROFEN_SETTINGS_KEY -a -A") With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using openssl As Process = Process.Start(bilgi)
            openssl.StandardInput.Write(deger)
            openssl.StandardInput.Close()
            Return openssl.StandardOutput.ReadToEnd()
        End Using
    End Function

    ''' <summary>Writes an INI file beside the program from "key=value" pairs, each value encrypted.</summary>
    Public Sub IniYaz(ByVal dosya As String, ByVal bolum As String, ByVal ParamArray alanlar() As String)
        File.WriteAllLines(ProgramDosyasi(dosya), {"[" & bolum & "]"}.Concat(alanlar.Select(Function(a) a.Substring(0, a.IndexOf("=") + 1) & Sifrele(a.Substring(a.IndexOf("=") + 1)))))
    End Sub

    ''' <summary>Debian's pyftpdlib serving kok/ftp to user "kul", password "sifre".</summary>
    Public Function FtpSunucusu(ByVal kok As String) As Sunucu
        Return New Sunucu("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p {0} -w -d """ & Klasor(kok, "ftp") & """ -u kul -P sifre")
    End Function

    ''' <summary>The server FTP settings (SolretorScon.solretor) pointing at the test's FTP server.</summary>
    Public Sub SunucuFtpAyari(ByVal ftp As Sunucu)
        IniYaz("SolretorScon.solretor", "SolretorServer", "server=127.0.0.1", "port=" & ftp.Port, "altkls=sunucu", "user=kul", "pass=sifre")
    End Sub

    Public Function Log() As String
        Return File.ReadAllText(ProgramDosyasi("logservis.txt"))
    End Function
End Module
