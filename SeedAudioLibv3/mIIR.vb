''' <summary>
''' Runs a second-order IIR section in direct form II. FilterGenDFII fills a biQuadDFII with
''' high-pass or low-pass coefficients, and FilterDFII runs blocks of samples through it. The delay
''' state lives in the structure, so the same instance must be passed ByRef for every block of one
''' stream.
''' </summary>
Friend Module mIIR

    ''' <summary>
    ''' Coefficients assume a0 = 1, so the recursion subtracts a1 and a2; s1 and s2 hold the last
    ''' two intermediate values.
    ''' </summary>
    Public Structure biQuadDFII
        Public b0 As Double
        Public b1 As Double
        Public b2 As Double
        Public a1 As Double
        Public a2 As Double
        Public s1 As Double   ' input/output state
        Public s2 As Double   ' input/output state
    End Structure

    Public Const IIR_TYPE_HIGHPASS_Q As Int32 = 0
    Public Const IIR_TYPE_LOWPASS_Q As Int32 = 1

    Public Function FilterDFII(ByVal x() As Double, ByVal xOffset As Int32, ByVal y() As Double, ByVal yOffset As Int32, ByRef filter As biQuadDFII, ByVal len As Int32) As Int32
        Dim xt, b0, b1, b2, a1, a2, s1, s2 As Double
        Dim n As Int32

        b0 = filter.b0
        b1 = filter.b1
        b2 = filter.b2
        a1 = filter.a1
        a2 = filter.a2

        s1 = filter.s1
        s2 = filter.s2

        ' The feedback terms are removed first to form xt, and the feed-forward sum uses the old
        ' s1 and s2 before they shift. Since x(n) is read before y(n) is written, x and y may be
        ' the same array at equal offsets.
        For n = 0 To (len - 1)
            xt = x(n + xOffset) - a1 * s1 - a2 * s2
            y(n + yOffset) = b0 * xt + b1 * s1 + b2 * s2
            s2 = s1
            s1 = xt
        Next n
        filter.s1 = s1
        filter.s2 = s2

        Return 0
    End Function

    ''' <summary>
    ''' Only the coefficients are set; s1 and s2 are left as they were, so regenerating mid-stream
    ''' keeps the running state.
    ''' </summary>
    Public Function FilterGenDFII(ByRef filter As biQuadDFII, ByVal fType As Int32, ByVal Freq As Double, ByVal Q As Double, ByVal dBGain As Double, ByVal Fs As Double) As Int32
        Dim om As Double
        Select Case fType
            Case IIR_TYPE_HIGHPASS_Q
                Dim sn, cs, alpha As Double
                Dim oneOverA0 As Double
                om = 2.0 * Math.PI * Freq / Fs
                cs = Math.Cos(om)
                sn = Math.Sin(om)
                alpha = sn / (2.0 * Q)
                oneOverA0 = 1.0 / (1.0 + alpha)
                filter.a1 = -2.0 * cs * oneOverA0
                filter.a2 = (1.0 - alpha) * oneOverA0
                filter.b0 = 0.5 * (1.0 + cs) * oneOverA0
                filter.b1 = -2.0 * filter.b0
                filter.b2 = filter.b0


            Case IIR_TYPE_LOWPASS_Q
                Dim sn, cs, alpha As Double
                Dim oneOverA0 As Double
                om = 2.0 * Math.PI * Freq / Fs
                cs = Math.Cos(om)
                sn = Math.Sin(om)
                alpha = sn / (2.0 * Q)
                oneOverA0 = 1.0 / (1.0 + alpha)
                filter.a1 = -2.0 * cs * oneOverA0
                filter.a2 = (1.0 - alpha) * oneOverA0
                filter.b0 = 0.5 * (1.0 - cs) * oneOverA0
                filter.b1 = 2.0 * filter.b0
                filter.b2 = filter.b0

            ' Any other type gives a pass-through: b0 = 1 and all other terms zero, so y equals x.
            Case Else
                filter.b0 = 1.0
                filter.b1 = 0.0
                filter.b2 = 0.0
                filter.a1 = 0.0
                filter.a2 = 0.0

        End Select

        Return 0
    End Function

End Module
