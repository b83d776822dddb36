' Gives the rest of the assembly access to a native DSP library as plain module routines, plus two
' managed wrappers that split a smoothing pass across parallel calls. Callers allocate every input
' and output array themselves and pass it to the native code along with explicit lengths. Results
' come back in those same arrays or as the return value once the call ends. The two wrappers at
' the end each turn one request into nine calls of a stepped smoothing routine over shared arrays.
Imports System.Math
Imports System.Runtime.InteropServices

''' <summary>
''' Friend keeps these entry points visible only inside this assembly, and as module members they
''' are called unqualified, like free functions.
''' </summary>
Friend Module mDSP

    ''' <summary>
    ''' Each declaration binds an export of sDSPv4.dll by entry-point name with the Cdecl
    ''' convention, so the caller clears the stack, and the empty VB bodies never run. Blittable
    ''' arrays (Double, UInteger, Int32, Single) are pinned for the call and passed as a pointer to
    ''' their first element. The native code therefore gets no bounds, and its writes into an output
    ''' array appear directly in the caller's array.
    ''' </summary>
    <DllImport("sDSPv4.dll", EntryPoint:="sDspInit", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub sDspInit(ByVal X() As UInteger)
    End Sub
    ''' <summary>
    ''' Boolean parameters carry no MarshalAs attribute, so they cross as the default 4-byte Win32
    ''' BOOL, with False as zero. Input length xLen and size N are separate arguments, and nothing
    ''' on the managed side checks that X holds xLen values or that T and Y are large enough for N.
    ''' </summary>
    <DllImport("sDSPv4.dll", EntryPoint:="cFFT", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub cFFT(ByVal X() As Double, ByVal xLen As Int32, ByVal T() As Double, ByVal Y() As Double, ByVal N As Int32, ByVal doInverse As Boolean)
    End Sub
    ''' <summary>
    ''' Two output arrays, Y1 and Y2, are passed in one call, and both must already be allocated,
    ''' since the native side only sees pinned pointers and cannot resize them.
    ''' </summary>
    <DllImport("sDSPv4.dll", EntryPoint:="cdFFT", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub cdFFT(ByVal X() As Double, ByVal xLen As Int32, ByVal Y1() As Double, ByVal Y2() As Double, ByVal N As Int32, ByVal doHalf As Boolean)
    End Sub
    <DllImport("sDSPv4.dll", EntryPoint:="rFFT", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub rFFT(ByVal X() As Double, ByVal xLen As Int32, ByVal Y() As Double, ByVal N As Int32, ByVal doHalf As Boolean)
    End Sub
    ''' <summary>
    ''' Unlike rFFT, no input length is passed, so N is the only size the native code is given for
    ''' X, T and Y.
    ''' </summary>
    <DllImport("sDSPv4.dll", EntryPoint:="rIFFT", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub rIFFT(ByVal X() As Double, ByVal T() As Double, ByVal Y() As Double, ByVal N As Int32)
    End Sub
    ''' <summary>
    ''' Being a Sub, it can only hand results back through caller-owned arrays such as Y and Ydb.
    ''' </summary>
    <DllImport("sDSPv4.dll", EntryPoint:="rPSD", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub rPSD(ByVal X() As Double, ByVal T() As Double, ByVal Y() As Double, ByVal Ydb() As Double, ByVal N As Int32)
    End Sub
    <DllImport("sDSPv4.dll", EntryPoint:="fdCpxMul", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdCpxMul(ByVal X1() As Double, ByVal X2() As Double, ByVal Y() As Double, ByVal N As Int32)
    End Sub
    <DllImport("sDSPv4.dll", EntryPoint:="fdPhaseInv", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdPhaseInv(ByVal xFreq() As Double, ByVal xUnwrappedPhase() As Double, ByVal xUnwrappedPhaseSmoothed() As Double, ByVal PhaseCorrPerc() As Double, ByVal PhaseCorrEndFreq As Double, ByVal PhaseCorrMaxFreq As Double, ByVal yUnwrappedPhase() As Double, ByVal N As Int32)
    End Sub
    ''' <summary>
    ''' Scalar Double arguments such as RegFact and MaxBoostdB are passed by value as 8-byte floats;
    ''' only the array arguments go across as pointers.
    ''' </summary>
    <DllImport("sDSPv4.dll", EntryPoint:="fdMagnInvWithTarget", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdMagnInvWithTarget(ByVal xMagndB() As Double, ByVal MagnTargetdB() As Double, ByVal MagnPostEqdB() As Double, ByVal RegFact As Double, ByVal MaxBoostdB As Double, ByVal MagnCorrPerc() As Double, ByVal yMagndB() As Double, ByVal N As Int32)
    End Sub
    ''' <summary>
    ''' Each input gets its own length but Y gets none, so the size Y needs is worked out on the
    ''' native side from xLen1 and xLen2.
    ''' </summary>
    <DllImport("sDSPv4.dll", EntryPoint:="fdConv", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdConv(ByVal X1() As Double, ByVal xLen1 As Int32, ByVal X2() As Double, ByVal xLen2 As Int32, ByVal Y() As Double)
    End Sub
    <DllImport("sDSPv4.dll", EntryPoint:="fdDeconv", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdDeconv(ByVal X1() As Double, ByVal X2() As Double, ByVal Y() As Double, ByVal RegFact As Double, ByVal N As Int32)
    End Sub
    ''' <summary>
    ''' Each smoothing routine comes in two forms, a plain one and an fdp variant with an extra
    ''' pStep argument. fdpHannSmoothing and fdpRectSmoothing are the ones driven by the parallel
    ''' wrappers at the end of this module.
    ''' </summary>
    <DllImport("sDSPv4.dll", EntryPoint:="fdCpxHannSmoothing", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdCpxHannSmoothing(ByVal MagnX() As Double, ByVal UnwrappedPhaseX() As Double, ByVal MagnY() As Double, ByVal UnwrappedPhaseY() As Double, ByVal sOctFactor As Double, ByVal FullBand As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal Fs As Int32, ByVal N As Int32)
    End Sub
    <DllImport("sDSPv4.dll", EntryPoint:="fdpCpxHannSmoothing", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdpCpxHannSmoothing(ByVal MagnX() As Double, ByVal UnwrappedPhaseX() As Double, ByVal MagnY() As Double, ByVal UnwrappedPhaseY() As Double, ByVal sOctFactor As Double, ByVal FullBand As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal Fs As Int32, ByVal pStep As Int32, ByVal N As Int32)
    End Sub
    <DllImport("sDSPv4.dll", EntryPoint:="fdCpxRectSmoothing", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdCpxRectSmoothing(ByVal MagnX() As Double, ByVal UnwrappedPhaseX() As Double, ByVal MagnY() As Double, ByVal UnwrappedPhaseY() As Double, ByVal sOctFactor As Double, ByVal FullBand As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal Fs As Int32, ByVal N As Int32)
    End Sub
    <DllImport("sDSPv4.dll", EntryPoint:="fdpCpxRectSmoothing", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdpCpxRectSmoothing(ByVal MagnX() As Double, ByVal UnwrappedPhaseX() As Double, ByVal MagnY() As Double, ByVal UnwrappedPhaseY() As Double, ByVal sOctFactor As Double, ByVal FullBand As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal Fs As Int32, ByVal pStep As Int32, ByVal N As Int32)
    End Sub
    <DllImport("sDSPv4.dll", EntryPoint:="fdHannSmoothing", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdHannSmoothing(ByVal X() As Double, ByVal Y() As Double, ByVal sOctFactor As Double, ByVal FullBand As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal Fs As Int32, ByVal N As Int32)
    End Sub
    <DllImport("sDSPv4.dll", EntryPoint:="fdpHannSmoothing", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdpHannSmoothing(ByVal X() As Double, ByVal Y() As Double, ByVal sOctFactor As Double, ByVal FullBand As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal Fs As Int32, ByVal pStep As Int32, ByVal N As Int32)
    End Sub
    <DllImport("sDSPv4.dll", EntryPoint:="fdRectSmoothing", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdRectSmoothing(ByVal X() As Double, ByVal Y() As Double, ByVal sOctFactor As Double, ByVal FullBand As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal Fs As Int32, ByVal N As Int32)
    End Sub
    <DllImport("sDSPv4.dll", EntryPoint:="fdpRectSmoothing", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdpRectSmoothing(ByVal X() As Double, ByVal Y() As Double, ByVal sOctFactor As Double, ByVal FullBand As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal Fs As Int32, ByVal pStep As Int32, ByVal N As Int32)
    End Sub
    <DllImport("sDSPv4.dll", EntryPoint:="fdMinimumPhase", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdMinimumPhase(ByVal Magn() As Double, ByVal Y() As Double, ByVal N As Int32)
    End Sub
    <DllImport("sDSPv4.dll", EntryPoint:="fdMagn", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdMagn(ByVal X() As Double, ByVal Y() As Double, ByVal N As Int32)
    End Sub
    <DllImport("sDSPv4.dll", EntryPoint:="fdMagndB", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdMagndB(ByVal X() As Double, ByVal Y() As Double, ByVal N As Int32)
    End Sub
    <DllImport("sDSPv4.dll", EntryPoint:="fdMagnToMagndB", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdMagnToMagndB(ByVal X() As Double, ByVal Y() As Double, ByVal N As Int32)
    End Sub
    <DllImport("sDSPv4.dll", EntryPoint:="fdMagndBToMagn", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdMagndBToMagn(ByVal X() As Double, ByVal Y() As Double, ByVal N As Int32)
    End Sub
    <DllImport("sDSPv4.dll", EntryPoint:="fdPhase", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdPhase(ByVal X() As Double, ByVal Y() As Double, ByVal N As Int32)
    End Sub
    <DllImport("sDSPv4.dll", EntryPoint:="fdUnwrapPhase", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdUnwrapPhase(ByVal X() As Double, ByVal Y() As Double, ByVal N As Int32)
    End Sub
    <DllImport("sDSPv4.dll", EntryPoint:="fdWrapPhase", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdWrapPhase(ByVal X() As Double, ByVal Y() As Double, ByVal N As Int32)
    End Sub
    <DllImport("sDSPv4.dll", EntryPoint:="fdGroupDelayMs", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdGroupDelayMs(ByVal Freq() As Double, ByVal UnwrappedPhase() As Double, ByVal GroupDelayMs() As Double, ByVal N As Int32)
    End Sub
    <DllImport("sDSPv4.dll", EntryPoint:="fdMagnPhaseToCpx", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdMagnPhaseToCpx(ByVal MagndB() As Double, ByVal Phase() As Double, ByVal Fd() As Double, ByVal N As Int32)
    End Sub
    ''' <summary>
    ''' The output length yLen and the shift yShift are passed apart from N, so Y's length reaches
    ''' the native code as yLen rather than N.
    ''' </summary>
    <DllImport("sDSPv4.dll", EntryPoint:="fdMagnPhaseToTd", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdMagnPhaseToTd(ByVal MagndB() As Double, ByVal Phase() As Double, ByVal Y() As Double, ByVal yLen As Int32, ByVal yShift As Int32, ByVal N As Int32)
    End Sub

    ''' <summary>
    ''' Routines declared as Function return their Int32 or Double result through the native return
    ''' value, so no array has to be allocated for it.
    ''' </summary>
    <DllImport("sDSPv4.dll", EntryPoint:="MixingTimeMs", CallingConvention:=CallingConvention.Cdecl)>
    Public Function MixingTimeMs(ByVal X() As Double, ByVal wLenMs As Int32, ByVal Fs As Int32, ByVal N As Int32) As Int32
    End Function
    <DllImport("sDSPv4.dll", EntryPoint:="fdInterpolateMeasure", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdInterpolateMeasure(ByVal xFreq() As Double, ByVal xMagndB() As Double, ByVal xPhaseDeg() As Double, ByVal xLen As Int32, ByVal Y() As Double, ByVal yLen As Int32, ByVal Fs As Int32)
    End Sub
    <DllImport("sDSPv4.dll", EntryPoint:="fdSegmentedTarget", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdSegmentedTarget(ByVal xStartFreq() As Double, ByVal xStopFreq() As Double, ByVal xSlope() As Double, ByVal xLen As Int32, ByVal yFreq() As Double, ByVal yMagndB() As Double, ByVal yLen As Int32)
    End Sub
    <DllImport("sDSPv4.dll", EntryPoint:="NextPowerOfTwo", CallingConvention:=CallingConvention.Cdecl)>
    Public Function NextPowerOfTwo(ByVal X As Int32) As Int32
    End Function
    <DllImport("sDSPv4.dll", EntryPoint:="NextNumPowerOfTwo", CallingConvention:=CallingConvention.Cdecl)>
    Public Function NextNumPowerOfTwo(ByVal X As Int32) As Int32
    End Function
    <DllImport("sDSPv4.dll", EntryPoint:="FindPeakIdx", CallingConvention:=CallingConvention.Cdecl)>
    Public Function FindPeakIdx(ByVal X() As Double, ByVal N As Int32) As Int32
    End Function
    <DllImport("sDSPv4.dll", EntryPoint:="cMaxAbsIdx", CallingConvention:=CallingConvention.Cdecl)>
    Public Function cMaxAbsIdx(ByVal X() As Double, ByVal N As Int32) As Int32
    End Function
    <DllImport("sDSPv4.dll", EntryPoint:="LinTodB", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub LinTodB(ByVal X() As Double, ByVal Y() As Double, ByVal N As Int32)
    End Sub
    <DllImport("sDSPv4.dll", EntryPoint:="FreqLog", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub FreqLog(ByVal X() As Double, ByVal Y() As Double, ByVal N As Int32)
    End Sub
    <DllImport("sDSPv4.dll", EntryPoint:="FFTShift", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub FFTShift(ByVal X() As Double, ByVal Y() As Double, ByVal N As Int32)
    End Sub
    <DllImport("sDSPv4.dll", EntryPoint:="TukeyWin", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub TukeyWin(ByVal X() As Double, ByVal NL As Int32, ByVal NR As Int32, ByVal Taper As Double)
    End Sub

    <DllImport("sDSPv4.dll", EntryPoint:="tdIirBellFiltering", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub tdIirBellFiltering(ByVal iFreq() As Int32, ByVal iGainIdx() As Int32, ByVal iQIdx() As Int32, ByVal nFilt As Int32, ByVal BType As Int32, ByVal X() As Double, ByVal xLen As Int32, ByVal Fs As Int32)
    End Sub
    <DllImport("sDSPv4.dll", EntryPoint:="fdBellMagndB", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdBellMagndB(ByVal Fc As Double, ByVal GaindB As Double, ByVal Q As Double, ByVal Freq() As Double, ByVal MagndB() As Double, ByVal N As Int32)
    End Sub

    <DllImport("sDSPv4.dll", EntryPoint:="fdAeqCorrUpdateCurve", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdAeqCorrUpdateCurve(ByVal xFreqLog() As Double, ByVal Freq1 As Double, ByVal Freq2 As Double, ByVal Perc1 As Double, ByVal Perc2 As Double, ByVal BW1 As Double, ByVal BW2 As Double, ByVal Mode As Int32, ByVal Y() As Double, ByVal N As Int32)
    End Sub
    ''' <summary>
    ''' ByRef Int32 parameters are passed as pointers to the caller's variables, so the native code
    ''' can update FreqIdx1 and FreqIdx2 (and iQIdx in fdAeqIirFindBellQ), and the caller sees the
    ''' new values after the call.
    ''' </summary>
    <DllImport("sDSPv4.dll", EntryPoint:="fdAeqIirFindBellFreq", CallingConvention:=CallingConvention.Cdecl)>
    Public Function fdAeqIirFindBellFreq(ByVal Freq() As Double, ByVal TargetMagndB() As Double, ByRef FreqIdx1 As Int32, ByRef FreqIdx2 As Int32, ByVal _IrCutExtFreqLen As Int32) As Int32
    End Function
    <DllImport("sDSPv4.dll", EntryPoint:="fdAeqIirFindBellQ", CallingConvention:=CallingConvention.Cdecl)>
    Public Function fdAeqIirFindBellQ(ByVal TargetFreqIdx As Int32, ByVal TargetMagndB() As Double, ByVal SineSqrTable() As Double, ByVal iFreq As Int32, ByVal iGainIdx As Int32, ByRef iQIdx As Int32, ByVal iMaxQIdx As Int32, ByVal BType As Int32, ByVal Fs As Int32, ByVal N As Int32) As Double
    End Function
    <DllImport("sDSPv4.dll", EntryPoint:="fdAeqIirApplyBell", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub fdAeqIirApplyBell(ByVal TargetMagndB() As Double, ByVal SineSqrTable() As Double, ByVal CpxExpTable() As Double, ByVal iFreq As Int32, ByVal iGainIdx As Int32, ByVal iQIdx As Int32, ByVal BType As Int32, ByVal UnwrappedPhase() As Double, ByVal Fs As Int32, ByVal N As Int32)
    End Sub
    <DllImport("sDSPv4.dll", EntryPoint:="fdAeqFirCut", CallingConvention:=CallingConvention.Cdecl)>
    Public Function fdAeqFirCut(ByVal xMagndB() As Double, ByVal xPhase() As Double, ByVal Y() As Double, ByVal yMagndB() As Double, ByVal yPhase() As Double, ByVal yLen As Int32, ByVal FirCutMode As Int32, ByVal LatencyMs As Double, ByVal N As Int32) As Int32
    End Function

    ''' <summary>
    ''' This routine works in Single throughout, so its scalars and Y cross as 4-byte floats,
    ''' whereas ComputePlotXY below takes Double for the same roles.
    ''' </summary>
    <DllImport("sDSPv4.dll", EntryPoint:="ComputeTrackPlotXY", CallingConvention:=CallingConvention.Cdecl)>
    Public Function ComputeTrackPlotXY(ByVal FsInvMs As Single, ByVal xScale As Single, ByVal xStartMs As Single, ByVal xOffsetMs As Single, ByVal xWidth As Int32, ByVal Y() As Single, ByVal yLen As Int32, ByVal yScale As Single, ByVal yCenter As Single, ByVal yOffset As Single, ByVal xPoints() As Int32, ByVal yPoints() As Int32) As Int32
    End Function
    <DllImport("sDSPv4.dll", EntryPoint:="ComputePlotXY", CallingConvention:=CallingConvention.Cdecl)>
    Public Function ComputePlotXY(ByVal PlotType As Int32, ByVal ScaleMode As Int32, ByVal X() As Double, ByVal xScale As Double, ByVal xStartMs As Double, ByVal xOffsetMs As Double, ByVal xWidth As Int32, ByVal Y() As Double, ByVal yLen As Int32, ByVal yScale As Double, ByVal yCenter As Double, ByVal yOffset As Double, ByVal xPoints() As Int32, ByVal yPoints() As Int32) As Int32
    End Function

    ''' <summary>
    ''' Turns one smoothing request into nine calls of fdpHannSmoothing. Parallel.For returns only
    ''' after every iteration has finished, so Y is complete when this Sub returns. An exception
    ''' thrown in any iteration is rethrown wrapped in an AggregateException.
    ''' </summary>
    Public Sub fdFastHannSmoothing(ByVal X() As Double, ByVal Y() As Double, ByVal sOctFactor As Double, ByVal FullBand As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal Fs As Int32, ByVal N As Int32)
        ' The upper bound 9 is exclusive, so pStep takes the values 0 through 8, run on
        ' thread-pool threads in no fixed order.
        Parallel.For(0, 9, Sub(pStep)
                               ' Every call gets the same X and Y arrays and settings and differs
                               ' only in pStep; no lock is taken around Y, so the calls may write
                               ' into it at the same time.
                               fdpHannSmoothing(X, Y, sOctFactor, FullBand, FreqL, FreqH, Fs, pStep, N)
                           End Sub)
    End Sub
    ''' <summary>
    ''' Same fan-out as fdFastHannSmoothing but over fdpRectSmoothing: nine calls with pStep 0 to 8
    ''' sharing X and Y, all finished before the Sub returns.
    ''' </summary>
    Public Sub fdFastRectSmoothing(ByVal X() As Double, ByVal Y() As Double, ByVal sOctFactor As Double, ByVal FullBand As Boolean, ByVal FreqL As Double, ByVal FreqH As Double, ByVal Fs As Int32, ByVal N As Int32)
        Parallel.For(0, 9, Sub(pStep)
                               fdpRectSmoothing(X, Y, sOctFactor, FullBand, FreqL, FreqH, Fs, pStep, N)
                           End Sub)
    End Sub

End Module
