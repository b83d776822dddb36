' Small numeric helpers: array resizing, a truncated Bessel series, sinc, peak-magnitude search,
' and a bell filter model. ComputeBellCoef turns centre frequency, gain in dB and Q into
' normalised biquad coefficients, adjusting Q through InterpolateBellQ. ComputeBellMagn evaluates
' such coefficients in dB at one frequency, and both fix the sample rate at 48000 Hz.
Imports System.Math

Friend Module mUtils

    ''' <summary>
    ''' Biquad coefficients with a0 normalised to 1 and no delay state.
    ''' </summary>
    Public Structure IirFilter
        Public a1 As Double
        Public a2 As Double
        Public b0 As Double
        Public b1 As Double
        Public b2 As Double
    End Structure

    ''' <summary>
    ''' Reallocates only when the length differs, and the new array is zero-filled. An array already
    ''' Len long keeps its old contents, and passing Nothing throws because Length is read first.
    ''' </summary>
    Public Sub dReDim(ByRef dArray() As Double, ByVal Len As Integer)
        If dArray.Length <> Len Then
            ReDim dArray(Len - 1)
        End If
    End Sub

    Public Sub iReDim(ByRef iArray() As Integer, ByVal Len As Integer)
        If iArray.Length <> Len Then
            ReDim iArray(Len - 1)
        End If
    End Sub

    ''' <summary>
    ''' Adds 1 to the sum of ((x/2)^v / v!)^2 for v = 1 to 9, a truncated series for the
    ''' zeroth-order modified Bessel function; x = 0 gives 1, and 9! = 362880 fits in Integer.
    ''' </summary>
    Public Function Bessel(ByVal x As Double) As Double
        Dim i, v As Integer
        Dim p, s As Double

        s = 0.0
        v = 1
        Do While (v <= 9)
            p = Pow(x / 2, v)
            i = 1
            For k As Integer = 1 To v
                i = i * k
            Next
            s = s + Pow(p / i, 2)
            v = v + 1
        Loop

        Return 1 + s
    End Function

    Public Function Sinc(ByVal x As Double) As Double
        ' Near zero the limit 1 is returned to avoid 0/0; elsewhere the result is the unnormalised
        ' sin(x)/x.
        If (x > -0.00001 And x < 0.00001) Then
            Return 1.0
        End If
        Return Sin(x) / x
    End Function

    ''' <summary>
    ''' MinValue is kept as the negative of MaxValue, so one pass finds the largest magnitude: {0.5,
    ''' -0.8, 0.3} gives 0.8, and an empty or all-zero array gives 0.
    ''' </summary>
    Public Function MaxAbs(ByVal x() As Double) As Double
        Dim MaxValue As Double = 0
        Dim MinValue As Double = 0
        For i As Integer = 0 To x.Length - 1
            If x(i) > MaxValue Then
                MaxValue = x(i)
                MinValue = -x(i)
            ElseIf x(i) < MinValue Then
                MaxValue = -x(i)
                MinValue = x(i)
            End If
        Next
        Return MaxValue
    End Function

    ''' <summary>
    ''' Strict comparisons keep the first of equal magnitudes, and empty or all-zero input returns
    ''' 0.
    ''' </summary>
    Public Function MaxAbsIdx(ByVal x() As Double) As Integer
        Dim MaxValue As Double = 0
        Dim MinValue As Double = 0
        Dim Idx As Integer = 0
        For i As Integer = 0 To x.Length - 1
            If x(i) > MaxValue Then
                MaxValue = x(i)
                MinValue = -x(i)
                Idx = i
            ElseIf x(i) < MinValue Then
                MaxValue = -x(i)
                MinValue = x(i)
                Idx = i
            End If
        Next
        Return Idx
    End Function

    Public Function ComputeBellCoef(ByVal Fc As Double, ByVal Gain As Double, ByVal Q As Double) As IirFilter

        Dim bell As New IirFilter
        Dim PI_DIV_SAMPLERATE As Double = PI / 48000.0

        Dim NegativeGain As Boolean = False
        Dim absGain As Double = Gain
        If (absGain < 0) Then
            absGain = -absGain
            NegativeGain = True
        End If

        Dim tan_omega As Double = Tan(PI_DIV_SAMPLERATE * Fc)
        Dim qOverSin As Double = 1 / InterpolateBellQ(Q, Gain)
        Dim tmp As Double = 1 + tan_omega * tan_omega
        Dim alpha As Double = tan_omega * qOverSin
        Dim a As Double = Pow(10.0, absGain * 0.05)
        Dim DivFact As Double

        ' Gain's sign decides whether a = 10^(|Gain|/20) scales alpha in the denominator or the
        ' numerator, so a cut mirrors a boost. Gain 0 gives a = 1 and identical numerator and
        ' denominator terms, a flat response.
        If (NegativeGain) Then
            DivFact = 1 / (tmp + alpha * a)
            bell.a1 = 2.0 * (tmp - 2.0) * DivFact
            bell.a2 = (tmp - alpha * a) * DivFact
            bell.b0 = (tmp + alpha) * DivFact
            bell.b1 = 2.0 * (tmp - 2.0) * DivFact
            bell.b2 = (tmp - alpha) * DivFact
        Else
            DivFact = 1 / (tmp + alpha)
            bell.a1 = 2.0 * (tmp - 2.0) * DivFact
            bell.a2 = (tmp - alpha) * DivFact
            bell.b0 = (tmp + alpha * a) * DivFact
            bell.b1 = 2.0 * (tmp - 2.0) * DivFact
            bell.b2 = (tmp - alpha * a) * DivFact
        End If

        Return bell
    End Function

    Public Function ComputeBellMagn(ByVal Freq As Double, ByRef Coef As IirFilter) As Double

        Dim PI_DIV_SAMPLERATE As Double = PI / 48000.0
        Dim a1 As Double = Coef.a1
        Dim a2 As Double = Coef.a2
        Dim b0 As Double = Coef.b0
        Dim b1 As Double = Coef.b1
        Dim b2 As Double = Coef.b2

        ' Together with tmp = sin²(pi·Freq/48000), s and t give the squared magnitudes of
        ' numerator and denominator. At Freq 0 the result is 20·log10 of (b0+b1+b2)/(1+a1+a2).
        Dim s As Double = (b0 + b1 + b2) * 0.5
        s *= s
        Dim t As Double = (1 + a1 + a2) * 0.5
        t *= t

        Dim tmp As Double = Sin(PI_DIV_SAMPLERATE * Freq)
        tmp *= tmp
        Dim MagndB As Double = 10 * Log10(s - tmp * (4 * b0 * b2 * (1 - tmp) + b1 * (b0 + b2)))
        MagndB -= 10 * Log10(t - tmp * (4 * a2 * (1 - tmp) + a1 * (1 + a2)))
        Return MagndB
    End Function

    Public Function InterpolateBellQ(ByVal Q As Double, ByVal Gain As Double) As Double

        Dim absGain As Double = Gain
        If (absGain < 0) Then
            absGain *= -1
        End If

        ' The polynomial has nodes at 3, 6, 9 and 12. At |Gain| = 6 only the first term survives:
        ' qFactor = 1.9799 − 0.19327634·3 ≈ 1.4001, so zQ ≈ 1.4001·Q.
        Dim product As Double = absGain - 3.0
        Dim qFactor As Double = 1.9799 - 0.19327634 * product
        product *= (absGain - 6.0)
        qFactor += 0.01610636 * product
        product *= (absGain - 9.0)
        qFactor -= 0.00052378412 * product
        product *= (absGain - 12.0)
        qFactor -= 0.000032736507 * product

        Dim zQ As Double
        If (qFactor > 1.9799) Then
            zQ = Q * 1.9799
        Else
            zQ = Q * qFactor
        End If

        Return zQ
    End Function

End Module
