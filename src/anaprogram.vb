''' <summary>
''' The start: loads the mail settings, starts the backup timer and runs the message loop that
''' yedekclas.LisansStartStop(False) ends.
''' </summary>
Public Module anaprogram
    Public Sub Main()
        Dim yedekleme As New yedekclas
        yedekleme.mailoku()
        yedekleme.basla()
        Application.Run()
    End Sub
End Module
