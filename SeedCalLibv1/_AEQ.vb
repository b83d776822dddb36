''' <summary>
''' The COM interface of AEQ. The class has ClassInterfaceType.None, so this is its only face to
''' COM callers: every public method and property of AEQ, with its signature.
''' </summary>
Public Interface _AEQ
    ''' <summary>
    ''' Clients bound early to a COM interface use its members by their order here, so inserting,
    ''' removing or reordering a member moves every later member's slot and breaks clients built
    ''' against the old layout.
    ''' </summary>
    Sub Close()
    Function Start(Seed As Integer, SampleRate As Integer) As Integer
    ''' <summary>
    ''' Init takes the whole AeqParams, while each Set method below takes just one of its
    ''' sub-objects, typed the same as the matching field. One part can thus be replaced without
    ''' passing the rest.
    ''' </summary>
    Function Init(ByRef Params As AeqParams) As Integer
    ''' <summary>
    ''' Both arrays are ByRef, so the callee can replace the caller's array and not just read it, in
    ''' the same way that dReDim hands back a new array.
    ''' </summary>
    Function ImportRecording(ByRef Rec() As Double, ByRef InvSweep() As Double) As Integer
    Function SetIrCutWin(ByRef WParams As IrCutWinParams) As Integer
    Function SetMagnSmoothing(ByRef SParams As SmoothingParams) As Integer
    Function SetPhaseSmoothing(ByRef SParams As SmoothingParams) As Integer
    Function SetTarget(ByRef TParams As AeqTargetParams) As Integer
    Function SetPostEq(ByRef EParams As PostEqParams) As Integer
    Function SetAeqMagnCorr(ByRef AParams As AeqCorrParams) As Integer
    Function SetAeqPhaseCorr(ByRef AParams As AeqCorrParams) As Integer
    Function SetAeqFir(ByRef FParams As AeqFirParams) As Integer
    Function SetAeqIir(ByRef IParams As AeqIirParams) As Integer
    ''' <summary>
    ''' The output arrays are ByRef too, so a callee can size them, as dReDim does, and the caller's
    ''' variable then holds the resized array.
    ''' </summary>
    Function ComputedBBuffer(ByRef LinBuf() As Double, ByRef dBBuf() As Double) As Integer
    Function ComputeTimeBuffer(ByRef TimeBuf() As Double, ByRef StartTime As Double) As Integer
    Function ComputeFreqBuffer(ByRef FreqBuf() As Double, ByRef FreqLogBuf() As Double) As Integer
    Function ComputeUnwrappedPhaseBuffer(ByRef PhaseBuf() As Double, ByRef UnwrappedPhaseBuf() As Double)
    ''' <summary>
    ''' FreqBuf and UnwrappedPhaseBuf share their names with the first output of ComputeFreqBuffer
    ''' and the second output of ComputeUnwrappedPhaseBuffer, so those calls fill this method's
    ''' inputs.
    ''' </summary>
    Function ComputeGroupDelayMsBuffer(ByRef FreqBuf() As Double, ByRef UnwrappedPhaseBuf() As Double, ByRef GroupDelayMsBuf() As Double) As Integer
    ''' <summary>
    ''' These three read-write properties match the AeqMode, AeqType and AeqMaxBoostdB fields of
    ''' AeqParams in name and type.
    ''' </summary>
    Property AeqMode() As Integer
    Property AeqType() As Integer
    Property AeqMaxBoostdB() As Double
    ''' <summary>
    ''' These return class objects whose fields are all public. ReadOnly only stops the caller
    ''' assigning a new object; the caller can still write the fields of the one returned.
    ''' </summary>
    ReadOnly Property IrCutWin() As IrCutWinParams
    ReadOnly Property AeqMagnCorr() As AeqCorrParams
    ReadOnly Property AeqPhaseCorr() As AeqCorrParams
    ''' <summary>
    ''' The result properties come in runs, each opened by its own Changed Boolean: Ir, IrCut,
    ''' IrCutSmooth, Target, PostEq, TargetPostEq, Aeq (which also covers the FIR and IIR results),
    ''' AeqMagnCorr and AeqPhaseCorr.
    ''' </summary>
    ReadOnly Property IrChanged() As Boolean
    ReadOnly Property IrTime() As Double()
    ReadOnly Property Ir() As Double()
    ReadOnly Property IrdB() As Double()
    ReadOnly Property IrFreq() As Double()
    ReadOnly Property IrFreqLog() As Double()
    ReadOnly Property IrMagndB() As Double()
    ReadOnly Property IrPhase() As Double()
    ReadOnly Property IrUnwrappedPhase() As Double()
    ReadOnly Property IrGroupDelayMs() As Double()
    ReadOnly Property IrLatency() As Integer
    ReadOnly Property IrMixingTimeMs() As Integer
    ReadOnly Property IrCutChanged() As Boolean
    ReadOnly Property IrCutTime() As Double()
    ReadOnly Property IrCut() As Double()
    ReadOnly Property IrCutdB() As Double()
    ReadOnly Property IrCutFreq() As Double()
    ReadOnly Property IrCutFreqLog() As Double()
    ''' <summary>
    ''' Only the IrCut run has these Ext frequency axes in addition to the plain and Log pair.
    ''' </summary>
    ReadOnly Property IrCutExtFreq() As Double()
    ReadOnly Property IrCutExtFreqLog() As Double()
    ReadOnly Property IrCutMagndB() As Double()
    ReadOnly Property IrCutPhase() As Double()
    ReadOnly Property IrCutUnwrappedPhase() As Double()
    ReadOnly Property IrCutGroupDelayMs() As Double()
    ReadOnly Property IrCutSmoothChanged() As Boolean
    ReadOnly Property IrCutSmoothMagndB() As Double()
    ReadOnly Property IrCutSmoothPhase() As Double()
    ReadOnly Property IrCutSmoothUnwrappedPhase() As Double()
    ReadOnly Property IrCutSmoothGroupDelayMs() As Double()
    ReadOnly Property TargetChanged() As Boolean
    ReadOnly Property TargetMagndB() As Double()
    ReadOnly Property PostEqChanged() As Boolean
    ReadOnly Property PostEqMagndB() As Double()
    ReadOnly Property TargetPostEqChanged() As Boolean
    ReadOnly Property TargetPostEqMagndB() As Double()
    ReadOnly Property AeqChanged() As Boolean
    ReadOnly Property AeqTime() As Double()
    ReadOnly Property Aeq() As Double()
    ReadOnly Property AeqdB() As Double()
    ReadOnly Property AeqMagndB() As Double()
    ReadOnly Property AeqPhase() As Double()
    ReadOnly Property AeqUnwrappedPhase() As Double()
    ReadOnly Property AeqGroupDelayMs() As Double()
    ReadOnly Property AeqFirCoef() As Double()
    ''' <summary>
    ''' Latency is exposed twice: once as an Integer, and once as a Double with the Ms suffix that
    ''' AeqFirParams.LatencyMs also uses.
    ''' </summary>
    ReadOnly Property AeqFirLatency() As Integer
    ReadOnly Property AeqFirLatencyMs() As Double
    ReadOnly Property AeqIirFreq() As Integer()
    ReadOnly Property AeqIirGain() As Integer()
    ReadOnly Property AeqIirQ() As Integer()
    ReadOnly Property AeqMagnCorrChanged() As Boolean
    ReadOnly Property AeqMagnCorrPerc() As Double()
    ReadOnly Property AeqPhaseCorrChanged() As Boolean
    ReadOnly Property AeqPhaseCorrPerc() As Double()
    ''' <summary>
    ''' The XIrCut properties follow the IrCut and IrCutSmooth buffer sets, but they come after the
    ''' last Changed flag and have no flag of their own.
    ''' </summary>
    ReadOnly Property XIrCutAeqTime() As Double()
    ReadOnly Property XIrCutAeq() As Double()
    ReadOnly Property XIrCutAeqdB() As Double()
    ReadOnly Property XIrCutAeqMagndB() As Double()
    ReadOnly Property XIrCutAeqPhase() As Double()
    ReadOnly Property XIrCutAeqUnwrappedPhase() As Double()
    ReadOnly Property XIrCutAeqGroupDelayMs() As Double()
    ReadOnly Property XIrCutSmoothAeqMagndB() As Double()
    ReadOnly Property XIrCutSmoothAeqPhase() As Double()
    ReadOnly Property XIrCutSmoothAeqUnwrappedPhase() As Double()
    ReadOnly Property XIrCutSmoothAeqGroupDelayMs() As Double()
End Interface
