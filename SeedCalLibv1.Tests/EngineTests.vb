''' <summary>
''' Checks the worker's event contract. The import, each setter and an AeqType change raise
''' StartProcessing once and EndProcessing after the run. Close returns, and no run follows it. The
''' parameter properties return the objects passed to Init, and an AeqMaxBoostdB change reruns the
''' design.
''' </summary>
Public Class EngineTests
    <Fact>
    Public Sub EverySetterStartsProcessingEachRunEndsAndCloseEndsTheWorker()
        Dim S As New Session, Starts As Integer, Ended As New AutoResetEvent(False)
        AddHandler S.A.StartProcessing, Sub() Interlocked.Increment(Starts)
        AddHandler S.A.EndProcessing, Sub() Ended.Set()
        Dim Calls As New List(Of Action) From {
            Sub() S.Import(),
            Sub() S.A.SetIrCutWin(S.P.IrCutWin), Sub() S.A.SetMagnSmoothing(S.P.MagnSmoothing),
            Sub() S.A.SetPhaseSmoothing(S.P.PhaseSmoothing), Sub() S.A.SetTarget(S.P.Target),
            Sub() S.A.SetPostEq(S.P.PostEq), Sub() S.A.SetAeqMagnCorr(S.P.AeqMagnCorr),
            Sub() S.A.SetAeqPhaseCorr(S.P.AeqPhaseCorr), Sub() S.A.SetAeqFir(S.P.AeqFir),
            Sub() S.A.SetAeqIir(S.P.AeqIir), Sub() S.A.AeqType = AEQ.AEQ_TYPE_IIR}
        For Idx As Integer = 0 To Calls.Count - 1
            Ended.Reset()
            Calls(Idx)()
            ' Import waits by itself, so only the later calls wait here.
            If Idx > 0 Then S.Wait()
            ' After call Idx, exactly Idx + 1 runs must have started.
            Assert.Equal(Idx + 1, Starts)
            Assert.True(Ended.WaitOne(10000), "EndProcessing did not come")
        Next
        ' Dispose calls Close, and running it on a task with a 10 s limit turns a hang into a
        ' failure.
        Assert.True(Task.Run(AddressOf S.Dispose).Wait(10000), "Close did not return")
        Ended.Reset()
        S.A.SetAeqIir(S.P.AeqIir)
        ' A setter after Close must start no run, so no EndProcessing comes within a second.
        Assert.False(Ended.WaitOne(1000))
    End Sub

    <Fact>
    Public Sub ParametersReadBackTheInitObjectAndMaxBoostRerunsTheDesign()
        Using S As New Session(AEQ.AEQ_TYPE_FIR, False)
            S.Import()
            Dim A As AEQ = S.A, P As AeqParams = S.P
            Assert.Equal(AEQ.AEQ_MODE_ROOM, A.AeqMode)
            Assert.Equal(AEQ.AEQ_TYPE_FIR, A.AeqType)
            Assert.Equal(6.0, A.AeqMaxBoostdB)
            ' Since these are the same objects, changes made through P show through A.
            Assert.Same(P.IrCutWin, A.IrCutWin)
            Assert.Same(P.AeqMagnCorr, A.AeqMagnCorr)
            Assert.Same(P.AeqPhaseCorr, A.AeqPhaseCorr)
            Assert.True(A.AeqMagndB.Max() > 4)
            A.AeqMaxBoostdB = 3
            S.Wait()
            Assert.Equal(3.0, A.AeqMaxBoostdB)
            Assert.InRange(A.AeqMagndB.Max(), 2.5, 3.5)
        End Using
    End Sub
End Class
