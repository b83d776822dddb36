''' <summary>
''' Small numeric helpers: array resizing that reallocates only when the length changes, a
''' series-based Bessel value, a sinc guarded near zero, a peak-magnitude search, and bell-filter
''' coefficient and response calculations. ComputeBellCoef calls InterpolateBellQ to scale Q by a
''' factor that depends on gain, then builds an IirFilter. ComputeBellMagn evaluates that filter's
''' dB response at one frequency from its coefficients. Both bell routines use the fixed factor
''' π/48000 rather than a sample-rate argument.
''' </summary>
Module mUtils
    ''' <summary>
    ''' ReDim without Preserve discards the old contents, so the caller gets a fresh zeroed array
    ''' only when the length differs; at an equal length the old values stay. A Nothing array fails
    ''' on .Length.
    ''' </summary>
    Sub dReDim(ByRef dArray As Double(), ByVal Len As Integer)
        If dArray.Length <> Len Then
            ReDim dArray(Len - 1)
        End If

    End Sub

    ''' <summary>
    ''' Same rule as dReDim, applied to Integer arrays.
    ''' </summary>
    Sub iReDim(ByRef iArray As Integer(), ByVal Len As Integer)
        If iArray.Length <> Len Then
            ReDim iArray(Len - 1)
        End If

    End Sub

#Region "Math Functions"

    ''' <summary>
    ''' Adds 1 to the sum of ((x/2)^k / k!)^2 for k = 1 to 9, which is the truncated power series of
    ''' the modified Bessel function I0. For example, x = 2 gives 1 + 1 + 0.25 + 0.0278 + 0.0017 +
    ''' ... ≈ 2.2796.
    ''' </summary>
    Function Bessel(ByVal x As Double) As Double
        Dim Fact As Integer
        Dim d As Double = 0.0R
        Dim dTmp As Double

        For exp As Integer = 1 To 9 'Should be enough
            dTmp = Math.Pow(x / 2.0R, exp)
            Fact = 1
            For k As Integer = 1 To exp
                ' The largest factorial reached is 9! = 362880, which fits in an Integer.
                Fact = Fact * k
            Next
            d = d + Math.Pow((dTmp / Fact), 2.0R)
        Next

        Bessel = 1.0R + d

    End Function

    Function Sinc(ByVal x As Double) As Double

        ' Inside ±1e-5 the function returns the limit value 1 instead of dividing by a near-zero
        ' x.
        If x > -0.00001 And x < 0.00001 Then
            Sinc = 1.0
        Else
            Sinc = Math.Sin(x) / x
        End If

    End Function

    ''' <summary>
    ''' MinValue always equals -MaxValue, so the two tests together mean |x(i)| exceeds the best
    ''' value so far. The function returns the largest absolute value, or 0 for an empty array. For
    ''' example, {1, -3, 2} gives 3.
    ''' </summary>
    Function MaxAbs(ByVal x As Double()) As Double
        Dim MaxValue As Double = 0.0R
        Dim MinValue As Double = 0.0R

        For i As Integer = 0 To x.Length - 1
            If (x(i) > MaxValue) Then
                MaxValue = x(i)
                MinValue = -x(i)
            ElseIf (x(i) < MinValue) Then
                MaxValue = -x(i)
                MinValue = x(i)
            End If
        Next

        MaxAbs = MaxValue

    End Function

    ''' <summary>
    ''' Same scan as MaxAbs, but it records the position. Because the comparisons are strict, ties
    ''' keep the earliest index, and an empty or all-zero array returns 0.
    ''' </summary>
    Function MaxAbsIdx(ByVal x As Double()) As Integer
        Dim MaxValue As Double = 0.0R
        Dim MinValue As Double = 0.0R

        MaxAbsIdx = 0

        For i As Integer = 0 To x.Length - 1
            If (x(i) > MaxValue) Then
                MaxValue = x(i)
                MinValue = -x(i)
                MaxAbsIdx = i
            ElseIf (x(i) < MinValue) Then
                MaxValue = -x(i)
                MinValue = x(i)
                MaxAbsIdx = i
            End If
        Next

        Return MaxAbsIdx

    End Function

#End Region

#Region "IIR Correction Functions"
    ''' <summary>
    ''' Holds coefficients only, with no delay state, unlike biQuadDFII.
    ''' </summary>
    Structure IirFilter
        Dim a1 As Double
        Dim a2 As Double
        Dim b0 As Double
        Dim b1 As Double
        Dim b2 As Double
    End Structure

    ''' <summary>
    ''' The negative-gain branch swaps the numerator and denominator of the positive branch for the
    ''' same |Gain|, so a cut of -g dB is the exact inverse of a boost of +g dB. a1 and b1 are the
    ''' same in both branches.
    ''' </summary>
    Function ComputeBellCoef(ByVal Fc As Double, ByVal Gain As Double, ByVal Q As Double) As IirFilter
        Dim A As Double
        Dim Tmp As Double
        Dim Tmp1, Tmp2, Tmp3, Tmp4 As Double
        Dim NegativeGain As Boolean
        Dim AbsGain As Double
        Dim BellAlpha As Double = Math.PI / 48000.0R

        ComputeBellCoef = New IirFilter
        NegativeGain = False
        AbsGain = Gain

        If AbsGain < 0.0 Then
            AbsGain = AbsGain * (-1.0)
            NegativeGain = True
        End If

        ' Example: Fc = 1000 gives Tmp ≈ 0.06554 and Tmp1 ≈ 1.0043. A lower InterpolateBellQ
        ' result means a larger Tmp4, which scales Tmp2.
        Tmp = Math.Tan(BellAlpha * Fc)
        Tmp4 = 1.0 / InterpolateBellQ(Q, Gain)
        Tmp1 = 1.0 + Tmp * Tmp
        Tmp2 = Tmp * Tmp4
        ' Tmp3 turns |Gain| in dB into a linear amplitude ratio; for example, 6 dB gives 10^0.3 ≈
        ' 1.995.
        Tmp3 = Math.Pow(10, (AbsGain * 0.05))

        If NegativeGain Then
            A = 1.0 / (Tmp1 + Tmp2 * Tmp3)
            ComputeBellCoef.a1 = 2.0 * (Tmp1 - 2.0) * A
            ComputeBellCoef.a2 = (Tmp1 - (Tmp2 * Tmp3)) * A
            ComputeBellCoef.b0 = (Tmp1 + Tmp2) * A
            ComputeBellCoef.b1 = 2.0 * (Tmp1 - 2.0) * A
            ComputeBellCoef.b2 = (Tmp1 - Tmp2) * A
        Else
            A = 1.0 / (Tmp1 + Tmp2)
            ComputeBellCoef.a1 = 2.0 * (Tmp1 - 2.0) * A
            ComputeBellCoef.a2 = (Tmp1 - Tmp2) * A
            ComputeBellCoef.b0 = (Tmp1 + (Tmp2 * Tmp3)) * A
            ComputeBellCoef.b1 = 2.0 * (Tmp1 - 2.0) * A
            ComputeBellCoef.b2 = (Tmp1 - (Tmp2 * Tmp3)) * A
        End If

    End Function

    Function ComputeBellMagn(ByVal Freq As Double, ByRef Coef As IirFilter) As Double
        Dim a1, a2, b0, b1, b2 As Double
        Dim Tmp1, Tmp2 As Double
        Dim Tmp3, Tmp4 As Double
        Dim DenominatorSumSqr As Double
        Dim SinFreqTmp As Double
        Dim BellAlpha As Double = Math.PI / 48000.0R

        a1 = Coef.a1
        a2 = Coef.a2
        b0 = Coef.b0
        b1 = Coef.b1
        b2 = Coef.b2
        ' Each of the numerator and denominator is computed as ((sum of coefficients)/2)^2 minus
        ' s·(4·c0·c2·(1 - s) + c1·(c0 + c2)), with s = sin²(π·Freq/48000), and the two are
        ' subtracted in dB. At Freq = 0 the result is 20·log10 of |b0+b1+b2| / |1+a1+a2|. For
        ' ComputeBellCoef output both sums equal 4A(Tmp1 - 1), so the result is 0 dB there.
        Tmp1 = (b0 + b1 + b2) * 0.5
        Tmp1 = Tmp1 * Tmp1
        DenominatorSumSqr = (1.0 + a1 + a2) * 0.5
        DenominatorSumSqr = DenominatorSumSqr * DenominatorSumSqr
        SinFreqTmp = Math.Sin(BellAlpha * Freq)
        SinFreqTmp = SinFreqTmp * SinFreqTmp
        Tmp3 = (4.0 * b0 * b2) * (1.0 - SinFreqTmp)
        Tmp4 = b1 * (b0 + b2)
        Tmp2 = 10 * Math.Log10(Tmp1 - SinFreqTmp * (Tmp3 + Tmp4))
        Tmp3 = 4.0 * a2 * (1.0 - SinFreqTmp)
        Tmp4 = a1 * (1.0 + a2)
        ComputeBellMagn = Tmp2 - 10.0 * Math.Log10(DenominatorSumSqr - SinFreqTmp * (Tmp3 + Tmp4))

    End Function

    Function InterpolateBellQ(ByVal Q As Double, ByVal Gain As Double) As Double
        Dim Product As Double
        Dim QFactor As Double
        Dim AbsGain As Double

        AbsGain = Gain

        If (AbsGain < 0.0) Then
            AbsGain = AbsGain * (-1.0)
        End If

        ' The nested products (g-3)(g-6)(g-9)(g-12) form a Newton-form polynomial in g = |Gain|,
        ' so at 3 dB QFactor is exactly 1.9799. For example, 6 dB gives 1.9799 - 0.19327634·3 ≈
        ' 1.4001.
        Product = AbsGain - 3.0
        QFactor = 1.9799 - 0.19327634 * Product
        Product = Product * (AbsGain - 6.0)
        QFactor = QFactor + 0.01610636 * Product
        Product = Product * (AbsGain - 9.0)
        QFactor = QFactor - 0.00052378412 * Product
        Product = Product * (AbsGain - 12.0)
        QFactor = QFactor - 0.000032736507 * Product

        ' The factor is capped at 1.9799. Gains below 3 dB hit this cap; for example, 0 dB
        ' evaluates to about 2.87 and returns Q·1.9799.
        If (QFactor > 1.9799) Then
            InterpolateBellQ = Q * 1.9799
        Else
            InterpolateBellQ = Q * QFactor
        End If

    End Function

#End Region

End Module
