''' <summary>
''' Checks that the magnitude and phase correction curves follow the FreqL, FreqH and Corr items on
''' the extended grid, that the automatic range narrows the magnitude range to the measured band,
''' and that a disabled correction gives an all-zero curve. Each setter is followed by a wait for
''' the run it starts.
''' </summary>
Public Class CorrTests
    Private Shared Function Item(Freq As Double, Perc As Double, Bw As Double) As AeqCorrItem
        Return New AeqCorrItem With {.Freq = Freq, .Perc = Perc, .Bw = Bw}
    End Function

    <Fact>
    Public Sub CorrectionCurvesFollowTheRangeItemsAndAutoRange()
        Using S As New Session
            S.Import()
            Dim C As New AeqCorrParams With {.Enable = True, .FreqL = Item(50, 0.2, 1), .FreqH = Item(5000, 0.5, 1),
                                            .Corr = {Item(1000, 0.5, 1), Item(3000, 1.5, 1)}}
            S.A.SetAeqMagnCorr(C)
            S.Wait()
            S.A.SetAeqPhaseCorr(C)
            S.Wait()
            ' Both curves come from the same items, so one set of expectations checks each.
            For Each Perc() As Double In {S.A.AeqMagnCorrPerc, S.A.AeqPhaseCorrPerc}
                Dim At = Function(F As Double) Perc(Session.Near(S.A.IrCutExtFreq, F))
                Assert.Equal(0.2, At(20), 9)
                Assert.Equal(1.0, At(300), 9)
                Assert.Equal(0.5, At(1000), 3)
                Assert.Equal(1.0, At(3000), 9)
                Assert.Equal(0.5, At(15000), 9)
            Next

            C.AutoRangeEnable = True
            S.A.SetAeqMagnCorr(C)
            S.Wait()
            Dim M As AeqCorrParams = S.A.AeqMagnCorr
            ' The bounds work out to 37.5 Hz and about 18876 Hz.
            Assert.InRange(M.AutoFreqL, 153600.0 / 4096, 100)
            Assert.InRange(M.AutoFreqH, 10000, 20000 * 0.9438)
            ' AutoFreqL / 2.1 lies over an octave below the automatic low edge, where the FreqL
            ' percentage of 0.2 still holds.
            Assert.Equal(0.2, S.A.AeqMagnCorrPerc(Session.Near(S.A.IrCutExtFreq, M.AutoFreqL / 2.1)), 9)

            C.Enable = False
            S.A.SetAeqMagnCorr(C)
            S.Wait()
            Assert.All(S.A.AeqMagnCorrPerc, Sub(V) Assert.Equal(0.0, V))
        End Using
    End Sub
End Class
