''' <summary>
''' Drives AEQ as a host does: Start with the seed at 48 kHz, Init, then waits for DataAvailable
''' after each call that reruns the processing. Close ends the worker. With AutoRange False the
''' magnitude correction keeps the example's fixed 20 Hz to 20 kHz range.
''' </summary>
Public Class Session : Implements IDisposable
    Public ReadOnly A As New AEQ
    Public ReadOnly P As AeqParams
    Private ReadOnly Done As New AutoResetEvent(False)

    Public Sub New(Optional AeqType As Integer = AEQ.AEQ_TYPE_FIR, Optional AutoRange As Boolean = True)
        AddHandler A.DataAvailable, Sub() Done.Set()
        Assert.Equal(0, A.Start(2126237820, 48000))
        P = MakeParams(AeqType)
        P.AeqMagnCorr.AutoRangeEnable = AutoRange
        A.Init(P)
    End Sub

    ''' <summary>Imports the recording (the sweep through Delay samples and the resonance) and waits.</summary>
    Public Sub Import(Optional Delay As Integer = 300)
        Dim Sweep() As Double = Nothing, InvSweep() As Double = Nothing
        MakeSweep(Sweep, InvSweep)
        A.ImportRecording(Recording(Sweep, Delay), InvSweep)
        Wait()
    End Sub

    Public Sub Wait()
        Assert.True(Done.WaitOne(120000), "DataAvailable did not come")
    End Sub

    ''' <summary>
    ''' The sweep delayed by Delay samples and filtered by a +6 dB bell at 100 Hz with Q 4 (an RBJ
    ''' peaking biquad), with room for the tail.
    ''' </summary>
    Public Shared Function Recording(Sweep() As Double, Delay As Integer) As Double()
        Dim Y(Sweep.Length + Delay + 20000 - 1) As Double
        Dim Amp As Double = 10 ^ (6 / 40), W0 As Double = 2 * Math.PI * 100 / 48000
        Dim Alpha As Double = Math.Sin(W0) / 8, A0 As Double = 1 + Alpha / Amp
        Dim B0 As Double = (1 + Alpha * Amp) / A0, B1 As Double = -2 * Math.Cos(W0) / A0
        Dim B2 As Double = (1 - Alpha * Amp) / A0, A2 As Double = (1 - Alpha / Amp) / A0
        Dim S1, S2 As Double
        For N As Integer = 0 To Y.Length - 1
            Dim X As Double = If(N >= Delay And N < Delay + Sweep.Length, Sweep(N - Delay), 0)
            Dim V As Double = X - B1 * S1 - A2 * S2
            Y(N) = B0 * V + B1 * S1 + B2 * S2
            S2 = S1
            S1 = V
        Next
        Return Y
    End Function

    ''' <summary>Index of the grid point nearest to F.</summary>
    Public Shared Function Near(Grid() As Double, F As Double) As Integer
        Dim Best As Integer = 0
        For Idx As Integer = 1 To Grid.Length - 1
            If Math.Abs(Grid(Idx) - F) < Math.Abs(Grid(Best) - F) Then Best = Idx
        Next
        Return Best
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        A.Close()
    End Sub
End Class
