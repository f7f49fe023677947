''' <summary>
''' A local SMTP server of the tests on 127.0.0.1: it takes every message and keeps its envelope
''' and data as text.
''' </summary>
Public Class PostaSunucusu
    Implements IDisposable
    ''' <summary>
    ''' Port 0 lets the system pick a free loopback port, so parallel test classes never collide on
    ''' a fixed SMTP port.
    ''' </summary>
    Private ReadOnly dinleyici As New TcpListener(IPAddress.Loopback, 0)
    Public ReadOnly Mesajlar As New List(Of String)
    Public ReadOnly Port As Integer

    Public Sub New()
        dinleyici.Start()
        ' The port is read only after Start, because the endpoint still reports 0 until the
        ' listener is bound.
        Port = CType(dinleyici.LocalEndpoint, IPEndPoint).Port
        Dim dinle As New Thread(AddressOf Dinlet)
        ' A background thread keeps the blocking accept loop from holding the test process open at
        ' exit.
        dinle.IsBackground = True
        dinle.Start()
    End Sub

    ''' <summary>
    ''' Serves one client at a time. It greets with 220, answers each command with 250, gathers the
    ''' envelope lines and the body into mesaj, and closes the session with 221 on QUIT or when the
    ''' stream ends.
    ''' </summary>
    Private Sub Dinlet()
        Try
            Do
                Using istemci As TcpClient = dinleyici.AcceptTcpClient()
                    Dim okuyucu As New StreamReader(istemci.GetStream())
                    Dim yazici As New StreamWriter(istemci.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
                    Dim mesaj As String = ""
                    yazici.WriteLine("220 localhost")
                    Dim satir As String = okuyucu.ReadLine()
                    While satir IsNot Nothing AndAlso Not satir.ToUpperInvariant().StartsWith("QUIT")
                        ' Command lines, including the DATA line itself, are kept ahead of the
                        ' body, so each stored message begins with its MAIL FROM and RCPT TO
                        ' lines.
                        mesaj &= satir & vbLf
                        If satir.ToUpperInvariant().StartsWith("DATA") Then
                            yazici.WriteLine("354 data")
                            satir = okuyucu.ReadLine()
                            While satir <> "."
                                mesaj &= satir & vbLf
                                satir = okuyucu.ReadLine()
                            End While
                            ' Mesajlar is locked because the test thread reads it while this
                            ' thread adds to it.
                            SyncLock Mesajlar
                                Mesajlar.Add(mesaj)
                            End SyncLock
                            ' Clearing mesaj means a second message in the same session carries
                            ' only its own envelope.
                            mesaj = ""
                        End If
                        yazici.WriteLine("250 ok")
                        satir = okuyucu.ReadLine()
                    End While
                    yazici.WriteLine("221 bye")
                End Using
            Loop
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Stopping the listener makes the pending AcceptTcpClient throw, and the empty Catch in Dinlet
    ''' turns that into the end of the thread.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        dinleyici.Stop()
    End Sub
End Class
