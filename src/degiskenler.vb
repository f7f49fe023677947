''' <summary>
''' Program-wide state shared by yedekclas and the start: settings read from data.dbs and the INI
''' files, the clock values of the current run, and the SQLite objects the settings are read with.
''' </summary>
Public Module degiskenler
    Public gecicidizin As String
    ''' <summary>Current minute as HHmm, 09:05 is 905.</summary>
    Public kontrolsaati As Integer
    ''' <summary>Latest job time of the day as HHmm.</summary>
    Public sonyedeksaati As Integer
    Public bilgisayarikapatabilir As Boolean
    ''' <summary>True until the first start-up job (start = "1") has run.</summary>
    Public programsimdiacildi As Boolean = True
    Public hataolustubilgisi As Integer
    Public yedeklemeaktifmi As String
    Public ydektensonrapckapat As String
    Public ayaryedekleme As String
    Public lisansicinsaatkontrol As Integer
    Public rstftpserver As String
    Public rstport As String
    Public rstftpaltkls As String
    Public rstftpuser As String
    Public rstftppas As String
    Public programfirma As String
    Public sqlprogramserino As String
    Public yedekicinvergino As String

    Public SQLliteconnect As New Mono.Data.Sqlite.SqliteConnection
    Public SQLlitecommand As Mono.Data.Sqlite.SqliteCommand
    Public SQLlitereader As Mono.Data.Sqlite.SqliteDataReader
End Module
