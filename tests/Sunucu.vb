''' <summary>A server process of a test on a free port of 127.0.0.1, ended on Dispose.</summary>
Public Class Sunucu
    Implements IDisposable
    Public ReadOnly Port As Integer
    Private ReadOnly surec As Process

    ''' <summary>Starts program with argumanlar, where {0} is the port, and waits until it listens.</summary>
    Public Sub New(ByVal program As String, ByVal argumanlar As String)
        Dim dinleyici As New TcpListener(IPAddress.Loopback, 0)
        dinleyici.Start()
        Port = CType(dinleyici.LocalEndpoint, IPEndPoint).Port
        dinleyici.Stop()
        surec = Process.Start(New ProcessStartInfo(program, String.Format(argumanlar, Port)) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        surec.BeginOutputReadLine()
        surec.BeginErrorReadLine()
        For i As Integer = 1 To 200
            Try
                Using deneme As New TcpClient("127.0.0.1", Port)
                    Return
                End Using
            Catch
                Thread.Sleep(100)
            End Try
        Next
        Dispose()
        Throw New TimeoutException(program & " did not listen")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not surec.HasExited Then surec.Kill()
        surec.WaitForExit()
    End Sub
End Class
