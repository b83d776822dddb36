' Declares the managed entry points into the native sDSPv2.dll library and adds two helpers that
' split a smoothing call across parallel tasks. Every import uses the Cdecl convention and passes
' Double, Single, UInteger and Integer arrays as pointers to their first element, so the native
' side sees only the buffer and the explicit count arguments beside it. Callers therefore allocate
' every output array at the needed size before the call and read the results from those same
' arrays afterwards. The two Fast wrappers at the end call the pStep variant of a smoothing
' routine nine times concurrently on shared input and output arrays.
Imports System.Runtime.InteropServices

''' <summary>
''' Members of a VB module are shared, and being Public here they can be called from anywhere in the
''' project without naming the module.
''' </summary>
Module mDSP
#Region "Simd ASM Library (sDSPv2.dll)"
    '--------------------------------------------------------------------------------------------------
    ' mDSP_NET
    '
    ' Methods declaration for the DSP routines managed code to native code interfacing
    '--------------------------------------------------------------------------------------------------
    <DllImport("sDSPv2.dll", EntryPoint:="sDspInit", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub sDspInit(ByVal X As UInteger())
    End Sub

    ''' <summary>
    ''' xLen and N travel separately from X, T and Y, and the marshaler does not check them against
    ''' the real array lengths, so each array must be at least as large as the native code uses for
    ''' those counts. doInverse is a VB Boolean, which by default marshals as a four-byte Win32 BOOL
    ''' (0 or 1), not a one-byte C bool.
    ''' </summary>
    <DllImport("sDSPv2.dll", EntryPoint:="cFFT", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub cFFT _
   (ByVal X As Double(), ByVal xLen As Integer, ByVal T As Double(), ByVal Y As Double(), ByVal N As Integer, ByVal doInverse As Boolean)
    End Sub

    ''' <summary>
    ''' Two separate output arrays, Y1 and Y2, are filled. doHalf marshals as a four-byte BOOL, like
    ''' doInverse.
    ''' </summary>
    <DllImport("sDSPv2.dll", EntryPoint:="cdFFT", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub cdFFT _
    (ByVal X As Double(), ByVal xLen As Integer, ByVal Y1 As Double(), ByVal Y2 As Double(), ByVal N As Integer, ByVal doHalf As Boolean)
    End Sub

    ''' <summary>
    ''' Unlike cFFT and rIFFT, this routine gets no T array, so it has only X and Y as buffers.
    ''' </summary>
    <DllImport("sDSPv2.dll", EntryPoint:="rFFT", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub rFFT _
    (ByVal X As Double(), ByVal xLen As Integer, ByVal Y As Double(), ByVal N As Integer, ByVal doHalf As Boolean)
    End Sub

    ''' <summary>
    ''' There is no input-length argument here, so X, T and Y are described to the native code only
    ''' by N.
    ''' </summary>
    <DllImport("sDSPv2.dll", EntryPoint:="rIFFT", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub rIFFT _
    (ByVal X As Double(), ByVal T As Double(), ByVal Y As Double(), ByVal N As Integer)
    End Sub

    ''' <summary>
    ''' Y and Ydb are both outputs. A ByVal array reference lets the native code fill an existing
    ''' buffer but cannot replace it, so both arrays must be allocated before the call.
    ''' </summary>
    <DllImport("sDSPv2.dll", EntryPoint:="rPSD", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub rPSD _
    (ByVal X As Double(), ByVal T As Double(), ByVal Y As Double(), ByVal Ydb As Double(), ByVal N As Integer)
    End Sub

    <DllImport("sDSPv2.dll", EntryPoint:="fdCpxMul", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdCpxMul _
    (ByVal X1 As Double(), ByVal X2 As Double(), ByVal Y As Double(), ByVal N As Integer)
    End Sub

    ''' <summary>
    ''' PhaseCorrEndFreq and PhaseCorrMaxFreq are single doubles, while PhaseCorrPerc is an array
    ''' walked with the other buffers. The result goes into the separate yUnwrappedPhase array.
    ''' </summary>
    <DllImport("sDSPv2.dll", EntryPoint:="fdPhaseInv", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdPhaseInv _
    (ByVal xFreq As Double(), ByVal xUnwrappedPhase As Double(), ByVal xUnwrappedPhaseSmoothed As Double(), _
     ByVal PhaseCorrPerc As Double(), ByVal PhaseCorrEndFreq As Double, ByVal PhaseCorrMaxFreq As Double, ByVal yUnwrappedPhase As Double(), ByVal N As Integer)
    End Sub

    ''' <summary>
    ''' RegFact and MaxBoostdB are scalars. All five arrays, including the output yMagndB, share the
    ''' one count N.
    ''' </summary>
    <DllImport("sDSPv2.dll", EntryPoint:="fdMagnInvWithTarget", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdMagnInvWithTarget _
    (ByVal xMagndB As Double(), ByVal MagnTargetdB As Double(), ByVal MagnPostEqdB As Double(), _
    ByVal RegFact As Double, ByVal MaxBoostdB As Double, ByVal MagnCorrPerc As Double(), ByVal yMagndB As Double(), ByVal N As Integer)
    End Sub

    ''' <summary>
    ''' The two inputs carry their own lengths, xLen1 and xLen2, while FullFftLen and YFftLen are
    ''' separate sizes; YFftLen is the only size given for the four outputs Y, YMagn, YMagndB and
    ''' YPhase. NormStartFreq, NormEndFreq and Fs are Integers, so they carry whole numbers only.
    ''' </summary>
    <DllImport("sDSPv2.dll", EntryPoint:="fdComputeIr", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdComputeIr _
    (ByVal X1 As Double(), ByVal xLen1 As Integer, ByVal X2 As Double(), ByVal xLen2 As Integer, _
    ByVal FullFftLen As Integer, ByVal NormStartFreq As Integer, ByVal NormEndFreq As Integer, ByVal Y As Double(), _
    ByVal YMagn As Double(), ByVal YMagndB As Double(), ByVal YPhase As Double(), ByVal YFftLen As Integer, ByVal Fs As Integer)
    End Sub

    ''' <summary>
    ''' Y has no length argument of its own, so the caller must size it from xLen1 and xLen2.
    ''' </summary>
    <DllImport("sDSPv2.dll", EntryPoint:="fdConv", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdConv _
    (ByVal X1 As Double(), ByVal xLen1 As Integer, ByVal X2 As Double(), ByVal xLen2 As Integer, ByVal Y As Double())
    End Sub

    ''' <summary>
    ''' Unlike fdConv, no per-input lengths are given; one N covers X1, X2 and Y, and RegFact comes
    ''' before it.
    ''' </summary>
    <DllImport("sDSPv2.dll", EntryPoint:="fdDeconv", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdDeconv _
    (ByVal X1 As Double(), ByVal X2 As Double(), ByVal Y As Double(), ByVal RegFact As Double, ByVal N As Integer)
    End Sub

    ''' <summary>
    ''' X and Y each come as a magnitude array plus an unwrapped-phase array. FullBand marshals as a
    ''' four-byte BOOL next to the FreqL and FreqH doubles.
    ''' </summary>
    <DllImport("sDSPv2.dll", EntryPoint:="fdCpxHannSmoothing", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdCpxHannSmoothing _
    (ByVal MagnX As Double(), ByVal UnwrappedPhaseX As Double(), ByVal MagnY As Double(), ByVal UnwrappedPhaseY As Double(), _
     ByVal sOctFactor As Double, ByVal FullBand As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal Fs As Integer, ByVal N As Integer)
    End Sub

    ''' <summary>
    ''' This has the same parameters as fdCpxHannSmoothing, with an extra pStep placed before N.
    ''' That matches the pStep form of the routines the Fast wrappers below call.
    ''' </summary>
    <DllImport("sDSPv2.dll", EntryPoint:="fdpCpxHannSmoothing", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdpCpxHannSmoothing _
    (ByVal MagnX As Double(), ByVal UnwrappedPhaseX As Double(), ByVal MagnY As Double(), ByVal UnwrappedPhaseY As Double(), _
     ByVal sOctFactor As Double, ByVal FullBand As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal Fs As Integer, _
     ByVal pStep As Integer, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv2.dll", EntryPoint:="fdCpxRectSmoothing", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdCpxRectSmoothing _
    (ByVal MagnX As Double(), ByVal UnwrappedPhaseX As Double(), ByVal MagnY As Double(), ByVal UnwrappedPhaseY As Double(), _
     ByVal sOctFactor As Double, ByVal FullBand As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal Fs As Integer, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv2.dll", EntryPoint:="fdpCpxRectSmoothing", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdpCpxRectSmoothing _
    (ByVal MagnX As Double(), ByVal UnwrappedPhaseX As Double(), ByVal MagnY As Double(), ByVal UnwrappedPhaseY As Double(), _
     ByVal sOctFactor As Double, ByVal FullBand As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal Fs As Integer, _
     ByVal pStep As Integer, ByVal N As Integer)
    End Sub

    ''' <summary>
    ''' fdFastHannSmoothing below has exactly this parameter list, so it can replace a call to this
    ''' routine without changing any arguments.
    ''' </summary>
    <DllImport("sDSPv2.dll", EntryPoint:="fdHannSmoothing", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdHannSmoothing _
    (ByVal X As Double(), ByVal Y As Double(), ByVal sOctFactor As Double, _
     ByVal FullBand As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal Fs As Integer, ByVal N As Integer)
    End Sub

    ''' <summary>
    ''' pStep is a plain Integer. fdFastHannSmoothing passes the values 0 through 8, one per
    ''' parallel call.
    ''' </summary>
    <DllImport("sDSPv2.dll", EntryPoint:="fdpHannSmoothing", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdpHannSmoothing _
    (ByVal X As Double(), ByVal Y As Double(), ByVal sOctFactor As Double, _
     ByVal FullBand As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal Fs As Integer, ByVal pStep As Integer, ByVal N As Integer)
    End Sub

    ''' <summary>
    ''' fdFastRectSmoothing below has exactly this parameter list.
    ''' </summary>
    <DllImport("sDSPv2.dll", EntryPoint:="fdRectSmoothing", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdRectSmoothing _
    (ByVal X As Double(), ByVal Y As Double(), ByVal sOctFactor As Double, _
     ByVal FullBand As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal Fs As Integer, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv2.dll", EntryPoint:="fdpRectSmoothing", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdpRectSmoothing _
    (ByVal X As Double(), ByVal Y As Double(), ByVal sOctFactor As Double, _
     ByVal FullBand As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal Fs As Integer, ByVal pStep As Integer, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv2.dll", EntryPoint:="fdMinimumPhase", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdMinimumPhase _
    (ByVal Magn As Double(), ByVal Y As Double(), ByVal N As Integer)
    End Sub

    ''' <summary>
    ''' This and the routines that follow in the X, Y, N form take one input array, one output array
    ''' and a count. Whether X and Y may be the same array depends on the native code, not on this
    ''' declaration.
    ''' </summary>
    <DllImport("sDSPv2.dll", EntryPoint:="fdMagn", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdMagn _
    (ByVal X As Double(), ByVal Y As Double(), ByVal N As Integer)
    End Sub

    <DllImport("sDSPv2.dll", EntryPoint:="fdMagndB", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdMagndB _
    (ByVal X As Double(), ByVal Y As Double(), ByVal N As Integer)
    End Sub

    <DllImport("sDSPv2.dll", EntryPoint:="fdMagnToMagndB", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdMagnToMagndB _
    (ByVal X As Double(), ByVal Y As Double(), ByVal N As Integer)
    End Sub

    <DllImport("sDSPv2.dll", EntryPoint:="fdMagndBToMagn", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdMagndBToMagn _
    (ByVal X As Double(), ByVal Y As Double(), ByVal N As Integer)
    End Sub

    <DllImport("sDSPv2.dll", EntryPoint:="fdPhase", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdPhase _
    (ByVal X As Double(), ByVal Y As Double(), ByVal N As Integer)
    End Sub

    <DllImport("sDSPv2.dll", EntryPoint:="fdUnwrapPhase", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdUnwrapPhase _
    (ByVal X As Double(), ByVal Y As Double(), ByVal N As Integer)
    End Sub

    <DllImport("sDSPv2.dll", EntryPoint:="fdWrapPhase", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdWrapPhase _
    (ByVal X As Double(), ByVal Y As Double(), ByVal N As Integer)
    End Sub

    ''' <summary>
    ''' The frequency axis Freq is passed next to the unwrapped phase. The result goes to a separate
    ''' GroupDelayMs array under the same N.
    ''' </summary>
    <DllImport("sDSPv2.dll", EntryPoint:="fdGroupDelayMs", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdGroupDelayMs _
    (ByVal Freq As Double(), ByVal UnwrappedPhase As Double(), ByVal GroupDelayMs As Double(), ByVal N As Integer)
    End Sub

    <DllImport("sDSPv2.dll", EntryPoint:="fdMagnPhaseToCpx", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdMagnPhaseToCpx _
    (ByVal MagndB As Double(), ByVal Phase As Double(), ByVal Fd As Double(), ByVal N As Integer)
    End Sub

    ''' <summary>
    ''' yLen and yShift are passed separately from N, so the output length is set independently of
    ''' the count for the inputs.
    ''' </summary>
    <DllImport("sDSPv2.dll", EntryPoint:="fdMagnPhaseToTd", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdMagnPhaseToTd _
    (ByVal MagndB As Double(), ByVal Phase As Double(), ByVal Y As Double(), ByVal yLen As Integer, ByVal yShift As Integer, ByVal N As Integer)
    End Sub

    <DllImport("sDSPv2.dll", EntryPoint:="MixingTimeMs", CallingConvention:=CallingConvention.Cdecl)>
    Public Function MixingTimeMs _
    (ByVal X As Double(), ByVal wLenMs As Integer, ByVal Fs As Integer, ByVal N As Integer) As Integer
    End Function

    ''' <summary>
    ''' The input grid has its own length, xLen, and the output Y has its own, yLen, so the two
    ''' sizes need not match.
    ''' </summary>
    <DllImport("sDSPv2.dll", EntryPoint:="fdInterpolateMeasure", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdInterpolateMeasure _
    (ByVal xFreq As Double(), ByVal xMagndB As Double(), ByVal xPhaseDeg As Double(), ByVal xLen As Integer, _
     ByVal Y As Double(), ByVal yLen As Integer, ByVal Fs As Integer)
    End Sub

    ''' <summary>
    ''' xStartFreq, xStopFreq and xSlope are parallel arrays of xLen entries. yFreq and yMagndB
    ''' share yLen.
    ''' </summary>
    <DllImport("sDSPv2.dll", EntryPoint:="fdSegmentedTarget", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdSegmentedTarget _
    (ByVal xStartFreq As Double(), ByVal xStopFreq As Double(), ByVal xSlope As Double(), ByVal xLen As Integer, _
      ByVal yFreq As Double(), ByVal yMagndB As Double(), ByVal yLen As Integer)
    End Sub

    ''' <summary>
    ''' This function and the next three return their result as the native Integer return value
    ''' rather than through an output array.
    ''' </summary>
    <DllImport("sDSPv2.dll", EntryPoint:="NextPowerOfTwo", CallingConvention:=CallingConvention.Cdecl)>
    Public Function NextPowerOfTwo(ByVal X As Integer) As Integer
    End Function
    <DllImport("sDSPv2.dll", EntryPoint:="NextNumPowerOfTwo", CallingConvention:=CallingConvention.Cdecl)>
    Public Function NextNumPowerOfTwo(ByVal X As Integer) As Integer
    End Function
    <DllImport("sDSPv2.dll", EntryPoint:="FindPeakIdx", CallingConvention:=CallingConvention.Cdecl)>
    Public Function FindPeakIdx(ByVal X As Double(), ByVal N As Integer) As Integer
    End Function
    <DllImport("sDSPv2.dll", EntryPoint:="cMaxAbsIdx", CallingConvention:=CallingConvention.Cdecl)>
    Public Function cMaxAbsIdx(ByVal X As Double(), ByVal N As Integer) As Integer
    End Function

    <DllImport("sDSPv2.dll", EntryPoint:="LinTodB", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub LinTodB(ByVal X As Double(), ByVal Y As Double(), ByVal N As Integer)
    End Sub
    <DllImport("sDSPv2.dll", EntryPoint:="FreqLog", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub FreqLog(ByVal X As Double(), ByVal Y As Double(), ByVal N As Integer)
    End Sub
    <DllImport("sDSPv2.dll", EntryPoint:="FFTShift", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub FFTShift(ByVal X As Double(), ByVal Y As Double(), ByVal N As Integer)
    End Sub
    ''' <summary>
    ''' X is the only array the native code receives, so any result comes back to the caller in X.
    ''' NL and NR are its only counts.
    ''' </summary>
    <DllImport("sDSPv2.dll", EntryPoint:="TukeyWin", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub TukeyWin(ByVal X As Double(), ByVal NL As Integer, ByVal NR As Integer, ByVal Taper As Double)
    End Sub
    ''' <summary>
    ''' The filter settings arrive as three parallel Integer arrays of nFilt entries, and X is the
    ''' only Double buffer, so the output is written back into X over its xLen samples.
    ''' </summary>
    <DllImport("sDSPv2.dll", EntryPoint:="tdIirBellFiltering", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub tdIirBellFiltering(ByVal iFreq As Integer(), ByVal iGainIdx As Integer(), ByVal iQIdx As Integer(), ByVal nFilt As Integer, ByVal X As Double(), ByVal xLen As Integer, ByVal Fs As Integer)
    End Sub
    ''' <summary>
    ''' Fc, GaindB and Q are single values. Only the Freq and MagndB arrays are walked with N.
    ''' </summary>
    <DllImport("sDSPv2.dll", EntryPoint:="fdBellMagndB", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdBellMagndB(ByVal Fc As Double, ByVal GaindB As Double, ByVal Q As Double, ByVal Freq As Double(), ByVal MagndB As Double(), ByVal N As Integer)
    End Sub

    <DllImport("sDSPv2.dll", EntryPoint:="fdAeqCorrUpdateCurve", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdAeqCorrUpdateCurve(ByVal xFreqLog As Double(), ByVal Freq1 As Double, ByVal Freq2 As Double, ByVal Perc1 As Double, ByVal Perc2 As Double, ByVal BW1 As Double, ByVal BW2 As Double, ByVal Mode As Integer, ByVal Y As Double(), ByVal N As Integer)
    End Sub
    ''' <summary>
    ''' FreqIdx1 and FreqIdx2 are ByRef, so they marshal as pointers to Integer and the native code
    ''' can overwrite both. Read them after the call, together with the Integer return value.
    ''' </summary>
    <DllImport("sDSPv2.dll", EntryPoint:="fdAeqIirFindBellFreq", CallingConvention:=CallingConvention.Cdecl)>
    Public Function fdAeqIirFindBellFreq(ByVal Freq As Double(), ByVal TargetMagndB As Double(), ByRef FreqIdx1 As Integer, ByRef FreqIdx2 As Integer, ByVal _IrCutExtFreqLen As Integer) As Integer
    End Function
    ''' <summary>
    ''' iQIdx is ByRef and may come back changed, and a separate Double is returned.
    ''' </summary>
    <DllImport("sDSPv2.dll", EntryPoint:="fdAeqIirFindBellQ", CallingConvention:=CallingConvention.Cdecl)>
    Public Function fdAeqIirFindBellQ(ByVal TargetFreqIdx As Integer, ByVal TargetMagndB As Double(), ByVal SineSqrTable As Double(), ByVal iFreq As Integer, ByVal iGainIdx As Integer, ByRef iQIdx As Integer, ByVal iMaxQIdx As Integer, ByVal Fs As Integer, ByVal N As Integer) As Double
    End Function
    ''' <summary>
    ''' CpxExpTable and UnwrappedPhase are passed in addition to the TargetMagndB and SineSqrTable
    ''' parameters that fdAeqIirFindBellQ also takes.
    ''' </summary>
    <DllImport("sDSPv2.dll", EntryPoint:="fdAeqIirApplyBell", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdAeqIirApplyBell(ByVal TargetMagndB As Double(), ByVal SineSqrTable As Double(), ByVal CpxExpTable As Double(), ByVal iFreq As Integer, ByVal iGainIdx As Integer, ByVal iQIdx As Integer, ByVal UnwrappedPhase As Double(), ByVal Fs As Integer, ByVal N As Integer)
    End Sub

    ''' <summary>
    ''' FirCutMode is an Integer selector and LatencyMs a Double. The Y, yMagndB and yPhase outputs
    ''' are bounded only by the yLen and N passed in.
    ''' </summary>
    <DllImport("sDSPv2.dll", EntryPoint:="fdAeqFirCut", CallingConvention:=CallingConvention.Cdecl)>
    Public Function fdAeqFirCut(ByVal xMagndB As Double(), ByVal xPhase As Double(), ByVal Y As Double(), ByVal yMagndB As Double(), ByVal yPhase As Double(), ByVal yLen As Integer, ByVal FirCutMode As Integer, ByVal LatencyMs As Double, ByVal N As Integer) As Integer
    End Function

    ''' <summary>
    ''' Unlike ComputePlotXY, this function works in single precision: the scale, start and offset
    ''' values and the Y samples are Single, so Double data must be converted first. xPoints and
    ''' yPoints receive Integers.
    ''' </summary>
    <DllImport("sDSPv2.dll", EntryPoint:="ComputeTrackPlotXY", CallingConvention:=CallingConvention.Cdecl)>
    Public Function ComputeTrackPlotXY( _
        ByVal FsInvMs As Single, ByVal xScale As Single, ByVal xStartMs As Single, _
        ByVal xOffsetMs As Single, ByVal xWidth As Integer, ByVal Y As Single(), _
        ByVal yLen As Integer, ByVal yScale As Single, ByVal yCenter As Single, _
        ByVal yOffset As Single, ByVal xPoints As Integer(), ByVal yPoints As Integer()) As Integer
    End Function
    ''' <summary>
    ''' PlotType and ScaleMode are Integer selectors. X, Y and the scale values are Double, and an
    ''' Integer is returned alongside the filled xPoints and yPoints arrays.
    ''' </summary>
    <DllImport("sDSPv2.dll", EntryPoint:="ComputePlotXY", CallingConvention:=CallingConvention.Cdecl)>
    Public Function ComputePlotXY(ByVal PlotType As Integer, ByVal ScaleMode As Integer, ByVal X As Double(), ByVal xScale As Double, ByVal xStartMs As Double, ByVal xOffsetMs As Double, ByVal xWidth As Integer, ByVal Y As Double(), ByVal yLen As Integer, ByVal yScale As Double, ByVal yCenter As Double, ByVal yOffset As Double, ByVal xPoints As Integer(), ByVal yPoints As Integer()) As Integer
    End Function
#End Region

    '******************************************************************************************************************
    ' FFT_Smoothings
    '
    ' This section handles all smoothings' parallel implementations.
    '******************************************************************************************************************

    Sub fdFastHannSmoothing(ByVal X() As Double, ByVal Y() As Double, ByVal sOctFactor As Double, ByVal FullBand As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal Fs As Integer, ByVal N As Integer)
        ' The upper bound of Parallel.For is exclusive, so 8 + 1 runs pStep 0 through 8, which is
        ' nine calls. They may run at the same time and in any order on the same X and Y arrays.
        ' Parallel.For returns only after all nine have finished and wraps any exception in an
        ' AggregateException.
        Parallel.For(0, 8 + 1, Sub(pStep) fdpHannSmoothing(X, Y, sOctFactor, FullBand, FreqL, FreqH, Fs, pStep, N))
    End Sub

    Sub fdFastRectSmoothing(ByVal X() As Double, ByVal Y() As Double, ByVal sOctFactor As Double, ByVal FullBand As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal Fs As Integer, ByVal N As Integer)
        ' This uses the same nine-way split as fdFastHannSmoothing, calling fdpRectSmoothing with
        ' pStep 0 through 8 on the shared arrays.
        Parallel.For(0, 8 + 1, Sub(pStep) fdpRectSmoothing(X, Y, sOctFactor, FullBand, FreqL, FreqH, Fs, pStep, N))
    End Sub
End Module
