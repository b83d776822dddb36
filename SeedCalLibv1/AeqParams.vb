''' <summary>
''' All the processing parameters that a caller fills and hands to AEQ.Init. Every sub-object is
''' created with the object.
''' </summary>
Public Class AeqParams
    Public AeqMode As Integer
    Public AeqType As Integer
    Public AeqMaxBoostdB As Double
    Public MagnSmoothing As New SmoothingParams
    Public PhaseSmoothing As New SmoothingParams
    Public Target As New AeqTargetParams
    Public PostEq As New PostEqParams
    Public AeqFir As New AeqFirParams
    Public AeqIir As New AeqIirParams
    Public _IrCutWin As New IrCutWinParams
    Public _AeqMagnCorr As New AeqCorrParams
    Public _AeqPhaseCorr As New AeqCorrParams

    Public ReadOnly Property IrCutWin() As IrCutWinParams
        Get
            Return _IrCutWin
        End Get
    End Property
    Public ReadOnly Property AeqMagnCorr() As AeqCorrParams
        Get
            Return _AeqMagnCorr
        End Get
    End Property
    Public ReadOnly Property AeqPhaseCorr() As AeqCorrParams
        Get
            Return _AeqPhaseCorr
        End Get
    End Property
End Class

''' <summary>
''' Times are seconds on the IR's time axis and Taper is in percent. The Auto fields are the window
''' used when AutoEnable is set; the caller fills them.
''' </summary>
Public Class IrCutWinParams
    Public AutoEnable As Boolean
    Public RoomStart, RoomEnd, SpeakerStart, SpeakerEnd, Taper As Double
    Public RoomAutoStart, RoomAutoEnd, SpeakerAutoStart, SpeakerAutoEnd, AutoTaper As Double
End Class

''' <summary>
''' One entry per smoothing pass: the band FreqL..FreqH in Hz and its width in octaves.
''' </summary>
Public Class SmoothingParams
    Public _FreqL(0) As Double
    Public _FreqH(0) As Double
    Public _OctFactor(0) As Double

    Public Property FreqL() As Double()
        Get
            Return _FreqL
        End Get
        Set(ByVal Value As Double())
            _FreqL = Value
        End Set
    End Property
    Public Property FreqH() As Double()
        Get
            Return _FreqH
        End Get
        Set(ByVal Value As Double())
            _FreqH = Value
        End Set
    End Property
    Public Property OctFactor() As Double()
        Get
            Return _OctFactor
        End Get
        Set(ByVal Value As Double())
            _OctFactor = Value
        End Set
    End Property
End Class

''' <summary>
''' Level in dB, Type one of the AEQ_TARGET_TYPE constants. The segments are StartFreq, StopFreq
''' (Hz) and Slope (dB per octave); a first StartFreq below 0 means no segment.
''' </summary>
Public Class AeqTargetParams
    Public Level As Double
    Public Type As Integer
    Public IsTableChanged As Boolean
    Public _StartFreq(0) As Double
    Public _StopFreq(0) As Double
    Public _Slope(0) As Double
    Public _Peq() As PeqParams

    Public Property StartFreq() As Double()
        Get
            Return _StartFreq
        End Get
        Set(ByVal Value As Double())
            _StartFreq = Value
        End Set
    End Property
    Public Property StopFreq() As Double()
        Get
            Return _StopFreq
        End Get
        Set(ByVal Value As Double())
            _StopFreq = Value
        End Set
    End Property
    Public Property Slope() As Double()
        Get
            Return _Slope
        End Get
        Set(ByVal Value As Double())
            _Slope = Value
        End Set
    End Property
    Public Property Peq() As PeqParams()
        Get
            Return _Peq
        End Get
        Set(ByVal Value As PeqParams())
            _Peq = Value
        End Set
    End Property
End Class

''' <summary>
''' One bell: Freq in Hz, Gain in dB, and its dB curve on the current grid in MagndB.
''' </summary>
Public Class PeqParams
    Public IsChanged As Boolean
    Public Type As Integer
    Public Freq, Gain, Q As Double
    Public MagndB(0) As Double
End Class

Public Class PostEqParams
    Public _Peq() As PeqParams

    Public Property Peq() As PeqParams()
        Get
            Return _Peq
        End Get
        Set(ByVal Value As PeqParams())
            _Peq = Value
        End Set
    End Property
End Class

''' <summary>
''' Freq in Hz, Perc the fraction of the correction kept (0 to 1), Bw in octaves.
''' </summary>
Public Structure AeqCorrItem
    Public Freq, Perc, Bw As Double
End Structure

''' <summary>
''' FreqL and FreqH are the range edges, with the fraction of correction beyond each edge and the
''' width of its roll-off. AutoFreqL and AutoFreqH are written by AEQ from the smoothed response.
''' AutoCorr holds the items used instead of Corr when AutoCorrEnable is set.
''' </summary>
Public Class AeqCorrParams
    Public Enable, AutoRangeEnable, AutoCorrEnable As Boolean
    Public FreqL, FreqH As AeqCorrItem
    Public AutoFreqL, AutoFreqH As Double
    Public _Corr() As AeqCorrItem
    Public AutoCorr() As AeqCorrItem = {}

    Public Property Corr() As AeqCorrItem()
        Get
            Return _Corr
        End Get
        Set(ByVal Value As AeqCorrItem())
            _Corr = Value
        End Set
    End Property
    Public ReadOnly Property CorrFreqL() As AeqCorrItem
        Get
            Return FreqL
        End Get
    End Property
    Public ReadOnly Property CorrFreqH() As AeqCorrItem
        Get
            Return FreqH
        End Get
    End Property
    Public ReadOnly Property AutoCorrFreqL() As AeqCorrItem
        Get
            Return New AeqCorrItem With {.Freq = AutoFreqL, .Perc = FreqL.Perc, .Bw = FreqL.Bw}
        End Get
    End Property
    Public ReadOnly Property AutoCorrFreqH() As AeqCorrItem
        Get
            Return New AeqCorrItem With {.Freq = AutoFreqH, .Perc = FreqH.Perc, .Bw = FreqH.Bw}
        End Get
    End Property
End Class

Public Class AeqFirParams
    Public NrTaps As Integer
    Public LatencyMs As Double
    Public AutoLatencyEnable, MinimizeLatency, MinimizeError, MinimumPhase, LinearPhase As Boolean
    Public MaxFreq As Double
End Class

Public Class AeqIirParams
    Public Fs, NrFilters As Integer
    Public MaxFilterGaindB, MinFilterGaindB As Double
End Class
