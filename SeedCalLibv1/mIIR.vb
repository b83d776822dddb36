''' <summary>
''' Runs a second-order IIR section over a block of samples and builds its coefficients for a
''' highpass or lowpass response from frequency, Q and sample rate. FilterGenDFII fills the b and a
''' fields of a biQuadDFII. FilterDFII then reads those fields and carries the s1 and s2 state in
''' the same structure from one call to the next, so a long signal can be filtered in consecutive
''' blocks.
''' </summary>
Module mIIR
#Region "IIR filtering"
    ''' <summary>
    ''' The a1 and a2 values are already divided by the leading denominator term, so that term is 1.
    ''' s1 and s2 hold the last two intermediate values v.
    ''' </summary>
    Structure biQuadDFII
        Dim b0, b1, b2, a1, a2, s1, s2 As Double
    End Structure

    Public Function FilterDFII(ByVal x As Double(), _
                               ByVal xOffset As Integer, _
                               ByVal y As Double(), _
                               ByVal yOffset As Integer, _
                               ByRef filter As biQuadDFII, _
                               ByVal len As Integer) As Integer
        Dim v As Double
        Dim b0, b1, b2, a1, a2, s1, s2 As Double
        b0 = filter.b0
        b1 = filter.b1
        b2 = filter.b2
        a1 = filter.a1
        a2 = filter.a2
        s1 = filter.s1
        s2 = filter.s2

        ' This is direct form II: v is the input minus feedback from the last two v values, and
        ' the output mixes v with those same two stored values.
        For i As Integer = 0 To len - 1
            'v = x[i] - a1*s1 - a2*s2
            v = x(i + xOffset) - a1 * s1 - a2 * s2
            'y[i] = b0*v + b1*s1 + b2*s2
            y(i + yOffset) = b0 * v + b1 * s1 + b2 * s2
            s2 = s1
            s1 = v
        Next

        ' Only the state is written back. Because filter is ByRef, the next call continues exactly
        ' where this block ended.
        filter.s1 = s1
        filter.s2 = s2

        Return 0

    End Function

    Public Const IIR_TYPE_HIGHPASS_Q As Integer = 0
    Public Const IIR_TYPE_LOWPASS_Q As Integer = 1

    ''' <summary>
    ''' Only the b and a fields are set. s1 and s2 keep whatever values they held before.
    ''' </summary>
    Public Function FilterGenDFII(ByRef filter As biQuadDFII, _
                                  ByVal fType As Integer, _
                                  ByVal Freq As Double, _
                                  ByVal Q As Double, _
                                  ByVal dBGain As Double, _
                                  ByVal Fs As Double) As Integer

        Select Case fType

            Case IIR_TYPE_HIGHPASS_Q
                Dim w0, sw0, cw0, alpha, oneOverA0 As Double

                w0 = 2.0R * Math.PI * Freq / Fs
                cw0 = Math.Cos(w0)
                sw0 = Math.Sin(w0)
                alpha = sw0 / (2.0R * Q)
                ' Example: Freq 1000, Fs 48000 and Q 0.7071 give w0 ≈ 0.1309, cw0 ≈ 0.9914, sw0 ≈
                ' 0.1305, alpha ≈ 0.0923 and oneOverA0 ≈ 0.9155.
                oneOverA0 = 1.0R / (1 + alpha)

                filter.a1 = (-2.0R * cw0) * oneOverA0
                filter.a2 = (1.0R - alpha) * oneOverA0
                ' b0 + b1 + b2 = 0, so the gain at DC is zero. At z = -1 the numerator and
                ' denominator both reduce to 2(1 + cw0)/(1 + alpha), which gives unity gain at
                ' Fs/2.
                filter.b0 = (0.5R * (1.0R + cw0)) * oneOverA0
                filter.b1 = (-2.0R) * filter.b0
                filter.b2 = filter.b0

            Case IIR_TYPE_LOWPASS_Q
                Dim w0, sw0, cw0, alpha, oneOverA0 As Double

                w0 = 2.0R * Math.PI * Freq / Fs
                cw0 = Math.Cos(w0)
                sw0 = Math.Sin(w0)
                alpha = sw0 / (2.0R * Q)
                oneOverA0 = 1.0R / (1 + alpha)

                filter.a1 = (-2.0R * cw0) * oneOverA0
                filter.a2 = (1.0R - alpha) * oneOverA0
                ' b0 - b1 + b2 = 0, so the gain at Fs/2 is zero. At DC both sums equal 2(1 -
                ' cw0)/(1 + alpha), which gives unity gain.
                filter.b0 = (0.5R * (1.0R - cw0)) * oneOverA0
                filter.b1 = 2.0R * filter.b0
                filter.b2 = filter.b0


            ' With a1 and a2 at zero, v equals the input, and b0 = 1 passes it straight through.
            Case Else 'Unity gain/Empty
                filter.b0 = 1.0R
                filter.b1 = 0.0R
                filter.b2 = 0.0R
                filter.a1 = 0.0R
                filter.a2 = 0.0R

        End Select

        Return 0

    End Function

#End Region

End Module
