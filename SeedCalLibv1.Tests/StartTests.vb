''' <summary>
''' Checks that Start returns 1 for a foreign seed and 0 for its own. Once started, the helpers for
''' frequency, dB, time, unwrapped phase and group delay fill arrays sized by the caller, on the
''' native and the extended grid. Each test closes the engine in Finally.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub StartTakesOnlyItsOwnSeedAndBuildsTheGrids()
        Dim A As New AEQ
        Try
            Assert.Equal(1, A.Start(12345, 48000))
            Assert.Equal(0, A.Start(2126237820, 48000))
            ' F(8192) has 8193 elements, so the grid runs from 0 to Fs / 2 = 24000 Hz.
            Dim F(8192), L(8192) As Double
            A.ComputeFreqBuffer(F, L)
            Assert.Equal(0.0, F(0))
            Assert.Equal(24000.0, F(8192))
            Assert.Equal(Math.Log10(24000), L(8192), 9)
        Finally
            A.Close()
        End Try
    End Sub
End Class

Public Class BufferTests
    <Fact>
    Public Sub BufferHelpersConvertOnTheNativeAndExtendedGrids()
        Dim A As New AEQ
        Try
            A.Start(2126237820, 48000)
            Dim D(1) As Double
            ' Amplitudes 1 and 0.1 give 20 · log10 values of 0 and -20 dB.
            A.ComputedBBuffer({1, 0.1}, D)
            Assert.Equal({0.0, -20.0}, D.Select(Function(V) Math.Round(V, 9)))
            Dim T(2) As Double
            A.ComputeTimeBuffer(T, -0.5)
            Assert.Equal({-0.5, -0.5 + 1 / 48000.0, -0.5 + 2 / 48000.0}, T)
            Dim U(2) As Double
            A.ComputeUnwrappedPhaseBuffer({0, 3, -3}, U)
            ' The step from 3 to -3 is -6, past -π, so 2π is added: -3 + 2π.
            Assert.Equal(2 * Math.PI - 3, U(2), 9)

            ' 8602 points are the extended grid of a 16384-point FFT at 48 kHz.
            Dim F(8601), L(8601), Phase(8601), Gd(8601) As Double
            A.ComputeFreqBuffer(F, L)
            Assert.Equal(24000.0, F(8601), 6)
            Assert.Equal(Math.Log10(24000), L(8601), 9)
            ' 0.732421875 Hz equals 48000 / 65536.
            Assert.Equal(0.732421875, F(1), 9)
            For Idx As Integer = 0 To 8601
                Phase(Idx) = -2 * Math.PI * F(Idx) * 100 / 48000
            Next
            A.ComputeGroupDelayMsBuffer(F, Phase, Gd)
            ' A phase of -2π · F · 100 / 48000 is a delay of 100 samples, 100 / 48 ≈ 2.083 ms at
            ' every bin.
            Assert.All(Gd, Sub(V) Assert.Equal(100 / 48.0, V, 6))
        Finally
            A.Close()
        End Try
    End Sub
End Class
