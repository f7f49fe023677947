''' <summary>The licence's start/stop call that the program's message loop answers to.</summary>
Public Class LisansTest
    <Fact>
    Public Sub LisansDurduruluncaProgramBiter()
        Dim yedekleme As New yedekclas
        Dim durdur As EventHandler = Sub() yedekleme.LisansStartStop(False)
        Dim zamanasimi As New Windows.Forms.Timer With {.Interval = 10000}
        Dim suredoldu As Boolean = False
        ' The 10-second timer ends the loop only if LisansStartStop(False), called from the Idle
        ' handler, has not; suredoldu then makes the test fail.
        AddHandler zamanasimi.Tick, Sub()
                                        suredoldu = True
                                        Application.ExitThread()
                                    End Sub
        zamanasimi.Start()
        AddHandler Application.Idle, durdur
        Application.Run()
        ' The Idle handler is removed so that it cannot fire in the message loops of later tests.
        RemoveHandler Application.Idle, durdur
        zamanasimi.Dispose()
        Assert.False(suredoldu)
    End Sub
End Class
