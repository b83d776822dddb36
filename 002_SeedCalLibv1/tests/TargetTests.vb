Public Class TargetTests
    Private Shared Function Bell(Freq As Double, Gain As Double, Q As Double) As PeqParams
        Return New PeqParams With {.Type = AEQ.PEQ_TYPE_BELL, .Freq = Freq, .Gain = Gain, .Q = Q, .IsChanged = True}
    End Function

    <Fact>
    Public Sub BellAddedAfterTheFirstRunShowsInTheTarget()
        Using S As New Session
            S.Import()
            S.A.SetTarget(New AeqTargetParams With {.StartFreq = {-1}, .Peq = {Bell(1000, 6, 1)}})
            S.Wait()
            Assert.InRange(S.A.TargetMagndB(Session.Near(S.A.IrCutExtFreq, 1000)), 5.9, 6.1)
        End Using
    End Sub
End Class
