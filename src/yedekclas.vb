' Runs scheduled backups from a ten-second timer: each tick reloads job settings from data.dbs,
' and yedeklemeyap zips each due job's SQL Server .BAK backups, database files copied while
' offline, and chosen files or folders into a temp archive. Finished archives are queued in
' yedekgonderdata, and yedeklerigonder copies each one to local folders, a network share and FTP
' servers. After each copy it prunes archives older than the job's day count, using the date in
' their names. The log is then mailed, temp files are removed and the PC may shut down. Busy flags
' let each stage wait for the previous one, and every transfer method shares the Ftp1 connection
' and the agsr/agsw streams.
Imports System.Data.SqlClient
Imports System.Data
Imports System.Runtime.InteropServices
Imports System.ServiceProcess.ServiceController
Imports SolretorSystem
Imports System.IO
Imports System.Security.Principal
Imports System.Net.Mail
Imports Ionic.Zip
Imports System.Threading
Imports System.Configuration.Install
Imports System.Reflection.Assembly
Imports EnterpriseDT
Imports System.Diagnostics
Imports System.Windows.Forms
Public Class yedekclas
    ''' <summary>
    ''' The Lisans instance supplies the program info that gates the rst FTP upload in
    ''' yedeklerigonder, and its ydk_log call carries the control log out in ydkloggonder.
    ''' </summary>
    Dim lsn As New SolretorSystem.Lisans()
    ''' <summary>
    ''' A single FTP connection shared by ftpgonder, rstftpgonder, both FTP pruning methods and
    ''' Logdosyagonder. Each of them calls Close and reassigns address, credentials and mode before
    ''' connecting, so settings left by an earlier call, including one that returned early on error,
    ''' do not carry into the next.
    ''' </summary>
    Friend WithEvents Ftp1 As New EnterpriseDT.Net.Ftp.FTPConnection
    Dim dosyasifreleme As New dosyasifrele
    ''' <summary>
    ''' con, cmd and rs serve SqlBaglanti, databaselarikapatac and dosyayedeklemesqlserverdurdur.
    ''' The .BAK backup path uses the separate conbak/cmdbak pair, so opening one connection does
    ''' not close the other.
    ''' </summary>
    Public con As New SqlConnection
    Public cmd As New SqlCommand
    Public rs As SqlDataReader
    Private StreamWrite As FileStream
    ''' <summary>
    ''' In-memory tables filled by yedeklemeyukle. yedekdata holds one row per backup job.
    ''' databasedata, servisdata and dosyadata hold child rows linked to a job through their yref
    ''' column, which yedeklemeyap filters with DataTable.Select.
    ''' </summary>
    Dim yedekdata As New DataTable
    Dim databasedata As New DataTable
    Dim servisdata As New DataTable
    Dim dosyadata As New DataTable
    Dim iptal As Integer
    Dim conbak As New SqlConnection
    Dim cmdbak As New SqlCommand
    Dim rsbak As SqlDataReader
    ''' <summary>
    ''' Taken from the genel table's dsifrele column; "1" makes yedeklemeyap encrypt each archive
    ''' and give its target name a .zipx extension.
    ''' </summary>
    Dim yedeksifrele As String = ""
    Dim startTime As DateTime
    Dim endTime As DateTime
    ''' <summary>
    ''' Set for the whole of yedeklemeyap; OnTimedEvent2 does not start another run while it is
    ''' True.
    ''' </summary>
    Public yedeklemecalisiyormu As Boolean = False
    Dim iptabol As Boolean = False
    ''' <summary>
    ''' Queue of finished archives for the current run, one row per job. Each row carries the temp
    ''' path, the final file name and every destination setting that yedeklerigonder needs. It is
    ''' cleared at the start of each run.
    ''' </summary>
    Dim yedekgonderdata As New DataTable
    ''' <summary>
    ''' Read and write streams of localgonder, kept as fields. aggonder, ftpgonder and rstftpgonder
    ''' also close them before starting, so a stream left open by a failed copy does not keep the
    ''' temp archive locked.
    ''' </summary>
    Dim agsr As FileStream
    Dim agsw As FileStream
    ''' <summary>
    ''' Customer mail settings loaded by mailoku from the mail table; mport and mssl both come from
    ''' its port column.
    ''' </summary>
    Dim mailtip As String
    Dim mailon As String
    Dim mkonu As String
    Dim mgonmail As String
    Dim malmail As String
    Dim msmtp As String
    Dim mport As String
    Dim mssl As String
    Dim muser As String
    Dim mpas As String
    ''' <summary>
    ''' Second mail configuration, read by mailoku from an INI file in the startup folder, with each
    ''' value passed through sifrecoz. mailgonder uses it in its rstmail branches.
    ''' </summary>
    Dim rstmailtip As String
    Dim rstmailon As String
    Dim rstmkonu As String
    Dim rstmgonmail As String
    Dim rstmalmail As String
    Dim rstmsmtp As String
    Dim rstmport As String
    Dim rstmssl As String
    Dim rstmuser As String
    Dim rstmpas As String

    Dim bayimailtip As String
    Dim bayimailon As String
    Dim bayimkonu As String
    Dim bayimgonmail As String
    Dim bayimalmail As String
    Dim bayimsmtp As String
    Dim bayimport As String
    Dim bayimssl As String
    Dim bayimuser As String
    Dim bayimpas As String
    Dim bayimrstmailon As String

    ''' <summary>
    ''' Ten-second timer that drives OnTimedEvent2. The handler disables it on entry and re-enables
    ''' it on every exit path, so a long backup does not get a second tick running beside it.
    ''' </summary>
    Dim MyTimer2 As New Timers.Timer()

    Dim serinobul As String = ""
    Dim tempath As String = System.IO.Path.GetTempPath()
    Public Enum zipturu
        Baslama = 1
        dosyaEkleme = 2
        Bitirme = 3
        iptal = 4
        cikart = 5
    End Enum
    ''' <summary>
    ''' License state. 0 and 1 each stop a backup run in yedeklemeyap with their own log code, and
    ''' any value below 2 also blocks the rst FTP upload and pruning. It starts at 2, and both
    ''' LisansStartStop(True) and the half-hourly check set it back to 2.
    ''' </summary>
    Dim lisanssorgu As Integer = 2
    Dim lisansdosyaalbool As Boolean = False
    Dim lisansdosyaokubool As Boolean = False
    Dim lisansalmadakika As Integer = 0
    ''' <summary>
    ''' Busy flags. yedeklerigonder, mailgonder and the four pruning methods set their flag on entry
    ''' and clear it before returning, and callers loop on Application.DoEvents until it is False
    ''' before going on.
    ''' </summary>
    Dim yedeklerigondercalisiyormu As Boolean = False
    Dim mailgondercalisiyormu As Boolean = False

    Dim localyedekleriadedegoresilRun As Boolean = False
    Dim yedekleriadedegoresilAgRun As Boolean = False
    Dim yedekleriadedegoresilFtpRun As Boolean = False
    Dim yedekleriadedegoresilSolretorFtpRun As Boolean = False
    Dim sqlsmoyedekledurum As Integer = 0
    Dim yedekhatalari As Integer = 0
    Dim downbitis As Integer = 0
    Dim guncellemecalisiyormu As Boolean = False
    Dim lisansgondermecalisiyormu As Boolean = False
    ''' <summary>
    ''' Windows service name that dosyayedeklemesqlserverdurdur finds when it stops SQL Server (tip
    ''' 0). The restart call (tip 1) reads it back, so within a job the stop must come before the
    ''' restart, and nothing may reset the field between them.
    ''' </summary>
    Dim dosyaolarakyedeklemeicinsqlserverservisadi As String = ""
    Dim lisansicinsaat As Integer = 0
    Dim lisansicindakika As Integer = 0
    ''' <summary>
    ''' Minute-and-hour key of the last tick that started a run. The timer fires about six times a
    ''' minute, and this key limits the rest of the handler to one pass per clock minute.
    ''' </summary>
    Dim yedeklemeyaptisaatdakida As String

    ''' <summary>
    ''' Win32 LogonUser, called with logon type 9 (new credentials) and the default provider. The
    ''' token's credentials are used only for outbound network access such as the share copy, and
    ''' the local identity stays the same.
    ''' </summary>
    Private Declare Auto Function LogonUser Lib "advapi32.dll" (ByVal un As String, ByVal domain As String, ByVal pw As String, ByVal LogonType As Integer, ByVal LogonProvider As Integer, ByRef Token As IntPtr) As Boolean
    ''' <summary>
    ''' Releases the token handle from LogonUser; it is called in the Finally blocks after
    ''' impersonation has been undone.
    ''' </summary>
    Public Declare Auto Function CloseHandle Lib "kernel32.dll" (ByVal handle As IntPtr) As Boolean

    ''' <summary>
    ''' Entry point. It sets Turkish culture on the calling thread, logs the start and arms MyTimer2
    ''' at 10000 ms, so the first backup check comes about ten seconds later. If wiring the timer
    ''' fails, the error is logged and no timer runs.
    ''' </summary>
    Public Sub basla()
        Try
            Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("tr-tr")
            Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo("tr-tr")
        Catch
        End Try
        Try
            logyaz("Yedekleme Servisi Çalıştı.")
            AddHandler MyTimer2.Elapsed, AddressOf OnTimedEvent2
            MyTimer2.Interval = 10000
            MyTimer2.Enabled = True
        Catch ex As Exception
            logyaz("Lisans: " & Err.Description)
            Return
        End Try
    End Sub
    ''' <summary>
    ''' Timer handler. The minute key is checked first, and a run starts only when none is in
    ''' progress. dataayarla must rebuild the table schemas before yedeklemeyukle fills them.
    ''' yedeklemeyap runs synchronously on this thread, so the half-hourly license and log steps
    ''' happen only after the backup pass returns.
    ''' </summary>
    Private Sub OnTimedEvent2(ByVal source As Object, ByVal e As Timers.ElapsedEventArgs)
        ' Disabled at once so that no further tick arrives while this one works; every exit path
        ' below switches it back on.
        MyTimer2.Enabled = False
        ' At 14:05 the minute is 5 and the hour 14, so the key below is "514".
        lisansicindakika = Now.Minute
        lisansicinsaat = Now.Hour
        ' A tick in the same clock minute as the stored key leaves at once, without loading
        ' settings.
        If yedeklemeyaptisaatdakida = lisansicindakika & lisansicinsaat Then
            MyTimer2.Enabled = True
            Return
        End If
        Try


            ' While a run is still active, the tick only re-arms the timer. The minute key is not
            ' updated, so a later tick in the same minute can still start a run once the earlier
            ' one has ended.
            If yedeklemecalisiyormu = False Then

                ' The key is stored before the run starts, so the remaining ticks of this minute
                ' stop at the check above even if the run finishes quickly.
                yedeklemeyaptisaatdakida = lisansicindakika & lisansicinsaat
                dataayarla()
                yedeklemeyukle()
                yedeklemeyap()
            Else
                MyTimer2.Enabled = True
                Return
            End If
            Try

                ' License refresh at minute 30 of each hour from 8 through 17, at most once per
                ' hour, tracked in degiskenler.lisansicinsaatkontrol. For example, at 09:30 with
                ' stored hour 8, the check runs and stores 9, so a repeat at 09:30 is skipped.
                If lisansicinsaat >= 8 And lisansicinsaat <= 17 And lisansicindakika = 30 Then
                    If degiskenler.lisansicinsaatkontrol <> lisansicinsaat Then
                        lisanssorgu = 2
                        lisansyap()
                        degiskenler.lisansicinsaatkontrol = lisansicinsaat
                    End If
                End If
                ' The log upload has no upper hour bound, so it also runs at minute 30 of hours 18
                ' to 23. Errors in either step are swallowed, so the timer is still re-enabled
                ' after them.
                If lisansicinsaat >= 8 And lisansicindakika = 30 Then
                    Logdosyagonder()
                End If
            Catch

            End Try
            MyTimer2.Enabled = True
        Catch
            MyTimer2.Enabled = True
            Return
        End Try
    End Sub
    Public Sub lisansyap()
    End Sub
    Public Sub mesajlar(ByVal Value As String)
    End Sub
    ''' <summary>
    ''' False ends the application's message loop and exits the application; True restores
    ''' lisanssorgu to 2, which lets backups and the rst FTP steps run.
    ''' </summary>
    Public Sub LisansStartStop(ByVal Value As Boolean)
        If Value = False Then
            Application.ExitThread()
            Application.Exit()
        End If
        If Value = True Then
            lisanssorgu = 2
        End If

    End Sub
    ''' <summary>
    ''' Loads both mail configurations into fields for mailgonder. The mail table is read row by
    ''' row, so the last row's values win. A failure while reading it sets mailon to 0, which turns
    ''' customer mail off. A failure reading the INI values turns off the second set in the same
    ''' way.
    ''' </summary>
    Public Sub mailoku()
        Try
            SQLliteconnect.Close()
            SQLliteconnect.ConnectionString = "Data Source=" & Application.StartupPath & "\data.dbs;Version=3;New=False;Compress=True;"
            SQLliteconnect.Open()
            SQLlitecommand = SQLliteconnect.CreateCommand
            SQLlitecommand.CommandText = "select * from mail"
            SQLlitereader = SQLlitecommand.ExecuteReader()
            While SQLlitereader.Read()
                mailtip = SQLlitereader("tip")
                mailon = SQLlitereader("mailon")
                mkonu = SQLlitereader("konu")
                mgonmail = SQLlitereader("gonmail")
                malmail = SQLlitereader("almail")
                msmtp = SQLlitereader("smtp")
                Try
                    ' The port column may hold the port and the SSL flag joined by a dash:
                    ' "587-True" gives mport "587" and mssl "True". Without a dash, index 1
                    ' throws, mport takes the whole value, and mssl keeps what it held before.
                    mport = Split(SQLlitereader("port"), "-")(0)
                    mssl = Split(SQLlitereader("port"), "-")(1)
                Catch
                    mport = SQLlitereader("port")
                End Try

                muser = SQLlitereader("user")
                mpas = sifrecoz(SQLlitereader("sifre"))
            End While
            SQLliteconnect.Close()
        Catch
            mailon = 0
            SQLliteconnect.Close()
        End Try
        Try
            rstmailtip = sifrecoz(ReadINI("SolretorMcon", "mailtip", Application.StartupPath & "\SolretorMcon.solretor"))
            rstmailon = sifrecoz(ReadINI("SolretorMcon", "mailon", Application.StartupPath & "\SolretorMcon.solretor"))
            rstmkonu = sifrecoz(ReadINI("SolretorMcon", "mkonu", Application.StartupPath & "\SolretorMcon.solretor"))
            rstmgonmail = sifrecoz(ReadINI("SolretorMcon", "mgonmail", Application.StartupPath & "\SolretorMcon.solretor"))
            rstmalmail = sifrecoz(ReadINI("SolretorMcon", "malmail", Application.StartupPath & "\SolretorMcon.solretor"))
            rstmsmtp = sifrecoz(ReadINI("SolretorMcon", "msmtp", Application.StartupPath & "\SolretorMcon.solretor"))
            rstmport = sifrecoz(ReadINI("SolretorMcon", "mport", Application.StartupPath & "\SolretorMcon.solretor"))
            rstmssl = sifrecoz(ReadINI("SolretorMcon", "ssl", Application.StartupPath & "\SolretorMcon.solretor"))
            rstmuser = sifrecoz(ReadINI("SolretorMcon", "muser", Application.StartupPath & "\SolretorMcon.solretor"))
            rstmpas = sifrecoz(ReadINI("SolretorMcon", "mpas", Application.StartupPath & "\SolretorMcon.solretor"))
        Catch
            rstmailon = 0
        End Try

    End Sub
    ''' <summary>
    ''' Deletes the .BAK files that sqlsmoyedekle writes into the temp folder, top level only. A
    ''' missing folder or a locked file ends the loop without a log entry, and any remaining files
    ''' stay in place.
    ''' </summary>
    Public Sub gecicibakdosyalarisil(ByVal gecicidizinal)
        Try
            Dim gecicidosyalari() As String = System.IO.Directory.GetFiles(gecicidizinal, "*.BAK", SearchOption.TopDirectoryOnly)
            For Each itm As String In gecicidosyalari
                System.IO.File.Delete(itm)
            Next
        Catch

        End Try
    End Sub
    ''' <summary>
    ''' Removes leftover .rtmp archives and a ProgramAyar.backup file from the temp folder. It is
    ''' called before a run, so a stale archive is not shipped, and again after sending. An error
    ''' stops the deletion without being reported.
    ''' </summary>
    Public Sub gecicidosyalarisil(ByVal gecicidizinal)
        Try
            Dim gecicidosyalari() As String = System.IO.Directory.GetFiles(gecicidizinal, "*.rtmp", SearchOption.TopDirectoryOnly)
            For Each itm As String In gecicidosyalari
                System.IO.File.Delete(itm)
            Next
            Dim gecicidosyalari1() As String = System.IO.Directory.GetFiles(gecicidizinal, "ProgramAyar.backup", SearchOption.TopDirectoryOnly)
            For Each itm As String In gecicidosyalari1
                System.IO.File.Delete(itm)
            Next
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Runs every due job in yedekdata, one after another. A job is due when its saat matches the
    ''' current HHmm and it has not been marked for today, or once after startup when its start flag
    ''' is "1". For each due job it builds a zip, queues it and restores databases and services. It
    ''' then sends all queued archives, mails the log, cleans up and may shut down.
    ''' </summary>
    Public Sub yedeklemeyap()
        Try
            ' Set again here because the timer raises Elapsed on a thread-pool thread, which does
            ' not take the culture set in basla. The CType of each job's saat text to Date below
            ' parses under this culture.
            Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("tr-tr")
            Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo("tr-tr")
        Catch
        End Try
        yedeklemecalisiyormu = True
        ' Timestamp placed in every archive name. Day 7, month 3 at 09:05 gives "07-03-", then the
        ' four-digit year, a space and "09-05". The pruning methods read the date back from this
        ' exact layout, so changing it breaks pruning.
        Dim tarihtext As String = Format(Now.Day, "00") & "-" & Format(Now.Month, "00") & "-" & Now.Year & " " & Format(Now.Hour, "00") & "-" & Format(Now.Minute, "00")
        Dim sqlzipdatabaselist As New List(Of String)
        Dim gonderidostayridr As DataRow
        Dim saat As Date
        Dim islemsaati As Integer = 0
        ' Current time as HHmm text, "0905" at 09:05; job times are built the same way below, so
        ' the two can match.
        degiskenler.kontrolsaati = Format(Now.Hour, "00") & Format(Now.Minute, "00")
        logyazsifirla()
        gecicidosyalarisil(degiskenler.gecicidizin)
        ' Emptied so that archives queued by an earlier run are not sent again.
        yedekgonderdata.Rows.Clear()

        Try
            For rws As Integer = 0 To yedekdata.Rows.Count - 1
                ' Jobs with genelon "0" are switched off and skipped here.
                If yedekdata.Rows(rws)("genelon") = "0" Then
                    Continue For
                End If
                Try
                    saat = CType(yedekdata.Rows(rws)("saat"), Date)
                    ' A saat of 09:05 gives "0905", which becomes the number 905 in the Integer. A
                    ' saat that does not convert to Date is logged and the job is skipped.
                    islemsaati = Format(saat.Hour, "00") & Format(saat.Minute, "00")
                Catch ex As Exception
                    logyaz(Err.Description)
                    webservislog(Err.Description)
                    Continue For
                End Try

                ' Scheduled case. tarihkontrol holds the day-month-year when this row last ran in
                ' the current pass, which stops a second start on the same day. Because it is
                ' reset on every load, the minute key in OnTimedEvent2 is what prevents repeats
                ' across ticks.
                If islemsaati = degiskenler.kontrolsaati Then
                    If yedekdata.Rows(rws)("tarihkontrol") = Format(Now.Day, "00") & "-" & Format(Now.Month, "00") & "-" & Now.Year Then
                        Continue For
                    Else
                        yedekdata.Rows(rws)("tarihkontrol") = Format(Now.Day, "00") & "-" & Format(Now.Month, "00") & "-" & Now.Year
                        ' Only the job at the latest scheduled time (sonyedeksaati) arms the
                        ' shutdown that follows the run.
                        If degiskenler.sonyedeksaati = islemsaati Then
                            degiskenler.bilgisayarikapatabilir = True
                        End If
                    End If
                Else
                    ' Unscheduled case. Right after program start, the first job with start "1"
                    ' runs once. Clearing programsimdiacildi makes later start jobs in this pass
                    ' skip.
                    If degiskenler.programsimdiacildi And yedekdata.Rows(rws)("start") = "1" Then
                        degiskenler.programsimdiacildi = False
                    Else
                        Continue For
                    End If
                End If

                ' The checks below end the whole run, not just this job. Each one logs, flags an
                ' error, sends the log mail, waits for mailgonder to clear its flag and returns.
                ' Archives already queued in this pass are not sent.
                If Not (System.IO.Directory.Exists(degiskenler.gecicidizin)) Then
                    logyaz("Geçici Yedek Konumu Klasörü Bulunamadı. ")
                    webservislog("Geçici Yedek Konumu Klasörü Bulunamadı. ")
                    degiskenler.hataolustubilgisi = 1
                    mailgonder()
                    While mailgondercalisiyormu
                        Application.DoEvents()
                    End While
                    yedeklemecalisiyormu = False
                    Return
                End If

                ' yedeklemeaktifmi comes from the genel table's winstart column; "0" stops the
                ' run.
                If degiskenler.yedeklemeaktifmi = "0" Then
                    logyaz("Yedekleme Kapalı.")
                    webservislog("Yedekleme Kapalı.")
                    degiskenler.hataolustubilgisi = 1
                    mailgonder()
                    While mailgondercalisiyormu
                        Application.DoEvents()
                    End While
                    yedeklemecalisiyormu = False
                    Return
                End If

                ' lisanssorgu 0 and 1 each stop the run with their own log code; only 2 lets it go
                ' on.
                If lisanssorgu = 0 Then
                    logyaz("Lisans Hatası 100")
                    webservislog("Lisans Hatası 100")
                    degiskenler.hataolustubilgisi = 1
                    mailgonder()
                    While mailgondercalisiyormu
                        Application.DoEvents()
                    End While
                    yedeklemecalisiyormu = False
                    Return
                End If
                If lisanssorgu = 1 Then
                    logyaz("Lisans Hatası 120")
                    webservislog("Lisans Hatası 120")
                    degiskenler.hataolustubilgisi = 1
                    mailgonder()
                    While mailgondercalisiyormu
                        Application.DoEvents()
                    End While
                    yedeklemecalisiyormu = False
                    Return
                End If


                ' Zip64 is used only when sizes require it, so large .BAK files can still be
                ' stored.
                Dim zipyedek As New ZipFile
                zipyedek.UseZip64WhenSaving = Zip64Option.AsNecessary

                logyaz(yedekdata.Rows(rws)("ack") & " (" & tarihtext & ") " & "Yedeklemesi Yapılıyor...")
                Dim gonderidox As String
                'Sql ve dosya yaytılı bul
                If yedekdata.Rows(rws)("sqlon") = "1" Then
                    sqlzipdatabaselist.Clear()
                    If yedekdata.Rows(rws)("sqlbackup") = "1" Then
                        If sqlsmoyedeklebaglan(yedekdata.Rows(rws)("sqlserver"), yedekdata.Rows(rws)("sqluser"), yedekdata.Rows(rws)("sqlpas")) = True Then
                            ' Column 2 of databasedata is name, as laid out by dataayarla.
                            Dim sqlcmbdatabaselist As DataRow() = databasedata.Select("yref = '" & yedekdata.Rows(rws)("id") & "'")
                            For Each foundRow As DataRow In sqlcmbdatabaselist
                                Try
                                    If sqlsmoyedekle(yedekdata.Rows(rws)("sqlserver"), foundRow(2).ToString, degiskenler.gecicidizin & "\" & foundRow(2).ToString & ".BAK", yedekdata.Rows(rws)("sqluser"), yedekdata.Rows(rws)("sqlpas")) = True Then
                                        Try
                                            zipyedek.AddFile(degiskenler.gecicidizin & "\" & foundRow(2).ToString & ".BAK", "")
                                        Catch ex As Exception
                                            logyaz(foundRow(2).ToString & " " & Err.Description)
                                            webservislog(Err.Description)
                                        End Try

                                    End If
                                Catch
                                End Try

                            Next
                        End If
                    End If
                    sqlzipdatabaselist.Clear()
                    ' File-level copy of databases. "1" takes the linked databases offline, and
                    ' "2" stops the whole SQL Server service. If that step fails, GoTo notlisted
                    ' skips adding the tur 3 files, but the restore step after the archive is
                    ' saved still runs for this job.
                    If yedekdata.Rows(rws)("dosyabackup") = "1" Or yedekdata.Rows(rws)("dosyabackup") = "2" Then
                        Dim sqlcmbdatabaselist As DataRow() = databasedata.Select("yref = '" & yedekdata.Rows(rws)("id") & "'")
                        For Each foundRow As DataRow In sqlcmbdatabaselist
                            sqlzipdatabaselist.Add(foundRow(2).ToString)
                        Next
                        dosyaolarakyedeklemeicinsqlserverservisadi = ""
                        If yedekdata.Rows(rws)("dosyabackup") = "1" Then
                            If databaselarikapatac(0, sqlzipdatabaselist, yedekdata.Rows(rws)("sqlserver"), yedekdata.Rows(rws)("sqluser"), yedekdata.Rows(rws)("sqlpas")) = False Then
                                GoTo notlisted
                            End If
                        ElseIf yedekdata.Rows(rws)("dosyabackup") = "2" Then
                            If dosyayedeklemesqlserverdurdur(0, yedekdata.Rows(rws)("sqlserver"), yedekdata.Rows(rws)("sqlserver"), yedekdata.Rows(rws)("sqluser"), yedekdata.Rows(rws)("sqlpas")) = False Then
                                GoTo notlisted
                            End If
                        Else
                            GoTo notlisted
                        End If
                        ' tur '3' rows are the files copied while the database is down; column 5
                        ' is yol, the full path. Each is added at the archive root unless
                        ' ContainsEntry reports the path as already present.
                        Dim dosyalar As DataRow() = dosyadata.Select("yref = '" & yedekdata.Rows(rws)("id") & "' AND tur = '3'")
                        For Each found As DataRow In dosyalar
                            Try
                                If zipyedek.ContainsEntry(found(5).ToString) = False Then
                                    zipyedek.AddFile(found(5).ToString, "")
                                End If
                            Catch ex As Exception
                                logyaz(found(5).ToString & " " & Err.Description)
                                webservislog(Err.Description)
                            End Try
                        Next
                    End If
notlisted:
                End If

                ' Services linked to the job (column 1 is name) are stopped before any file is
                ' read, so their files are not in use. They are started again after the archive is
                ' saved.
                If yedekdata.Rows(rws)("servison") = "1" Then
                    Dim servisler As DataRow() = servisdata.Select("yref = '" & yedekdata.Rows(rws)("id") & "'")
                    For Each servis As DataRow In servisler
                        srvisstoprun(0, servis(1).ToString)
                    Next
                End If

                ' Column 3 is tur. tur 1 is a single file, added with its folder path kept inside
                ' the archive. tur 2 is a folder, added under an entry named after its last
                ' segment: "D:\Data\" is trimmed to "D:\Data" and stored as "Data".
                If yedekdata.Rows(rws)("dosyaon") = "1" Then
                    Dim dosyalar As DataRow() = dosyadata.Select("yref = '" & yedekdata.Rows(rws)("id") & "' AND (tur = '1' OR tur = '2')")
                    For Each found As DataRow In dosyalar
                        If found(3).ToString = "1" Then
                            Try
                                zipyedek.AddFile(found(5).ToString)
                            Catch ex As Exception
                                logyaz(found(5).ToString & " " & Err.Description)
                                webservislog(Err.Description)
                            End Try
                        End If
                        If found(3).ToString = "2" Then
                            Try
                                zipyedek.AddDirectory(found(5).ToString, System.IO.Path.GetFileName(found(5).ToString.TrimEnd(System.IO.Path.DirectorySeparatorChar)))
                            Catch ex As Exception
                                logyaz(found(5).ToString & " " & Err.Description)
                                webservislog(Err.Description)
                            End Try
                        End If
                    Next
                End If
                Try
                    ' The archive is written to the temp folder as an .rtmp named from the job id.
                    ' A failure is logged and flagged, but the job is still queued below.
                    zipyedek.Save(degiskenler.gecicidizin & "\SolretorYedek" & yedekdata.Rows(rws)("id") & ".rtmp")
                    zipyedek.Dispose()
                    logyaz(yedekdata.Rows(rws)("ack") & " (" & tarihtext & ") " & "Yedeklemesi Tamamlandı.")
                Catch ex As Exception
                    degiskenler.hataolustubilgisi = 1
                    logyaz(ex.Message)
                    webservislog(ex.Message)
                End Try

                ' Final name used at every destination. Job "Accounts" gives "Accounts #07-03-YYYY
                ' 09-05#.zip", and the # marks let the pruning methods cut out the date.
                gonderidox = yedekdata.Rows(rws)("ack") & " #" & tarihtext & "#.zip"
                ' Databases and the SQL service are brought back before encryption and sending, so
                ' the downtime covers only the building of the archive.
                If yedekdata.Rows(rws)("sqlon") = "1" Then
                    If yedekdata.Rows(rws)("dosyabackup") = "1" Then
                        sqlzipdatabaselist.Clear()
                        Dim sqlcmbdatabaselist As DataRow() = databasedata.Select("yref = '" & yedekdata.Rows(rws)("id") & "'")
                        For Each foundRow As DataRow In sqlcmbdatabaselist
                            sqlzipdatabaselist.Add(foundRow(2).ToString)
                        Next
                        databaselarikapatac(1, sqlzipdatabaselist, yedekdata.Rows(rws)("sqlserver"), yedekdata.Rows(rws)("sqluser"), yedekdata.Rows(rws)("sqlpas"))
                    End If
                    If yedekdata.Rows(rws)("dosyabackup") = "2" Then
                        dosyayedeklemesqlserverdurdur(1, yedekdata.Rows(rws)("sqlserver"), yedekdata.Rows(rws)("sqlserver"), yedekdata.Rows(rws)("sqluser"), yedekdata.Rows(rws)("sqlpas"))
                    End If
                End If

                ' With encryption on, the .rtmp path is passed to dosyasifreleme.sifrele and the
                ' target name switches to .zipx. The temp path stored in the queue stays the same.
                If yedeksifrele = "1" Then
                    dosyasifreleme.sifrele(degiskenler.gecicidizin & "\SolretorYedek" & yedekdata.Rows(rws)("id") & ".rtmp", "BACKUP_ENCRYPTION_KEY")
                    logyaz("Yedek Dosyası Şifrelendi")
                    gonderidox = yedekdata.Rows(rws)("ack") & " #" & tarihtext & "#.zipx"
                End If
                ' The queue row copies the job's destination settings, so yedeklerigonder needs
                ' nothing from yedekdata.
                gonderidostayridr = yedekgonderdata.NewRow
                gonderidostayridr("tmp") = degiskenler.gecicidizin & "\SolretorYedek" & yedekdata.Rows(rws)("id") & ".rtmp"
                gonderidostayridr("zip") = gonderidox
                gonderidostayridr("localon") = yedekdata.Rows(rws)("localon")
                gonderidostayridr("agon") = yedekdata.Rows(rws)("agon")
                gonderidostayridr("ftpon") = yedekdata.Rows(rws)("ftpon")
                gonderidostayridr("local") = yedekdata.Rows(rws)("local")
                gonderidostayridr("local1") = yedekdata.Rows(rws)("local1")
                gonderidostayridr("ag") = yedekdata.Rows(rws)("ag")
                gonderidostayridr("ftpserver") = yedekdata.Rows(rws)("ftpserver")
                gonderidostayridr("port") = yedekdata.Rows(rws)("port")
                gonderidostayridr("ftpaltkls") = yedekdata.Rows(rws)("ftpaltkls")
                gonderidostayridr("ftpuser") = yedekdata.Rows(rws)("ftpuser")
                gonderidostayridr("ftppas") = yedekdata.Rows(rws)("ftppas")
                gonderidostayridr("sifagon") = yedekdata.Rows(rws)("sifagon")
                gonderidostayridr("paypc") = yedekdata.Rows(rws)("paypc")
                gonderidostayridr("paykls") = yedekdata.Rows(rws)("paykls")
                gonderidostayridr("payuser") = yedekdata.Rows(rws)("payuser")
                gonderidostayridr("paypas") = yedekdata.Rows(rws)("paypas")
                gonderidostayridr("rstftpon") = yedekdata.Rows(rws)("rstftpon")
                gonderidostayridr("adet") = yedekdata.Rows(rws)("adet")
                yedekgonderdata.Rows.Add(gonderidostayridr)

                If yedekdata.Rows(rws)("servison") = "1" Then
                    Dim servisler As DataRow() = servisdata.Select("yref = '" & yedekdata.Rows(rws)("id") & "'")
                    For Each servis As DataRow In servisler
                        srvisstoprun(1, servis(1).ToString)
                    Next
                End If

            Next
        Catch
            ' An error that escapes the per-job handlers ends the loop. Temp archives and .BAK
            ' files are deleted, and the error is logged to both logs.
            gecicidosyalarisil(degiskenler.gecicidizin)
            gecicibakdosyalarisil(degiskenler.gecicidizin)
            logyaz(Err.Description)
            webservislog(Err.Description)
        End Try
        ' Sends and clears the control log gathered so far in this run.
        ydkloggonder()
        ' Send, mail and cleanup run only when at least one archive was queued. The busy flag of
        ' each stage is waited on before the next one starts.
        If yedekgonderdata.Rows.Count > 0 Then
            yedeklerigonder()
            While yedeklerigondercalisiyormu
                Application.DoEvents()
            End While
            mailgonder()
            While mailgondercalisiyormu
                Application.DoEvents()
            End While
            gecicidosyalarisil(degiskenler.gecicidizin)
            gecicibakdosyalarisil(degiskenler.gecicidizin)
            ydkloggonder()
            ' Shutdown needs three things: the current HHmm as a number must be at or past
            ' sonyedeksaati, the genel shut setting must be "1", and the latest-time job must have
            ' run. With sonyedeksaati 2330, a run ending at 23:41 gives 2341 and shuts down. "-s
            ' -f" forces running programs to close.
            Dim saatperiod As Integer = Format(Now.Hour, "00") & Format(Now.Minute, "00")
            If saatperiod >= degiskenler.sonyedeksaati And degiskenler.ydektensonrapckapat = "1" And degiskenler.bilgisayarikapatabilir = True Then
                degiskenler.bilgisayarikapatabilir = False
                logyaz("Bilgisayar Kapatıldı")
                Process.Start("shutdown", "-s -f")
            End If
        End If
        yedeklemecalisiyormu = False
    End Sub

    ''' <summary>
    ''' tip 0 stops the named service if it is running and blocks in WaitForStatus, with no time
    ''' limit, until it reports Stopped. tip 1 starts a stopped service and waits for Running. A
    ''' service already in the target state is only logged. Errors are logged, not rethrown, so the
    ''' job goes on.
    ''' </summary>
    Public Sub srvisstoprun(ByVal tip As Integer, ByVal servisname As String)
        Dim service1 As New ServiceProcess.ServiceController
        Try
            If tip = 0 Then
                service1.ServiceName = servisname
                If service1.Status = ServiceProcess.ServiceControllerStatus.Running Then
                    service1.Stop()
                    service1.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped)
                    While service1.Status = ServiceProcess.ServiceControllerStatus.Running
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    logyaz(servisname & " Servisi Durduruldu")
                Else
                    logyaz(servisname & " Servisi Durduruldu")
                End If
            End If
        Catch
            logyaz(servisname & " Servisi Durdurulamadı.  " & Err.Description)
        End Try
        Try
            If tip = 1 Then
                service1.ServiceName = servisname
                If service1.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                    service1.Start()
                    service1.WaitForStatus(ServiceProcess.ServiceControllerStatus.Running)
                    While service1.Status = ServiceProcess.ServiceControllerStatus.Stopped
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    logyaz(servisname & " Servisi Çalıştırıldı")
                Else
                    logyaz(servisname & " Servisi Çalıştırıldı")
                End If
            End If
        Catch
            logyaz(servisname & " Servisi Çalıştırılamadı.  " & Err.Description)
            webservislog(servisname & " Servisi Çalıştırılamadı.  " & Err.Description)
        End Try
    End Sub
    ''' <summary>
    ''' Opens conbak with SQL Server authentication for the BACKUP statements. Any open connection
    ''' is closed first so the new server and credentials take effect. A failure sets the error
    ''' flag, which makes the error-only mails go out.
    ''' </summary>
    Public Function sqlsmoyedeklebaglan(ByVal serveradi As String, ByVal serveruser As String, ByVal serverpassword As String) As Boolean
        Try
            If conbak.State = ConnectionState.Open Then
                conbak.Close()
            End If
            conbak.ConnectionString = "Server=" & serveradi & ";User ID=" & serveruser & ";Password=" & serverpassword
            conbak.Open()
            If conbak.State = ConnectionState.Open Then
                logyaz("Sql Bağlandı")
                Return True
            Else
                logyaz("Sql Bağlantı Hatası")
                Return False
            End If
        Catch
            degiskenler.hataolustubilgisi = 1
            logyaz(".BAK Dosya Yedeklemesi İçin Server Bağlantısında Hata Oluştu " & Err.Description)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs BACKUP DATABASE on conbak, which sqlsmoyedeklebaglan must have opened. The timeout of
    ''' 18000 seconds allows five hours per database. The name is bracket-quoted with ] doubled, so
    ''' a]b becomes [a]]b], and the target path is a parameter. The SQL Server service writes the
    ''' file, so the path must be reachable from the server.
    ''' </summary>
    Public Function sqlsmoyedekle(ByVal serveradi As String, ByVal database As String, ByVal backupyeri As String, ByVal serveruser As String, ByVal serverpassword As String) As Boolean
        Try
            cmdbak.Connection = conbak
            cmdbak.CommandTimeout = 18000
            cmdbak.CommandText = "BACKUP DATABASE [" & Replace(database, "]", "]]") & "] TO DISK = @backupyeri WITH STATS"
            cmdbak.Parameters.Clear()
            cmdbak.Parameters.AddWithValue("@backupyeri", backupyeri)
            cmdbak.ExecuteNonQuery()
            Return True
        Catch
            degiskenler.hataolustubilgisi = 1
            logyaz(database & ".BAK Dosya Yedeklemesi Hata Oluştu " & Err.Description)
            webservislog(database & ".BAK Dosya Yedeklemesi Hata Oluştu " & Err.Description)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ships each queued archive to every enabled destination in turn: up to two local folders, the
    ''' network share, the job's FTP server and, when allowed, the rst FTP server. After each copy,
    ''' the matching method prunes old archives there using the job's adet day count. Failures are
    ''' logged and the next destination is still tried.
    ''' </summary>
    Public Sub yedeklerigonder()
        yedeklerigondercalisiyormu = True
        For rws As Integer = 0 To yedekgonderdata.Rows.Count - 1
            If yedekgonderdata.Rows(rws)("localon") = "1" Then
                If yedekgonderdata.Rows(rws)("local").ToString <> "" Then

                    ' A configured folder that does not exist is logged and skipped, with no copy
                    ' and no pruning.
                    If System.IO.Directory.Exists(yedekgonderdata.Rows(rws)("local")) Then
                        localgonder(yedekgonderdata.Rows(rws)("tmp"), yedekgonderdata.Rows(rws)("local") & "\" & yedekgonderdata.Rows(rws)("zip"))

                        localyedekleriadedegoresil(yedekgonderdata.Rows(rws)("adet"), yedekgonderdata.Rows(rws)("local"))
                        While localyedekleriadedegoresilRun
                            Application.DoEvents()
                        End While
                    Else
                        logyaz(yedekgonderdata.Rows(rws)("local") & " Dosya Konumu1 Bulunamadı")
                        webservislog(yedekgonderdata.Rows(rws)("local") & " Dosya Konumu1 Bulunamadı")
                    End If
                End If
                If yedekgonderdata.Rows(rws)("local1").ToString <> "" Then
                    If System.IO.Directory.Exists(yedekgonderdata.Rows(rws)("local1")) Then
                        localgonder(yedekgonderdata.Rows(rws)("tmp"), yedekgonderdata.Rows(rws)("local1") & "\" & yedekgonderdata.Rows(rws)("zip"))

                        localyedekleriadedegoresil(yedekgonderdata.Rows(rws)("adet"), yedekgonderdata.Rows(rws)("local1"))
                        While localyedekleriadedegoresilRun
                            Application.DoEvents()
                        End While
                    Else
                        logyaz(yedekgonderdata.Rows(rws)("local1") & " Dosya Konumu2 Bulunamadı")
                        webservislog(yedekgonderdata.Rows(rws)("local1") & " Dosya Konumu2 Bulunamadı")
                    End If
                End If
            End If
            If yedekgonderdata.Rows(rws)("agon") = "1" Then
                aggonder(yedekgonderdata.Rows(rws)("sifagon"), yedekgonderdata.Rows(rws)("tmp"), yedekgonderdata.Rows(rws)("zip"), yedekgonderdata.Rows(rws)("ag"), yedekgonderdata.Rows(rws)("paypc"), yedekgonderdata.Rows(rws)("paykls"), yedekgonderdata.Rows(rws)("payuser"), yedekgonderdata.Rows(rws)("paypas"))
                yedekleriadedegoresilAg(yedekgonderdata.Rows(rws)("sifagon"), yedekgonderdata.Rows(rws)("adet"), yedekgonderdata.Rows(rws)("ag"), yedekgonderdata.Rows(rws)("paypc"), yedekgonderdata.Rows(rws)("paykls"), yedekgonderdata.Rows(rws)("payuser"), yedekgonderdata.Rows(rws)("paypas"))
                While yedekleriadedegoresilAgRun
                    Application.DoEvents()
                End While
            End If
            If yedekgonderdata.Rows(rws)("ftpon") = "1" Then
                ftpgonder(yedekgonderdata.Rows(rws)("tmp"), yedekgonderdata.Rows(rws)("zip"), yedekgonderdata.Rows(rws)("ftpserver"), yedekgonderdata.Rows(rws)("port"), yedekgonderdata.Rows(rws)("ftpaltkls"), yedekgonderdata.Rows(rws)("ftpuser"), yedekgonderdata.Rows(rws)("ftppas"))
                yedekleriadedegoresilFtp(yedekgonderdata.Rows(rws)("adet"), yedekgonderdata.Rows(rws)("ftpserver"), yedekgonderdata.Rows(rws)("port"), yedekgonderdata.Rows(rws)("ftpaltkls"), yedekgonderdata.Rows(rws)("ftpuser"), yedekgonderdata.Rows(rws)("ftppas"))
                While yedekleriadedegoresilFtpRun
                    Application.DoEvents()
                End While
            End If
            ' The rst FTP step also needs the first character of the program info that lsn returns
            ' for AfProgramId to be "1".
            If yedekgonderdata.Rows(rws)("rstftpon") = "1" And Mid(lsn.ProgramBilgileri(Lisans.PrgBilgi.AfProgramId), 1, 1) = "1" Then
                rstftpgonder(yedekgonderdata.Rows(rws)("tmp"), yedekgonderdata.Rows(rws)("zip"))
                yedekleriadedegoresilSolretorFtp(yedekgonderdata.Rows(rws)("adet"))
                While yedekleriadedegoresilSolretorFtpRun
                    Application.DoEvents()
                End While
            End If
        Next
        yedeklerigondercalisiyormu = False
    End Sub
    ''' <summary>
    ''' Copies the temp archive to the target path in 1024-byte reads, overwriting any file with the
    ''' same name (FileMode.Create). The field streams are closed first in case an earlier call
    ''' failed with them open. DoEvents between chunks lets queued messages run during long copies,
    ''' and any error marks the run as failed.
    ''' </summary>
    Public Sub localgonder(ByVal temp As String, ByVal zip As String)

        Dim flen As Long = 0
        Dim buffer(1024) As Byte
        Dim count As Integer = 0
        Try
            agsr.Close()
        Catch
        End Try
        Try
            agsw.Close()
        Catch
        End Try
        Try
            agsr = New FileStream(temp, FileMode.Open)
            agsw = New FileStream(zip, FileMode.Create)
            flen = agsr.Length

            ' The loop ends when the read position reaches the length captured before copying.
            ' count is the number of bytes actually read, so the last short chunk is written at
            ' its exact size.
            Do While agsr.Position < flen
                count = agsr.Read(buffer, 0, 1024)
                agsw.Write(buffer, 0, count)
                System.Windows.Forms.Application.DoEvents()
            Loop
            agsw.Flush()
            agsw.Close()
            agsr.Close()
            logyaz("Lokal Gönderme Tamamlandı")
        Catch
            degiskenler.hataolustubilgisi = 1
            logyaz("Lokal Gönderme Hatası :" & Trim(Err.Description))
            webservislog("Lokal Gönderme Hatası :" & Trim(Err.Description))
            Try
                agsr.Close()
            Catch
            End Try
            Try
                agsw.Close()
            Catch
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Copies the archive to a network share. With sifagon "0", File.Copy writes
    ''' &lt;ag&gt;\&lt;zip&gt; as the current account, overwriting, and returns on success. With
    ''' sifagon "1", it logs on as payuser for domain paypc, impersonates that token and copies to
    ''' \\paypc\paykls\zip. Any other value copies nothing.
    ''' </summary>
    Public Sub aggonder(ByVal sifagon As Integer, ByVal temp As String, ByVal zip As String, ByVal ag As String, ByVal paypc As String, ByVal paykls As String, ByVal payuser As String, ByVal paypas As String)
        Dim token As IntPtr = IntPtr.Zero
        Try
            agsr.Close()
        Catch
        End Try
        Try
            agsw.Close()
        Catch
        End Try
        If sifagon = "0" Then
            Try
                System.IO.File.Copy(temp, ag & "\" & zip, True)
                Return
            Catch
                degiskenler.hataolustubilgisi = 1
                logyaz(ag & " Paylaşım Klasörü Bağlantı Hatası : " & Trim(Err.Description))
                webservislog(ag & " Paylaşım Klasörü Bağlantı Hatası : " & Trim(Err.Description))
            End Try
        End If
        Try
            agsr.Close()
        Catch
        End Try
        Try
            agsw.Close()
        Catch
        End Try
        If sifagon = "1" Then
            Dim newId As WindowsIdentity = Nothing
            Dim impersonatedUser As WindowsImpersonationContext = Nothing
            Try
                ' A false return from LogonUser means no token. That case is logged without
                ' setting the error flag.
                If LogonUser(payuser, paypc, paypas, 9, 0, token) Then
                    newId = New WindowsIdentity(token)
                    ' Begin impersonating the user

                    impersonatedUser = newId.Impersonate()
                    System.IO.File.Copy(temp, "\\" & paypc & "\" & paykls & "\" & zip, True)

                    logyaz("Ağ Paylaşım Klasörü Kopyalama Tamamlandı")
                Else
                    logyaz(paypc & " Paylaşım Klasörü Bağlantı Hatası :")
                    webservislog(paypc & " Paylaşım Klasörü Bağlantı Hatası :")
                End If

            Catch ex As Exception
                degiskenler.hataolustubilgisi = 1
                logyaz(paypc & " Paylaşım Klasörü Bağlantı Hatası : " & Trim(Err.Description))
                webservislog(paypc & " Paylaşım Klasörü Bağlantı Hatası : " & Trim(Err.Description))
            Finally
                ' Stop impersonating the user.
                If impersonatedUser IsNot Nothing Then
                    ' Impersonation is undone before the token handle is closed, and both steps
                    ' are skipped when the logon produced nothing.
                    impersonatedUser.Undo()
                End If
                If token <> IntPtr.Zero Then
                    CloseHandle(token)
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Uploads the archive to the job's FTP server in passive binary mode as
    ''' /&lt;ftpaltkls&gt;/&lt;zip&gt;. A connect failure returns before any upload. An upload
    ''' failure returns without closing Ftp1, and the next FTP method closes it first.
    ''' </summary>
    Public Sub ftpgonder(ByVal temp As String, ByVal zip As String, ByVal ftpserver As String, ByVal port As String, ByVal ftpaltkls As String, ByVal ftpuser As String, ByVal ftppas As String)

        Dim flen As Long = 0
        Try
            agsr.Close()
        Catch
        End Try
        Try
            agsw.Close()
        Catch
        End Try

        Ftp1.Close()
        Ftp1.ConnectMode = EnterpriseDT.Net.Ftp.FTPConnectMode.PASV
        Ftp1.TransferType = EnterpriseDT.Net.Ftp.FTPTransferType.BINARY
        Ftp1.ServerAddress = ftpserver
        Ftp1.UserName = ftpuser
        Ftp1.Password = ftppas
        Ftp1.ConnectMode = EnterpriseDT.Net.Ftp.FTPConnectMode.PASV
        Try
            ' port arrives as text and is converted on assignment; a value that cannot be
            ' converted fails here and is handled like a connect failure.
            Ftp1.ServerPort = port
            Ftp1.Connect()
            logyaz("Ftp Bağlandı")
        Catch
            logyaz("Ftp Bağlantısı Yapılamadı")
            webservislog("Ftp Bağlantısı Yapılamadı")
            Return
        End Try

        ' The message list is reset to a single nonempty entry, so the wait loop below ends as
        ' soon as it sees that first entry is not empty.
        Ftp1.TransferCompleteMessages.Clear()
        Ftp1.TransferCompleteMessages.Add("tamam")

        If Ftp1.IsConnected Then

            Try
                ' A missing temp archive throws here and counts as a failed upload.
                Dim dosyayol As New System.IO.FileInfo(temp)
                flen = dosyayol.Length
                Try
                    ' Errors are ignored, for instance when the folder already exists, and the
                    ' upload is still tried.
                    Ftp1.CreateDirectory("\" & ftpaltkls)
                Catch
                End Try
                ' The final False asks for the remote file to be replaced rather than appended to.
                Ftp1.UploadFile(temp, "\" & ftpaltkls & "\" & zip, False)

                Do While Ftp1.TransferCompleteMessages(0) = ""
                    System.Windows.Forms.Application.DoEvents()
                Loop

                logyaz("Ftp Gönderme Tamamlandı")
            Catch
                degiskenler.hataolustubilgisi = 1
                logyaz("Ftp Gönderme Başarısız " & Trim(Err.Description))
                webservislog("Ftp Gönderme Başarısız " & Trim(Err.Description))
                Return
            End Try

        End If
        Ftp1.Close()
    End Sub
    ''' <summary>
    ''' Same upload flow as ftpgonder, but to the server from degiskenler.rst* and into
    ''' /&lt;rstftpaltkls&gt;/&lt;yedekicinvergino&gt;/&lt;zip&gt;, giving each tax number its own
    ''' folder. It does nothing while lisanssorgu is below 2 or no server was loaded; yedeklemeyukle
    ''' blanks rstftpserver when reading its settings fails.
    ''' </summary>
    Public Sub rstftpgonder(ByVal temp As String, ByVal zip As String)
        If lisanssorgu < 2 Then
            logyaz("Solretor Server Yedeklemesi Demo Lisansta Yapılamaz.")
            webservislog("Solretor Server Yedeklemesi Demo Lisansta Yapılamaz.")
            Return
        End If
        If degiskenler.rstftpserver = "" Then
            logyaz("Solretor Server Yedeklemesi İçin Server Ayarları Bulunamadı...")
            webservislog("Solretor Server Yedeklemesi İçin Server Ayarları Bulunamadı...")
            Return
        End If
        Dim flen As Long = 0
        Try
            agsr.Close()
        Catch
        End Try
        Try
            agsw.Close()
        Catch
        End Try

        Ftp1.Close()
        Ftp1.ConnectMode = EnterpriseDT.Net.Ftp.FTPConnectMode.PASV
        Ftp1.TransferType = EnterpriseDT.Net.Ftp.FTPTransferType.BINARY
        Ftp1.ServerAddress = degiskenler.rstftpserver
        Ftp1.UserName = degiskenler.rstftpuser
        Ftp1.Password = degiskenler.rstftppas
        Ftp1.ConnectMode = EnterpriseDT.Net.Ftp.FTPConnectMode.PASV
        Try
            Ftp1.ServerPort = degiskenler.rstport
            Ftp1.Connect()
            logyaz("SOLRETOR Server Bağlandı")
        Catch
            logyaz("SOLRETOR Server Yapılamadı")
            webservislog("SOLRETOR Ftp Server Yapılamadı")
            Return
        End Try

        Ftp1.TransferCompleteMessages.Clear()
        Ftp1.TransferCompleteMessages.Add("tamam")

        If Ftp1.IsConnected Then

            Try
                ' A missing temp archive throws here and counts as a failed upload.
                Dim dosyayol As New System.IO.FileInfo(temp)
                flen = dosyayol.Length
                Try
                    ' Both folder levels are requested in one call; any error is ignored and the
                    ' upload is still tried.
                    Ftp1.CreateDirectory("\" & degiskenler.rstftpaltkls & "\" & degiskenler.yedekicinvergino)
                Catch
                End Try
                Ftp1.UploadFile(temp, "\" & degiskenler.rstftpaltkls & "\" & degiskenler.yedekicinvergino & "\" & zip, False)

                Do While Ftp1.TransferCompleteMessages(0) = ""
                    System.Windows.Forms.Application.DoEvents()
                Loop

                logyaz("SOLRETOR Server Gönderme Tamamlandı")
            Catch
                degiskenler.hataolustubilgisi = 1
                logyaz("SOLRETOR Server Gönderme Başarısız " & Trim(Err.Description))
                webservislog("SOLRETOR Server Gönderme Başarısız " & Trim(Err.Description))
                Return
            End Try

        End If
        Ftp1.Close()
    End Sub
    ''' <summary>
    ''' Deletes .zip and .zipx archives in a folder whose embedded date is older than adet days
    ''' before now, comparing yyyyMMdd integers. For "Accounts #02-03-YYYY 23-30#.zip", tarih is
    ''' "02-03-YYYY 23-30", and Mid picks year, month and day to give YYYY0302. If the cutoff is
    ''' YYYY0303, the file is deleted. Only the date counts, not the time. Names without a parsable
    ''' date between # marks are kept.
    ''' </summary>
    Public Sub localyedekleriadedegoresil(ByVal adet As Integer, ByVal dosyakonumu As String)
        localyedekleriadedegoresilRun = True
        Dim tarih As String = ""
        Dim ftarihnum As Integer = 0
        ' The negative day count is built by putting "-" in front of adet. adet 0 sets the cutoff
        ' to today, so only archives from earlier days are removed.
        Dim fadet = CType("-" & adet, Integer)
        Dim eskizaman As Date = DateAdd(DateInterval.Day, fadet, Now)
        ' Format with "00" still gives four digits for the year, so the cutoff has the same
        ' yyyyMMdd shape as the parsed stamps.
        Dim altdegertarih As Integer = Format(eskizaman.Year, "00") & Format(eskizaman.Month, "00") & Format(eskizaman.Day, "00")
        Dim silinecekdosyailk As New List(Of String)
        Try
            Dim di As New IO.DirectoryInfo(dosyakonumu)
            Dim aryFi As IO.FileInfo() = di.GetFiles()
            Dim fi As IO.FileInfo
            For Each fi In aryFi
                If fi.Extension = ".zip" Or fi.Extension = ".zipx" Then
                    tarih = ""
                    ftarihnum = 0

                    Try
                        tarih = Split(fi.Name, "#")(1)
                        ftarihnum = CType(Mid(tarih, 7, 4) & Mid(tarih, 4, 2) & Mid(tarih, 1, 2), Integer)
                        If ftarihnum < altdegertarih Then
                            silinecekdosyailk.Add(fi.Name)
                        End If
                    Catch

                    End Try
                End If
            Next
            Try

                ' Deletion starts only after the whole listing is done. A failed delete stops the
                ' remaining deletes and is logged.
                For i As Integer = 0 To silinecekdosyailk.Count - 1
                    System.IO.File.Delete(dosyakonumu & "\" & silinecekdosyailk(i))
                Next
                logyaz(adet & " Günden Eski Yedek Dosyaları Silindi")
            Catch
                logyaz(adet & " Günden Eski Yedek Dosyaları Silinirken Hata Oluştu " & Err.Description)
                webservislog(adet & " Günden Eski Yedek Dosyaları Silinirken Hata Oluştu " & Err.Description)
            End Try

        Catch
            logyaz(adet & " Günden Eski Yedek Dosyaları Silinirken Hata Oluştu " & Err.Description)
            webservislog(adet & " Günden Eski Yedek Dosyaları Silinirken Hata Oluştu " & Err.Description)
        End Try
        localyedekleriadedegoresilRun = False
    End Sub
    ''' <summary>
    ''' Applies the same pruning rule as localyedekleriadedegoresil to the share. With sifagon "0"
    ''' it lists &lt;dosyakonumu&gt; as the current account. With sifagon "1" it logs on as payuser,
    ''' impersonates and lists \\paypc\paykls. The busy flag is cleared at the end in both branches.
    ''' </summary>
    Public Sub yedekleriadedegoresilAg(ByVal sifagon As Integer, ByVal adet As Integer, ByVal dosyakonumu As String, ByVal paypc As String, ByVal paykls As String, ByVal payuser As String, ByVal paypas As String)
        yedekleriadedegoresilAgRun = True
        Dim tarih As String = ""
        Dim ftarihnum As Integer = 0
        Dim fadet = CType("-" & adet, Integer)
        Dim eskizaman As Date = DateAdd(DateInterval.Day, fadet, Now)
        Dim altdegertarih As Integer = Format(eskizaman.Year, "00") & Format(eskizaman.Month, "00") & Format(eskizaman.Day, "00")
        Dim silinecekdosyailk As New List(Of String)
        Dim token As IntPtr = IntPtr.Zero
        If sifagon = "0" Then
            Try
                Dim di As New IO.DirectoryInfo(dosyakonumu)
                Dim aryFi As IO.FileInfo() = di.GetFiles()
                Dim fi As IO.FileInfo
                ' klasörde yedek dışında bir dosya varsa es geçer
                For Each fi In aryFi
                    If fi.Extension = ".zip" Or fi.Extension = ".zipx" Then
                        tarih = ""
                        ftarihnum = 0

                        Try
                            tarih = Split(fi.Name, "#")(1)
                        Catch

                        End Try

                        Try
                            ftarihnum = CType(Mid(tarih, 7, 4) & Mid(tarih, 4, 2) & Mid(tarih, 1, 2), Integer)
                            If ftarihnum < altdegertarih Then
                                silinecekdosyailk.Add(fi.Name)
                            End If
                        Catch

                        End Try
                    End If
                Next
                Try

                    For i As Integer = 0 To silinecekdosyailk.Count - 1
                        System.IO.File.Delete(dosyakonumu & "\" & silinecekdosyailk(i))
                    Next
                    logyaz(adet & " Günden Eski Ağ Yedek Dosyaları Silindi 1")

                Catch
                    logyaz(adet & " Günden Eski Ağ Yedek Dosyaları Silinirken Hata Oluştu 1" & Err.Description)
                    webservislog(adet & " Günden Eski Ağ Yedek Dosyaları Silinirken Hata Oluştu 1" & Err.Description)
                End Try

            Catch
                logyaz(adet & " Günden Eski Ağ Yedek Dosyaları Silinirken Hata Oluştu 1" & Err.Description)
                webservislog(adet & " Günden Eski Ağ Yedek Dosyaları Silinirken Hata Oluştu 1" & Err.Description)
            End Try
        End If

        If sifagon = "1" Then
            Dim newId As WindowsIdentity = Nothing
            Dim impersonatedUser As WindowsImpersonationContext = Nothing
            Try
                ' In the impersonated branch, a failed logon skips pruning without any log entry.
                If LogonUser(payuser, paypc, paypas, 9, 0, token) Then
                    newId = New WindowsIdentity(token)
                    ' Begin impersonating the user

                    impersonatedUser = newId.Impersonate()
                    Dim di As New IO.DirectoryInfo("\\" & paypc & "\" & paykls)
                    Dim aryFi As IO.FileInfo() = di.GetFiles()
                    Dim fi As IO.FileInfo
                    ' klasörde yedek dışında bir dosya varsa es geçer
                    For Each fi In aryFi
                        If fi.Extension = ".zip" Or fi.Extension = ".zipx" Then
                            tarih = ""
                            ftarihnum = 0

                            Try
                                tarih = Split(fi.Name, "#")(1)
                            Catch

                            End Try

                            Try
                                ftarihnum = CType(Mid(tarih, 7, 4) & Mid(tarih, 4, 2) & Mid(tarih, 1, 2), Integer)
                                If ftarihnum < altdegertarih Then
                                    silinecekdosyailk.Add(fi.Name)
                                End If
                            Catch

                            End Try
                        End If
                    Next
                    For i As Integer = 0 To silinecekdosyailk.Count - 1
                        System.IO.File.Delete("\\" & paypc & "\" & paykls & "\" & silinecekdosyailk(i))
                    Next
                End If

            Catch ex As Exception
                logyaz(adet & " Günden Eski Ağ Yedek Dosyaları Silinirken Hata Oluştu " & Err.Description)
                webservislog(adet & " Günden Eski Ağ Yedek Dosyaları Silinirken Hata Oluştu " & Err.Description)
            Finally
                ' Stop impersonating the user.
                If impersonatedUser IsNot Nothing Then
                    impersonatedUser.Undo()
                End If
                If token <> IntPtr.Zero Then
                    CloseHandle(token)
                End If
            End Try
        End If
        yedekleriadedegoresilAgRun = False
    End Sub
    ''' <summary>
    ''' Connects with ServerDirectory set to ftpaltkls, so the listing and DeleteFile calls work on
    ''' bare names inside that folder, then applies the same date cutoff as the local pruning. A
    ''' failure to connect or list clears the busy flag and returns.
    ''' </summary>
    Public Sub yedekleriadedegoresilFtp(ByVal adet As Integer, ByVal ftpserver As String, ByVal port As String, ByVal ftpaltkls As String, ByVal ftpuser As String, ByVal ftppas As String)
        yedekleriadedegoresilFtpRun = True
        Dim tarih As String = ""
        Dim ftarihnum As Integer = 0
        Dim fadet = CType("-" & adet, Integer)
        Dim eskizaman As Date = DateAdd(DateInterval.Day, fadet, Now)
        Dim altdegertarih As Integer = Format(eskizaman.Year, "00") & Format(eskizaman.Month, "00") & Format(eskizaman.Day, "00")
        Dim silinecekdosyailk As New List(Of String)
        Ftp1.Close()
        Ftp1.ConnectMode = EnterpriseDT.Net.Ftp.FTPConnectMode.PASV
        Ftp1.TransferType = EnterpriseDT.Net.Ftp.FTPTransferType.BINARY
        Ftp1.ServerAddress = ftpserver
        Ftp1.UserName = ftpuser
        Ftp1.Password = ftppas
        Ftp1.ServerDirectory = ftpaltkls
        Ftp1.ConnectMode = EnterpriseDT.Net.Ftp.FTPConnectMode.PASV
        Try
            Ftp1.ServerPort = port
            Ftp1.Connect()
            logyaz("Ftp Bağlandı")
        Catch
            logyaz("Ftp Bağlantısı Yapılamadı")
            webservislog("Ftp Bağlantısı Yapılamadı")
            yedekleriadedegoresilFtpRun = False
            Return
        End Try
        If Ftp1.IsConnected Then
            Try

                Dim infos As EnterpriseDT.Net.Ftp.FTPFile()

                infos = Ftp1.GetFileInfos()
                Dim info As EnterpriseDT.Net.Ftp.FTPFile
                For Each info In infos
                    Try
                        Dim orjfl = info.Name
                        ' The extension is taken from the last dot, so "Accounts #02-03-YYYY
                        ' 23-30#.zipx" gives ".zipx". A name with no dot makes Substring throw,
                        ' and the enclosing catch skips that entry.
                        Dim noktaIndex As Integer = orjfl.LastIndexOf(".")
                        Dim uzanti As String = orjfl.Substring(noktaIndex, orjfl.Length - noktaIndex)
                        If uzanti = ".zipx" Or uzanti = ".zip" Then
                            tarih = ""
                            ftarihnum = 0

                            Try
                                tarih = Split(info.Name, "#")(1)
                            Catch

                            End Try

                            Try
                                ftarihnum = CType(Mid(tarih, 7, 4) & Mid(tarih, 4, 2) & Mid(tarih, 1, 2), Integer)
                                If ftarihnum < altdegertarih Then
                                    silinecekdosyailk.Add(info.Name)
                                End If
                            Catch

                            End Try
                        End If
                    Catch

                    End Try

                Next
                For i As Integer = 0 To silinecekdosyailk.Count - 1
                    Ftp1.DeleteFile(silinecekdosyailk(i))
                Next
                logyaz(adet & " Günden Eski Yedek Dosyaları Silindi")

            Catch
                logyaz(adet & " Günden Eski Yedek Dosyaları Silinirken Hata Oluştu " & Err.Description)
                webservislog(adet & " Günden Eski Yedek Dosyaları Silinirken Hata Oluştu " & Err.Description)
                yedekleriadedegoresilFtpRun = False
                Return
            End Try

        End If
        Ftp1.Close()
        yedekleriadedegoresilFtpRun = False
    End Sub
    ''' <summary>
    ''' Prunes the per-tax-number folder on the rst server (rstftpaltkls\yedekicinvergino) by the
    ''' same rules. Like rstftpgonder, it does nothing while lisanssorgu is below 2.
    ''' </summary>
    Public Sub yedekleriadedegoresilSolretorFtp(ByVal adet As Integer)
        yedekleriadedegoresilSolretorFtpRun = True
        If lisanssorgu < 2 Then
            yedekleriadedegoresilSolretorFtpRun = False

            Return
        End If
        Dim tarih As String = ""
        Dim ftarihnum As Integer = 0
        Dim fadet = CType("-" & adet, Integer)
        Dim eskizaman As Date = DateAdd(DateInterval.Day, fadet, Now)
        Dim altdegertarih As Integer = Format(eskizaman.Year, "00") & Format(eskizaman.Month, "00") & Format(eskizaman.Day, "00")
        Dim silinecekdosyailk As New List(Of String)
        Ftp1.Close()
        Ftp1.ConnectMode = EnterpriseDT.Net.Ftp.FTPConnectMode.PASV
        Ftp1.TransferType = EnterpriseDT.Net.Ftp.FTPTransferType.BINARY
        Ftp1.ServerAddress = degiskenler.rstftpserver
        Ftp1.UserName = degiskenler.rstftpuser
        Ftp1.Password = degiskenler.rstftppas
        Ftp1.ServerDirectory = degiskenler.rstftpaltkls & "\" & degiskenler.yedekicinvergino
        Ftp1.ConnectMode = EnterpriseDT.Net.Ftp.FTPConnectMode.PASV
        Try
            Ftp1.ServerPort = degiskenler.rstport
            Ftp1.Connect()
            logyaz("Solretor Server Bağlandı")
        Catch
            logyaz("Solretor Server Bağlantısı Yapılamadı")
            webservislog("Solretor FTP Server Bağlantısı Yapılamadı")
            yedekleriadedegoresilSolretorFtpRun = False
            Return
        End Try
        If Ftp1.IsConnected Then
            Try

                Dim infos As EnterpriseDT.Net.Ftp.FTPFile()

                infos = Ftp1.GetFileInfos()
                Dim info As EnterpriseDT.Net.Ftp.FTPFile
                For Each info In infos
                    Try
                        Dim orjfl = info.Name
                        Dim noktaIndex As Integer = orjfl.LastIndexOf(".")
                        Dim uzanti As String = orjfl.Substring(noktaIndex, orjfl.Length - noktaIndex)
                        If uzanti = ".zipx" Or uzanti = ".zip" Then
                            tarih = ""
                            ftarihnum = 0

                            Try
                                tarih = Split(info.Name, "#")(1)
                            Catch

                            End Try

                            Try
                                ftarihnum = CType(Mid(tarih, 7, 4) & Mid(tarih, 4, 2) & Mid(tarih, 1, 2), Integer)
                                If ftarihnum < altdegertarih Then
                                    silinecekdosyailk.Add(info.Name)
                                End If
                            Catch

                            End Try
                        End If
                    Catch

                    End Try

                Next
                For i As Integer = 0 To silinecekdosyailk.Count - 1
                    Ftp1.DeleteFile(silinecekdosyailk(i))
                Next
                logyaz(adet & " Günden Eski Yedek Dosyaları Silindi")
            Catch
                logyaz(adet & " Günden Eski Yedek Dosyaları Silinirken Hata Oluştu " & Err.Description)
                webservislog(adet & " Günden Eski Yedek Dosyaları Silinirken Hata Oluştu " & Err.Description)
                yedekleriadedegoresilSolretorFtpRun = False
                Return
            End Try

        End If
        Ftp1.Close()
        yedekleriadedegoresilSolretorFtpRun = False
    End Sub

    ''' <summary>
    ''' Rebuilds the five in-memory tables with untyped string columns and drops any rows loaded
    ''' before. Column order matters: yedeklemeyap reads name at index 2 in databasedata and index 1
    ''' in servisdata, and tur and yol at indexes 3 and 5 in dosyadata. Inserting a column in front
    ''' of those changes what is read.
    ''' </summary>
    Public Sub dataayarla()
        yedekdata.Columns.Clear()
        yedekdata.Clear()
        yedekdata.Columns.Add("id")
        yedekdata.Columns.Add("genelon")
        yedekdata.Columns.Add("sqlon")
        yedekdata.Columns.Add("servison")
        yedekdata.Columns.Add("dosyaon")
        yedekdata.Columns.Add("localon")
        yedekdata.Columns.Add("agon")
        yedekdata.Columns.Add("ftpon")
        yedekdata.Columns.Add("ack")
        yedekdata.Columns.Add("saat")
        yedekdata.Columns.Add("adet")
        yedekdata.Columns.Add("start")
        yedekdata.Columns.Add("shut")
        yedekdata.Columns.Add("local")
        yedekdata.Columns.Add("local1")
        yedekdata.Columns.Add("ag")
        yedekdata.Columns.Add("ftpserver")
        yedekdata.Columns.Add("port")
        yedekdata.Columns.Add("ftpaltkls")
        yedekdata.Columns.Add("ftpuser")
        yedekdata.Columns.Add("ftppas")
        yedekdata.Columns.Add("sqlserver")
        yedekdata.Columns.Add("sqluser")
        yedekdata.Columns.Add("sqlpas")
        yedekdata.Columns.Add("sqlbackup")
        yedekdata.Columns.Add("dosyabackup")
        yedekdata.Columns.Add("sifagon")
        yedekdata.Columns.Add("paypc")
        yedekdata.Columns.Add("paykls")
        yedekdata.Columns.Add("payuser")
        yedekdata.Columns.Add("paypas")
        yedekdata.Columns.Add("rstftpon")
        ' tarihkontrol has no database column; it exists only in memory for the same-day check.
        yedekdata.Columns.Add("tarihkontrol")

        databasedata.Columns.Clear()
        databasedata.Clear()
        databasedata.Columns.Add("yref")
        databasedata.Columns.Add("zip")
        databasedata.Columns.Add("name")

        servisdata.Columns.Clear()
        servisdata.Clear()
        servisdata.Columns.Add("yref")
        servisdata.Columns.Add("name")
        servisdata.Columns.Add("desc")

        dosyadata.Columns.Clear()
        dosyadata.Clear()
        dosyadata.Columns.Add("yref")
        dosyadata.Columns.Add("drm")
        dosyadata.Columns.Add("zip")
        dosyadata.Columns.Add("tur")
        dosyadata.Columns.Add("dosya")
        dosyadata.Columns.Add("yol")


        yedekgonderdata.Columns.Clear()
        yedekgonderdata.Clear()
        yedekgonderdata.Columns.Add("tmp")
        yedekgonderdata.Columns.Add("zip")
        yedekgonderdata.Columns.Add("localon")
        yedekgonderdata.Columns.Add("agon")
        yedekgonderdata.Columns.Add("ftpon")
        yedekgonderdata.Columns.Add("local")
        yedekgonderdata.Columns.Add("local1")
        yedekgonderdata.Columns.Add("ag")
        yedekgonderdata.Columns.Add("ftpserver")
        yedekgonderdata.Columns.Add("port")
        yedekgonderdata.Columns.Add("ftpaltkls")
        yedekgonderdata.Columns.Add("ftpuser")
        yedekgonderdata.Columns.Add("ftppas")
        yedekgonderdata.Columns.Add("sifagon")
        yedekgonderdata.Columns.Add("paypc")
        yedekgonderdata.Columns.Add("paykls")
        yedekgonderdata.Columns.Add("payuser")
        yedekgonderdata.Columns.Add("paypas")
        yedekgonderdata.Columns.Add("rstftpon")
        yedekgonderdata.Columns.Add("adet")
    End Sub

    ''' <summary>
    ''' Fills the tables from data.dbs in the startup folder: settings from genel, rst server
    ''' settings from an INI file, jobs from yedek, and child rows from database, servis and dosya.
    ''' It also sets sonyedeksaati. The last three queries and the Open call have no handler, so
    ''' their errors reach OnTimedEvent2, which then skips the run.
    ''' </summary>
    Public Sub yedeklemeyukle()
        Dim yenidr As DataRow
        Dim yenidrdb As DataRow
        Dim yenidrsrv As DataRow
        Dim yenidrdosya As DataRow
        Dim istext As Integer = 0
        Dim istabletext As Integer = 0
        SQLliteconnect.Close()
        SQLliteconnect.ConnectionString = "Data Source=" & Application.StartupPath & "\data.dbs;Version=3;New=False;Compress=True;"
        SQLliteconnect.Open()
        Try
            SQLlitecommand = SQLliteconnect.CreateCommand
            SQLlitecommand.CommandText = "select * from genel"
            SQLlitereader = SQLlitecommand.ExecuteReader()
            ' If genel has several rows, the values of the last one remain.
            While SQLlitereader.Read()
                degiskenler.gecicidizin = SQLlitereader("gecdizin")
                yedeksifrele = SQLlitereader("dsifrele")
                degiskenler.ayaryedekleme = SQLlitereader("ayarydk")
                degiskenler.ydektensonrapckapat = SQLlitereader("shut")
                degiskenler.yedeklemeaktifmi = SQLlitereader("winstart")
            End While
        Catch
            logyaz(Err.Description)
            webservislog(Err.Description)
        End Try
        Try
            degiskenler.rstftpserver = sifrecoz(ReadINI("SolretorServer", "server", Application.StartupPath & "\SolretorScon.solretor"))
            degiskenler.rstport = sifrecoz(ReadINI("SolretorServer", "port", Application.StartupPath & "\SolretorScon.solretor"))
            degiskenler.rstftpaltkls = sifrecoz(ReadINI("SolretorServer", "altkls", Application.StartupPath & "\SolretorScon.solretor"))
            degiskenler.rstftpuser = sifrecoz(ReadINI("SolretorServer", "user", Application.StartupPath & "\SolretorScon.solretor"))
            degiskenler.rstftppas = sifrecoz(ReadINI("SolretorServer", "pass", Application.StartupPath & "\SolretorScon.solretor"))

        Catch
            degiskenler.rstftpserver = ""
            logyaz(Err.Description)
            webservislog(Err.Description)
        End Try

        Try
            SQLlitecommand = SQLliteconnect.CreateCommand
            SQLlitecommand.CommandText = "select * from yedek"
            SQLlitereader = SQLlitecommand.ExecuteReader()
            While SQLlitereader.Read()

                yenidr = yedekdata.NewRow

                yenidr("id") = SQLlitereader("id")
                yenidr("genelon") = SQLlitereader("genelon")
                yenidr("sqlon") = SQLlitereader("sqlon")
                yenidr("servison") = SQLlitereader("servison")
                yenidr("dosyaon") = SQLlitereader("dosyaon")
                yenidr("localon") = SQLlitereader("localon")
                yenidr("agon") = SQLlitereader("agon")
                yenidr("ftpon") = SQLlitereader("ftpon")
                yenidr("ack") = SQLlitereader("ack")
                yenidr("saat") = SQLlitereader("saat")
                yenidr("adet") = SQLlitereader("adet")
                yenidr("start") = SQLlitereader("start")
                yenidr("shut") = SQLlitereader("shut")
                yenidr("local") = SQLlitereader("local")
                yenidr("local1") = SQLlitereader("local1")
                yenidr("ag") = SQLlitereader("ag")
                yenidr("ftpserver") = SQLlitereader("ftpserver")
                yenidr("port") = SQLlitereader("port")
                yenidr("ftpaltkls") = SQLlitereader("ftpaltkls")
                yenidr("ftpuser") = SQLlitereader("ftpuser")
                yenidr("ftppas") = SQLlitereader("ftppas")
                yenidr("sqlserver") = SQLlitereader("sqlserver")
                yenidr("sqluser") = SQLlitereader("sqluser")
                yenidr("sqlpas") = SQLlitereader("sqlpas")
                yenidr("sqlbackup") = SQLlitereader("sqlbackup")
                yenidr("dosyabackup") = SQLlitereader("dosyabackup")
                yenidr("sifagon") = SQLlitereader("sifagon")
                yenidr("paypc") = SQLlitereader("paypc")
                yenidr("paykls") = SQLlitereader("paykls")
                yenidr("payuser") = SQLlitereader("payuser")
                yenidr("paypas") = SQLlitereader("paypas")
                yenidr("rstftpon") = SQLlitereader("rstftpon")
                ' Reset to "0" on every load, so the same-day guard in yedeklemeyap only holds
                ' within one pass.
                yenidr("tarihkontrol") = "0"
                yedekdata.Rows.Add(yenidr)

                Try
                    ' A job time "23:30" becomes 2330. Jobs at 09:00 and 23:30 give 900 and 2330,
                    ' and 2330 becomes sonyedeksaati. istabletext restarts at 0 on each load, but
                    ' if no row parses, degiskenler.sonyedeksaati keeps its earlier value.
                    istext = Replace(SQLlitereader("saat"), ":", "")
                    If istext > istabletext Then
                        istabletext = istext
                        degiskenler.sonyedeksaati = istext
                    End If
                Catch
                    logyaz(Err.Description)
                    webservislog(Err.Description)
                End Try

            End While
        Catch
            degiskenler.rstftpserver = ""
            logyaz(Err.Description)
            webservislog(Err.Description)
        End Try


        SQLlitecommand = SQLliteconnect.CreateCommand
        SQLlitecommand.CommandText = "select * from database"
        SQLlitereader = SQLlitecommand.ExecuteReader()
        While SQLlitereader.Read()
            yenidrdb = databasedata.NewRow
            yenidrdb("yref") = SQLlitereader("yref")
            yenidrdb("zip") = SQLlitereader("zip")
            yenidrdb("name") = SQLlitereader("name")
            databasedata.Rows.Add(yenidrdb)
        End While

        SQLlitecommand = SQLliteconnect.CreateCommand
        SQLlitecommand.CommandText = "select * from servis"
        SQLlitereader = SQLlitecommand.ExecuteReader()
        While SQLlitereader.Read()
            yenidrsrv = servisdata.NewRow
            yenidrsrv("yref") = SQLlitereader("yref")
            yenidrsrv("name") = SQLlitereader("name")
            yenidrsrv("desc") = SQLlitereader("desc")
            servisdata.Rows.Add(yenidrsrv)
        End While

        SQLlitecommand = SQLliteconnect.CreateCommand
        SQLlitecommand.CommandText = "select * from dosya"
        SQLlitereader = SQLlitecommand.ExecuteReader()
        While SQLlitereader.Read()
            yenidrdosya = dosyadata.NewRow
            yenidrdosya("yref") = SQLlitereader("yref")
            yenidrdosya("drm") = SQLlitereader("drm")
            yenidrdosya("zip") = SQLlitereader("zip")
            yenidrdosya("tur") = SQLlitereader("tur")
            yenidrdosya("dosya") = SQLlitereader("dosya")
            yenidrdosya("yol") = SQLlitereader("yol")
            dosyadata.Rows.Add(yenidrdosya)
        End While
        SQLliteconnect.Close()
        ' An empty job list is written into the control log file, replacing its contents, so the
        ' next ydkloggonder reports it.
        If yedekdata.Rows.Count = 0 Then
            File.WriteAllText(Application.StartupPath & "\SolretorYedeklemeKontrolLog.txt", "Yedekleme Listesinde Etkin Yedekleme Bulunamadı.", System.Text.Encoding.UTF8)
        End If

    End Sub

    ''' <summary>
    ''' tip 0 takes each named database offline with ROLLBACK IMMEDIATE, which rolls back open
    ''' transactions. It then polls sys.databases until state_desc reads OFFLINE; tip 1 does the
    ''' same for ONLINE. A failure on one database is logged and the loop goes on. It returns False
    ''' only on connection failure or an escaped error.
    ''' </summary>
    Public Function databaselarikapatac(ByVal tip As Integer, ByVal datalist As List(Of String), ByVal Sqlserver As String, ByVal SqlKullanıcı As String, ByVal SqlSifre As String) As Boolean


        Dim durumbool As Boolean = False
        Dim durumtext As String = ""
        Dim onlinebool As Boolean = False
        Dim onlinetext As String = ""

        If SqlBaglanti(Sqlserver, SqlKullanıcı, SqlSifre) = False Then
            Return False
        End If

        Dim dbname As String = ""
        Try
            For a As Integer = 0 To datalist.Count - 1
                durumtext = ""
                onlinetext = ""
                durumbool = False
                onlinebool = False
                dbname = datalist(a)
                If dbname <> "" Then
                    If tip = 0 Then
                        Try
                            cmd.Connection = con
                            cmd.CommandText = "ALTER DATABASE [" & Replace(dbname, "]", "]]") & "] SET OFFLINE WITH ROLLBACK IMMEDIATE"
                            cmd.ExecuteNonQuery()
                            ' The poll has no time limit; it repeats the query, pumping messages
                            ' between checks, until the expected state appears.
                            While durumbool = False
                                cmd.CommandText = "SELECT name, state_desc as durum FROM sys.databases WHERE name=@dbname"
                                cmd.Parameters.Clear()
                                cmd.Parameters.AddWithValue("@dbname", dbname)
                                rs = cmd.ExecuteReader
                                While rs.Read
                                    durumtext = rs("durum")
                                End While
                                rs.Close()
                                If durumtext = "OFFLINE" Then
                                    durumbool = True
                                End If
                                System.Windows.Forms.Application.DoEvents()
                            End While
                            logyaz(dbname & " Adındaki Database Offline Yapıldı" & Err.Description)
                        Catch
                            logyaz(dbname & " Adındaki Database Offline Yapılamadı." & Err.Description)
                            webservislog(dbname & " Adındaki Database Offline Yapılamadı." & Err.Description)
                        End Try
                    End If
                    If tip = 1 Then
                        Try
                            cmd.Connection = con
                            cmd.CommandText = "ALTER DATABASE [" & Replace(dbname, "]", "]]") & "] SET ONLINE WITH ROLLBACK IMMEDIATE"
                            cmd.ExecuteNonQuery()
                            While onlinebool = False
                                cmd.CommandText = "SELECT name, state_desc as durum FROM sys.databases WHERE name=@dbname"
                                cmd.Parameters.Clear()
                                cmd.Parameters.AddWithValue("@dbname", dbname)
                                rs = cmd.ExecuteReader
                                While rs.Read
                                    onlinetext = rs("durum")
                                End While
                                rs.Close()
                                If onlinetext = "ONLINE" Then
                                    onlinebool = True
                                End If
                                System.Windows.Forms.Application.DoEvents()
                            End While
                            logyaz(dbname & " Adındaki Database Online Yapıldı." & Err.Description)
                        Catch
                            logyaz(dbname & " Adındaki Database Online Yapılamadı." & Err.Description)
                            webservislog(dbname & " Adındaki Database Online Yapılamadı." & Err.Description)
                        End Try
                    End If
                End If
            Next

        Catch
            logyaz(Err.Description)
            webservislog(Err.Description)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Opens con with SQL Server authentication, closing any open connection first.
    ''' databaselarikapatac and dosyayedeklemesqlserverdurdur share it, so each call replaces the
    ''' connection the other was using.
    ''' </summary>
    Public Function SqlBaglanti(ByVal Sqlserver As String, ByVal SqlKullanıcı As String, ByVal SqlSifre As String) As Boolean
        If con.State = ConnectionState.Open Then
            con.Close()
        End If
        Try
            con.ConnectionString = "Server=" & Sqlserver & ";User ID=" & SqlKullanıcı & ";Password=" & SqlSifre
            con.Open()
            If con.State = ConnectionState.Open Then
                logyaz("Sql Bağlandı")
                Return True
            Else
                logyaz("Sql Bağlantısı Yapılamadı")
                webservislog("Sql Bağlantısı Yapılamadı")
                Return False
            End If
        Catch
            logyaz("Sql Bağlantısı Yapılamadı")
            webservislog("Sql Bağlantısı Yapılamadı")
            Return False
        End Try
    End Function

    Public Function dosyayedeklemesqlserverdurdur(ByVal tip As Integer, ByVal serveradi As String, ByVal Sqlserver As String, ByVal SqlKullanıcı As String, ByVal SqlSifre As String) As Boolean
        Dim service1 As New ServiceProcess.ServiceController
        Try
            If tip = 0 Then
                If SqlBaglanti(Sqlserver, SqlKullanıcı, SqlSifre) = False Then
                    logyaz("Sql Servis Adı Sql Bağlantısı Yapılamadı.")
                    webservislog("Sql Servis Adı Sql Bağlantısı Yapılamadı.")
                    dosyayedeklemesqlserverdurdur = False
                End If
                Dim sqlservisadi As String = ""
                cmd.Connection = con
                cmd.CommandText = "SELECT @@SERVERNAME, @@SERVICENAME AS SERVISADI"
                rs = cmd.ExecuteReader
                While rs.Read
                    sqlservisadi = rs("SERVISADI").ToString
                End While
                rs.Close()
                ' If no display name matches, the stored name stays as yedeklemeyap left it
                ' (empty). The service steps below then throw, and the catch returns False.
                For Each found As ServiceProcess.ServiceController In ServiceProcess.ServiceController.GetServices
                    If "SQL Server (" & sqlservisadi & ")" = found.DisplayName Then
                        dosyaolarakyedeklemeicinsqlserverservisadi = found.ServiceName
                    End If
                Next
                service1.ServiceName = dosyaolarakyedeklemeicinsqlserverservisadi
                If service1.Status = ServiceProcess.ServiceControllerStatus.Running Then
                    service1.Stop()
                    service1.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped)

                    While service1.Status = ServiceProcess.ServiceControllerStatus.Running
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    logyaz(dosyaolarakyedeklemeicinsqlserverservisadi & " Servisi Durduruldu")
                    Return True
                Else
                    logyaz(dosyaolarakyedeklemeicinsqlserverservisadi & " Servisi Durduruldu")
                    Return True
                End If
            End If
        Catch
            logyaz(dosyaolarakyedeklemeicinsqlserverservisadi & " Servisi Durdurulamadı.  " & Err.Description)
            webservislog(dosyaolarakyedeklemeicinsqlserverservisadi & " Servisi Durdurulamadı.  " & Err.Description)
            Return False
        End Try
        Try
            If tip = 1 Then
                service1.ServiceName = dosyaolarakyedeklemeicinsqlserverservisadi
                If service1.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                    service1.Start()
                    service1.WaitForStatus(ServiceProcess.ServiceControllerStatus.Running)
                    While service1.Status = ServiceProcess.ServiceControllerStatus.Stopped
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    logyaz(dosyaolarakyedeklemeicinsqlserverservisadi & " Servisi Çalıştırıldı")
                    Return True
                Else
                    logyaz(dosyaolarakyedeklemeicinsqlserverservisadi & " Servisi Çalıştırıldı")
                    Return True
                End If
            End If
        Catch
            logyaz(dosyaolarakyedeklemeicinsqlserverservisadi & " Servisi Çalıştırılamadı.  " & Err.Description)
            webservislog(dosyaolarakyedeklemeicinsqlserverservisadi & " Servisi Çalıştırılamadı.  " & Err.Description)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Mails the contents of logservismsend.txt to two recipient sets. For each set, type "0" sends
    ''' after every run and type "1" only when degiskenler.hataolustubilgisi is 1. An empty or
    ''' unreadable log sends nothing. Recipients are split on ";" and trimmed, and blank entries are
    ''' dropped. Send errors are logged per branch.
    ''' </summary>
    Public Sub mailgonder()
        mailgondercalisiyormu = True
        Dim listem As New List(Of String)
        Dim logtext As String
        Try
            logtext = System.IO.File.ReadAllText(Application.StartupPath & "\logservismsend.txt", System.Text.Encoding.UTF8)
        Catch
            logtext = ""
        End Try
        If logtext = "" Then
            mailgondercalisiyormu = False
            Return
        End If
        If mailon = "1" Then
            Try

                If mailtip = "0" Then
                    listem.Clear()
                    Dim alicilar() As String = malmail.Split(";")
                    For Each alici As String In alicilar
                        If Trim(alici) = "" Then
                            Continue For
                        End If
                        listem.Add(Trim(alici))
                    Next
                    Dim message2 As New System.Net.Mail.MailMessage
                    message2.Subject = mkonu
                    For i As Integer = 0 To listem.Count - 1
                        message2.To.Add(listem(i))
                    Next

                    message2.From = New System.Net.Mail.MailAddress(mgonmail)
                    message2.Body = logtext
                    Dim smtp2 As New System.Net.Mail.SmtpClient(msmtp)
                    ' SSL and port come from the text fields that mailoku filled. A value that
                    ' CBool or CType cannot convert throws here and is logged as a mail error.
                    smtp2.EnableSsl = CBool(mssl)
                    smtp2.Credentials = New System.Net.NetworkCredential(muser, mpas)
                    smtp2.Port = CType(mport, Integer)
                    smtp2.Send(message2)
                    logyaz("Log Maili Gönderildi")
                End If
            Catch
                logyaz("Firma Mail Hata1: " & Err.Description)
            End Try
            Try
                If mailtip = "1" Then
                    If degiskenler.hataolustubilgisi = 1 Then
                        listem.Clear()
                        Dim alicilar() As String = malmail.Split(";")
                        For Each alici As String In alicilar
                            If Trim(alici) = "" Then
                                Continue For
                            End If
                            listem.Add(Trim(alici))
                        Next
                        Dim message2 As New System.Net.Mail.MailMessage
                        message2.Subject = mkonu
                        For i As Integer = 0 To listem.Count - 1
                            message2.To.Add(listem(i))
                        Next
                        message2.From = New System.Net.Mail.MailAddress(mgonmail)
                        message2.Body = logtext
                        Dim smtp2 As New System.Net.Mail.SmtpClient(msmtp)
                        smtp2.EnableSsl = CBool(mssl)
                        smtp2.Credentials = New System.Net.NetworkCredential(muser, mpas)
                        smtp2.Port = CType(mport, Integer)
                        smtp2.Send(message2)
                        logyaz("Log Maili Gönderildi")
                    End If
                End If
            Catch
                logyaz("Firma Mail Hata2: " & Err.Description)
            End Try

        End If
        If rstmailon = "1" Then
            Try

                If rstmailtip = "0" Then
                    listem.Clear()
                    Dim alicilar() As String = rstmalmail.Split(";")
                    For Each alici As String In alicilar
                        If Trim(alici) = "" Then
                            Continue For
                        End If
                        listem.Add(Trim(alici))
                    Next
                    Dim message2 As New System.Net.Mail.MailMessage
                    ' The subject for the second set starts with the firm name and the serial
                    ' number.
                    message2.Subject = degiskenler.programfirma & " (" & degiskenler.sqlprogramserino & ") " & rstmkonu
                    For i As Integer = 0 To listem.Count - 1
                        message2.To.Add(listem(i))
                    Next

                    message2.From = New System.Net.Mail.MailAddress(rstmgonmail)
                    message2.Body = logtext
                    Dim smtp2 As New System.Net.Mail.SmtpClient(rstmsmtp)
                    smtp2.EnableSsl = CBool(rstmssl)
                    smtp2.Credentials = New System.Net.NetworkCredential(rstmuser, rstmpas)
                    smtp2.Port = CType(rstmport, Integer)
                    smtp2.Send(message2)
                End If
            Catch
                logyaz("Solretor Mail Hata1: " & Err.Description)
            End Try
            Try
                If rstmailtip = "1" Then
                    If degiskenler.hataolustubilgisi = 1 Then
                        listem.Clear()
                        Dim alicilar() As String = rstmalmail.Split(";")
                        For Each alici As String In alicilar
                            If Trim(alici) = "" Then
                                Continue For
                            End If
                            listem.Add(Trim(alici))
                        Next
                        Dim message2 As New System.Net.Mail.MailMessage
                        message2.Subject = degiskenler.programfirma & " (" & degiskenler.sqlprogramserino & ") " & rstmkonu
                        For i As Integer = 0 To listem.Count - 1
                            message2.To.Add(listem(i))
                        Next
                        message2.From = New System.Net.Mail.MailAddress(rstmgonmail)
                        message2.Body = logtext
                        Dim smtp2 As New System.Net.Mail.SmtpClient(rstmsmtp)
                        smtp2.EnableSsl = CBool(rstmssl)
                        smtp2.Credentials = New System.Net.NetworkCredential(rstmuser, rstmpas)
                        smtp2.Port = CType(rstmport, Integer)
                        smtp2.Send(message2)
                    End If
                End If
            Catch
                logyaz("Solretor Mail Hata2: " & Err.Description)
            End Try

        End If
        mailgondercalisiyormu = False
    End Sub

    ''' <summary>
    ''' Uploads logservis.txt to the rst server as
    ''' &lt;rstftpaltkls&gt;\YedeklemeLog\&lt;programfirma&gt;\&lt;sqlprogramserino&gt;.txt,
    ''' replacing the previous copy. ServerPort is assigned before the Try, so a port that does not
    ''' convert throws to OnTimedEvent2, whose handler absorbs it. Connect and upload errors go only
    ''' to logyaz.
    ''' </summary>
    Public Sub Logdosyagonder()
        Ftp1.Close()
        Ftp1.ConnectMode = EnterpriseDT.Net.Ftp.FTPConnectMode.PASV
        Ftp1.TransferType = EnterpriseDT.Net.Ftp.FTPTransferType.BINARY
        Ftp1.ServerAddress = degiskenler.rstftpserver
        Ftp1.ServerPort = degiskenler.rstport
        Ftp1.UserName = degiskenler.rstftpuser
        Ftp1.Password = degiskenler.rstftppas
        Ftp1.ConnectMode = EnterpriseDT.Net.Ftp.FTPConnectMode.PASV
        Try
            Ftp1.Connect()
        Catch ex As Exception
            logyaz("Log Dosyası Gönderme Bağlantı Hatası: " & Err.Description)
            Return
        End Try
        Ftp1.TransferCompleteMessages.Clear()
        Ftp1.TransferCompleteMessages.Add("tamam")
        If Ftp1.IsConnected Then
            Try
                Try
                    ' A failure to create the folder is logged, and the upload is still tried.
                    Ftp1.CreateDirectory(degiskenler.rstftpaltkls & "\" & "YedeklemeLog" & "\" & degiskenler.programfirma)
                Catch ex As Exception
                    logyaz("Log Dosyası Gönderme Dizin Hatası: " & Err.Description)
                End Try
                Ftp1.UploadFile(Application.StartupPath & "\logservis.txt", degiskenler.rstftpaltkls & "\" & "YedeklemeLog" & "\" & degiskenler.programfirma & "\" & degiskenler.sqlprogramserino & ".txt", False)
                Do While Ftp1.TransferCompleteMessages(0) = ""
                    System.Windows.Forms.Application.DoEvents()
                Loop
            Catch ex As Exception
                logyaz("Log Dosyasını Gönderirken Hata Oluştu: " & Err.Description)
                Return
            End Try

        End If
        Ftp1.Close()
    End Sub
    ''' <summary>
    ''' Sends the gathered control log text through lsn.ydk_log together with yedeklemeaktifmi, then
    ''' empties the file. If sending fails, the file is left as it is, so its messages go out with
    ''' the next call. An unreadable file is sent as empty text.
    ''' </summary>
    Public Sub ydkloggonder()

        Dim logtext As String

        Try
            logtext = System.IO.File.ReadAllText(Application.StartupPath & "\SolretorYedeklemeKontrolLog.txt", System.Text.Encoding.UTF8)
        Catch
            logtext = ""
        End Try
        Try

            lsn.ydk_log(degiskenler.yedeklemeaktifmi, logtext)
            File.WriteAllText(Application.StartupPath & "\SolretorYedeklemeKontrolLog.txt", "", System.Text.Encoding.Default)
        Catch
            logyaz("Solretor Log Kontrol: " & Err.Description)
        End Try
    End Sub
    ''' <summary>
    ''' Appends an entry to the control log file that ydkloggonder sends. Each entry starts with a
    ''' CRLF, so the file begins with an empty line. Write errors are ignored, so a logging failure
    ''' does not interrupt the caller.
    ''' </summary>
    Sub webservislog(ByVal logtex)
        Try
            File.AppendAllText(Application.StartupPath & "\SolretorYedeklemeKontrolLog.txt", vbCrLf & logtex)
        Catch

        End Try
    End Sub
End Class
