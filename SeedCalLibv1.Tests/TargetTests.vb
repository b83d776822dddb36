''' <summary>
''' Checks the target and post-EQ curves. A bell's gain shows at its frequency, and an entry is
''' recomputed only when IsChanged is set. Edits taken at one worker snapshot are all applied. The
''' slope tilts between its start and stop on top of the level. The post-EQ curve adds bin by bin to
''' the target.
''' </summary>
Public Class TargetTests
    Private Shared Function Bell(Freq As Double, Gain As Double, Q As Double) As PeqParams
        Return New PeqParams With {.Type = AEQ.PEQ_TYPE_BELL, .Freq = Freq, .Gain = Gain, .Q = Q, .IsChanged = True}
    End Function

    Private Shared Function At(S As Session, Curve() As Double, F As Double) As Double
        ' Reads Curve at the extended-grid bin nearest F.
        Return Curve(Session.Near(S.A.IrCutExtFreq, F))
    End Function

    ''' <summary>
    ''' Calls Setter with the two bells of Peq; in the DataAvailable that follows, on the worker's
    ''' thread, sets bell 0 to 2 dB and bell 1 to 4 dB with a Setter call each, so that the worker
    ''' takes both calls at its next snapshot. Waits for that run.
    ''' </summary>
    Private Shared Sub EditBothBellsAtOnce(S As Session, Peq() As PeqParams, Setter As Action)
        Dim Runs As Integer
        Dim Edit As AEQ.DataAvailableEventHandler = Sub()
                                                       ' Only the first DataAvailable makes the edits, and
                                                       ' later runs, including the one the edits start,
                                                       ' return at once.
                                                       If Interlocked.Increment(Runs) > 1 Then Return
                                                       For Idx As Integer = 0 To 1
                                                           Peq(Idx).Gain = 2 * (Idx + 1)
                                                           Peq(Idx).IsChanged = True
                                                           Setter()
                                                       Next
                                                   End Sub
        AddHandler S.A.DataAvailable, Edit
        ' The first wait covers the run that Setter starts, and the second covers the run the
        ' handler's edits start.
        Setter()
        S.Wait()
        S.Wait()
        ' Detached so that later runs in the same Session raise only the Session's own handler.
        RemoveHandler S.A.DataAvailable, Edit
    End Sub

    <Fact>
    Public Sub BellAddedAfterTheFirstRunShowsAndOnlyChangedEntriesAreRecomputed()
        Using S As New Session
            S.Import()
            Dim T As New AeqTargetParams With {.StartFreq = {-1}, .Peq = {Bell(1000, 6, 1)}}
            S.A.SetTarget(T)
            S.Wait()
            Assert.InRange(At(S, S.A.TargetMagndB, 1000), 5.9, 6.1)
            ' Same table length: an entry not marked changed keeps its curve.
            T.Peq(0).Gain = 3
            S.A.SetTarget(T)
            S.Wait()
            ' Gain became 3 while the curve still shows 6 dB, so the first run must have cleared
            ' IsChanged on the entry.
            Assert.InRange(At(S, S.A.TargetMagndB, 1000), 5.9, 6.1)
            T.Peq(0).IsChanged = True
            S.A.SetTarget(T)
            S.Wait()
            Assert.InRange(At(S, S.A.TargetMagndB, 1000), 2.9, 3.1)
            ' Two edits that the worker takes at one snapshot: each entry marked changed is recomputed.
            T.Peq = {Bell(1000, 6, 1), Bell(8000, 6, 1)}
            EditBothBellsAtOnce(S, T.Peq, Sub() S.A.SetTarget(T))
            Assert.InRange(At(S, S.A.TargetMagndB, 1000), 1.9, 2.1)
            Assert.InRange(At(S, S.A.TargetMagndB, 8000), 3.9, 4.1)
        End Using
    End Sub

    <Fact>
    Public Sub TargetTiltsByTheSlopeAddsBellsAndLevelOrFollowsTheAutoCurve()
        Using S As New Session
            S.Import()
            S.A.SetTarget(New AeqTargetParams With {.Level = 2, .IsTableChanged = True, .StartFreq = {1000}, .StopFreq = {4000},
                                                    .Slope = {-3}, .Peq = {Bell(200, 4, 2)}})
            S.Wait()
            ' The 4 dB bell adds to the 2 dB level: 6 dB.
            Assert.InRange(At(S, S.A.TargetMagndB, 200), 5.9, 6.1)
            ' 2000 Hz is one octave above the 1000 Hz start: 2 - 3 = -1 dB.
            Assert.InRange(At(S, S.A.TargetMagndB, 2000), -1.1, -0.9)
            ' 8000 Hz is past the 4000 Hz stop, so the tilt stays at two octaves: 2 - 6 = -4 dB.
            Assert.InRange(At(S, S.A.TargetMagndB, 8000), -4.1, -3.9)
            S.A.SetTarget(New AeqTargetParams With {.Type = AEQ.AEQ_TARGET_TYPE_AUTO, .IsTableChanged = True, .StartFreq = {-1}, .Peq = {}})
            S.Wait()
            ' The auto target must sit over 1 dB higher at 100 Hz than at 1 kHz.
            Assert.True(At(S, S.A.TargetMagndB, 100) > At(S, S.A.TargetMagndB, 1000) + 1)
        End Using
    End Sub

    <Fact>
    Public Sub PostEqBellAddsToTheTarget()
        Using S As New Session
            S.Import()
            S.A.SetPostEq(New PostEqParams With {.Peq = {Bell(3000, -4, 2)}})
            S.Wait()
            Assert.InRange(At(S, S.A.PostEqMagndB, 3000), -4.1, -3.9)
            ' The combined curve must equal the sum of target and post-EQ exactly, bin by bin.
            Assert.Equal(S.A.TargetMagndB.Zip(S.A.PostEqMagndB, Function(T, P) T + P), S.A.TargetPostEqMagndB)
            Dim E As New PostEqParams With {.Peq = {Bell(1000, 6, 1), Bell(8000, 6, 1)}}
            EditBothBellsAtOnce(S, E.Peq, Sub() S.A.SetPostEq(E))
            Assert.InRange(At(S, S.A.PostEqMagndB, 1000), 1.9, 2.1)
            Assert.InRange(At(S, S.A.PostEqMagndB, 8000), 3.9, 4.1)
        End Using
    End Sub
End Class
