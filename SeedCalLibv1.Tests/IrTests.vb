''' <summary>
''' Checks the impulse-response stage. A delayed sweep gives an IR with that latency and a flat
''' level. The cut window is placed for each mode and clamped around the peak, inside the IR, and to
''' a 0 to 100 taper. A window set during an import holds to the IR that stands. Smoothing changes
''' curves only inside its band.
''' </summary>
Public Class IrTests
    <Fact>
    Public Sub RecordingBecomesTheDelayedImpulseResponse()
        Using S As New Session
            S.Import(300)
            Dim A As AEQ = S.A
            ' The Session recording delays the sweep by 300 samples.
            Assert.Equal(300, A.IrLatency)
            ' 1500 Hz lies well above the 100 Hz bell, so the level there stays near 0 dB.
            Assert.InRange(A.IrMagndB(Session.Near(A.IrFreq, 1500)), -0.5, 0.5)
            ' The time axis is zero at its middle element.
            Assert.Equal(0.0, A.IrTime(A.IrTime.Length \ 2))
            ' The first read after the import is True and the next is False, so reading the flag
            ' clears it.
            Assert.True(A.IrChanged)
            Assert.False(A.IrChanged)
        End Using
    End Sub

    <Fact>
    Public Sub WindowCutsFromStartToEndInTheModesWindow()
        Using S As New Session
            S.Import(300)
            ' The room start lies after 2 ms before the peak (6.25 ms), so it is moved to 4.25 ms.
            S.A.SetIrCutWin(New IrCutWinParams With {.RoomStart = 0.1, .RoomEnd = 0.2, .SpeakerStart = 0.001, .SpeakerEnd = 0.05, .Taper = 50})
            S.Wait()
            Assert.Equal(0.00425, S.A.IrCutTime(0), 6)
            Assert.Equal(0.2, S.A.IrCutTime.Last(), 6)
            S.A.AeqMode = AEQ.AEQ_MODE_SPEAKER
            S.Wait()
            Assert.Equal(0.001, S.A.IrCutTime(0), 6)
            Assert.Equal(0.05, S.A.IrCutTime.Last(), 6)

            ' A window set for a loopback, then a recording whose peak lies past the window's end:
            ' the cut ends at the peak.
            S.A.AeqMode = AEQ.AEQ_MODE_ROOM
            S.Wait()
            S.A.ImportRecording({1.0}, {1.0})
            S.Wait()
            S.A.SetIrCutWin(New IrCutWinParams With {.RoomStart = -0.002, .RoomEnd = 0.003})
            S.Wait()
            ' At 300 samples the peak lies at 6.25 ms, past the 3 ms end.
            S.Import(300)
            Assert.Equal(0.00625, S.A.IrCutTime.Last(), 9)
        End Using
    End Sub

    <Fact>
    Public Sub WindowIsClampedAroundThePeakAndInsideTheIrAndTaperToPercent()
        Using S As New Session
            S.Import(300)
            Dim W As IrCutWinParams = S.A.IrCutWin
            S.A.SetIrCutWin(New IrCutWinParams With {.RoomStart = -10, .RoomEnd = 10, .SpeakerStart = 0.05, .SpeakerEnd = 0.005, .Taper = 150})
            S.Wait()
            ' W was read before the setter yet holds the clamped new values, so the setter writes
            ' into the object the engine holds.
            Assert.Equal(S.A.IrTime(0), W.RoomStart)
            Assert.Equal(S.A.IrTime.Last(), W.RoomEnd)
            ' A start of 50 ms and an end of 5 ms land at 4.25 and 8.25 ms, 2 ms on each side of
            ' the 6.25 ms peak.
            Assert.Equal(0.00425, W.SpeakerStart, 9)
            Assert.Equal(0.00825, W.SpeakerEnd, 9)
            ' A taper of 150 is held to 100, and below, -5 is held to 0.
            Assert.Equal(100.0, W.Taper)
            S.A.SetIrCutWin(New IrCutWinParams With {.RoomStart = 0, .RoomEnd = 0.1, .Taper = -5})
            S.Wait()
            Assert.Equal(0.0, W.Taper)

            ' A window set while a longer recording is processed is held to the IR that stands.
            S.A.ImportRecording({1.0}, {1.0})
            S.Wait()
            Dim Sweep() As Double = Nothing, InvSweep() As Double = Nothing
            MakeSweep(Sweep, InvSweep)
            S.A.ImportRecording(Session.Recording(Sweep, 300), InvSweep)
            ' The window is set again while IrTime keeps the 16384-point length of the one-sample
            ' import, before the new IR stands.
            Do While S.A.IrTime.Length = 16384
                S.A.SetIrCutWin(New IrCutWinParams With {.RoomStart = -10, .RoomEnd = 10})
            Loop
            S.Wait()
            Assert.Equal(300, S.A.IrLatency)
            ' The 10 s end is held between 8.25 ms and the new IR's last time.
            Assert.InRange(W.RoomEnd, 0.00825, S.A.IrTime.Last())
        End Using
    End Sub

    ''' <summary>Sum of the absolute steps from bin to bin over the bins Lo..Hi.</summary>
    Private Shared Function Roughness(Y() As Double, Lo As Integer, Hi As Integer) As Double
        Return Enumerable.Range(Lo + 1, Hi - Lo).Sum(Function(I) Math.Abs(Y(I + 1) + Y(I - 1) - 2 * Y(I)))
    End Function

    <Fact>
    Public Sub SmoothingSmoothsInsideItsBandOnly()
        Using S As New Session
            S.Import()
            Dim Band As New SmoothingParams With {.FreqL = {200}, .FreqH = {5000}, .OctFactor = {1 / 3}}
            S.A.SetMagnSmoothing(Band)
            S.Wait()
            S.A.SetPhaseSmoothing(Band)
            S.Wait()
            Dim A As AEQ = S.A, Lo As Integer = Session.Near(A.IrCutFreq, 300), Hi As Integer = Session.Near(A.IrCutFreq, 4000)
            ' 300 to 4000 Hz lies inside the 200 to 5000 Hz band, so smoothing must lower the
            ' roughness there.
            Assert.True(Roughness(A.IrCutSmoothMagndB, Lo, Hi) < Roughness(A.IrCutMagndB, Lo, Hi))
            Assert.True(Roughness(A.IrCutSmoothUnwrappedPhase, Lo, Hi) < Roughness(A.IrCutUnwrappedPhase, Lo, Hi))
            For Each F As Double In {100.0, 10000.0}
                Dim I As Integer = Session.Near(A.IrCutFreq, F)
                ' Outside the band, at 100 Hz and 10 kHz, smoothed and raw values must match
                ' exactly.
                Assert.Equal(A.IrCutMagndB(I), A.IrCutSmoothMagndB(I))
                Assert.Equal(A.IrCutUnwrappedPhase(I), A.IrCutSmoothUnwrappedPhase(I))
            Next
        End Using
    End Sub
End Class
