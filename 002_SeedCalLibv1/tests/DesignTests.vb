Public Class DesignTests
    <Fact>
    Public Sub FirPlusIirCutsTheResonanceAndPutsNoBellAtDc()
        Using S As New Session(AEQ.AEQ_TYPE_FIRIIR)
            S.Import()
            Dim Bells = Enumerable.Range(0, S.P.AeqIir.NrFilters)
            Assert.Contains(Bells, Function(I) Math.Abs(S.A.AeqIirFreq(I) - 100) <= 10 And S.A.AeqIirGain(I) < 30)
            Assert.DoesNotContain(Bells, Function(I) S.A.AeqIirFreq(I) = 0)
        End Using
    End Sub

    <Fact>
    Public Sub CorrectedResponsePeaksAtIrLatencyPlusTheDesignLatency()
        Using S As New Session
            S.Import()
            Dim Peak As Integer = Array.IndexOf(S.A.XIrCutAeq, S.A.XIrCutAeq.Max())
            Assert.Equal((S.A.IrLatency + S.A.AeqFirLatency) / 48000.0, S.A.XIrCutAeqTime(Peak), 6)
        End Using
    End Sub
End Class
