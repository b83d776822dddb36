''' <summary>
''' Checks each design against the recording's +6 dB resonance at 100 Hz. The FIR flattens it within
''' the boost limit and keeps fixed and linear-phase latencies. The IIR puts a cutting bell near 100
''' Hz and holds bell gains to the table. FIR plus IIR splits the work. The corrected response peaks
''' at the summed latencies.
''' </summary>
Public Class DesignTests
    ''' <summary>The largest deviation from 0 dB of Curve on Grid between 70 and 140 Hz.</summary>
    Private Shared Function Swing(Grid() As Double, Curve() As Double) As Double
        ' Only bins from 70 to 140 Hz count, and Max takes the largest absolute deviation among
        ' them.
        Return Enumerable.Range(0, Grid.Length).Where(Function(I) Grid(I) >= 70 And Grid(I) <= 140).Max(Function(I) Math.Abs(Curve(I)))
    End Function

    <Fact>
    Public Sub FirFlattensTheResonanceWithinTheBoostAndLatencySettings()
        Using S As New Session
            S.Import()
            Dim A As AEQ = S.A
            Assert.Equal(4096, A.Aeq.Length)
            ' Under 1.5 dB after correction but over 4 dB before: the resonance was there and was
            ' removed.
            Assert.True(Swing(A.IrCutExtFreq, A.XIrCutSmoothAeqMagndB) < 1.5)
            Assert.True(Swing(A.IrCutFreq, A.IrCutSmoothMagndB) > 4)
            Assert.True(A.AeqMagndB.Max() <= 6.5)
            S.P.AeqFir.AutoLatencyEnable = False
            S.P.AeqFir.LatencyMs = 10
            A.SetAeqFir(S.P.AeqFir)
            S.Wait()
            ' 10 ms at 48000 Hz is 480 samples.
            Assert.Equal(480, A.AeqFirLatency)
            S.P.AeqFir.LinearPhase = True
            A.SetAeqFir(S.P.AeqFir)
            S.Wait()
            ' The linear-phase latency expected is half the 4096 taps.
            Assert.Equal(2048, A.AeqFirLatency)
        End Using
    End Sub

    <Fact>
    Public Sub IirCutsTheResonanceWithItsBells()
        Using S As New Session(AEQ.AEQ_TYPE_IIR)
            S.Import()
            Dim A As AEQ = S.A
            Assert.Equal(10, A.AeqIirFreq.Length)
            ' As the example's (gain - 30) / 2 shows, gain index 30 is 0 dB, so an index below 30
            ' is a cut.
            Assert.Contains(Enumerable.Range(0, 10), Function(I) Math.Abs(A.AeqIirFreq(I) - 100) <= 10 And A.AeqIirGain(I) < 30)
            Assert.Contains(A.Aeq.Skip(1), Function(V) V <> 0)
            ' The example's automatic range keeps every bell inside the measured band.
            Assert.All(A.AeqIirFreq, Sub(F) Assert.InRange(F, 20, A.AeqMagnCorr.AutoFreqH))
            ' A gain limit past the table's -15 dB is held there: a 20 dB cut gets -15 dB bells.
            S.P.AeqIir.MinFilterGaindB = -20
            A.SetAeqIir(S.P.AeqIir)
            S.Wait()
            A.SetTarget(New AeqTargetParams With {.StartFreq = {-1}, .Peq = {New PeqParams With {.Freq = 1000, .Gain = -20, .Q = 1}}})
            S.Wait()
            ' Index 0 is (0 - 30) / 2 = -15 dB.
            Assert.Contains(Enumerable.Range(0, 10), Function(I) Math.Abs(A.AeqIirFreq(I) - 1000) <= 100 And A.AeqIirGain(I) = 0)
        End Using
    End Sub

    <Fact>
    Public Sub FirPlusIirSplitsTheCorrectionBetweenLowBellsAndTheFir()
        Using S As New Session(AEQ.AEQ_TYPE_FIRIIR, False)
            S.Import()
            Dim A As AEQ = S.A, Bells = Enumerable.Range(0, S.P.AeqIir.NrFilters)
            Assert.Contains(Bells, Function(I) Math.Abs(A.AeqIirFreq(I) - 100) <= 10 And A.AeqIirGain(I) < 30)
            ' 512000 / 4096 is 125 Hz, so every bell must fall between 1 and 125 Hz.
            Assert.All(Bells, Sub(I) Assert.InRange(A.AeqIirFreq(I), 1, 512000 / 4096))
            ' The bells correct the resonance and the FIR the fall at 19.5 kHz: both parts count.
            Assert.True(Swing(A.IrCutExtFreq, A.XIrCutSmoothAeqMagndB) < 1.5)
            Dim Edge As Integer = Session.Near(A.IrCutExtFreq, 19500)
            ' At the edge the corrected curve must sit more than 1 dB below AeqMagndB, yet within
            ' 0.5 dB of 0 dB.
            Assert.True(A.XIrCutSmoothAeqMagndB(Edge) - A.AeqMagndB(Edge) < -1)
            Assert.InRange(A.XIrCutSmoothAeqMagndB(Edge), -0.5, 0.5)
        End Using
    End Sub

    <Fact>
    Public Sub CorrectedResponsePeaksAtIrLatencyPlusTheDesignLatency()
        Using S As New Session
            S.Import()
            ' IndexOf returns the first bin that holds the maximum.
            Dim Peak As Integer = Array.IndexOf(S.A.XIrCutAeq, S.A.XIrCutAeq.Max())
            ' Both latencies are in samples, so dividing their sum by 48000 gives seconds on the
            ' time axis.
            Assert.Equal((S.A.IrLatency + S.A.AeqFirLatency) / 48000.0, S.A.XIrCutAeqTime(Peak), 6)
        End Using
    End Sub
End Class
