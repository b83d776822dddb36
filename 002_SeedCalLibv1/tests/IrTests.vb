Public Class IrTests
    <Fact>
    Public Sub RecordingBecomesTheDelayedImpulseResponse()
        Using S As New Session
            S.Import(300)
            Dim A As AEQ = S.A
            Assert.Equal(300, A.IrLatency)
            Assert.InRange(A.IrMagndB(Session.Near(A.IrFreq, 1500)), -0.5, 0.5)
            Assert.Equal(0.0, A.IrTime(A.IrTime.Length \ 2))
            Assert.True(A.IrChanged)
            Assert.False(A.IrChanged)
        End Using
    End Sub
End Class
