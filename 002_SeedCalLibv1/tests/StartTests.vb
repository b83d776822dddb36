Public Class StartTests
    <Fact>
    Public Sub StartRefusesAnotherSeedAndTimesStepAtOneOverFs()
        Dim A As New AEQ
        Try
            Assert.Equal(1, A.Start(12345, 48000))
            Dim T(2) As Double
            A.ComputeTimeBuffer(T, -0.5)
            Assert.Equal({-0.5, -0.5 + 1 / 48000.0, -0.5 + 2 / 48000.0}, T)
        Finally
            A.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ExtendedLogGridEndsAtHalfTheRate()
        Using S As New Session
            S.Import()
            Dim Last As Integer = S.A.IrCutExtFreq.Length - 1
            Assert.Equal(Math.Log10(24000), S.A.IrCutExtFreqLog(Last), 3)
        End Using
    End Sub
End Class
