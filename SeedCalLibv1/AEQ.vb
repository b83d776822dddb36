' Builds a correction filter from a recording and an inverse sweep: a background thread derives
' the impulse response, cuts and smooths it, builds a target curve, and fits an FIR filter, a
' chain of bell IIR filters, or both. Setter methods stage their arguments in t-prefixed fields
' under BgLock, set a restart request and signal BgEvent. BgTask moves the staged values into
' Params, reruns only the stages downstream of what changed, and starts over when a newer request
' arrives mid-pass. Results are exposed as live arrays with read-and-clear Changed flags. Start
' builds the frequency tables that every stage reads.
Imports SeedCalLibv1.mDSP
Imports SeedCalLibv1.mUtils

Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' With ClassInterfaceType.None, COM clients reach the members only through _AEQ and receive the
''' three events through the AeqEvents source interface.
''' </summary>
<ComSourceInterfaces(GetType(AeqEvents))> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class AEQ : Implements _AEQ

    ' Class Interface Events
    Public Event DataAvailable()
    ''' <summary>
    ''' StartProcessing is raised on the caller's thread by the setters before they stage anything.
    ''' EndProcessing and DataAvailable are raised from BgTask, so their handlers run on BgThread
    ''' and not on the caller's thread.
    ''' </summary>
    Public Event StartProcessing()
    Public Event EndProcessing()

    ' Const.
    Public FS As Integer = 48000
    ''' <summary>
    ''' Floor for both the IR FFT and the cut-IR FFT. ComputeGroupDelayMsBuffer also starts its size
    ''' search here.
    ''' </summary>
    Public MIN_FFT_LEN As Integer = 16384
    ''' <summary>
    ''' Caps the number of IR samples kept by Ir_Update. A longer convolution length is still passed
    ''' to fdComputeIr alongside this kept length.
    ''' </summary>
    Public MAX_IR_FFT_LEN As Integer = 65536
    ''' <summary>
    ''' Evaluated once, when the object is built, while FS still holds 48000, which gives 3960
    ''' samples. It sets the minimum zero padding of the cut IR and the length of the IIR-only and
    ''' FIR+IIR impulse buffers in Aeq_Update.
    ''' </summary>
    Public IR_CUT_MIN_PAD_LEN As Integer = FS * 0.0825
    Public Const DEG2RAD As Double = Math.PI / 180.0
    Public Const RAD2DEG As Double = 180.0 / Math.PI

    ' AEQ_MODE
    Public Const AEQ_MODE_ROOM As Integer = 0
    ''' <summary>
    ''' IrCut_Update only tests for AEQ_MODE_ROOM, so any other mode value selects the speaker
    ''' window fields.
    ''' </summary>
    Public Const AEQ_MODE_SPEAKER As Integer = 1

    ' AEQ_TYPE
    Public Const AEQ_TYPE_FIR As Integer = 0
    ''' <summary>
    ''' Aeq_Update tests for IIR first, then FIR. Any other value, AEQ_TYPE_FIRIIR included, takes
    ''' the combined FIR+IIR branch.
    ''' </summary>
    Public Const AEQ_TYPE_IIR As Integer = 1
    Public Const AEQ_TYPE_FIRIIR As Integer = 2

    ' AEQ_TARGET_TYPE
    Public Const AEQ_TARGET_TYPE_FLAT As Integer = 0
    ''' <summary>
    ''' Only AEQ_TARGET_TYPE_AUTO is tested, in Target_Update. Flat and custom targets both start
    ''' the naked curve at 0 dB before the segment table is applied.
    ''' </summary>
    Public Const AEQ_TARGET_TYPE_AUTO As Integer = 1
    Public Const AEQ_TARGET_TYPE_CUSTOM As Integer = 2

    ' AEQ_FIR_CUT_TYPE
    Public Const AEQ_FIR_CUT_USER As Integer = 0
    ''' <summary>
    ''' AeqFir_Update chooses one of these and hands it to fdAeqFirCut. AEQ_FIR_CUT_USER is the
    ''' starting value and stays when no other rule applies, for example when phase correction is
    ''' enabled and automatic latency is off.
    ''' </summary>
    Public Const AEQ_FIR_CUT_AUTO_MIN_ERROR As Integer = 1
    Public Const AEQ_FIR_CUT_AUTO_MIN_LATENCY As Integer = 2
    Public Const AEQ_FIR_CUT_AUTO_BALANCED As Integer = 3
    Public Const AEQ_FIR_CUT_LINEAR_PHASE As Integer = 4
    Public Const AEQ_FIR_CUT_MINIMUM_PHASE As Integer = 5

    ' PEQ_TYPE
    Public Const PEQ_TYPE_BELL As Integer = 0

    ' Freq. Resolution
    Private Const EXT_CFREQ1 As Integer = 200
    ''' <summary>
    ''' Split points in Hz of the extended frequency grids. For 8192 points the grid is refined
    ''' eightfold below EXT_CFREQ1, fourfold up to EXT_CFREQ2 and twofold up to EXT_CFREQ3. For
    ''' 16384 points it uses four and two, and for 32768 points two below EXT_CFREQ1. The resamplers
    ''' derive their segment lengths from the same values, so grids, weight tables and resamplers
    ''' must change together.
    ''' </summary>
    Private Const EXT_CFREQ2 As Integer = 800
    Private Const EXT_CFREQ3 As Integer = 3200

    ' Const. Sine Square
    Private Const KF48 As Double = 0.5 * Math.PI / 24000.0
    ''' <summary>
    ''' KF48 times a frequency in Hz gives pi*f/48000, and KF96 gives pi*f/96000. For example KF48 *
    ''' 12000 = pi/4.
    ''' </summary>
    Private Const KF96 As Double = 0.5 * Math.PI / 48000.0

    ' Background thread
    Private BgThread As Thread
    ''' <summary>
    ''' Every setter sets this under BgLock. BgTask clears it inside the lock when it takes the
    ''' staged values. Between stages BgTask also reads it without the lock, to abandon a pass that
    ''' has gone stale.
    ''' </summary>
    Private BgThreadRestartRequest As Boolean
    ''' <summary>
    ''' Only Close sets this. BgTask reads it only in its wait loop, so a pass in progress, and any
    ''' restarts staged meanwhile, run on before the thread exits.
    ''' </summary>
    Private BgThreadAbortRequest As Boolean
    ''' <summary>
    ''' Auto-reset, so one Set releases one wait. The wait also times out every 300 ms, so the
    ''' flags, not the event, decide when waiting ends.
    ''' </summary>
    Private BgEvent As AutoResetEvent
    ''' <summary>
    ''' Guards the t-prefixed staging fields and BgThreadRestartRequest. It also guards _IrLatency
    ''' and _IrTime, which SetIrCutWin reads on the caller's thread while Ir_Update may be replacing
    ''' them.
    ''' </summary>
    Private BgLock As Object

    ' Processing parameters
    Private Params As New AeqParams

    ' Input data (main thread)
    Private TdRec(0) As Double ' reads
    ''' <summary>
    ''' Background-side copies taken from tTdRec and tTdInvSweep inside BgLock. Ir_Update reads only
    ''' these, so a new import cannot change the buffers while an IR is being computed.
    ''' </summary>
    Private TdInvSweep(0) As Double 'reads
    ''' <summary>
    ''' This and the other flags without the t prefix are BgTask's own work flags. They are set when
    ''' staged values are taken and cleared only after a cascade completes. A pass that is
    ''' interrupted leaves them set, so the restarted pass repeats the unfinished work.
    ''' </summary>
    Private RecChanged As Boolean = False 'writes

    ' Input data (background thread)
    Private tTdRec(0) As Double 'writes
    ''' <summary>
    ''' Filled by ImportRecording under BgLock. tRecChanged marks them as not yet taken by BgTask.
    ''' </summary>
    Private tTdInvSweep(0) As Double 'writes
    Private tRecChanged As Boolean = False 'reads

    ' Aeq mode (main thread)
    Private AeqModeChanged As Boolean = False 'writes

    ' Aeq mode (background thread)
    Private tAeqMode As Integer 'writes
    ''' <summary>
    ''' Staged by the AeqMode setter. BgTask copies the value into Params.AeqMode and sets
    ''' AeqModeChanged.
    ''' </summary>
    Private tAeqModeChanged As Boolean = False 'reads

    ' Aeq type (main thread)
    Private AeqTypeChanged As Boolean = False 'writes

    ' Aeq type (background thread)
    Private tAeqType As Integer 'writes
    Private tAeqTypeChanged As Boolean = False 'reads

    ' AeqMaxBoostdB
    Private AeqMaxBoostdBChanged As Boolean = False 'main thread
    ''' <summary>
    ''' Staged by the AeqMaxBoostdB setter and applied to Params by BgTask. Only the design stage
    ''' reruns for it.
    ''' </summary>
    Private tAeqMaxBoostdB As Double 'writes
    Private tAeqMaxBoostdBChanged As Boolean = False 'reads

    ' Ir cut win params (main thread)
    Private tIrCutWinParamsChanged As Boolean = False 'reads
    ''' <summary>
    ''' When set, BgTask reruns everything from IrCut_Update onward and leaves the IR itself alone.
    ''' </summary>
    Private IrCutWinParamsChanged As Boolean = False 'writes

    ' Ir cut win params (background thread)
    Private tIrCutWinParams As New IrCutWinParams() 'writes

    ' Ir magn. smoothing params (main thread)
    Private tMagnSmoothingParamsChanged As Boolean = False 'reads
    Private MagnSmoothingParamsChanged As Boolean = False 'writes

    ' Ir magn. smoothing params (background thread)
    Private tMagnSmoothingParams As New SmoothingParams() 'writes

    ' Ir phase smoothing params (main thread)
    Private tPhaseSmoothingParamsChanged As Boolean = False 'reads
    Private PhaseSmoothingParamsChanged As Boolean = False 'writes

    ' Ir phase smoothing params (background thread)
    Private tPhaseSmoothingParams As New SmoothingParams() 'writes

    ' Target response params (main thread)
    Private tTargetParamsChanged As Boolean = False 'reads
    Private TargetParamsChanged As Boolean = False 'writes

    ' Target response params (background thread)
    Private tTargetParams As New AeqTargetParams() 'writes

    ' Post response params (main thread)
    Private tPostEqParamsChanged As Boolean = False 'reads
    Private PostEqParamsChanged As Boolean = False 'writes

    ' Post response params (background thread)
    Private tPostEqParams As New PostEqParams() 'writes

    ' Aeq Magn corr params (main thread)
    Private tAeqMagnCorrParamsChanged As Boolean = False 'reads
    Private AeqMagnCorrParamsChanged As Boolean = False 'writes

    ' Aeq Magn corr params (background thread)
    Private tAeqMagnCorrParams As New AeqCorrParams() 'writes

    ' Aeq Phase corr params (main thread)
    Private tAeqPhaseCorrParamsChanged As Boolean = False 'reads
    Private AeqPhaseCorrParamsChanged As Boolean = False 'writes

    ' Aeq Phase corr params (background thread)
    Private tAeqPhaseCorrParams As New AeqCorrParams() 'writes

    ' Aeq FIR params (main thread)
    Private tAeqFirParamsChanged As Boolean = False 'reads
    Private AeqFirParamsChanged As Boolean = False 'writes

    ' Aeq FIR params (background thread)
    Private tAeqFirParams As New AeqFirParams() 'writes

    ' Aeq IIR params (main thread)
    Private tAeqIirParamsChanged As Boolean = False 'reads
    Private AeqIirParamsChanged As Boolean = False 'writes

    ' Aeq IIR params (background thread)
    Private tAeqIirParams As New AeqIirParams() 'writes

    ' Freq. domain buffers
    Private FreqBuf8k() As Double
    ''' <summary>
    ''' Linear bin-frequency grids of N/2 + 1 points, with their log versions, for the four cached
    ''' FFT sizes. Start builds them, and GetFreqBuffer and GetFreqLogBuffer hand out these same
    ''' arrays to every caller.
    ''' </summary>
    Private FreqBuf16k() As Double
    Private FreqBuf32k() As Double
    Private FreqBuf64k() As Double
    Private FreqLogBuf8k() As Double
    Private FreqLogBuf16k() As Double
    Private FreqLogBuf32k() As Double
    Private FreqLogBuf64k() As Double

    ' Extended Freq. domain buffers
    Private ExtFreqBuf8k() As Double
    ''' <summary>
    ''' Extended grids for 8192, 16384 and 32768-point FFTs. They are denser at low frequencies, and
    ''' every Ext-prefixed curve in this class has one of their lengths.
    ''' </summary>
    Private ExtFreqBuf16k() As Double
    Private ExtFreqBuf32k() As Double
    Private ExtFreqLogBuf8k() As Double
    Private ExtFreqLogBuf16k() As Double
    Private ExtFreqLogBuf32k() As Double
    ''' <summary>
    ''' One sine-square value per extended point, for 48 kHz and 96 kHz bell evaluation.
    ''' GetExtFreqSineSqrTable selects among them.
    ''' </summary>
    Private ExtFreqSineSqrTable8k48() As Double
    Private ExtFreqSineSqrTable16k48() As Double
    Private ExtFreqSineSqrTable32k48() As Double
    Private ExtFreqSineSqrTable8k96() As Double
    Private ExtFreqSineSqrTable16k96() As Double
    Private ExtFreqSineSqrTable32k96() As Double
    ''' <summary>
    ''' Four values per extended point, stored at 4 * Idx: cos w, cos 2w, sin w and sin 2w, where w
    ''' is the angular frequency of that point at the table's rate.
    ''' </summary>
    Private ExtFreqCpxExpTable8k48() As Double
    Private ExtFreqCpxExpTable16k48() As Double
    Private ExtFreqCpxExpTable32k48() As Double
    Private ExtFreqCpxExpTable8k96() As Double
    Private ExtFreqCpxExpTable16k96() As Double
    Private ExtFreqCpxExpTable32k96() As Double

    ' Fast upsample tables
    Private FastUpSampleTable8k8() As Double
    Private FastUpSampleTable8k4() As Double
    Private FastUpSampleTable8k2() As Double
    Private FastUpSampleTable16k4() As Double
    Private FastUpSampleTable16k2() As Double
    Private FastUpSampleTable32k2() As Double

    ' Ir
    Private _IrChanged As Boolean = False
    ''' <summary>
    ''' Until the first IR is computed, _IrTime holds a single 0, which is the range SetIrCutWin
    ''' clamps against.
    ''' </summary>
    Private _IrTime(0) As Double
    ''' <summary>
    ''' _Ir is the shifted IR of _IrFftLen samples, with time zero at index _IrFftLenH. _IrS is the
    ''' unshifted buffer that fdComputeIr fills and the peak search reads.
    ''' </summary>
    Private _Ir(0) As Double
    Private _IrdB(0) As Double
    Private _IrS(0) As Double
    Private _IrFftLen As Integer
    Private _IrFftLenH As Integer
    Private _IrFreqRes As Double
    Private _IrFreq(0) As Double
    Private _IrFreqLog(0) As Double
    Private _IrMagn(0) As Double
    Private _IrMagndB(0) As Double
    Private _IrPhase(0) As Double
    Private _IrUnwrappedPhase(0) As Double
    Private _IrGroupDelayMs(0) As Double
    ''' <summary>
    ''' Peak position in samples, counted from time zero. The window limits, the cut and the final
    ''' time-domain shift are all measured from it.
    ''' </summary>
    Private _IrLatency As Integer
    Private _IrMixingTimeMs As Integer

    ' IrCut
    Private _IrCutChanged As Boolean = False
    Private _IrCutTime(0) As Double
    ''' <summary>
    ''' Window length in samples, LeftTimeLen + RightTimeLen + 1, so the peak sample is included.
    ''' </summary>
    Private _IrCutTimeLen As Integer
    Private _IrCut(0) As Double
    Private _IrCutdB(0) As Double
    Private _IrCutS(0) As Double
    ''' <summary>
    ''' A power of two that is at least _IrCutTimeLen + IR_CUT_MIN_PAD_LEN and at least MIN_FFT_LEN.
    ''' It decides which extended grid, tables and resampler case every later stage uses.
    ''' </summary>
    Private _IrCutFftLen As Integer
    Private _IrCutFftLenH As Integer
    Private _IrCutFreqRes As Double
    ''' <summary>
    ''' Holds 2 * _IrCutFftLen doubles for the rFFT output, which fdMagn and fdPhase read.
    ''' </summary>
    Private _IrCutFd(0) As Double
    Private _IrCutFreq(0) As Double
    Private _IrCutFreqLog(0) As Double
    Private _IrCutExtFreq(0) As Double
    Private _IrCutExtFreqLog(0) As Double
    ''' <summary>
    ''' Length of the extended grid for _IrCutFftLen. Every Ext-prefixed array, the target, post and
    ''' Aeq curves, and all stored bell curves use this length. Target_Update and PostEq_Update
    ''' resize their buffers when it changes.
    ''' </summary>
    Private _IrCutExtFreqLen As Integer
    Private _IrCutMagn(0) As Double
    Private _IrCutMagndB(0) As Double
    Private _IrCutExtMagndB(0) As Double
    Private _IrCutPhase(0) As Double
    Private _IrCutUnwrappedPhase(0) As Double
    Private _IrCutExtUnwrappedPhase(0) As Double
    Private _IrCutGroupDelayMs(0) As Double
    Private _IrCutExtGroupDelayMs(0) As Double

    ' IrCut Smooth
    Private _IrCutSmoothChanged As Boolean = False
    Private _IrCutSmoothMagn(0) As Double
    Private _IrCutSmoothMagndB(0) As Double
    Private _IrCutSmoothExtMagndB(0) As Double
    Private _IrCutSmoothPhase(0) As Double
    Private _IrCutSmoothUnwrappedPhase(0) As Double
    Private _IrCutSmoothExtUnwrappedPhase(0) As Double
    Private _IrCutSmoothGroupDelayMs(0) As Double
    Private _IrCutSmoothExtGroupDelayMs(0) As Double
    Private _IrCutSmoothAutoMagn(0) As Double
    Private _IrCutSmoothAutoMagndB(0) As Double
    Private _IrCutSmoothAutoExtMagndB(0) As Double
    ''' <summary>
    ''' The first and last extended frequencies at which the smoothed magnitude reaches 0 dB, held
    ''' within 20 Hz to 20 kHz. AeqCorr_ParallelUpdate derives its automatic correction range from
    ''' them.
    ''' </summary>
    Private _IrCutSmoothFreqL As Double
    Private _IrCutSmoothFreqH As Double

    ' Target (respect to IrCut)
    Private _TargetChanged As Boolean
    Private _TargetMagndB(0) As Double
    ''' <summary>
    ''' The target before Level and the bells are added: the auto curve or zeros, combined with the
    ''' segment table. It is kept separately so that bell or level edits do not rebuild it.
    ''' </summary>
    Private _TargetNakedMagndB(0) As Double

    ' Post (respect to IrCut)
    Private _PostEqChanged As Boolean
    Private _PostEqMagndB(0) As Double

    ' Target + Post (respect to IrCut)
    Private _TargetPostEqChanged As Boolean
    Private _TargetPostEqMagndB(0) As Double

    ' AEQ (computed on IrCut)
    Private _AeqChanged As Boolean = False
    ''' <summary>
    ''' Delay of the designed filter in samples. It is 0 after an IIR-only fit and equals the FIR
    ''' latency after AeqFir_Update. Aeq_Update uses it to align the combined time response.
    ''' </summary>
    Private _AeqLatency As Integer
    Private _AeqTime(0) As Double
    ''' <summary>
    ''' Length in samples of _Aeq and _AeqTime, set by whichever design branch ran last.
    ''' </summary>
    Private _AeqTimeLen As Integer
    Private _Aeq(0) As Double
    Private _AeqdB(0) As Double
    Private _AeqMagndB(0) As Double
    Private _AeqUnwrappedPhase(0) As Double
    Private _AeqDsUnwrappedPhase(0) As Double
    Private _AeqPhase(0) As Double
    Private _AeqGroupDelayMs(0) As Double
    Private _AeqDsGroupDelayMs(0) As Double

    Private _AeqTargetMagndB(0) As Double
    ''' <summary>
    ''' Working copy of the target that AeqIir_Update reduces bell by bell. When the fit ends it
    ''' holds what the bells left uncorrected.
    ''' </summary>
    Private _AeqIirTargetMagndB(0) As Double
    Private _AeqIirMagndB(0) As Double
    Private _AeqIirDsUnwrappedPhase(0) As Double
    Private _AeqIirUnwrappedPhase(0) As Double
    Private _AeqFirMagndB(0) As Double
    Private _AeqFirTargetMagndB(0) As Double
    Private _AeqFirTargetUnwrappedPhase(0) As Double
    Private _AeqFirDsUnwrappedPhase(0) As Double
    Private _AeqFirUnwrappedPhase(0) As Double
    ''' <summary>
    ''' NrTaps coefficients from the last FIR or FIR+IIR design. An IIR-only pass leaves them
    ''' unchanged.
    ''' </summary>
    Private _AeqFirCoef(0) As Double
    Private _AeqFirLatency As Integer
    Private _AeqFirLatencyMs As Double
    ''' <summary>
    ''' One entry per bell slot: frequency in whole Hz, gain on the half-dB index scale, and the Q
    ''' index chosen by fdAeqIirFindBellQ. Slots the fit did not need hold 1000, 30 and 16.
    ''' </summary>
    Private _AeqIirFreq(0) As Integer
    Private _AeqIirGain(0) As Integer
    Private _AeqIirQ(0) As Integer

    ' Aeq Magn Corr
    Private _AeqMagnCorrChanged As Boolean = False
    ''' <summary>
    ''' One value per extended point, built by AeqCorr_ParallelUpdate and passed to
    ''' fdMagnInvWithTarget. It is all zeros while magnitude correction is disabled.
    ''' </summary>
    Private _AeqMagnCorrPerc(0) As Double

    ' Aeq Phase Corr
    Private _AeqPhaseCorrChanged As Boolean = False
    Private _AeqPhaseCorrPerc(0) As Double
    ''' <summary>
    ''' The same phase correction curve, on linear bins for the FIR design. Both phase arrays keep
    ''' their previous contents while phase correction is disabled.
    ''' </summary>
    Private _AeqDsPhaseCorrPerc(0) As Double

    ' AEQ (cut + computed aeq)
    Private _XIrCutAeqTime(0) As Double
    ''' <summary>
    ''' Length of the cut IR convolved with the filter, capped at _IrCutFftLen.
    ''' </summary>
    Private _XIrCutAeqTimeLen As Integer
    Private _XIrCutAeq(0) As Double
    Private _XIrCutAeqdB(0) As Double
    Private _XIrCutAeqMagndB(0) As Double
    ''' <summary>
    ''' Linear-bin version of _XIrCutAeqMagndB. Together with _XIrCutAeqDsUnwrappedPhase it feeds
    ''' the time-domain synthesis at the end of Aeq_Update.
    ''' </summary>
    Private _XIrCutAeqDsMagndB(0) As Double
    Private _XIrCutAeqPhase(0) As Double
    Private _XIrCutAeqUnwrappedPhase(0) As Double
    Private _XIrCutAeqDsUnwrappedPhase(0) As Double
    Private _XIrCutAeqGroupDelayMs(0) As Double
    Private _XIrCutSmoothAeqMagndB(0) As Double
    Private _XIrCutSmoothAeqPhase(0) As Double
    Private _XIrCutSmoothAeqUnwrappedPhase(0) As Double
    Private _XIrCutSmoothAeqGroupDelayMs(0) As Double

    ' Peq
    Private _AeqIirGainTable() As Integer =
        {
          0,  1,  2,  3, 14,
          0,  1,  2,  3, 15,
          1,  2,  3,  4, 15,
          2,  3,  4,  5, 16,
          3,  4,  5,  6, 16,
          4,  5,  6,  7, 17,
          5,  6,  7,  8, 17,
          6,  7,  8,  9, 18,
          7,  8,  9, 10, 18,
          8,  9, 10, 11, 19,
          9, 10, 11, 12, 19,
         10, 11, 12, 13, 20,
         11, 12, 13, 14, 20,
         12, 13, 14, 15, 21,
         13, 14, 15, 16, 21,
         14, 15, 16, 17, 22,
         15, 16, 17, 18, 22,
         16, 17, 18, 19, 23,
         17, 18, 19, 20, 23,
         18, 19, 20, 21, 24,
         19, 20, 21, 22, 24,
         20, 21, 22, 23, 25,
         21, 22, 23, 24, 25,
         22, 23, 24, 25, 26,
         23, 24, 25, 26, 27,
         24, 25, 26, 27, 28,
         25, 26, 27, 28, 29,
         26, 27, 28, 29, 30,
         27, 28, 29, 30, 30,
         28, 29, 30, 30, 30,
         29, 30, 31, 30, 30,
         30, 31, 32, 30, 31,
         30, 31, 32, 33, 30,
         31, 32, 33, 34, 30,
         32, 33, 34, 35, 31,
         33, 34, 35, 36, 32,
         34, 35, 36, 37, 33,
         35, 36, 37, 38, 34,
         36, 37, 38, 39, 35,
         37, 38, 39, 40, 35,
         38, 39, 40, 41, 36,
         39, 40, 41, 42, 36,
         40, 41, 42, 43, 37,
         41, 42, 43, 44, 37,
         42, 43, 44, 45, 38,
         43, 44, 45, 46, 38,
         44, 45, 46, 47, 39,
         45, 46, 47, 48, 39,
         46, 47, 48, 49, 40,
         47, 48, 49, 50, 40,
         48, 49, 50, 51, 41,
         49, 50, 51, 52, 41,
         50, 51, 52, 53, 42,
         51, 52, 53, 54, 42,
         52, 53, 54, 55, 43,
         53, 54, 55, 56, 43,
         54, 55, 56, 57, 44,
         55, 56, 57, 58, 44,
         56, 57, 58, 59, 45,
         57, 58, 59, 60, 45,
         57, 58, 59, 60, 46}
    ''' <summary>
    ''' Number of candidates in each of the 61 rows of _AeqIirGainTable, one row per gain index 0 to
    ''' 60. Row k starts at index 5 * k, and only its first _AeqIirGainTableLen(k) entries are
    ''' tried.
    ''' </summary>
    Private _AeqIirGainTableLen() As Integer =
        {
          5,5,5,5,5,5,5,5,5,5,
          5,5,5,5,5,5,5,4,4,4,
          4,4,4,4,4,4,4,4,4,3,
          3,3,4,4,4,4,4,4,4,4,
          4,4,4,4,5,5,5,5,5,5,
          5,5,5,5,5,5,5,5,5,5,
          5}


    ' Constructor
    Public Sub New()

        ' BgEvent starts unsignalled, so BgTask blocks in its wait loop until a setter requests
        ' work.
        BgEvent = New AutoResetEvent(False)
        BgLock = New Object
        BgThread = New Thread(AddressOf BgTask)
        BgThread.Priority = ThreadPriority.Normal

        BgThreadRestartRequest = False
        BgThreadAbortRequest = False

        ' The thread starts inside the constructor. Its first action is to raise EndProcessing,
        ' which can happen before any handler is attached. Start must still run before the first
        ' setter, because the stages read the tables that Start builds.
        BgThread.Start()
    End Sub
    ''' <summary>
    ''' Join blocks until BgTask returns. The abort flag is read only while waiting, so a running
    ''' pass finishes first, together with any restarts it picks up.
    ''' </summary>
    Public Sub Close() Implements _AEQ.Close
        BgThreadAbortRequest = True
        BgEvent.Set()
        BgThread.Join()
    End Sub

    ' Init
    Public Function Start(Seed As Integer, SampleRate As Integer) As Integer Implements _AEQ.Start

        ' Any other seed returns 1 and leaves FS and all tables as they were.
        If (Seed <> 2126237820) Then
            Return 1
        End If

        ' FS has to be set before the table builders run, because every grid and weight is derived
        ' from it. IR_CUT_MIN_PAD_LEN, KF48 and KF96 keep the values they had at construction.
        FS = SampleRate
        sDspInit(New UInteger() {&H0UI, &H0UI, &H0UI, &H0UI})
        ' The three builders do not read each other's results. Each depends only on FS and the
        ' EXT_CFREQ split points.
        InitFreqBuffers()
        InitExtFreqBuffers()
        InitFastUpSampleTables()

        Return 0
    End Function
    ''' <summary>
    ''' Replaces the Params reference without BgLock and without a restart request. The new values
    ''' are used by whichever pass BgTask runs next, once some other request triggers one.
    ''' </summary>
    Public Function Init(ByRef Params As AeqParams) As Integer Implements _AEQ.Init
        Me.Params = Params
        Return 0
    End Function
    ''' <summary>
    ''' Both arrays are copied into staging, so the caller may reuse them as soon as this returns.
    ''' BgTask rebuilds the IR, and everything after it, when it takes the new data.
    ''' </summary>
    Public Function ImportRecording(ByRef Rec() As Double, ByRef InvSweep() As Double) As Integer Implements _AEQ.ImportRecording

        ' Start Processing Event
        RaiseEvent StartProcessing()

        ' BgThread restart requested
        SyncLock BgLock

            ' init restart request
            BgThreadRestartRequest = True

            ' copy time domain recording
            Dim Length As Integer = Rec.Length
            ' dReDim is given an element count, while BlockCopy needs a byte count, 8 per Double.
            dReDim(tTdRec, Length)
            System.Buffer.BlockCopy(Rec, 0, tTdRec, 0, 8 * Length)

            ' copy time domain inverse sweep
            Length = InvSweep.Length
            dReDim(tTdInvSweep, Length)
            System.Buffer.BlockCopy(InvSweep, 0, tTdInvSweep, 0, 8 * Length)

            ' recording changed
            tRecChanged = True
        End SyncLock

        ' Start responding
        BgEvent.Set()

        Return 0
    End Function
    ''' <summary>
    ''' Stages a new cut window, clamped against the IR that is current when the call is made. Each
    ''' edge keeps at least 2 ms away from the peak and stays within _IrTime. IrCut_Update then
    ''' reads the staged values, or the Auto fields when AutoEnable is set.
    ''' </summary>
    Public Function SetIrCutWin(ByRef WParams As IrCutWinParams) As Integer Implements _AEQ.SetIrCutWin

        ' Start Processing Event
        RaiseEvent StartProcessing()

        ' BgThread restart requested
        SyncLock BgLock

            ' init restart request
            BgThreadRestartRequest = True

            ' copy new IR Cut window params to local copy
            tIrCutWinParams.AutoEnable = WParams.AutoEnable
            tIrCutWinParams.RoomStart = WParams.RoomStart
            tIrCutWinParams.RoomEnd = WParams.RoomEnd
            tIrCutWinParams.SpeakerStart = WParams.SpeakerStart
            tIrCutWinParams.SpeakerEnd = WParams.SpeakerEnd
            tIrCutWinParams.Taper = WParams.Taper

            ' check values out of bounds
            If tIrCutWinParams.RoomStart > _IrLatency / FS - 0.002 Then tIrCutWinParams.RoomStart = _IrLatency / FS - 0.002
            If tIrCutWinParams.RoomStart < _IrTime(0) Then tIrCutWinParams.RoomStart = _IrTime(0)
            If tIrCutWinParams.RoomEnd < _IrLatency / FS + 0.002 Then tIrCutWinParams.RoomEnd = _IrLatency / FS + 0.002
            If tIrCutWinParams.RoomEnd > _IrTime(_IrTime.Length - 1) Then tIrCutWinParams.RoomEnd = _IrTime(_IrTime.Length - 1)
            If tIrCutWinParams.SpeakerStart > _IrLatency / FS - 0.002 Then tIrCutWinParams.SpeakerStart = _IrLatency / FS - 0.002
            If tIrCutWinParams.SpeakerStart < _IrTime(0) Then tIrCutWinParams.SpeakerStart = _IrTime(0)
            If tIrCutWinParams.SpeakerEnd < _IrLatency / FS + 0.002 Then tIrCutWinParams.SpeakerEnd = _IrLatency / FS + 0.002
            If tIrCutWinParams.SpeakerEnd > _IrTime(_IrTime.Length - 1) Then tIrCutWinParams.SpeakerEnd = _IrTime(_IrTime.Length - 1)
            ' Taper is a percentage from 0 to 100. IrCut_Update scales it by 0.01 before passing
            ' it to TukeyWin.
            If tIrCutWinParams.Taper < 0 Then tIrCutWinParams.Taper = 0 Else If tIrCutWinParams.Taper > 100 Then tIrCutWinParams.Taper = 100

            ' IrCut window params changed
            tIrCutWinParamsChanged = True
        End SyncLock

        ' Start responding
        BgEvent.Set()

        Return 0
    End Function
    ''' <summary>
    ''' Stages a list of magnitude smoothing passes. BgTask then reruns only the magnitude
    ''' smoothing, the correction curves and the filter design, and leaves the cut IR and the target
    ''' alone.
    ''' </summary>
    Public Function SetMagnSmoothing(ByRef SParams As SmoothingParams) As Integer Implements _AEQ.SetMagnSmoothing

        ' Start Processing Event
        RaiseEvent StartProcessing()

        ' BgThread restart requested
        SyncLock BgLock

            ' init restart request
            BgThreadRestartRequest = True

            ' copy new Magn smoothing params
            Dim Length As Integer = SParams.FreqL.Length
            ' All three lists are sized and copied by the length of FreqL, so FreqH and OctFactor
            ' need at least as many entries. IrCutSmooth_ParallelUpdate reads entry 0
            ' unconditionally, so the list must not be empty.
            dReDim(tMagnSmoothingParams._FreqL, Length)
            dReDim(tMagnSmoothingParams._FreqH, Length)
            dReDim(tMagnSmoothingParams._OctFactor, Length)
            For Idx As Integer = 0 To Length - 1
                tMagnSmoothingParams.FreqL(Idx) = SParams.FreqL(Idx)
                tMagnSmoothingParams.FreqH(Idx) = SParams.FreqH(Idx)
                tMagnSmoothingParams.OctFactor(Idx) = SParams.OctFactor(Idx)
            Next

            ' Magn. smoothing params changed
            tMagnSmoothingParamsChanged = True
        End SyncLock

        ' Start responding
        BgEvent.Set()

        Return 0
    End Function
    ''' <summary>
    ''' Stages the phase smoothing passes. These only affect the smoothed phase, the group delay,
    ''' the phase correction path of the FIR design and the combined curves.
    ''' </summary>
    Public Function SetPhaseSmoothing(ByRef SParams As SmoothingParams) As Integer Implements _AEQ.SetPhaseSmoothing

        ' Start Processing Event
        RaiseEvent StartProcessing()

        ' BgThread restart requested
        SyncLock BgLock

            ' init restart request
            BgThreadRestartRequest = True

            ' copy new Ir Phase smoothing params
            Dim Length As Integer = SParams.FreqL.Length
            ' Sized by FreqL like the magnitude list. Entry 0 is the first pass, which IrCut
            ' smoothing reads unconditionally.
            dReDim(tPhaseSmoothingParams._FreqL, Length)
            dReDim(tPhaseSmoothingParams._FreqH, Length)
            dReDim(tPhaseSmoothingParams._OctFactor, Length)
            For Idx As Integer = 0 To Length - 1
                tPhaseSmoothingParams.FreqL(Idx) = SParams.FreqL(Idx)
                tPhaseSmoothingParams.FreqH(Idx) = SParams.FreqH(Idx)
                tPhaseSmoothingParams.OctFactor(Idx) = SParams.OctFactor(Idx)
            Next

            ' Phase smoothing params changed
            tPhaseSmoothingParamsChanged = True
        End SyncLock

        ' Start responding
        BgEvent.Set()

        Return 0
    End Function
    ''' <summary>
    ''' Stages the level, the type, an optional new segment table and the target bell list. The
    ''' caller's IsTableChanged flag and per-bell IsChanged flags are cleared, because their values
    ''' now sit in staging until BgTask consumes them.
    ''' </summary>
    Public Function SetTarget(ByRef TParams As AeqTargetParams) As Integer Implements _AEQ.SetTarget

        ' Start Processing Event
        RaiseEvent StartProcessing()

        ' BgThread restart requested
        SyncLock BgLock

            ' init restart request
            BgThreadRestartRequest = True

            ' sets target mode and level
            tTargetParams.Level = TParams.Level
            tTargetParams.Type = TParams.Type

            ' copy segmented table definition
            If (TParams.IsTableChanged) Then
                ' The table is copied only when the caller flagged it. Otherwise the previously
                ' staged table stays, and so does any IsTableChanged value BgTask has not yet
                ' taken.
                tTargetParams.IsTableChanged = True
                Dim TableLength As Integer = TParams.StartFreq.Length
                dReDim(tTargetParams._StartFreq, TableLength)
                dReDim(tTargetParams._StopFreq, TableLength)
                dReDim(tTargetParams._Slope, TableLength)
                System.Buffer.BlockCopy(TParams.StartFreq, 0, tTargetParams.StartFreq, 0, 8 * TableLength)
                System.Buffer.BlockCopy(TParams.StopFreq, 0, tTargetParams.StopFreq, 0, 8 * TableLength)
                System.Buffer.BlockCopy(TParams.Slope, 0, tTargetParams.Slope, 0, 8 * TableLength)
                TParams.IsTableChanged = False
            End If

            ' check for "smart" copy of previously defined peq table.
            Dim Length As Integer
            ' On the first call the length is -1, which no bell count matches, so the full-copy
            ' path runs.
            If IsNothing(tTargetParams.Peq) Then
                Length = -1
            Else
                Length = tTargetParams.Peq.Length
            End If
            Dim NewLength As Integer = TParams.Peq.Length
            ' With the same count, only the values and each entry's IsChanged flag are taken, so
            ' the caller must set IsChanged on every entry it edited. A flag still pending from an
            ' earlier call stays set. The caller's flags are cleared after copying.
            If NewLength = Length Then
                ' copy only fields modified
                For Idx As Integer = 0 To NewLength - 1
                    tTargetParams.Peq(Idx).IsChanged = tTargetParams.Peq(Idx).IsChanged Or TParams.Peq(Idx).IsChanged
                    tTargetParams.Peq(Idx).Type = TParams.Peq(Idx).Type
                    tTargetParams.Peq(Idx).Freq = TParams.Peq(Idx).Freq
                    tTargetParams.Peq(Idx).Gain = TParams.Peq(Idx).Gain
                    tTargetParams.Peq(Idx).Q = TParams.Peq(Idx).Q
                    TParams.Peq(Idx).IsChanged = False
                Next
            Else
                ' copy all fields
                ReDim tTargetParams._Peq(NewLength - 1)
                ' A changed count rebuilds every entry as a new object marked changed, so
                ' Target_Update recomputes every bell curve.
                For Idx As Integer = 0 To NewLength - 1
                    tTargetParams.Peq(Idx) = New PeqParams()
                    tTargetParams.Peq(Idx).IsChanged = True
                    tTargetParams.Peq(Idx).Type = TParams.Peq(Idx).Type
                    tTargetParams.Peq(Idx).Freq = TParams.Peq(Idx).Freq
                    tTargetParams.Peq(Idx).Gain = TParams.Peq(Idx).Gain
                    tTargetParams.Peq(Idx).Q = TParams.Peq(Idx).Q
                    TParams.Peq(Idx).IsChanged = False
                Next
            End If

            ' target params changed
            tTargetParamsChanged = True

        End SyncLock

        ' Start responding
        BgEvent.Set()

        Return 0
    End Function
    ''' <summary>
    ''' Uses the same staging scheme as the bell part of SetTarget. An equal count merges the values
    ''' and ORs IsChanged; a different count rebuilds all entries and marks them changed. The
    ''' caller's flags are cleared in both cases.
    ''' </summary>
    Public Function SetPostEq(ByRef EParams As PostEqParams) As Integer Implements _AEQ.SetPostEq

        ' Start Processing Event
        RaiseEvent StartProcessing()

        ' BgThread restart requested
        SyncLock BgLock

            ' init restart request
            BgThreadRestartRequest = True

            ' check for "smart" copy of previously defined peq table.
            Dim Length As Integer
            If IsNothing(tPostEqParams.Peq) Then
                Length = -1
            Else
                Length = tPostEqParams.Peq.Length
            End If
            Dim NewLength As Integer = EParams.Peq.Length
            ' Length is -1 before the first call, so the first list always takes the rebuild path.
            If NewLength = Length Then
                ' copy only fields modified
                For Idx As Integer = 0 To NewLength - 1
                    tPostEqParams.Peq(Idx).IsChanged = tPostEqParams.Peq(Idx).IsChanged Or EParams.Peq(Idx).IsChanged
                    tPostEqParams.Peq(Idx).Type = EParams.Peq(Idx).Type
                    tPostEqParams.Peq(Idx).Freq = EParams.Peq(Idx).Freq
                    tPostEqParams.Peq(Idx).Gain = EParams.Peq(Idx).Gain
                    tPostEqParams.Peq(Idx).Q = EParams.Peq(Idx).Q
                    EParams.Peq(Idx).IsChanged = False
                Next
            Else
                ' copy all fields
                ReDim tPostEqParams._Peq(NewLength - 1)
                For Idx As Integer = 0 To NewLength - 1
                    tPostEqParams.Peq(Idx) = New PeqParams()
                    tPostEqParams.Peq(Idx).IsChanged = True
                    tPostEqParams.Peq(Idx).Type = EParams.Peq(Idx).Type
                    tPostEqParams.Peq(Idx).Freq = EParams.Peq(Idx).Freq
                    tPostEqParams.Peq(Idx).Gain = EParams.Peq(Idx).Gain
                    tPostEqParams.Peq(Idx).Q = EParams.Peq(Idx).Q
                    EParams.Peq(Idx).IsChanged = False
                Next
            End If

            ' post params changed
            tPostEqParamsChanged = True
        End SyncLock

        ' Start responding
        BgEvent.Set()

        Return 0
    End Function
    ''' <summary>
    ''' Correction items carry no change flags. With an equal count the values are overwritten in
    ''' place, otherwise the list is rebuilt. AeqCorr_ParallelUpdate recomputes the whole curve
    ''' either way.
    ''' </summary>
    Public Function SetAeqMagnCorr(ByRef AParams As AeqCorrParams) As Integer Implements _AEQ.SetAeqMagnCorr

        ' Start Processing Event
        RaiseEvent StartProcessing()

        ' BgThread restart requested
        SyncLock BgLock

            ' init restart request
            BgThreadRestartRequest = True

            ' sets params
            tAeqMagnCorrParams.Enable = AParams.Enable
            tAeqMagnCorrParams.FreqL = AParams.FreqL
            tAeqMagnCorrParams.FreqH = AParams.FreqH
            tAeqMagnCorrParams.AutoRangeEnable = AParams.AutoRangeEnable
            tAeqMagnCorrParams.AutoCorrEnable = AParams.AutoCorrEnable

            ' check for "smart" copy of previously defined corr table.
            Dim Length As Integer
            If IsNothing(tAeqMagnCorrParams.Corr) Then
                Length = -1
            Else
                Length = tAeqMagnCorrParams.Corr.Length
            End If
            Dim NewLength As Integer = AParams.Corr.Length
            ' Length is -1 before the first call, which forces the rebuild path.
            If NewLength = Length Then
                ' copy only fields modified
                For Idx As Integer = 0 To NewLength - 1
                    tAeqMagnCorrParams.Corr(Idx).Freq = AParams.Corr(Idx).Freq
                    tAeqMagnCorrParams.Corr(Idx).Perc = AParams.Corr(Idx).Perc
                    tAeqMagnCorrParams.Corr(Idx).Bw = AParams.Corr(Idx).Bw
                Next
            Else
                ' copy all fields
                ReDim tAeqMagnCorrParams._Corr(NewLength - 1)
                For Idx As Integer = 0 To NewLength - 1
                    tAeqMagnCorrParams.Corr(Idx) = New AeqCorrItem()
                    tAeqMagnCorrParams.Corr(Idx).Freq = AParams.Corr(Idx).Freq
                    tAeqMagnCorrParams.Corr(Idx).Perc = AParams.Corr(Idx).Perc
                    tAeqMagnCorrParams.Corr(Idx).Bw = AParams.Corr(Idx).Bw
                Next
            End If

            ' params changed
            tAeqMagnCorrParamsChanged = True
        End SyncLock

        ' Start responding
        BgEvent.Set()

        Return 0
    End Function
    ''' <summary>
    ''' Staged like the magnitude correction, but into separate objects. Either kind of change makes
    ''' BgTask rerun AeqCorr_Update and Aeq_Update.
    ''' </summary>
    Public Function SetAeqPhaseCorr(ByRef AParams As AeqCorrParams) As Integer Implements _AEQ.SetAeqPhaseCorr

        ' Start Processing Event
        RaiseEvent StartProcessing()

        ' BgThread restart requested
        SyncLock BgLock

            ' init restart request
            BgThreadRestartRequest = True

            ' sets params
            tAeqPhaseCorrParams.Enable = AParams.Enable
            tAeqPhaseCorrParams.FreqL = AParams.FreqL
            tAeqPhaseCorrParams.FreqH = AParams.FreqH
            tAeqPhaseCorrParams.AutoRangeEnable = AParams.AutoRangeEnable
            tAeqPhaseCorrParams.AutoCorrEnable = AParams.AutoCorrEnable

            ' check for "smart" copy of previously defined corr table.
            Dim Length As Integer
            If IsNothing(tAeqPhaseCorrParams.Corr) Then
                Length = -1
            Else
                Length = tAeqPhaseCorrParams.Corr.Length
            End If
            Dim NewLength As Integer = AParams.Corr.Length
            ' Same equal-count merge and different-count rebuild as the magnitude list.
            If NewLength = Length Then
                ' copy only fields modified
                For Idx As Integer = 0 To NewLength - 1
                    tAeqPhaseCorrParams.Corr(Idx).Freq = AParams.Corr(Idx).Freq
                    tAeqPhaseCorrParams.Corr(Idx).Perc = AParams.Corr(Idx).Perc
                    tAeqPhaseCorrParams.Corr(Idx).Bw = AParams.Corr(Idx).Bw
                Next
            Else
                ' copy all fields
                ReDim tAeqPhaseCorrParams._Corr(NewLength - 1)
                For Idx As Integer = 0 To NewLength - 1
                    tAeqPhaseCorrParams.Corr(Idx) = New AeqCorrItem()
                    tAeqPhaseCorrParams.Corr(Idx).Freq = AParams.Corr(Idx).Freq
                    tAeqPhaseCorrParams.Corr(Idx).Perc = AParams.Corr(Idx).Perc
                    tAeqPhaseCorrParams.Corr(Idx).Bw = AParams.Corr(Idx).Bw
                Next
            End If

            ' params changed
            tAeqPhaseCorrParamsChanged = True
        End SyncLock

        ' Start responding
        BgEvent.Set()

        Return 0
    End Function
    ''' <summary>
    ''' Copies scalar settings only. NrTaps sets the coefficient count, the floor of both automatic
    ''' correction ranges, and the split frequencies in the FIR+IIR branch.
    ''' </summary>
    Public Function SetAeqFir(ByRef FParams As AeqFirParams) As Integer Implements _AEQ.SetAeqFir

        ' Start Processing Event
        RaiseEvent StartProcessing()

        ' BgThread restart requested
        SyncLock BgLock

            ' init restart request
            BgThreadRestartRequest = True

            ' sets params
            tAeqFirParams.NrTaps = FParams.NrTaps
            tAeqFirParams.LatencyMs = FParams.LatencyMs
            tAeqFirParams.AutoLatencyEnable = FParams.AutoLatencyEnable
            tAeqFirParams.MinimizeLatency = FParams.MinimizeLatency
            tAeqFirParams.MinimizeError = FParams.MinimizeError
            tAeqFirParams.MinimumPhase = FParams.MinimumPhase
            tAeqFirParams.LinearPhase = FParams.LinearPhase
            tAeqFirParams.MaxFreq = FParams.MaxFreq

            ' params changed
            tAeqFirParamsChanged = True
        End SyncLock

        ' Start responding
        BgEvent.Set()

        Return 0
    End Function
    ''' <summary>
    ''' Fs chooses the bell tables and the filtering rate; any value other than 48000 selects the 96
    ''' kHz tables. NrFilters sets the number of bell slots, and the two gain limits bound the gain
    ''' index in AeqIir_Update.
    ''' </summary>
    Public Function SetAeqIir(ByRef IParams As AeqIirParams) As Integer Implements _AEQ.SetAeqIir

        ' Start Processing Event
        RaiseEvent StartProcessing()

        ' BgThread restart requested
        SyncLock BgLock

            ' init restart request
            BgThreadRestartRequest = True

            ' sets params
            tAeqIirParams.Fs = IParams.Fs
            tAeqIirParams.NrFilters = IParams.NrFilters
            tAeqIirParams.MaxFilterGaindB = IParams.MaxFilterGaindB
            tAeqIirParams.MinFilterGaindB = IParams.MinFilterGaindB

            ' params changed
            tAeqIirParamsChanged = True
        End SyncLock

        ' Start responding
        BgEvent.Set()

        Return 0
    End Function

    ''' <summary>
    ''' Stateless helper for callers. dBBuf must hold at least LinBuf.Length values.
    ''' </summary>
    Public Function ComputedBBuffer(ByRef LinBuf() As Double, ByRef dBBuf() As Double) As Integer Implements _AEQ.ComputedBBuffer

        LinTodB(LinBuf, dBBuf, LinBuf.Length)
        Return 0
    End Function
    ''' <summary>
    ''' Fills sample times from StartTime in steps of 1/FS. At 48 kHz a StartTime of -0.01 gives
    ''' -0.01, -0.0099792, and so on.
    ''' </summary>
    Public Function ComputeTimeBuffer(ByRef TimeBuf() As Double, ByRef StartTime As Double) As Integer Implements _AEQ.ComputeTimeBuffer

        ' vars
        Dim TimeRes As Double = 1.0 / FS
        Dim Length As Integer = TimeBuf.Length

        ' fill mem. buffers
        For Idx As Integer = 0 To Length - 1
            TimeBuf(Idx) = StartTime + Idx * TimeRes
        Next

        Return 0
    End Function
    ''' <summary>
    ''' The layout is inferred from the length of FreqBuf. N/2 + 1 values for a power-of-two N
    ''' selects the linear grid; any other length is taken as an extended grid. At 48 kHz the
    ''' 16384-point extended grid has 8602 points, which gives FftLen 17202, and half of 32768 gives
    ''' 16384 back.
    ''' </summary>
    Public Function ComputeFreqBuffer(ByRef FreqBuf() As Double, ByRef FreqLogBuf() As Double) As Integer Implements _AEQ.ComputeFreqBuffer

        ' vars
        Dim Buf() As Double
        Dim BufLog() As Double
        Dim Length As Integer = FreqBuf.Length
        Dim FftLen As Integer = (Length - 1) * 2
        Dim ExtFftLen As Integer = NextNumPowerOfTwo(FftLen)

        ' get lin. domain freq. buffer
        If ExtFftLen = FftLen Then
            Buf = GetFreqBuffer(ExtFftLen)
            BufLog = GetFreqLogBuffer(ExtFftLen)
        Else
            Buf = GetExtFreqBuffer(ExtFftLen \ 2)
            BufLog = GetExtFreqLogBuffer(ExtFftLen \ 2)
        End If

        ' copy to output buffer
        System.Buffer.BlockCopy(Buf, 0, FreqBuf, 0, 8 * Buf.Length)
        System.Buffer.BlockCopy(BufLog, 0, FreqLogBuf, 0, 8 * Buf.Length)

        Return 0
    End Function
    ''' <summary>
    ''' Wrapper over fdUnwrapPhase, with the length taken from PhaseBuf.
    ''' </summary>
    Public Function ComputeUnwrappedPhaseBuffer(ByRef PhaseBuf() As Double, ByRef UnwrappedPhaseBuf() As Double) Implements _AEQ.ComputeUnwrappedPhaseBuffer
        fdUnwrapPhase(PhaseBuf, UnwrappedPhaseBuf, PhaseBuf.Length)
        Return 0
    End Function
    ''' <summary>
    ''' fdGroupDelayMs is run only on a linear grid. An input of extended length is first thinned to
    ''' the linear bins, differentiated there, and the result is spread back over the extended
    ''' points.
    ''' </summary>
    Public Function ComputeGroupDelayMsBuffer(ByRef FreqBuf() As Double, ByRef UnwrappedPhaseBuf() As Double, ByRef GroupDelayMsBuf() As Double) As Integer Implements _AEQ.ComputeGroupDelayMsBuffer

        ' vars
        Dim FreqBuf2() As Double
        Dim UnwrappedPhaseBuf2() As Double
        Dim GroupDelayMsBuf2() As Double
        Dim Length As Integer = FreqBuf.Length
        Dim FftLen As Integer = (Length - 1) * 2
        Dim ExtFftLen As Integer = NextNumPowerOfTwo(FftLen)
        Dim ExtFftLenH As Integer

        ' get frequencies buffer with length N
        If ExtFftLen = FftLen Then
            ' A linear-length input is handled directly, with no resampling.
            fdGroupDelayMs(FreqBuf, UnwrappedPhaseBuf, GroupDelayMsBuf, Length)
        Else
            ' find the fft length whose ext. freq. buffer has the same length
            Dim NewFftLen As Integer = MIN_FFT_LEN
            ' Tries 16384, 32768, 65536 and so on until an extended grid of the same length
            ' appears. The loop has no other exit, so Length must match one of those grids.
            Do While GetExtFreqBuffer(NewFftLen).Length <> Length
                NewFftLen *= 2
            Loop

            ' get freq. buffer with largest npot2
            FreqBuf2 = GetFreqBuffer(NewFftLen)

            ' alloc. unwrapped phase and group delay buffer with NPDOT2
            ExtFftLenH = NewFftLen \ 2
            ' Linear bins 0 to NewFftLen/2, which is one more than half the FFT length.
            ReDim UnwrappedPhaseBuf2(ExtFftLenH)
            ReDim GroupDelayMsBuf2(ExtFftLenH)

            ' down sample unwrapped phase from original buffer to NPDOT2 buffer
            ExtFreqFastDownSample(UnwrappedPhaseBuf, UnwrappedPhaseBuf2, NewFftLen)

            ' compute group delay with NPDOT2 buffers
            fdGroupDelayMs(FreqBuf2, UnwrappedPhaseBuf2, GroupDelayMsBuf2, ExtFftLenH + 1)

            ' up sample group delay from NPDOT2 buffer to size N
            ExtFreqFastUpSample(GroupDelayMsBuf2, GroupDelayMsBuf, NewFftLen)
        End If

        Return 0
    End Function

    ' Properties
    Public Property AeqMode() As Integer Implements _AEQ.AeqMode
        Get
            ' Returns the applied mode. That value changes only when BgTask takes the staged one,
            ' so a read right after a set can still return the old mode.
            Return Params.AeqMode
        End Get
        Set(ByVal Value As Integer)

            ' The comparison is against the applied value in Params, not the staged one.
            If Value <> Params.AeqMode Then

                ' Start Processing Event
                RaiseEvent StartProcessing()

                ' BgThread restart requested
                SyncLock BgLock

                    ' init restart request
                    BgThreadRestartRequest = True

                    ' sets Aeq mode and flasgs changed
                    tAeqMode = Value
                    tAeqModeChanged = True
                End SyncLock

                ' Start responding
                BgEvent.Set()
            End If
        End Set
    End Property
    ''' <summary>
    ''' The getter returns the applied type, and the setter compares against it, in the same way as
    ''' AeqMode.
    ''' </summary>
    Public Property AeqType() As Integer Implements _AEQ.AeqType
        Get
            Return Params.AeqType
        End Get
        Set(ByVal Value As Integer)

            If Value <> Params.AeqType Then

                ' Start Processing Event
                RaiseEvent StartProcessing()

                ' BgThread restart requested
                SyncLock BgLock

                    ' init restart request
                    BgThreadRestartRequest = True

                    ' sets type and flag as changed
                    tAeqType = Value
                    tAeqTypeChanged = True
                End SyncLock

                ' Start responding
                BgEvent.Set()
            End If
        End Set
    End Property
    ''' <summary>
    ''' BgTask responds to a new value by rerunning only Aeq_Update, because the boost limit affects
    ''' fdMagnInvWithTarget and nothing earlier.
    ''' </summary>
    Public Property AeqMaxBoostdB() As Double Implements _AEQ.AeqMaxBoostdB
        Get
            Return Params.AeqMaxBoostdB
        End Get
        Set
            If Value <> Params.AeqMaxBoostdB Then

                ' Start Processing Event
                RaiseEvent StartProcessing()

                ' BgThread restart requested
                SyncLock BgLock

                    ' init restart request
                    BgThreadRestartRequest = True

                    ' sets max boost and flag as changed
                    tAeqMaxBoostdB = Value
                    tAeqMaxBoostdBChanged = True
                End SyncLock

                ' start responding
                BgEvent.Set()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Reads Params, so it shows the window BgTask has applied, not values still in staging.
    ''' </summary>
    Public ReadOnly Property IrCutWin() As IrCutWinParams Implements _AEQ.IrCutWin
        Get
            Return Params._IrCutWin
        End Get
    End Property
    Public ReadOnly Property AeqMagnCorr() As AeqCorrParams Implements _AEQ.AeqMagnCorr
        Get
            Return Params._AeqMagnCorr
        End Get
    End Property
    Public ReadOnly Property AeqPhaseCorr() As AeqCorrParams Implements _AEQ.AeqPhaseCorr
        Get
            Return Params._AeqPhaseCorr
        End Get
    End Property

    ' Ir
    Public ReadOnly Property IrChanged() As Boolean Implements _AEQ.IrChanged
        Get
            ' Read-and-clear: it returns True once after each Ir_Update, and the first reader
            ' consumes it. BgTask sets it without BgLock. The other Changed properties below work
            ' the same way.
            Dim WasChanged As Boolean = _IrChanged
            _IrChanged = False
            Return WasChanged
        End Get
    End Property
    ''' <summary>
    ''' Returns the live array, not a copy. Ir_Update replaces or resizes it under BgLock when a new
    ''' IR is computed.
    ''' </summary>
    Public ReadOnly Property IrTime() As Double() Implements _AEQ.IrTime
        Get
            Return _IrTime
        End Get
    End Property
    Public ReadOnly Property Ir() As Double() Implements _AEQ.Ir
        Get
            Return _Ir
        End Get
    End Property
    Public ReadOnly Property IrdB() As Double() Implements _AEQ.IrdB
        Get
            Return _IrdB
        End Get
    End Property
    Public ReadOnly Property IrFreq() As Double() Implements _AEQ.IrFreq
        Get
            Return _IrFreq
        End Get
    End Property
    Public ReadOnly Property IrFreqLog() As Double() Implements _AEQ.IrFreqLog
        Get
            Return _IrFreqLog
        End Get
    End Property
    Public ReadOnly Property IrMagndB() As Double() Implements _AEQ.IrMagndB
        Get
            Return _IrMagndB
        End Get
    End Property
    Public ReadOnly Property IrPhase() As Double() Implements _AEQ.IrPhase
        Get
            Return _IrPhase
        End Get
    End Property
    Public ReadOnly Property IrUnwrappedPhase() As Double() Implements _AEQ.IrUnwrappedPhase
        Get
            Return _IrUnwrappedPhase
        End Get
    End Property
    Public ReadOnly Property IrGroupDelayMs() As Double() Implements _AEQ.IrGroupDelayMs
        Get
            Return _IrGroupDelayMs
        End Get
    End Property
    ''' <summary>
    ''' Samples from time zero to the IR peak; divide by FS for seconds.
    ''' </summary>
    Public ReadOnly Property IrLatency() As Integer Implements _AEQ.IrLatency
        Get
            Return _IrLatency
        End Get
    End Property
    Public ReadOnly Property IrMixingTimeMs() As Integer Implements _AEQ.IrMixingTimeMs
        Get
            Return _IrMixingTimeMs
        End Get
    End Property

    ' Ir Cut
    Public ReadOnly Property IrCutChanged() As Boolean Implements _AEQ.IrCutChanged
        Get
            ' Consumed like IrChanged; it is set after every IrCut_Update.
            Dim WasChanged As Boolean = _IrCutChanged
            _IrCutChanged = False
            Return WasChanged
        End Get
    End Property
    Public ReadOnly Property IrCutTime() As Double() Implements _AEQ.IrCutTime
        Get
            Return _IrCutTime
        End Get
    End Property
    Public ReadOnly Property IrCut() As Double() Implements _AEQ.IrCut
        Get
            Return _IrCut
        End Get
    End Property
    Public ReadOnly Property IrCutdB() As Double() Implements _AEQ.IrCutdB
        Get
            Return _IrCutdB
        End Get
    End Property
    Public ReadOnly Property IrCutFreq() As Double() Implements _AEQ.IrCutFreq
        Get
            Return _IrCutFreq
        End Get
    End Property
    Public ReadOnly Property IrCutFreqLog() As Double() Implements _AEQ.IrCutFreqLog
        Get
            Return _IrCutFreqLog
        End Get
    End Property
    ''' <summary>
    ''' Points of the extended grid, matching every extended-length curve such as TargetMagndB,
    ''' AeqMagndB and the smoothed curves. IrCutFreq matches the curves on linear bins.
    ''' </summary>
    Public ReadOnly Property IrCutExtFreq() As Double() Implements _AEQ.IrCutExtFreq
        Get
            Return _IrCutExtFreq
        End Get
    End Property
    Public ReadOnly Property IrCutExtFreqLog() As Double() Implements _AEQ.IrCutExtFreqLog
        Get
            Return _IrCutExtFreqLog
        End Get
    End Property
    Public ReadOnly Property IrCutMagndB() As Double() Implements _AEQ.IrCutMagndB
        Get
            Return _IrCutMagndB
        End Get
    End Property
    Public ReadOnly Property IrCutPhase() As Double() Implements _AEQ.IrCutPhase
        Get
            Return _IrCutPhase
        End Get
    End Property
    Public ReadOnly Property IrCutUnwrappedPhase() As Double() Implements _AEQ.IrCutUnwrappedPhase
        Get
            Return _IrCutUnwrappedPhase
        End Get
    End Property
    Public ReadOnly Property IrCutGroupDelayMs() As Double() Implements _AEQ.IrCutGroupDelayMs
        Get
            Return _IrCutGroupDelayMs
        End Get
    End Property

    ' Ir Cut Smooth
    Public ReadOnly Property IrCutSmoothChanged() As Boolean Implements _AEQ.IrCutSmoothChanged
        Get
            Dim WasChanged As Boolean = _IrCutSmoothChanged
            _IrCutSmoothChanged = False
            Return WasChanged
        End Get
    End Property
    Public ReadOnly Property IrCutSmoothMagndB() As Double() Implements _AEQ.IrCutSmoothMagndB
        Get
            Return _IrCutSmoothMagndB
        End Get
    End Property
    Public ReadOnly Property IrCutSmoothPhase() As Double() Implements _AEQ.IrCutSmoothPhase
        Get
            Return _IrCutSmoothPhase
        End Get
    End Property
    Public ReadOnly Property IrCutSmoothUnwrappedPhase() As Double() Implements _AEQ.IrCutSmoothUnwrappedPhase
        Get
            Return _IrCutSmoothUnwrappedPhase
        End Get
    End Property
    Public ReadOnly Property IrCutSmoothGroupDelayMs() As Double() Implements _AEQ.IrCutSmoothGroupDelayMs
        Get
            Return _IrCutSmoothGroupDelayMs
        End Get
    End Property

    ' Target (respect to IrCut)
    Public ReadOnly Property TargetChanged() As Boolean Implements _AEQ.TargetChanged
        Get
            Dim WasChanged As Boolean = _TargetChanged
            _TargetChanged = False
            Return WasChanged
        End Get
    End Property
    ''' <summary>
    ''' Extended-grid target: the naked curve plus Level plus every target bell with non-zero gain.
    ''' The post curve is not included.
    ''' </summary>
    Public ReadOnly Property TargetMagndB() As Double() Implements _AEQ.TargetMagndB
        Get
            Return _TargetMagndB
        End Get
    End Property

    ' Post (respect to IrCut)
    Public ReadOnly Property PostEqChanged() As Boolean Implements _AEQ.PostEqChanged
        Get
            Dim WasChanged As Boolean = _PostEqChanged
            _PostEqChanged = False
            Return WasChanged
        End Get
    End Property
    Public ReadOnly Property PostEqMagndB() As Double() Implements _AEQ.PostEqMagndB
        Get
            ' Sum of the active post bells on the extended grid. It is 0 dB everywhere when none
            ' are active.
            Return _PostEqMagndB
        End Get
    End Property

    ' Target + Post (respect to IrCut)
    Public ReadOnly Property TargetPostEqChanged() As Boolean Implements _AEQ.TargetPostEqChanged
        Get
            Dim WasChanged As Boolean = _TargetPostEqChanged
            _TargetPostEqChanged = False
            Return WasChanged
        End Get
    End Property
    Public ReadOnly Property TargetPostEqMagndB() As Double() Implements _AEQ.TargetPostEqMagndB
        Get
            Return _TargetPostEqMagndB
        End Get
    End Property

    ' Aeq
    Public ReadOnly Property AeqChanged() As Boolean Implements _AEQ.AeqChanged
        Get
            Dim WasChanged As Boolean = _AeqChanged
            _AeqChanged = False
            Return WasChanged
        End Get
    End Property
    ''' <summary>
    ''' Starts at 0 s. It is rebuilt only when the filter length changes.
    ''' </summary>
    Public ReadOnly Property AeqTime() As Double() Implements _AEQ.AeqTime
        Get
            Return _AeqTime
        End Get
    End Property
    Public ReadOnly Property Aeq() As Double() Implements _AEQ.Aeq
        Get
            Return _Aeq
        End Get
    End Property
    Public ReadOnly Property AeqdB() As Double() Implements _AEQ.AeqdB
        Get
            Return _AeqdB
        End Get
    End Property
    Public ReadOnly Property AeqMagndB() As Double() Implements _AEQ.AeqMagndB
        Get
            Return _AeqMagndB
        End Get
    End Property
    Public ReadOnly Property AeqPhase() As Double() Implements _AEQ.AeqPhase
        Get
            Return _AeqPhase
        End Get
    End Property
    Public ReadOnly Property AeqUnwrappedPhase() As Double() Implements _AEQ.AeqUnwrappedPhase
        Get
            Return _AeqUnwrappedPhase
        End Get
    End Property
    Public ReadOnly Property AeqGroupDelayMs() As Double() Implements _AEQ.AeqGroupDelayMs
        Get
            Return _AeqGroupDelayMs
        End Get
    End Property
    ''' <summary>
    ''' Live coefficient array. An IIR-only pass leaves it as the last FIR design set it.
    ''' </summary>
    Public ReadOnly Property AeqFirCoef() As Double() Implements _AEQ.AeqFirCoef
        Get
            Return _AeqFirCoef
        End Get
    End Property
    Public ReadOnly Property AeqFirLatency() As Integer Implements _AEQ.AeqFirLatency
        Get
            Return _AeqFirLatency
        End Get
    End Property
    Public ReadOnly Property AeqFirLatencyMs() As Double Implements _AEQ.AeqFirLatencyMs
        Get
            Return _AeqFirLatencyMs
        End Get
    End Property
    ''' <summary>
    ''' Bell slots in fit order. In IIR-only mode they come out grouped by the three frequency
    ''' partitions.
    ''' </summary>
    Public ReadOnly Property AeqIirFreq() As Integer() Implements _AEQ.AeqIirFreq
        Get
            Return _AeqIirFreq
        End Get
    End Property
    Public ReadOnly Property AeqIirGain() As Integer() Implements _AEQ.AeqIirGain
        Get
            Return _AeqIirGain
        End Get
    End Property
    Public ReadOnly Property AeqIirQ() As Integer() Implements _AEQ.AeqIirQ
        Get
            Return _AeqIirQ
        End Get
    End Property

    ' Aeq Magn Corr
    Public ReadOnly Property AeqMagnCorrChanged() As Boolean Implements _AEQ.AeqMagnCorrChanged
        Get
            Dim WasChanged As Boolean = _AeqMagnCorrChanged
            _AeqMagnCorrChanged = False
            Return WasChanged
        End Get
    End Property
    Public ReadOnly Property AeqMagnCorrPerc() As Double() Implements _AEQ.AeqMagnCorrPerc
        Get
            Return _AeqMagnCorrPerc
        End Get
    End Property

    ' Aeq Phase Corr
    Public ReadOnly Property AeqPhaseCorrChanged() As Boolean Implements _AEQ.AeqPhaseCorrChanged
        Get
            Dim WasChanged As Boolean = _AeqPhaseCorrChanged
            _AeqPhaseCorrChanged = False
            Return WasChanged
        End Get
    End Property
    Public ReadOnly Property AeqPhaseCorrPerc() As Double() Implements _AEQ.AeqPhaseCorrPerc
        Get
            Return _AeqPhaseCorrPerc
        End Get
    End Property

    ' Aeq + IrCut
    Public ReadOnly Property XIrCutAeqTime() As Double() Implements _AEQ.XIrCutAeqTime
        Get
            ' Starts at the window start, _IrCutTime(0), so the combined response lines up with
            ' IrCutTime.
            Return _XIrCutAeqTime
        End Get
    End Property
    Public ReadOnly Property XIrCutAeq() As Double() Implements _AEQ.XIrCutAeq
        Get
            Return _XIrCutAeq
        End Get
    End Property
    Public ReadOnly Property XIrCutAeqdB() As Double() Implements _AEQ.XIrCutAeqdB
        Get
            Return _XIrCutAeqdB
        End Get
    End Property
    Public ReadOnly Property XIrCutAeqMagndB() As Double() Implements _AEQ.XIrCutAeqMagndB
        Get
            Return _XIrCutAeqMagndB
        End Get
    End Property
    Public ReadOnly Property XIrCutAeqPhase() As Double() Implements _AEQ.XIrCutAeqPhase
        Get
            Return _XIrCutAeqPhase
        End Get
    End Property
    Public ReadOnly Property XIrCutAeqUnwrappedPhase() As Double() Implements _AEQ.XIrCutAeqUnwrappedPhase
        Get
            Return _XIrCutAeqUnwrappedPhase
        End Get
    End Property
    Public ReadOnly Property XIrCutAeqGroupDelayMs() As Double() Implements _AEQ.XIrCutAeqGroupDelayMs
        Get
            Return _XIrCutAeqGroupDelayMs
        End Get
    End Property

    ' Aeq + IrCut smoothed
    Public ReadOnly Property XIrCutSmoothAeqMagndB() As Double() Implements _AEQ.XIrCutSmoothAeqMagndB
        Get
            ' Smoothed measured magnitude plus the filter's magnitude, point by point on the
            ' extended grid.
            Return _XIrCutSmoothAeqMagndB
        End Get
    End Property
    Public ReadOnly Property XIrCutSmoothAeqPhase() As Double() Implements _AEQ.XIrCutSmoothAeqPhase
        Get
            Return _XIrCutSmoothAeqPhase
        End Get
    End Property
    Public ReadOnly Property XIrCutSmoothAeqUnwrappedPhase() As Double() Implements _AEQ.XIrCutSmoothAeqUnwrappedPhase
        Get
            Return _XIrCutSmoothAeqUnwrappedPhase
        End Get
    End Property
    Public ReadOnly Property XIrCutSmoothAeqGroupDelayMs() As Double() Implements _AEQ.XIrCutSmoothAeqGroupDelayMs
        Get
            Return _XIrCutSmoothAeqGroupDelayMs
        End Get
    End Property

    ' Background Task
    Private Sub BgTask()
        ' Runs on BgThread until Close. Each round raises EndProcessing, waits for a restart
        ' request or an abort, and then repeatedly takes the staged values and runs the update
        ' cascade. A round ends only when a pass finishes with no new request pending.
        Do While True

            ' signals processing end
            RaiseEvent EndProcessing()

            ' start wait for restart
            Do While Not BgThreadRestartRequest

                ' wait for restart event but with a delay to avoid freeze
                BgEvent.WaitOne(300)

                ' abort requested
                If BgThreadAbortRequest Then Exit Sub
            Loop

            ' restart request detected
            Do While True

                ' copy shared params to local fs
                SyncLock BgLock

                    ' restart request handled
                    If Not BgThreadRestartRequest Then Exit Do
                    ' After a finished pass, a false flag means nothing new was staged, and Exit
                    ' Do returns to the waiting loop. Otherwise the flag is cleared here, inside
                    ' the same lock as the copies below, so a setter that runs later sets it
                    ' again.
                    BgThreadRestartRequest = False

                    ' recording has been changed.
                    If tRecChanged Then

                        ' copy recording and inverse-sweep buffers from background to foreground
                        RecChanged = True
                        tRecChanged = False
                        Dim Length As Integer = tTdRec.Length
                        dReDim(TdRec, Length)
                        System.Buffer.BlockCopy(tTdRec, 0, TdRec, 0, 8 * Length)
                        Length = tTdInvSweep.Length
                        dReDim(TdInvSweep, Length)
                        System.Buffer.BlockCopy(tTdInvSweep, 0, TdInvSweep, 0, 8 * Length)
                    End If

                    ' Aeq mode has been changed
                    If tAeqModeChanged Then
                        ' Mode and window changes share one cascade, because both decide which
                        ' samples IrCut_Update cuts.
                        AeqModeChanged = True
                        tAeqModeChanged = False
                        Params.AeqMode = tAeqMode
                    End If

                    ' Aeq type has been changed
                    If tAeqTypeChanged Then
                        AeqTypeChanged = True
                        tAeqTypeChanged = False
                        Params.AeqType = tAeqType
                    End If

                    ' Max boost has been changed
                    If tAeqMaxBoostdBChanged Then
                        AeqMaxBoostdBChanged = True
                        tAeqMaxBoostdBChanged = False
                        Params.AeqMaxBoostdB = tAeqMaxBoostdB
                    End If

                    ' Magn. smooting params changed
                    If tMagnSmoothingParamsChanged Then
                        MagnSmoothingParamsChanged = True
                        tMagnSmoothingParamsChanged = False
                        Dim Length As Integer = tMagnSmoothingParams.FreqL.Length
                        ' Params arrays are resized to the staged count and then filled element by
                        ' element, so later staging cannot alias them.
                        dReDim(Params.MagnSmoothing._FreqL, Length)
                        dReDim(Params.MagnSmoothing._FreqH, Length)
                        dReDim(Params.MagnSmoothing._OctFactor, Length)
                        For Idx As Integer = 0 To Length - 1
                            Params.MagnSmoothing.FreqL(Idx) = tMagnSmoothingParams.FreqL(Idx)
                            Params.MagnSmoothing.FreqH(Idx) = tMagnSmoothingParams.FreqH(Idx)
                            Params.MagnSmoothing.OctFactor(Idx) = tMagnSmoothingParams.OctFactor(Idx)
                        Next
                    End If

                    ' Phase smoothing params changed
                    If tPhaseSmoothingParamsChanged Then
                        PhaseSmoothingParamsChanged = True
                        tPhaseSmoothingParamsChanged = False
                        Dim Length As Integer = tPhaseSmoothingParams.FreqL.Length
                        dReDim(Params.PhaseSmoothing._FreqL, Length)
                        dReDim(Params.PhaseSmoothing._FreqH, Length)
                        dReDim(Params.PhaseSmoothing._OctFactor, Length)
                        For Idx As Integer = 0 To Length - 1
                            Params.PhaseSmoothing.FreqL(Idx) = tPhaseSmoothingParams.FreqL(Idx)
                            Params.PhaseSmoothing.FreqH(Idx) = tPhaseSmoothingParams.FreqH(Idx)
                            Params.PhaseSmoothing.OctFactor(Idx) = tPhaseSmoothingParams.OctFactor(Idx)
                        Next
                    End If

                    ' IrCutWin params changed
                    If tIrCutWinParamsChanged Then
                        IrCutWinParamsChanged = True
                        tIrCutWinParamsChanged = False
                        Params.IrCutWin.AutoEnable = tIrCutWinParams.AutoEnable
                        Params.IrCutWin.RoomStart = tIrCutWinParams.RoomStart
                        Params.IrCutWin.RoomEnd = tIrCutWinParams.RoomEnd
                        Params.IrCutWin.SpeakerStart = tIrCutWinParams.SpeakerStart
                        Params.IrCutWin.SpeakerEnd = tIrCutWinParams.SpeakerEnd
                        Params.IrCutWin.Taper = tIrCutWinParams.Taper
                    End If

                    ' Target params changed
                    If tTargetParamsChanged Then
                        TargetParamsChanged = True
                        tTargetParamsChanged = False

                        ' copy target type and level
                        Params.Target.Level = tTargetParams.Level
                        Params.Target.Type = tTargetParams.Type

                        ' copy segmented table definition
                        If tTargetParams.IsTableChanged Then
                            ' Passed on as a flag for Target_Update, which rebuilds the naked
                            ' target and then clears the flag.
                            Params.Target.IsTableChanged = True
                            tTargetParams.IsTableChanged = False
                            Dim TableLength As Integer = tTargetParams.StartFreq.Length
                            dReDim(Params.Target._StartFreq, TableLength)
                            dReDim(Params.Target._StopFreq, TableLength)
                            dReDim(Params.Target._Slope, TableLength)
                            System.Buffer.BlockCopy(tTargetParams.StartFreq, 0, Params.Target.StartFreq, 0, 8 * TableLength)
                            System.Buffer.BlockCopy(tTargetParams.StopFreq, 0, Params.Target.StopFreq, 0, 8 * TableLength)
                            System.Buffer.BlockCopy(tTargetParams.Slope, 0, Params.Target.Slope, 0, 8 * TableLength)
                        End If

                        ' copy peq definitions
                        Dim Length As Integer = tTargetParams.Peq.Length
                        ' The same merge rule as in SetTarget, now from staging into Params. With
                        ' an equal count the flags are ORed, so bells not yet recomputed stay
                        ' marked.
                        If Length = Params.Target.Peq.Length Then

                            ' same length, so copy only fields modified
                            For Idx As Integer = 0 To Length - 1
                                Params.Target.Peq(Idx).IsChanged = Params.Target.Peq(Idx).IsChanged Or tTargetParams.Peq(Idx).IsChanged
                                Params.Target.Peq(Idx).Type = tTargetParams.Peq(Idx).Type
                                Params.Target.Peq(Idx).Freq = tTargetParams.Peq(Idx).Freq
                                Params.Target.Peq(Idx).Gain = tTargetParams.Peq(Idx).Gain
                                Params.Target.Peq(Idx).Q = tTargetParams.Peq(Idx).Q
                                tTargetParams.Peq(Idx).IsChanged = False
                            Next
                        Else

                            ' different length, assumes all fields changed
                            ReDim Params.Target._Peq(Length - 1)
                            For Idx As Integer = 0 To Length - 1
                                Params.Target.Peq(Idx) = New PeqParams()
                                Params.Target.Peq(Idx).IsChanged = True
                                Params.Target.Peq(Idx).Type = tTargetParams.Peq(Idx).Type
                                Params.Target.Peq(Idx).Freq = tTargetParams.Peq(Idx).Freq
                                Params.Target.Peq(Idx).Gain = tTargetParams.Peq(Idx).Gain
                                Params.Target.Peq(Idx).Q = tTargetParams.Peq(Idx).Q
                                tTargetParams.Peq(Idx).IsChanged = False
                            Next
                        End If
                    End If

                    ' Post params changed
                    If tPostEqParamsChanged Then
                        PostEqParamsChanged = True
                        tPostEqParamsChanged = False

                        ' copy peq definitions
                        Dim Length As Integer = tPostEqParams.Peq.Length
                        ' The post bells merge the same way. Their staging flags are cleared once
                        ' copied.
                        If Length = Params.PostEq.Peq.Length Then

                            ' same length, so copy only fields modified
                            For Idx As Integer = 0 To Length - 1
                                Params.PostEq.Peq(Idx).IsChanged = Params.PostEq.Peq(Idx).IsChanged Or tPostEqParams.Peq(Idx).IsChanged
                                Params.PostEq.Peq(Idx).Type = tPostEqParams.Peq(Idx).Type
                                Params.PostEq.Peq(Idx).Freq = tPostEqParams.Peq(Idx).Freq
                                Params.PostEq.Peq(Idx).Gain = tPostEqParams.Peq(Idx).Gain
                                Params.PostEq.Peq(Idx).Q = tPostEqParams.Peq(Idx).Q
                                tPostEqParams.Peq(Idx).IsChanged = False
                            Next
                        Else

                            ' different length, assumes all fields changed
                            ReDim Params.PostEq._Peq(Length - 1)
                            For Idx As Integer = 0 To Length - 1
                                Params.PostEq.Peq(Idx) = New PeqParams()
                                Params.PostEq.Peq(Idx).IsChanged = True
                                Params.PostEq.Peq(Idx).Type = tPostEqParams.Peq(Idx).Type
                                Params.PostEq.Peq(Idx).Freq = tPostEqParams.Peq(Idx).Freq
                                Params.PostEq.Peq(Idx).Gain = tPostEqParams.Peq(Idx).Gain
                                Params.PostEq.Peq(Idx).Q = tPostEqParams.Peq(Idx).Q
                                tPostEqParams.Peq(Idx).IsChanged = False
                            Next
                        End If
                    End If

                    ' Aeq Magn Corr Params Changed
                    If tAeqMagnCorrParamsChanged Then
                        AeqMagnCorrParamsChanged = True
                        tAeqMagnCorrParamsChanged = False

                        ' sets params
                        Params.AeqMagnCorr.Enable = tAeqMagnCorrParams.Enable
                        Params.AeqMagnCorr.FreqL = tAeqMagnCorrParams.FreqL
                        Params.AeqMagnCorr.FreqH = tAeqMagnCorrParams.FreqH
                        Params.AeqMagnCorr.AutoRangeEnable = tAeqMagnCorrParams.AutoRangeEnable
                        Params.AeqMagnCorr.AutoCorrEnable = tAeqMagnCorrParams.AutoCorrEnable

                        ' get legths
                        Dim Length As Integer = tAeqMagnCorrParams.Corr.Length
                        ' Correction items are copied by value. Their auto counterparts are not
                        ' touched here.
                        If Length = Params.AeqMagnCorr.Corr.Length Then

                            ' lengths are equal, so copy only fields modified
                            For Idx As Integer = 0 To Length - 1
                                Params.AeqMagnCorr.Corr(Idx).Freq = tAeqMagnCorrParams.Corr(Idx).Freq
                                Params.AeqMagnCorr.Corr(Idx).Perc = tAeqMagnCorrParams.Corr(Idx).Perc
                                Params.AeqMagnCorr.Corr(Idx).Bw = tAeqMagnCorrParams.Corr(Idx).Bw
                            Next
                        Else

                            ' lengths are different, then copy by assumming all fields are new.
                            ReDim Params.AeqMagnCorr._Corr(Length - 1)
                            For Idx As Integer = 0 To Length - 1
                                Params.AeqMagnCorr.Corr(Idx) = New AeqCorrItem()
                                Params.AeqMagnCorr.Corr(Idx).Freq = tAeqMagnCorrParams.Corr(Idx).Freq
                                Params.AeqMagnCorr.Corr(Idx).Perc = tAeqMagnCorrParams.Corr(Idx).Perc
                                Params.AeqMagnCorr.Corr(Idx).Bw = tAeqMagnCorrParams.Corr(Idx).Bw
                            Next
                        End If
                    End If

                    ' Aeq Phase Corr Params Changed
                    If tAeqPhaseCorrParamsChanged Then
                        AeqPhaseCorrParamsChanged = True
                        tAeqPhaseCorrParamsChanged = False

                        ' sets params
                        Params.AeqPhaseCorr.Enable = tAeqPhaseCorrParams.Enable
                        Params.AeqPhaseCorr.FreqL = tAeqPhaseCorrParams.FreqL
                        Params.AeqPhaseCorr.FreqH = tAeqPhaseCorrParams.FreqH
                        Params.AeqPhaseCorr.AutoRangeEnable = tAeqPhaseCorrParams.AutoRangeEnable
                        Params.AeqPhaseCorr.AutoCorrEnable = tAeqPhaseCorrParams.AutoCorrEnable

                        ' get legths
                        Dim Length As Integer = tAeqPhaseCorrParams.Corr.Length
                        If Length = Params.AeqPhaseCorr.Corr.Length Then

                            ' lengths are equal, so copy only fields modified
                            For Idx As Integer = 0 To Length - 1
                                Params.AeqPhaseCorr.Corr(Idx).Freq = tAeqPhaseCorrParams.Corr(Idx).Freq
                                Params.AeqPhaseCorr.Corr(Idx).Perc = tAeqPhaseCorrParams.Corr(Idx).Perc
                                Params.AeqPhaseCorr.Corr(Idx).Bw = tAeqPhaseCorrParams.Corr(Idx).Bw
                            Next
                        Else

                            ' lengths are different, then copy by assumming all fields are new.
                            ReDim Params.AeqPhaseCorr._Corr(Length - 1)
                            For Idx As Integer = 0 To Length - 1
                                Params.AeqPhaseCorr.Corr(Idx) = New AeqCorrItem()
                                Params.AeqPhaseCorr.Corr(Idx).Freq = tAeqPhaseCorrParams.Corr(Idx).Freq
                                Params.AeqPhaseCorr.Corr(Idx).Perc = tAeqPhaseCorrParams.Corr(Idx).Perc
                                Params.AeqPhaseCorr.Corr(Idx).Bw = tAeqPhaseCorrParams.Corr(Idx).Bw
                            Next
                        End If
                    End If

                    ' Aeq FIR params changed
                    If tAeqFirParamsChanged Then
                        AeqFirParamsChanged = True
                        tAeqFirParamsChanged = False
                        Params.AeqFir.NrTaps = tAeqFirParams.NrTaps
                        Params.AeqFir.AutoLatencyEnable = tAeqFirParams.AutoLatencyEnable
                        Params.AeqFir.MinimizeLatency = tAeqFirParams.MinimizeLatency
                        Params.AeqFir.MinimizeError = tAeqFirParams.MinimizeError
                        Params.AeqFir.LatencyMs = tAeqFirParams.LatencyMs
                        Params.AeqFir.MinimumPhase = tAeqFirParams.MinimumPhase
                        Params.AeqFir.LinearPhase = tAeqFirParams.LinearPhase
                        Params.AeqFir.MaxFreq = tAeqFirParams.MaxFreq
                    End If

                    ' Aeq IIR params changed
                    If tAeqIirParamsChanged Then
                        AeqIirParamsChanged = True
                        tAeqIirParamsChanged = False
                        ' Fs takes effect at the next Aeq_Update, through the table choice and
                        ' tdIirBellFiltering.
                        Params.AeqIir.Fs = tAeqIirParams.Fs
                        Params.AeqIir.NrFilters = tAeqIirParams.NrFilters
                        Params.AeqIir.MaxFilterGaindB = tAeqIirParams.MaxFilterGaindB
                        Params.AeqIir.MinFilterGaindB = tAeqIirParams.MinFilterGaindB
                    End If
                End SyncLock

                ' handle requests
                If RecChanged Then

                    ' recording changed. Update everything
                    Ir_Update()
                    ' A check after each stage abandons the pass as soon as a setter stages
                    ' something. Continue Do goes back to the lock, takes the new values and
                    ' starts the cascades again, and the flags still set make the new pass redo
                    ' the interrupted stages.
                    If BgThreadRestartRequest Then Continue Do
                    IrCut_Update()
                    If BgThreadRestartRequest Then Continue Do
                    IrCutSmooth_Update(True, True, True)
                    If BgThreadRestartRequest Then Continue Do
                    Target_Update(True)
                    If BgThreadRestartRequest Then Continue Do
                    PostEq_Update()
                    If BgThreadRestartRequest Then Continue Do
                    TargetPostEq_Update()
                    If BgThreadRestartRequest Then Continue Do
                    AeqCorr_Update()
                    If BgThreadRestartRequest Then Continue Do
                    Aeq_Update()
                    If BgThreadRestartRequest Then Continue Do
                    ' Raised on BgThread once all the data of this pass are consistent.
                    RaiseEvent DataAvailable()

                    ' clear request history
                    RecChanged = False
                    ' A full rebuild covers every other request, so all flags are cleared. A
                    ' request staged after the last check is not lost, because its t-flags are
                    ' copied at the next lock, after this clearing.
                    IrCutWinParamsChanged = False
                    AeqModeChanged = False
                    AeqTypeChanged = False
                    MagnSmoothingParamsChanged = False
                    PhaseSmoothingParamsChanged = False
                    TargetParamsChanged = False
                    PostEqParamsChanged = False
                    AeqMaxBoostdBChanged = False
                    AeqMagnCorrParamsChanged = False
                    AeqPhaseCorrParamsChanged = False
                    AeqFirParamsChanged = False
                    AeqIirParamsChanged = False
                End If

                ' A new window or mode changes the cut IR, so every stage from IrCut_Update onward
                ' reruns while the IR stays as it is.
                If IrCutWinParamsChanged Or AeqModeChanged Then

                    ' ir window params or aeq mode changed. Update everything but Ir
                    IrCut_Update()
                    If BgThreadRestartRequest Then Continue Do
                    IrCutSmooth_Update(True, True, True)
                    If BgThreadRestartRequest Then Continue Do
                    Target_Update(True)
                    If BgThreadRestartRequest Then Continue Do
                    PostEq_Update()
                    If BgThreadRestartRequest Then Continue Do
                    TargetPostEq_Update()
                    If BgThreadRestartRequest Then Continue Do
                    AeqCorr_Update()
                    If BgThreadRestartRequest Then Continue Do
                    Aeq_Update()
                    If BgThreadRestartRequest Then Continue Do
                    RaiseEvent DataAvailable()

                    ' clear requests history
                    IrCutWinParamsChanged = False
                    AeqModeChanged = False
                    AeqTypeChanged = False
                    MagnSmoothingParamsChanged = False
                    PhaseSmoothingParamsChanged = False
                    TargetParamsChanged = False
                    PostEqParamsChanged = False
                    AeqMaxBoostdBChanged = False
                    AeqMagnCorrParamsChanged = False
                    AeqPhaseCorrParamsChanged = False
                    AeqFirParamsChanged = False
                    AeqIirParamsChanged = False
                End If

                ' smooth settings changed
                If MagnSmoothingParamsChanged Or PhaseSmoothingParamsChanged Then
                    ' Only the smoothing jobs that changed rerun. The auto 1-octave curve and the
                    ' target stay, but AeqCorr_Update reruns because its automatic range follows
                    ' the smoothed limits.
                    IrCutSmooth_Update(MagnSmoothingParamsChanged, PhaseSmoothingParamsChanged, False)
                    If BgThreadRestartRequest Then Continue Do
                    AeqCorr_Update()
                    If BgThreadRestartRequest Then Continue Do
                    Aeq_Update()
                    If BgThreadRestartRequest Then Continue Do
                    RaiseEvent DataAvailable()

                    ' clear requests history
                    AeqTypeChanged = False
                    MagnSmoothingParamsChanged = False
                    PhaseSmoothingParamsChanged = False
                    AeqMaxBoostdBChanged = False
                    AeqMagnCorrParamsChanged = False
                    AeqPhaseCorrParamsChanged = False
                    AeqFirParamsChanged = False
                    AeqIirParamsChanged = False
                End If

                ' Target_Update(False) rebuilds the naked curve only if the segment table changed,
                ' then re-adds the level and bells. TargetPostEq_Update keeps the displayed sum in
                ' step before the filter is redesigned.
                If TargetParamsChanged Then

                    ' target settings changed
                    Target_Update(False)
                    If BgThreadRestartRequest Then Continue Do
                    TargetPostEq_Update()
                    If BgThreadRestartRequest Then Continue Do
                    Aeq_Update()
                    If BgThreadRestartRequest Then Continue Do
                    RaiseEvent DataAvailable()

                    ' clear request history
                    AeqTypeChanged = False
                    TargetParamsChanged = False
                    PostEqParamsChanged = False
                    AeqMaxBoostdBChanged = False
                    AeqFirParamsChanged = False
                    AeqIirParamsChanged = False
                End If

                ' Post bells change only the post curve, the displayed sum and the filter design.
                If PostEqParamsChanged Then

                    ' post settings changed
                    PostEq_Update()
                    If BgThreadRestartRequest Then Continue Do
                    TargetPostEq_Update()
                    If BgThreadRestartRequest Then Continue Do
                    Aeq_Update()
                    If BgThreadRestartRequest Then Continue Do
                    RaiseEvent DataAvailable()

                    ' clear request history
                    AeqTypeChanged = False
                    PostEqParamsChanged = False
                    AeqMaxBoostdBChanged = False
                    AeqFirParamsChanged = False
                    AeqIirParamsChanged = False
                End If

                ' Type, correction and FIR changes keep the IR, smoothing and target. The
                ' correction curves are rebuilt because their automatic low edge depends on the
                ' filter type and NrTaps.
                If AeqTypeChanged Or AeqMagnCorrParamsChanged Or AeqPhaseCorrParamsChanged Or AeqFirParamsChanged Then

                    ' FIR settings changed.
                    AeqCorr_Update()
                    If BgThreadRestartRequest Then Continue Do
                    Aeq_Update()
                    If BgThreadRestartRequest Then Continue Do
                    RaiseEvent DataAvailable()

                    ' clear history
                    AeqTypeChanged = False
                    AeqMaxBoostdBChanged = False
                    AeqMagnCorrParamsChanged = False
                    AeqPhaseCorrParamsChanged = False
                    AeqFirParamsChanged = False
                    AeqIirParamsChanged = False
                End If

                ' The boost limit and IIR settings change only the design step.
                If AeqMaxBoostdBChanged Or AeqIirParamsChanged Then

                    ' IIR settings changed
                    Aeq_Update()
                    If BgThreadRestartRequest Then Continue Do
                    RaiseEvent DataAvailable()

                    ' clear history
                    AeqMaxBoostdBChanged = False
                    AeqIirParamsChanged = False
                End If
            Loop
        Loop
    End Sub

    ' Background Updates
    Private Sub Ir_Update()

        ' compute IR buffer
        Dim FftLen As Integer = NextNumPowerOfTwo(TdRec.Length + TdInvSweep.Length - 1)
        ' FftLen covers the full linear convolution of recording and inverse sweep and is at least
        ' MIN_FFT_LEN. For example 240000 + 240000 - 1 = 479999 is rounded up to 524288, while
        ' _IrFftLen is capped at 65536, which gives 32768 bins of 0.732 Hz at 48 kHz.
        If FftLen < MIN_FFT_LEN Then FftLen = MIN_FFT_LEN

        _IrFftLen = MAX_IR_FFT_LEN
        If _IrFftLen > FftLen Then _IrFftLen = FftLen
        _IrFftLenH = _IrFftLen \ 2
        _IrFreqRes = FS / _IrFftLen
        dReDim(_IrS, _IrFftLen)
        dReDim(_IrMagn, _IrFftLenH + 1)
        dReDim(_IrMagndB, _IrFftLenH + 1)
        dReDim(_IrPhase, _IrFftLenH + 1)
        ' Receives both the convolution length and the kept length. Its outputs are sized
        ' _IrFftLen for the unshifted IR and _IrFftLenH + 1 for the magnitude, dB and phase.
        fdComputeIr(TdRec, TdRec.Length, TdInvSweep, TdInvSweep.Length, FftLen, 1000, 2000, _IrS, _IrMagn, _IrMagndB, _IrPhase, _IrFftLen, FS)
        dReDim(_Ir, _IrFftLen)
        ' _Ir is the shifted copy that IrCut_Update reads, with time zero at index _IrFftLenH,
        ' matching _IrTime below.
        FFTShift(_IrS, _Ir, _IrFftLen)
        dReDim(_IrdB, _IrFftLen)
        LinTodB(_Ir, _IrdB, _IrFftLen)
        _IrMixingTimeMs = 0
        ' SetIrCutWin clamps the window to _IrLatency and _IrTime under BgLock, so both are
        ' replaced under it and a setter sees either the last IR or this one, whole.
        SyncLock BgLock
            _IrLatency = FindPeakIdx(_IrS, _IrFftLenH)

            ' compute time buffer
            dReDim(_IrTime, _IrFftLen)
            Dim TimeRes As Double = 1.0 / FS
            For Idx As Integer = 0 To _IrFftLen - 1
                ' Times run from -_IrFftLenH/FS to (_IrFftLenH - 1)/FS. With 65536 points at 48
                ' kHz that is about -0.683 s to +0.683 s.
                _IrTime(Idx) = (Idx - _IrFftLenH) * TimeRes
            Next
        End SyncLock

        ' compute frequency buffer
        _IrFreq = GetFreqBuffer(_IrFftLen)
        ' These may be the shared cached grids, so nothing may write into _IrFreq or _IrFreqLog.
        _IrFreqLog = GetFreqLogBuffer(_IrFftLen)

        ' compute unwrapped phase buffer
        dReDim(_IrUnwrappedPhase, _IrFftLenH + 1)
        ' The phase is unwrapped before the group delay, because fdGroupDelayMs differentiates the
        ' unwrapped phase.
        fdUnwrapPhase(_IrPhase, _IrUnwrappedPhase, _IrFftLenH + 1)

        ' compute group delay in ms buffer
        dReDim(_IrGroupDelayMs, _IrFftLenH + 1)
        ' The group delay is computed over the same _IrFftLenH + 1 linear bins as the phase.
        fdGroupDelayMs(_IrFreq, _IrUnwrappedPhase, _IrGroupDelayMs, _IrFftLenH + 1)

        ' update flag
        _IrChanged = True
    End Sub
    ''' <summary>
    ''' Cuts a window around the IR peak out of _Ir, tapers it, and rotates it so the peak sits at
    ''' index 0. It then derives magnitude, phase and group delay on linear bins, plus their
    ''' extended-grid versions. Every later stage reads these and _IrCutFftLen.
    ''' </summary>
    Private Sub IrCut_Update()

        ' get number of samples in the left and right side of the window
        Dim LeftTimeLen As Integer
        Dim RightTimeLen As Integer

        ' Auto windows read the Auto start, end and taper fields of Params.IrCutWin; manual
        ' windows read the values clamped by SetIrCutWin.
        If Params.AeqMode = AEQ_MODE_ROOM Then
            If Params.IrCutWin.AutoEnable Then
                ' Lengths count samples from the peak. With the peak at 480, a start of 0.008 s
                ' gives 480 - 384 = 96 samples on the left, and an end of 0.5 s gives 24000 - 480
                ' = 23520 on the right. The Double result is rounded to an Integer on assignment.
                LeftTimeLen = _IrLatency - Params.IrCutWin.RoomAutoStart * FS
                RightTimeLen = Params.IrCutWin.RoomAutoEnd * FS - _IrLatency
            Else
                LeftTimeLen = _IrLatency - Params.IrCutWin.RoomStart * FS
                RightTimeLen = Params.IrCutWin.RoomEnd * FS - _IrLatency
            End If
        Else
            If Params.IrCutWin.AutoEnable Then
                LeftTimeLen = _IrLatency - Params.IrCutWin.SpeakerAutoStart * FS
                RightTimeLen = Params.IrCutWin.SpeakerAutoEnd * FS - _IrLatency
            Else
                LeftTimeLen = _IrLatency - Params.IrCutWin.SpeakerStart * FS
                RightTimeLen = Params.IrCutWin.SpeakerEnd * FS - _IrLatency
            End If
        End If
        ' These caps keep the copy inside _Ir. The first index read, _IrFftLenH + _IrLatency -
        ' LeftTimeLen, stays at 0 or above, and the last, _IrFftLenH + _IrLatency + RightTimeLen,
        ' stays at _IrFftLen - 1 or below.
        If LeftTimeLen > _IrFftLenH + _IrLatency Then LeftTimeLen = _IrFftLenH + _IrLatency
        If RightTimeLen >= _IrFftLenH - _IrLatency Then RightTimeLen = _IrFftLenH - _IrLatency - 1
        ' SetIrCutWin checked the window against the IR of its time. A new IR whose peak lies
        ' outside the window cuts from or to the peak.
        If LeftTimeLen < 0 Then LeftTimeLen = 0
        If RightTimeLen < 0 Then RightTimeLen = 0

        ' get fft len
        _IrCutTimeLen = LeftTimeLen + RightTimeLen + 1
        ' Example: 96 + 23520 + 1 = 23617 samples, plus 3960 of padding, is 27577, so the FFT is
        ' 32768 points with 1.465 Hz bins at 48 kHz.
        _IrCutFftLen = NextNumPowerOfTwo(_IrCutTimeLen + IR_CUT_MIN_PAD_LEN)
        If _IrCutFftLen < MIN_FFT_LEN Then _IrCutFftLen = MIN_FFT_LEN
        _IrCutFftLenH = _IrCutFftLen \ 2
        _IrCutFreqRes = FS / _IrCutFftLen

        ' resize IR Cut buffers
        dReDim(_IrCutTime, _IrCutTimeLen)
        dReDim(_IrCut, _IrCutTimeLen)
        Dim TimeRes As Double = 1.0 / FS
        For Idx As Integer = 0 To _IrCutTimeLen - 1

            ' cut
            _IrCutTime(Idx) = (Idx + _IrLatency - LeftTimeLen) * TimeRes
            ' Sample Idx of the cut is sample Idx - LeftTimeLen relative to the peak, with the
            ' peak at index LeftTimeLen.
            _IrCut(Idx) = _Ir(Idx + _IrFftLenH + _IrLatency - LeftTimeLen)
        Next

        ' windowing IR Cut
        If Params.IrCutWin.AutoEnable Then
            ' The percentage becomes a fraction, so 50 gives 0.5. The side lengths are passed
            ' along with the buffer.
            TukeyWin(_IrCut, LeftTimeLen, RightTimeLen, Params.IrCutWin.AutoTaper * 0.01)
        Else
            TukeyWin(_IrCut, LeftTimeLen, RightTimeLen, Params.IrCutWin.Taper * 0.01)
        End If

        ' convert to dB
        dReDim(_IrCutdB, _IrCutTimeLen)
        LinTodB(_IrCut, _IrCutdB, _IrCutTimeLen)

        ' center IrCut (on the left side)
        ReDim _IrCutS(_IrCutFftLen - 1)
        ' The peak and right side go to the start of the buffer, the left side wraps around to its
        ' end, and the middle stays zero, so the phase is measured relative to the peak. ReDim
        ' gives a fresh zeroed array, which the gap relies on. A left side of 96 in a 32768-point
        ' buffer fills indexes 32672 to 32767.
        For Idx As Integer = 0 To RightTimeLen
            _IrCutS(Idx) = _IrCut(Idx + LeftTimeLen)
        Next
        For Idx As Integer = 0 To LeftTimeLen - 1
            _IrCutS(Idx + _IrCutFftLen - LeftTimeLen) = _IrCut(Idx)
        Next

        ' resize Fd buffer
        dReDim(_IrCutFd, 2 * _IrCutFftLen)

        ' compute K=FftLen rFFT spectrum
        rFFT(_IrCutS, _IrCutFftLen, _IrCutFd, _IrCutFftLen, True)

        ' alloc. freq. and freq. log. buffers
        _IrCutFreq = GetFreqBuffer(_IrCutFftLen)
        ' These are shared cached grids for the 16384, 32768 and 65536 sizes, so they must only be
        ' read.
        _IrCutFreqLog = GetFreqLogBuffer(_IrCutFftLen)

        ' alloc. ext freq. and ext freq. log. buffers
        _IrCutExtFreq = GetExtFreqBuffer(_IrCutFftLen)
        _IrCutExtFreqLog = GetExtFreqLogBuffer(_IrCutFftLen)
        ' At 48 kHz, 16384 points give 8602 extended points and 32768 give 16521. From 65536 up
        ' the extended grid is the linear one.
        _IrCutExtFreqLen = _IrCutExtFreq.Length

        ' resize buffers
        dReDim(_IrCutMagn, _IrCutFftLenH + 1)
        dReDim(_IrCutMagndB, _IrCutFftLenH + 1)
        dReDim(_IrCutExtMagndB, _IrCutExtFreqLen)
        dReDim(_IrCutPhase, _IrCutFftLenH + 1)
        dReDim(_IrCutUnwrappedPhase, _IrCutFftLenH + 1)
        dReDim(_IrCutExtUnwrappedPhase, _IrCutExtFreqLen)
        dReDim(_IrCutGroupDelayMs, _IrCutFftLenH + 1)
        dReDim(_IrCutExtGroupDelayMs, _IrCutExtFreqLen)

        ' compute Magn. and Magn. dB buffers
        fdMagn(_IrCutFd, _IrCutMagn, _IrCutFftLenH + 1)
        ' The dB curve is taken from the linear magnitude on the same bins.
        fdMagnToMagndB(_IrCutMagn, _IrCutMagndB, _IrCutFftLenH + 1)

        ' compute phase and unwrapped phase buffers
        fdPhase(_IrCutFd, _IrCutPhase, _IrCutFftLenH + 1)
        ' Phase comes from the complex spectrum and is unwrapped along the linear bins before any
        ' resampling.
        fdUnwrapPhase(_IrCutPhase, _IrCutUnwrappedPhase, _IrCutFftLenH + 1)

        ' compute grp delay buffers
        fdGroupDelayMs(_IrCutFreq, _IrCutUnwrappedPhase, _IrCutGroupDelayMs, _IrCutFftLenH + 1)

        ' up-sample buffers to ext freq domain
        ExtFreqFastUpSample(_IrCutMagndB, _IrCutExtMagndB, _IrCutFftLen)
        ' Unwrapped phase, not wrapped phase, is interpolated, so no point lands between a +pi and
        ' -pi pair.
        ExtFreqFastUpSample(_IrCutUnwrappedPhase, _IrCutExtUnwrappedPhase, _IrCutFftLen)
        ExtFreqFastUpSample(_IrCutGroupDelayMs, _IrCutExtGroupDelayMs, _IrCutFftLen)

        ' update flag
        _IrCutChanged = True
    End Sub
    ''' <summary>
    ''' Runs up to three independent smoothing jobs in parallel: job 0 the magnitude passes, job 1
    ''' the phase passes, and job 2 a fixed 1-octave magnitude curve for the auto target. Each job
    ''' writes only its own fields. _IrCutSmoothChanged is set even when no job ran.
    ''' </summary>
    Private Sub IrCutSmooth_Update(IsMagnUpdateNeeded As Boolean,
                                   IsPhaseUpdateNeeded As Boolean,
                                   IsAutoUpdateNeeded As Boolean)

        ' vars
        Dim IsUpdateNeeded() As Boolean = {IsMagnUpdateNeeded, IsPhaseUpdateNeeded, IsAutoUpdateNeeded}
        ' Parallel.For returns only after every selected job is done, so the flag below never
        ' precedes the data.
        Parallel.For(0, 3, Sub(Idx As Integer)
                               If IsUpdateNeeded(Idx) Then IrCutSmooth_ParallelUpdate(Idx)
                           End Sub)

        ' Flag new data available and signal data availability
        _IrCutSmoothChanged = True
    End Sub
    ''' <summary>
    ''' Idx is the job number given by IrCutSmooth_Update. All three jobs read _IrCutFftLen and the
    ''' IrCut spectra, which stay fixed while they run.
    ''' </summary>
    Private Sub IrCutSmooth_ParallelUpdate(Idx As Integer)

        ' smooth and up-sample
        If Idx = 0 Then

            ' smooth and up-sample IrCut magn
            dReDim(_IrCutSmoothMagn, _IrCutFftLenH + 1)
            dReDim(_IrCutSmoothMagndB, _IrCutFftLenH + 1)
            dReDim(_IrCutSmoothExtMagndB, _IrCutExtFreqLen)
            ' The first pass smooths the raw magnitude into _IrCutSmoothMagn. Later passes
            ' re-smooth that result in place, each with its own octave factor and band.
            fdFastHannSmoothing(_IrCutMagn, _IrCutSmoothMagn, Params.MagnSmoothing.OctFactor(0),
                                   False, Params.MagnSmoothing.FreqL(0), Params.MagnSmoothing.FreqH(0), FS, _IrCutFftLen)
            For Idx0 As Integer = 1 To Params.MagnSmoothing.OctFactor.Length - 1
                fdFastHannSmoothing(_IrCutSmoothMagn, _IrCutSmoothMagn, Params.MagnSmoothing.OctFactor(Idx0),
                                       False, Params.MagnSmoothing.FreqL(Idx0), Params.MagnSmoothing.FreqH(Idx0), FS, _IrCutFftLen)
            Next
            fdMagnToMagndB(_IrCutSmoothMagn, _IrCutSmoothMagndB, _IrCutFftLenH + 1)
            ExtFreqFastUpSample(_IrCutSmoothMagndB, _IrCutSmoothExtMagndB, _IrCutFftLen)

            ' get ext. smooth limits
            For Idx2 As Integer = 0 To _IrCutExtFreqLen - 1
                ' The first extended point at or above 0 dB sets FreqL, and the last one sets
                ' FreqH. If no point reaches 0 dB, the previous limits stay. For example, a curve
                ' first at 0 dB at 32 Hz and last at 21 kHz gives 32 Hz and the 20 kHz cap.
                If _IrCutSmoothExtMagndB(Idx2) >= 0 Then
                    _IrCutSmoothFreqL = _IrCutExtFreq(Idx2)
                    Exit For
                End If
            Next
            ' The floor and cap keep the automatic correction range within 20 Hz to 20 kHz, even
            ' when the smoothed curve stays at 0 dB or above across the whole band.
            If _IrCutSmoothFreqL < 20 Then _IrCutSmoothFreqL = 20
            For Idx2 As Integer = _IrCutExtFreqLen - 1 To 0 Step -1
                If _IrCutSmoothExtMagndB(Idx2) >= 0 Then
                    _IrCutSmoothFreqH = _IrCutExtFreq(Idx2)
                    Exit For
                End If
            Next
            If _IrCutSmoothFreqH > 20000 Then _IrCutSmoothFreqH = 20000

        ElseIf Idx = 1 Then

            ' smooth and up-sample IrCut phase
            dReDim(_IrCutSmoothUnwrappedPhase, _IrCutFftLenH + 1)
            dReDim(_IrCutSmoothExtUnwrappedPhase, _IrCutExtFreqLen)
            dReDim(_IrCutSmoothPhase, _IrCutFftLenH + 1)
            dReDim(_IrCutSmoothGroupDelayMs, _IrCutFftLenH + 1)
            dReDim(_IrCutSmoothExtGroupDelayMs, _IrCutExtFreqLen)

            ' unwrapped phase smoothing
            fdFastHannSmoothing(_IrCutUnwrappedPhase, _IrCutSmoothUnwrappedPhase, Params.PhaseSmoothing.OctFactor(0),
                                   False, Params.PhaseSmoothing.FreqL(0), Params.PhaseSmoothing.FreqH(0), FS, _IrCutFftLen)
            ' Later passes refine the same buffer in place, in list order. The wrapped phase and
            ' the group delay are recomputed from the smoothed result.
            For Idx0 As Integer = 1 To Params.PhaseSmoothing.OctFactor.Length - 1
                fdFastHannSmoothing(_IrCutSmoothUnwrappedPhase, _IrCutSmoothUnwrappedPhase, Params.PhaseSmoothing.OctFactor(Idx0),
                                       False, Params.PhaseSmoothing.FreqL(Idx0), Params.PhaseSmoothing.FreqH(Idx0), FS, _IrCutFftLen)
            Next

            ' compute smooth phase
            fdWrapPhase(_IrCutSmoothUnwrappedPhase, _IrCutSmoothPhase, _IrCutFftLenH + 1)

            ' compute smooth grp delay (from smooth unwrapped phase)
            fdGroupDelayMs(_IrCutFreq, _IrCutSmoothUnwrappedPhase, _IrCutSmoothGroupDelayMs, _IrCutFftLenH + 1)

            ' up sample smooth unwrapped phase and smooth group delay
            ExtFreqFastUpSample(_IrCutSmoothUnwrappedPhase, _IrCutSmoothExtUnwrappedPhase, _IrCutFftLen)
            ' Both curves are upsampled after the linear-bin group delay is computed, so they
            ' share one interpolation.
            ExtFreqFastUpSample(_IrCutSmoothGroupDelayMs, _IrCutSmoothExtGroupDelayMs, _IrCutFftLen)

        Else

            ' extra smooth 1 oct
            dReDim(_IrCutSmoothAutoMagn, _IrCutFftLenH + 1)
            dReDim(_IrCutSmoothAutoMagndB, _IrCutFftLenH + 1)
            dReDim(_IrCutSmoothAutoExtMagndB, _IrCutExtFreqLen)
            ' Smoothing with a fixed factor of 1.0 over the whole band, independent of the user's
            ' smoothing list. Target_Update copies its extended dB curve when the target type is
            ' auto.
            fdFastHannSmoothing(_IrCutMagn, _IrCutSmoothAutoMagn, 1.0, True, 0, 0, FS, _IrCutFftLen)
            fdMagnToMagndB(_IrCutSmoothAutoMagn, _IrCutSmoothAutoMagndB, _IrCutFftLenH + 1)
            ExtFreqFastUpSample(_IrCutSmoothAutoMagndB, _IrCutSmoothAutoExtMagndB, _IrCutFftLen)

        End If
    End Sub
    ''' <summary>
    ''' Rebuilds _TargetMagndB on the extended grid as naked curve + Level + every bell with
    ''' non-zero gain. ForceUpdate rebuilds the naked part even when the table is unchanged; BgTask
    ''' passes True whenever the cut IR, and therefore the auto curve, may have changed.
    ''' </summary>
    Private Sub Target_Update(ForceUpdate As Boolean)

        ' get peqs
        Dim Peq() As PeqParams = Params.Target.Peq

        ' check for freq. buffer resolution change
        If _TargetMagndB.Length <> _IrCutExtFreqLen Then

            ' resize target magn. buffer
            dReDim(_TargetMagndB, _IrCutExtFreqLen)
            ' A new grid length makes every stored bell curve and the naked curve stale, so all of
            ' them are flagged for recomputation.
            dReDim(_TargetNakedMagndB, _IrCutExtFreqLen)

            ' resize all db headers and force re-compute
            For Idx As Integer = 0 To Peq.Length - 1
                dReDim(Peq(Idx).MagndB, _IrCutExtFreqLen)
                Peq(Idx).IsChanged = True
            Next
            Params.Target.IsTableChanged = True
        End If

        ' update naked target.
        If Params.Target.IsTableChanged Or ForceUpdate Then

            ' if auto target then..
            If Params.Target.Type = AEQ_TARGET_TYPE_AUTO Then
                ' The auto target starts from the 1-octave smoothed measurement, which must
                ' already exist for the current grid. IrCutSmooth_Update therefore runs earlier in
                ' every cascade that forces the update.
                System.Buffer.BlockCopy(_IrCutSmoothAutoExtMagndB, 0, _TargetNakedMagndB, 0, 8 * _IrCutExtFreqLen)
            Else
                For Idx As Integer = 0 To _IrCutExtFreqLen - 1
                    _TargetNakedMagndB(Idx) = 0
                Next
            End If

            ' "smart" segmented_target computation only if start freq. >= 0Hz
            If Params.Target.StartFreq(0) >= 0 Then
                ' compute segmented target and add to auto target
                fdSegmentedTarget(Params.Target.StartFreq, Params.Target.StopFreq, Params.Target.Slope,
                                  Params.Target.Slope.Length, _IrCutExtFreq, _TargetNakedMagndB, _IrCutExtFreqLen)
            End If

            ' update naked version flag
            Params.Target.IsTableChanged = False
        End If

        ' update peq dB buffers
        For Idx0 As Integer = 0 To Peq.Length - 1

            ' update db buffer if changed
            If Peq(Idx0).IsChanged Then
                ' A bell with zero gain is skipped, keeping its old curve, but its flag is still
                ' cleared. The sum below skips it too, so a bell set back to a non-zero gain must
                ' come flagged again.
                If Peq(Idx0).Gain <> 0 Then
                    dReDim(Peq(Idx0).MagndB, _IrCutExtFreqLen)
                    fdBellMagndB(Peq(Idx0).Freq, Peq(Idx0).Gain, Peq(Idx0).Q, _IrCutExtFreq, Peq(Idx0).MagndB, _IrCutExtFreqLen)
                End If
                Peq(Idx0).IsChanged = False
            End If
        Next

        ' update final target magn. with naked target
        For Idx0 As Integer = 0 To _IrCutExtFreqLen - 1
            ' Example: Level -3, a naked curve of 0 dB everywhere and one active bell give -3 dB
            ' plus that bell's curve.
            _TargetMagndB(Idx0) = _TargetNakedMagndB(Idx0) + Params.Target.Level
        Next

        ' update final target magn. with peq(s)
        For Idx1 As Integer = 0 To Peq.Length - 1

            ' add peqs magn. to target magn. only if active
            If Peq(Idx1).Gain <> 0 Then
                For Idx2 As Integer = 0 To _IrCutExtFreqLen - 1
                    _TargetMagndB(Idx2) += Peq(Idx1).MagndB(Idx2)
                Next
            End If
        Next

        ' Flag new data available and signal data availability
        _TargetChanged = True
    End Sub
    ''' <summary>
    ''' Uses the same per-bell caching as Target_Update, on Params.PostEq. The result is the sum of
    ''' the active bell curves, starting from 0 dB, with no level and no naked part.
    ''' </summary>
    Private Sub PostEq_Update()

        ' get peqs
        Dim Peq() As PeqParams = Params.PostEq.Peq

        ' check for freq. buffer resolution change
        If _PostEqMagndB.Length <> _IrCutExtFreqLen Then

            ' resize target magn. buffer
            dReDim(_PostEqMagndB, _IrCutExtFreqLen)

            ' resize all db headers and force re-compute
            For Idx As Integer = 0 To Peq.Length - 1
                ' A new grid length forces every post bell curve to be recomputed at the new
                ' length.
                dReDim(Peq(Idx).MagndB, _IrCutExtFreqLen)
                Peq(Idx).IsChanged = True
            Next
        End If

        ' update peq dB buffers
        For Idx0 As Integer = 0 To Peq.Length - 1

            ' update db buffer if changed
            If Peq(Idx0).IsChanged Then
                If Peq(Idx0).Gain <> 0 Then
                    dReDim(Peq(Idx0).MagndB, _IrCutExtFreqLen)
                    fdBellMagndB(Peq(Idx0).Freq, Peq(Idx0).Gain, Peq(Idx0).Q, _IrCutExtFreq, Peq(Idx0).MagndB, _IrCutExtFreqLen)
                End If
                Peq(Idx0).IsChanged = False
            End If
        Next

        ' init post frequency response
        For Idx0 As Integer = 0 To _IrCutExtFreqLen - 1
            ' The curve is reset on every call, so only bells active now contribute.
            _PostEqMagndB(Idx0) = 0
        Next

        ' add active peqs
        For Idx1 As Integer = 0 To Peq.Length - 1

            ' add peqs magn. to target magn. only if active
            If Peq(Idx1).Gain <> 0 Then
                For Idx2 As Integer = 0 To _IrCutExtFreqLen - 1
                    _PostEqMagndB(Idx2) += Peq(Idx1).MagndB(Idx2)
                Next
            End If
        Next

        ' Flag new data available and signal data availability
        _PostEqChanged = True
    End Sub
    ''' <summary>
    ''' Display sum only. Aeq_Update reads the target and post curves separately.
    ''' </summary>
    Private Sub TargetPostEq_Update()

        ' alloc. result
        dReDim(_TargetPostEqMagndB, _IrCutExtFreqLen)

        ' add target with post
        For Idx As Integer = 0 To _IrCutExtFreqLen - 1
            _TargetPostEqMagndB(Idx) = _TargetMagndB(Idx) + _PostEqMagndB(Idx)
        Next

        ' Flag new data available and signal data availability
        _TargetPostEqChanged = True
    End Sub
    ''' <summary>
    ''' The magnitude curve (step 0) and the phase curve (step 1) are built in parallel into
    ''' separate fields. Both changed flags are set even when phase correction is disabled and its
    ''' curve left as it was.
    ''' </summary>
    Private Sub AeqCorr_Update()

        ' update corr curves
        Parallel.For(0, 2, AddressOf Me.AeqCorr_ParallelUpdate)

        ' set flags
        _AeqMagnCorrChanged = True
        _AeqPhaseCorrChanged = True
    End Sub
    ''' <summary>
    ''' Turns the smoothed measurement and the target into a filter. fdMagnInvWithTarget gives the
    ''' desired correction on the extended grid, and the IIR, FIR or combined branch designs it and
    ''' fills _Aeq and its magnitude and phase. Four parallel jobs then derive the curves, and the
    ''' combined time response is synthesized last.
    ''' </summary>
    Private Sub Aeq_Update()

        ' vars.
        Dim TimeRes As Double = 1.0 / FS

        ' alloc. buffers
        dReDim(_AeqMagndB, _IrCutExtFreqLen)
        dReDim(_AeqTargetMagndB, _IrCutExtFreqLen)
        dReDim(_AeqUnwrappedPhase, _IrCutExtFreqLen)

        ' alloc. downsampled variables
        dReDim(_AeqDsUnwrappedPhase, _IrCutFftLenH + 1)

        ' find aeq magn. and desired target for each freq.
        fdMagnInvWithTarget(_IrCutSmoothExtMagndB, _TargetMagndB, _PostEqMagndB, 0.002, Params.AeqMaxBoostdB,
                            _AeqMagnCorrPerc, _AeqTargetMagndB, _IrCutExtFreqLen)

        ' get current eq type
        If Params.AeqType = AEQ_TYPE_IIR Then

            ' IIR only: all three partitions may use frequencies up to FS/2 and Q index 59.
            ' AeqIir_Update also overwrites _AeqTargetMagndB with what the bells leave
            ' uncorrected.
            AeqIir_Update(_IrCutExtFreq, _AeqTargetMagndB,
                                Params.AeqIir, 0.5 * FS, 0.5 * FS, 0.5 * FS, {59, 59, 59}, _IrCutFftLen,
                                _AeqMagndB, _AeqDsUnwrappedPhase, _AeqUnwrappedPhase)

            ' estimate latency as zero.
            _AeqTimeLen = IR_CUT_MIN_PAD_LEN
            ' The time response is an impulse of IR_CUT_MIN_PAD_LEN samples (3960) passed through
            ' the fitted bells at Params.AeqIir.Fs, so it is cut off at that length.
            dReDim(_Aeq, _AeqTimeLen)
            _Aeq(0) = 1
            For Idx As Integer = 1 To _AeqTimeLen - 1
                _Aeq(Idx) = 0
            Next

            ' compute Aeq from BellIIR variables.
            tdIirBellFiltering(_AeqIirFreq, _AeqIirGain, _AeqIirQ, Params.AeqIir.NrFilters, _Aeq, _AeqTimeLen, Params.AeqIir.Fs)

        ElseIf Params.AeqType = AEQ_TYPE_FIR Then

            ' alloc. downsampled variables
            dReDim(_AeqFirTargetMagndB, _IrCutFftLenH + 1)
            ' The FIR is designed on linear bins. Downsampling keeps the extended points that
            ' coincide with them.
            ExtFreqFastDownSample(_AeqTargetMagndB, _AeqFirTargetMagndB, _IrCutFftLen)
            dReDim(_AeqFirTargetUnwrappedPhase, _IrCutFftLenH + 1)

            ' get fir target phase
            If Params.AeqPhaseCorr.Enable Then

                ' alloc.
                Dim DsSmoothUnwrappedPhase0() As Double
                ReDim DsSmoothUnwrappedPhase0(_IrCutFftLenH)
                ' A coarser rectangular smoothing of the smoothed phase is passed to fdPhaseInv
                ' together with the finer curve.
                fdFastRectSmoothing(_IrCutSmoothUnwrappedPhase, DsSmoothUnwrappedPhase0, 0.5, True, 0, 0, FS, _IrCutFftLen)

                ' get cut freq for ac angle
                Dim CutFreq As Double = Params.AeqPhaseCorr.CorrFreqH.Freq
                ' The upper correction limit is the user's high point, or the automatic one when
                ' AutoRangeEnable is set.
                If Params.AeqPhaseCorr.AutoRangeEnable Then
                    CutFreq = Params.AeqPhaseCorr.AutoCorrFreqH.Freq
                End If

                ' inverse target pphase
                fdPhaseInv(_IrCutFreq, _IrCutSmoothUnwrappedPhase, DsSmoothUnwrappedPhase0, _AeqDsPhaseCorrPerc,
                        CutFreq, Params.AeqFir.MaxFreq, _AeqFirTargetUnwrappedPhase, _IrCutFftLenH + 1)
            Else

                ' reset ac angle
                For Idx As Integer = 0 To _IrCutFftLenH
                    ' With phase correction off the FIR aims at zero phase, and AeqFir_Update may
                    ' then choose a linear or minimum phase cut.
                    _AeqFirTargetUnwrappedPhase(Idx) = 0
                Next
            End If

            ' compute Aeq from FIR variables.
            AeqFir_Update(_AeqFirTargetMagndB, _AeqFirTargetUnwrappedPhase, Params.AeqFir, _IrCutFftLen,
                                  _AeqFirCoef, _AeqMagndB, _AeqDsUnwrappedPhase, _AeqUnwrappedPhase)
            ' _Aeq holds exactly the NrTaps coefficients, and its latency is the FIR latency that
            ' AeqFir_Update set.
            _AeqTimeLen = Params.AeqFir.NrTaps
            dReDim(_Aeq, _AeqTimeLen)
            System.Buffer.BlockCopy(_AeqFirCoef, 0, _Aeq, 0, 8 * _AeqTimeLen)

        Else

            ' alloc. buffers
            dReDim(_AeqIirMagndB, _IrCutExtFreqLen)
            dReDim(_AeqIirDsUnwrappedPhase, _IrCutFftLenH + 1)
            dReDim(_AeqIirUnwrappedPhase, _IrCutExtFreqLen)

            ' get fs/(num.taps) of fir filter
            Dim FsNtaps As Double = 512000.0 / Params.AeqFir.NrTaps

            ' get iir settings
            Dim MaxQIdx() As Integer = {59, 59, 52}
            ' Example: 4096 taps give FsNtaps 125, so the three IIR partitions stop at 31.25, 62.5
            ' and 125 Hz and the FIR covers the rest. Enabling phase correction lowers the Q limit
            ' of the third partition from 52 to 47.
            If Params.AeqPhaseCorr.Enable Then MaxQIdx(2) = 47

            ' compute Aeq from IIR variables.
            AeqIir_Update(_IrCutExtFreq, _AeqTargetMagndB,
                                Params.AeqIir, FsNtaps * 0.25, FsNtaps * 0.5, FsNtaps, MaxQIdx, _IrCutFftLen,
                                _AeqIirMagndB, _AeqIirDsUnwrappedPhase, _AeqIirUnwrappedPhase)

            ' compute gradual FIR part (vs IIR part).
            dReDim(_AeqFirTargetMagndB, _IrCutFftLenH + 1)
            ' _AeqTargetMagndB now holds only what the bells left, so the FIR is designed on that
            ' remainder.
            ExtFreqFastDownSample(_AeqTargetMagndB, _AeqFirTargetMagndB, _IrCutFftLen)

            ' alloc. fir variables
            dReDim(_AeqFirTargetUnwrappedPhase, _IrCutFftLenH + 1)

            ' get fir target phase
            If Params.AeqPhaseCorr.Enable Then

                ' alloc.
                Dim IirPlusSmoothUnwrappedPhase() As Double = _AeqDsUnwrappedPhase
                Dim DsSmoothUnwrappedPhase0() As Double
                ReDim DsSmoothUnwrappedPhase0(_IrCutFftLenH)

                ' compute iir plus smooth
                For Idx As Integer = 0 To _IrCutFftLenH
                    ' IirPlusSmoothUnwrappedPhase is the same array as _AeqDsUnwrappedPhase, not a
                    ' copy. It holds IIR phase plus smoothed measured phase, the phase the FIR
                    ' must invert, and is overwritten with the combined filter phase further down.
                    IirPlusSmoothUnwrappedPhase(Idx) = _AeqIirDsUnwrappedPhase(Idx) + _IrCutSmoothUnwrappedPhase(Idx)
                Next

                ' smooth phase response again (fast) in an 2ond. stage
                fdFastRectSmoothing(IirPlusSmoothUnwrappedPhase, DsSmoothUnwrappedPhase0, 0.5, True, 0, 0, FS, _IrCutFftLen)

                ' get cut freq for ac angle
                Dim CutFreq As Double = Params.AeqPhaseCorr.CorrFreqH.Freq
                If Params.AeqPhaseCorr.AutoRangeEnable Then
                    CutFreq = Params.AeqPhaseCorr.AutoCorrFreqH.Freq
                End If

                ' get fir target phase
                fdPhaseInv(_IrCutFreq, IirPlusSmoothUnwrappedPhase, DsSmoothUnwrappedPhase0, _AeqDsPhaseCorrPerc,
                        CutFreq, Params.AeqFir.MaxFreq, _AeqFirTargetUnwrappedPhase, _IrCutFftLenH + 1)
            Else

                ' reset ac angle
                For Idx As Integer = 0 To _IrCutFftLenH
                    _AeqFirTargetUnwrappedPhase(Idx) = 0
                Next
            End If

            ' alloc. fir variables
            dReDim(_AeqFirMagndB, _IrCutExtFreqLen)
            dReDim(_AeqFirDsUnwrappedPhase, _IrCutFftLenH + 1)
            dReDim(_AeqFirUnwrappedPhase, _IrCutExtFreqLen)

            ' compute Aeq from FIR variables.
            AeqFir_Update(_AeqFirTargetMagndB, _AeqFirTargetUnwrappedPhase, Params.AeqFir, _IrCutFftLen,
                                  _AeqFirCoef, _AeqFirMagndB, _AeqFirDsUnwrappedPhase, _AeqFirUnwrappedPhase)

            ' compute total aeq as the sum of FIR and IIR parts.
            For Idx As Integer = 0 To _IrCutExtFreqLen - 1
                ' Cascaded filters add in dB and in phase, point by point.
                _AeqMagndB(Idx) = _AeqIirMagndB(Idx) + _AeqFirMagndB(Idx)
                _AeqUnwrappedPhase(Idx) = _AeqIirUnwrappedPhase(Idx) + _AeqFirUnwrappedPhase(Idx)
            Next
            For Idx As Integer = 0 To _IrCutFftLenH
                _AeqDsUnwrappedPhase(Idx) = _AeqIirDsUnwrappedPhase(Idx) + _AeqFirDsUnwrappedPhase(Idx)
            Next

            ' set Aeq time length to fft len
            _AeqTimeLen = IR_CUT_MIN_PAD_LEN
            ' Example: 4096 taps exceed 3960, so the buffer is 4096 long. With 2048 taps it stays
            ' at 3960, and zeros follow the coefficients to leave room for the bells' tail.
            If _AeqTimeLen < Params.AeqFir.NrTaps Then _AeqTimeLen = Params.AeqFir.NrTaps

            ' copy aeq
            dReDim(_Aeq, _AeqTimeLen)
            ' The FIR taps go first and the tail is zeroed. tdIirBellFiltering then filters the
            ' buffer in place, giving the FIR followed by the bells, cut to _AeqTimeLen.
            System.Buffer.BlockCopy(_AeqFirCoef, 0, _Aeq, 0, 8 * Params.AeqFir.NrTaps)
            For Idx As Integer = Params.AeqFir.NrTaps To _AeqTimeLen - 1
                _Aeq(Idx) = 0
            Next

            ' compute Aeq from IIR variables.
            tdIirBellFiltering(_AeqIirFreq, _AeqIirGain, _AeqIirQ, Params.AeqIir.NrFilters, _Aeq, _AeqTimeLen, Params.AeqIir.Fs)
        End If

        ' compute phase, group delay, dB and Aeq + IrCut curves in parallel.
        Parallel.For(0, 4, Sub(pStep As Integer)
                               ' The four jobs write separate fields and only read what the branch
                               ' above produced. Job 0 makes the downsampled magnitude and job 2
                               ' the downsampled phase used after the loop.
                               If pStep = 0 Then

                                   ' aeq phase and Aeq + IrCut magnitude
                                   dReDim(_AeqPhase, _IrCutExtFreqLen)
                                   fdWrapPhase(_AeqUnwrappedPhase, _AeqPhase, _IrCutExtFreqLen)
                                   dReDim(_XIrCutAeqMagndB, _IrCutExtFreqLen)
                                   dReDim(_XIrCutAeqDsMagndB, _IrCutFftLenH + 1)
                                   dReDim(_XIrCutSmoothAeqMagndB, _IrCutExtFreqLen)
                                   For Idx As Integer = 0 To _IrCutExtFreqLen - 1
                                       _XIrCutAeqMagndB(Idx) = _IrCutExtMagndB(Idx) + _AeqMagndB(Idx)
                                       _XIrCutSmoothAeqMagndB(Idx) = _IrCutSmoothExtMagndB(Idx) + _AeqMagndB(Idx)
                                   Next
                                   ExtFreqFastDownSample(_XIrCutAeqMagndB, _XIrCutAeqDsMagndB, _IrCutFftLen)

                               ElseIf pStep = 1 Then

                                   ' aeq group delay and Aeq + IrCut group delay
                                   dReDim(_AeqGroupDelayMs, _IrCutExtFreqLen)
                                   dReDim(_AeqDsGroupDelayMs, _IrCutFftLenH + 1)
                                   ' Group delay is taken on linear bins from
                                   ' _AeqDsUnwrappedPhase, then spread over the extended grid.
                                   fdGroupDelayMs(_IrCutFreq, _AeqDsUnwrappedPhase, _AeqDsGroupDelayMs, _IrCutFftLenH + 1)
                                   ExtFreqFastUpSample(_AeqDsGroupDelayMs, _AeqGroupDelayMs, _IrCutFftLen)
                                   dReDim(_XIrCutAeqGroupDelayMs, _IrCutExtFreqLen)
                                   dReDim(_XIrCutSmoothAeqGroupDelayMs, _IrCutExtFreqLen)
                                   For Idx As Integer = 0 To _IrCutExtFreqLen - 1
                                       _XIrCutAeqGroupDelayMs(Idx) = _IrCutExtGroupDelayMs(Idx) + _AeqGroupDelayMs(Idx)
                                       _XIrCutSmoothAeqGroupDelayMs(Idx) = _IrCutSmoothExtGroupDelayMs(Idx) + _AeqGroupDelayMs(Idx)
                                   Next

                               ElseIf pStep = 2 Then

                                   ' aeq dB and Aeq + IrCut phase
                                   dReDim(_AeqdB, _Aeq.Length)
                                   ' Converts the time-domain filter, whatever its branch, to dB
                                   ' for display.
                                   LinTodB(_Aeq, _AeqdB, _Aeq.Length)
                                   dReDim(_XIrCutAeqPhase, _IrCutExtFreqLen)
                                   dReDim(_XIrCutAeqUnwrappedPhase, _IrCutExtFreqLen)
                                   dReDim(_XIrCutAeqDsUnwrappedPhase, _IrCutFftLenH + 1)
                                   dReDim(_XIrCutSmoothAeqPhase, _IrCutExtFreqLen)
                                   dReDim(_XIrCutSmoothAeqUnwrappedPhase, _IrCutExtFreqLen)
                                   For Idx As Integer = 0 To _IrCutExtFreqLen - 1
                                       _XIrCutAeqUnwrappedPhase(Idx) = _IrCutExtUnwrappedPhase(Idx) + _AeqUnwrappedPhase(Idx)
                                       _XIrCutSmoothAeqUnwrappedPhase(Idx) = _IrCutSmoothExtUnwrappedPhase(Idx) + _AeqUnwrappedPhase(Idx)
                                   Next
                                   ExtFreqFastDownSample(_XIrCutAeqUnwrappedPhase, _XIrCutAeqDsUnwrappedPhase, _IrCutFftLen)
                                   fdWrapPhase(_XIrCutAeqUnwrappedPhase, _XIrCutAeqPhase, _IrCutExtFreqLen)
                                   fdWrapPhase(_XIrCutSmoothAeqUnwrappedPhase, _XIrCutSmoothAeqPhase, _IrCutExtFreqLen)

                               Else

                                   ' time buffers
                                   If _AeqTime.Length <> _AeqTimeLen Then
                                       ' Rebuilt only when the length changes, because its values
                                       ' depend only on FS and the length.
                                       dReDim(_AeqTime, _AeqTimeLen)
                                       For Idx As Integer = 0 To _AeqTimeLen - 1
                                           _AeqTime(Idx) = Idx * TimeRes
                                       Next
                                   End If
                                   ' Full convolution length of cut IR and filter, capped at the
                                   ' FFT size. For example 23617 + 4096 - 1 = 27712 fits in 32768.
                                   _XIrCutAeqTimeLen = _IrCutTimeLen + _AeqTimeLen - 1
                                   If _XIrCutAeqTimeLen > _IrCutFftLen Then _XIrCutAeqTimeLen = _IrCutFftLen
                                   dReDim(_XIrCutAeqTime, _XIrCutAeqTimeLen)
                                   For Idx As Integer = 0 To _XIrCutAeqTimeLen - 1
                                       _XIrCutAeqTime(Idx) = _IrCutTime(0) + Idx * TimeRes
                                   Next
                               End If
                           End Sub)

        ' compute XIrCutAeq to double.
        dReDim(_XIrCutAeq, _XIrCutAeqTimeLen)
        ' Because _IrCutTime(0) * FS equals _IrLatency - LeftTimeLen, the shift works out to
        ' _AeqLatency + LeftTimeLen. For example, 96 left samples and a 2048-sample FIR latency
        ' give 2144.
        dReDim(_XIrCutAeqdB, _XIrCutAeqTimeLen)
        ' _IrCutTime(0) * FS is the window start in samples, _IrLatency - LeftTimeLen.
        ' The spectrum is referenced to the IR peak, which lies _IrLatency samples after time 0.
        fdMagnPhaseToTd(_XIrCutAeqDsMagndB, _XIrCutAeqDsUnwrappedPhase, _XIrCutAeq, _XIrCutAeqTimeLen,
                            _AeqLatency + _IrLatency - _IrCutTime(0) * FS, _IrCutFftLen)
        LinTodB(_XIrCutAeq, _XIrCutAeqdB, _XIrCutAeqTimeLen)

        ' Flag new data available and signal data availability
        _AeqChanged = True
    End Sub
    ''' <summary>
    ''' Designs the FIR on linear bins: it picks a cut type, gets NrTaps coefficients and a latency
    ''' from fdAeqFirCut, and returns the achieved magnitude and unwrapped phase on linear bins and
    ''' on the extended grid. It overwrites its two target arrays and sets _AeqLatency.
    ''' </summary>
    Private Sub AeqFir_Update(AeqFirTargetMagndB() As Double,
                              AeqFirTargetUnwrappedPhase() As Double,
                              AeqFirParams As AeqFirParams,
                          FftLen As Integer,
                          ByRef AeqFirCoef() As Double,
                          ByRef AeqMagndB() As Double,
                          ByRef AeqDsUnwrappedPhase() As Double,
                          ByRef AeqUnwrappedPhase() As Double)

        Dim AeqFirCutType As Integer
        Dim FreqLen As Integer

        ' vars
        FreqLen = FftLen \ 2 + 1

        ' get FIR cut type
        AeqFirCutType = AEQ_FIR_CUT_USER
        ' With automatic latency, exactly one of MinimizeError and MinimizeLatency selects that
        ' mode, and both or neither select balanced.
        If AeqFirParams.AutoLatencyEnable Then
            If AeqFirParams.MinimizeError And Not AeqFirParams.MinimizeLatency Then
                AeqFirCutType = AEQ_FIR_CUT_AUTO_MIN_ERROR
            ElseIf Not AeqFirParams.MinimizeError And AeqFirParams.MinimizeLatency Then
                AeqFirCutType = AEQ_FIR_CUT_AUTO_MIN_LATENCY
            Else
                AeqFirCutType = AEQ_FIR_CUT_AUTO_BALANCED
            End If
        Else
            ' With manual latency, LinearPhase takes precedence over MinimumPhase. Both are
            ' ignored while the applied Params.AeqPhaseCorr is enabled, which leaves the user cut.
            ' The flag is read from Params, not from an argument.
            If AeqFirParams.LinearPhase And Not Params.AeqPhaseCorr.Enable Then
                AeqFirCutType = AEQ_FIR_CUT_LINEAR_PHASE
            ElseIf AeqFirParams.MinimumPhase And Not Params.AeqPhaseCorr.Enable Then
                AeqFirCutType = AEQ_FIR_CUT_MINIMUM_PHASE
            End If
        End If

        ' compute aeq. fir filter using 'rect' window.
        dReDim(AeqFirCoef, AeqFirParams.NrTaps)
        ' The target arrays are passed in both the input and the output slots, so on return they
        ' hold the response the FIR achieves.
        _AeqFirLatency = fdAeqFirCut(AeqFirTargetMagndB, AeqFirTargetUnwrappedPhase, AeqFirCoef, AeqFirTargetMagndB, AeqFirTargetUnwrappedPhase,
                                        AeqFirParams.NrTaps, AeqFirCutType, AeqFirParams.LatencyMs, FftLen)
        ' Example: 2048 samples at 48 kHz are 42.67 ms. In the FIR+IIR branch AeqIir_Update has
        ' just set _AeqLatency to 0, so this FIR latency is the filter's latency.
        _AeqFirLatencyMs = _AeqFirLatency * 1000 / FS
        _AeqLatency = _AeqFirLatency

        ' compute downsampled versions of magn., unwrapped phase and group_delay
        fdUnwrapPhase(AeqFirTargetUnwrappedPhase, AeqDsUnwrappedPhase, FreqLen)

        ' up-sample to full extended freq res buffers
        ExtFreqFastUpSample(AeqFirTargetMagndB, AeqMagndB, FftLen)
        ' Magnitude and phase reach the extended grid through the same log-frequency interpolation
        ' used elsewhere.
        ExtFreqFastUpSample(AeqDsUnwrappedPhase, AeqUnwrappedPhase, FftLen)
    End Sub
    ''' <summary>
    ''' Greedy bell fit. For each slot it finds two candidate bins in the remaining target, scores
    ''' the gain candidates at each, keeps the better bell and applies it to the working target and
    ''' phase. The slots are split into three partitions, each with its own frequency and Q limits.
    ''' On return AeqMagndB is what the bells achieved and AeqTargetMagndB holds the remainder.
    ''' </summary>
    Private Sub AeqIir_Update(AeqFreq() As Double,
                              AeqTargetMagndB() As Double,
                              AeqIirParams As AeqIirParams,
                          AeqIirMaxFreq1 As Double,
                          AeqIirMaxFreq2 As Double,
                          AeqIirMaxFreq3 As Double,
                          MaxQIdx() As Integer,
                          FftLen As Integer,
                          ByRef AeqMagndB() As Double,
                          ByRef AeqDsUnwrappedPhase() As Double,
                          ByRef AeqUnwrappedPhase() As Double)

        ' alloc. variables
        Dim MaxQIdxCut(2) As Integer
        Dim MaxQIdxL(2), MaxQIdxH(2) As Integer
        Dim LpGain(4), HpGain(4), LpQIdx(4), HpQIdx(4) As Integer
        Dim LpValue(4), HpValue(4) As Double
        ' Gains are indexed in half-dB steps, with index 30 at 0 dB. Example: MaxFilterGaindB 6
        ' gives 42, MinFilterGaindB -12 gives 6. The index must stay within the 61 table rows, 0
        ' to 60, so both limits are held there.
        Dim MaxGIdx As Integer = Math.Min(CInt(AeqIirParams.MaxFilterGaindB * 2 + 30), 60)
        Dim MinGIdx As Integer = Math.Max(CInt(AeqIirParams.MinFilterGaindB * 2 + 30), 0)
        Dim SineSqrTable() As Double
        Dim CpxExpTable() As Double
        Dim FreqIdxMin, FreqIdxMax As Integer
        Dim LpFreq, HpFreq, LpGIdx, HpGIdx As Integer
        Dim LpBestIdx, HpBestIdx As Integer
        Dim LpBestValue, HpBestValue As Double
        Dim BellFreq, BellGain, BellQ As Integer
        Dim Length As Integer

        ' get tables and length
        SineSqrTable = GetExtFreqSineSqrTable(FftLen, AeqIirParams.Fs)
        ' Both tables are picked by FftLen and Fs, so they line up point for point with AeqFreq.
        CpxExpTable = GetExtFreqCpxExpTable(FftLen, AeqIirParams.Fs)
        Length = AeqFreq.Length

        ' alloc. result
        iReDim(_AeqIirFreq, AeqIirParams.NrFilters)
        iReDim(_AeqIirGain, AeqIirParams.NrFilters)
        iReDim(_AeqIirQ, AeqIirParams.NrFilters)

        ' copy desired target and reset aeq phase.
        dReDim(_AeqIirTargetMagndB, Length)
        ' The bells work on a private copy, and the caller's target is rewritten only at the end.
        System.Buffer.BlockCopy(AeqTargetMagndB, 0, _AeqIirTargetMagndB, 0, 8 * Length)
        For Idx As Integer = 0 To Length - 1
            ' The phase starts at zero and accumulates as bells are applied.
            AeqUnwrappedPhase(Idx) = 0
        Next

        ' find freq. cuts
        For Idx As Integer = Length - 1 To 0 Step -1
            ' Each search goes downward for the highest point at or below its limit, starting from
            ' the previous cut, because the callers pass non-decreasing limits. A cut stays 0 when
            ' no point qualifies.
            If AeqFreq(Idx) <= AeqIirMaxFreq3 Then
                MaxQIdxCut(2) = Idx
                Exit For
            End If
        Next
        For Idx As Integer = MaxQIdxCut(2) To 0 Step -1
            If AeqFreq(Idx) <= AeqIirMaxFreq2 Then
                MaxQIdxCut(1) = Idx
                Exit For
            End If
        Next
        For Idx As Integer = MaxQIdxCut(1) To 0 Step -1
            If AeqFreq(Idx) <= AeqIirMaxFreq1 Then
                MaxQIdxCut(0) = Idx
                Exit For
            End If
        Next

        ' find firsts L Q & H Q for the three partitions.
        MaxQIdxL(0) = 0
        ' Slots are split into three runs of nearly equal length. For example, NrFilters 10 gives
        ' slots 0 to 3, 4 to 6 and 7 to 9.
        MaxQIdxH(0) = (AeqIirParams.NrFilters - 1) \ 3
        MaxQIdxL(1) = MaxQIdxH(0) + 1
        MaxQIdxH(1) = (2 * AeqIirParams.NrFilters - 1) \ 3
        MaxQIdxL(2) = MaxQIdxH(1) + 1
        MaxQIdxH(2) = AeqIirParams.NrFilters - 1

        ' run each partition.
        For pIdx As Integer = 0 To 2

            ' integrade differents partitions
            For FIdx As Integer = MaxQIdxL(pIdx) To MaxQIdxH(pIdx)

                ' find peaks after inv. target was cut
                If fdAeqIirFindBellFreq(AeqFreq, _AeqIirTargetMagndB, FreqIdxMin, FreqIdxMax, MaxQIdxCut(pIdx)) = 0 Then
                    ' A zero result ends the partition early. In partitions 0 and 1 the unused
                    ' slots go to the next partition, whose start drops to FIdx. In the last
                    ' partition they are filled with 1000 Hz, gain index 30 and Q index 16.
                    If pIdx <> 2 Then

                        ' continue with next partition
                        MaxQIdxL(pIdx + 1) = FIdx
                        Exit For
                    Else

                        ' signal finished
                        For Idx2 As Integer = FIdx To AeqIirParams.NrFilters - 1
                            _AeqIirFreq(Idx2) = 1000
                            _AeqIirGain(Idx2) = 30
                            _AeqIirQ(Idx2) = 16
                        Next
                        Exit For
                    End If
                End If

                ' run two tasks to find optimal bell for the LP and HP side.
                Parallel.For(0, 2, Sub(Idx As Integer)

                                       ' Two tasks score the bells at FreqIdxMin and at FreqIdxMax
                                       ' in parallel. Each task writes only its own Lp or Hp
                                       ' variables.
                                       If Idx = 0 Then

                                           ' get LP freq. and gain table
                                           LpFreq = CInt(AeqFreq(FreqIdxMin))
                                           ' The gain index comes from the remaining dB at that
                                           ' bin, truncated toward zero. 3.7 dB gives Fix(7.4) +
                                           ' 30 = 37, which is then held within MinGIdx to
                                           ' MaxGIdx.
                                           LpGIdx = CInt(Fix(_AeqIirTargetMagndB(FreqIdxMin) * 2) + 30)
                                           If LpGIdx < MinGIdx Then LpGIdx = MinGIdx Else If LpGIdx > MaxGIdx Then LpGIdx = MaxGIdx
                                           ' Row LpGIdx starts at 5 * LpGIdx, and only its first
                                           ' _AeqIirGainTableLen(LpGIdx) entries are candidates.
                                           ' That is at most 5, which is why LpGain has 5 slots.
                                           For Idx2 As Integer = 0 To _AeqIirGainTableLen(LpGIdx) - 1
                                               LpGain(Idx2) = _AeqIirGainTable(5 * LpGIdx + Idx2)
                                           Next

                                           ' find best LP params
                                           Parallel.For(0, _AeqIirGainTableLen(LpGIdx), Sub(tIdx As Integer)
                                                                                              ' Each candidate gain gets a score and a Q index in
                                                                                              ' its own slot, so the parallel iterations share no
                                                                                              ' written state.
                                                                                              LpValue(tIdx) = fdAeqIirFindBellQ(FreqIdxMin, _AeqIirTargetMagndB, SineSqrTable, LpFreq, LpGain(tIdx),
                                                                                                                                LpQIdx(tIdx), MaxQIdx(pIdx), AeqIirParams.Fs, Length)
                                                                                          End Sub)
                                           LpBestIdx = 0
                                           LpBestValue = LpValue(0)
                                           For Idx2 As Integer = 1 To _AeqIirGainTableLen(LpGIdx) - 1
                                               ' The strict greater-than keeps the earliest
                                               ' candidate among equal scores.
                                               If LpValue(Idx2) > LpBestValue Then
                                                   LpBestValue = LpValue(Idx2)
                                                   LpBestIdx = Idx2
                                               End If
                                           Next

                                       Else

                                           ' get HP freq. and gain table
                                           HpFreq = CInt(AeqFreq(FreqIdxMax))
                                           ' Mirrors the LP side, at FreqIdxMax.
                                           HpGIdx = CInt(Fix(_AeqIirTargetMagndB(FreqIdxMax) * 2) + 30)
                                           If HpGIdx < MinGIdx Then HpGIdx = MinGIdx Else If HpGIdx > MaxGIdx Then HpGIdx = MaxGIdx
                                           For Idx2 As Integer = 0 To _AeqIirGainTableLen(HpGIdx) - 1
                                               HpGain(Idx2) = _AeqIirGainTable(5 * HpGIdx + Idx2)
                                           Next

                                           ' find best HP params
                                           Parallel.For(0, _AeqIirGainTableLen(HpGIdx), Sub(tIdx As Integer)
                                                                                              HpValue(tIdx) = fdAeqIirFindBellQ(FreqIdxMax, _AeqIirTargetMagndB, SineSqrTable, HpFreq, HpGain(tIdx),
                                                                                                                                HpQIdx(tIdx), MaxQIdx(pIdx), AeqIirParams.Fs, Length)
                                                                                          End Sub)
                                           HpBestIdx = 0
                                           HpBestValue = HpValue(0)
                                           For Idx2 As Integer = 1 To _AeqIirGainTableLen(HpGIdx) - 1
                                               If HpValue(Idx2) > HpBestValue Then
                                                   HpBestValue = HpValue(Idx2)
                                                   HpBestIdx = Idx2
                                               End If
                                           Next
                                       End If
                                   End Sub)

                ' select between HP and LP filters
                If LpBestValue > HpBestValue Then

                    ' take the LP filter.
                    BellFreq = LpFreq
                    ' The LP candidate is taken only when its best value is strictly above HP's;
                    ' on a tie the HP candidate is used.
                    BellGain = LpGain(LpBestIdx)
                    BellQ = LpQIdx(LpBestIdx)
                Else

                    ' take the HP filter.
                    BellFreq = HpFreq
                    BellGain = HpGain(HpBestIdx)
                    BellQ = HpQIdx(HpBestIdx)
                End If

                ' apply bell to the TargetMagndB and aeq phase.
                fdAeqIirApplyBell(_AeqIirTargetMagndB, SineSqrTable, CpxExpTable, BellFreq, BellGain, BellQ, AeqUnwrappedPhase, AeqIirParams.Fs, Length)

                ' set Aeq.
                _AeqIirFreq(FIdx) = BellFreq
                _AeqIirGain(FIdx) = BellGain
                _AeqIirQ(FIdx) = BellQ
            Next
        Next
        ' The bells add no latency. In the FIR+IIR path AeqFir_Update overwrites this value
        ' afterwards.
        _AeqLatency = 0
        For Idx As Integer = 0 To Length - 1
            ' Example: a target of 6 dB with 1.5 dB left after the bells gives AeqMagndB 4.5 and
            ' leaves 1.5 in AeqTargetMagndB, the caller's array, for the FIR stage.
            AeqMagndB(Idx) = AeqTargetMagndB(Idx) - _AeqIirTargetMagndB(Idx)
            AeqTargetMagndB(Idx) = _AeqIirTargetMagndB(Idx)
        Next
        ' Linear-bin phase for the time-domain and group delay steps of Aeq_Update.
        ExtFreqFastDownSample(AeqUnwrappedPhase, AeqDsUnwrappedPhase, FftLen)
    End Sub

    ' Inits
    Private Sub InitFreqBuffers()
        ' vars.
        Dim FreqRes As Double

        ' init 8k freq buffer
        FreqRes = FS / 8192.0
        ' N/2 + 1 points from 0 Hz to FS/2. At 48 kHz the 8192 grid steps by 5.859375 Hz and ends
        ' at 24000 Hz.
        ReDim FreqBuf8k(4096)
        For Idx As Integer = 0 To 4096
            FreqBuf8k(Idx) = Idx * FreqRes
        Next

        ' init log 8k freq buffer
        ReDim FreqLogBuf8k(4096)
        FreqLog(FreqBuf8k, FreqLogBuf8k, 4097)

        ' init 16k freq buffer
        FreqRes = FS / 16384.0
        ReDim FreqBuf16k(8192)
        For Idx As Integer = 0 To 8192
            FreqBuf16k(Idx) = Idx * FreqRes
        Next

        ' init log 16k freq buffer
        ReDim FreqLogBuf16k(8192)
        FreqLog(FreqBuf16k, FreqLogBuf16k, 8193)

        ' init 32k freq buffer
        FreqRes = FS / 32768.0
        ReDim FreqBuf32k(16384)
        For Idx As Integer = 0 To 16384
            FreqBuf32k(Idx) = Idx * FreqRes
        Next

        ' init log 32k freq buffer
        ReDim FreqLogBuf32k(16384)
        FreqLog(FreqBuf32k, FreqLogBuf32k, 16385)

        ' init 64k freq buffer
        FreqRes = FS / 65536.0
        ReDim FreqBuf64k(32768)
        For Idx As Integer = 0 To 32768
            FreqBuf64k(Idx) = Idx * FreqRes
        Next

        ' init log 64k freq buffer
        ReDim FreqLogBuf64k(32768)
        FreqLog(FreqBuf64k, FreqLogBuf64k, 32769)
    End Sub
    ''' <summary>
    ''' Builds each extended grid from segments whose spacing gets finer at low frequencies. Each
    ''' segment starts at the last point of the previous one, and ReDim Preserve trims the
    ''' 32769-point scratch size to the real length. The sine-square and complex tables are then
    ''' computed for every point.
    ''' </summary>
    Private Sub InitExtFreqBuffers()

        ' vars
        Dim FreqRes As Double
        Dim FreqRes0 As Double
        Dim FreqRes1 As Double
        Dim FreqRes2 As Double
        Dim FreqRes3 As Double
        Dim Length As Integer
        Dim Length0 As Integer
        Dim Length1 As Integer
        Dim Length2 As Integer
        Dim Length3 As Integer

        ' init 8k ext freq buffer
        ReDim ExtFreqBuf8k(32768)
        FreqRes = FS / 8192.0
        FreqRes0 = FreqRes / 8.0
        ' At 48 kHz with 8192 points: 34 whole bins fit below 200 Hz, so 272 points at 0.732 Hz
        ' reach 199.22 Hz. Then 408 points at 1.465 Hz reach 796.88 Hz, 820 at 2.93 Hz reach
        ' 3199.22 Hz, and 3550 full bins reach 24000 Hz, 5051 points in all.
        Length = 8 * Fix(EXT_CFREQ1 / FreqRes)
        For Idx As Integer = 0 To Length
            ExtFreqBuf8k(Idx) = Idx * FreqRes0
        Next
        Length0 = Length
        FreqRes1 = FreqRes / 4.0
        ' Each segment length is a whole number of source bins times its refinement, so every
        ' segment boundary falls on a linear bin. Both resamplers depend on that.
        Length1 = 4 * Fix((EXT_CFREQ2 - Length * FreqRes0) / FreqRes)
        For Idx As Integer = 1 To Length1
            ExtFreqBuf8k(Idx + Length0) = Idx * FreqRes1 + ExtFreqBuf8k(Length0)
        Next
        Length0 += Length1
        FreqRes2 = FreqRes / 2.0
        Length2 = 2 * Fix((EXT_CFREQ3 - Length * FreqRes0 - Length1 * FreqRes1) / FreqRes)
        For Idx As Integer = 1 To Length2
            ExtFreqBuf8k(Idx + Length0) = Idx * FreqRes2 + ExtFreqBuf8k(Length0)
        Next
        Length0 += Length2
        FreqRes3 = FreqRes
        Length3 = Fix((FS \ 2 - Length * FreqRes0 - Length1 * FreqRes1 - Length2 * FreqRes2) / FreqRes)
        For Idx As Integer = 1 To Length3
            ExtFreqBuf8k(Idx + Length0) = Idx * FreqRes3 + ExtFreqBuf8k(Length0)
        Next
        Length0 += Length3

        ' init log 8k ext. freq buffer
        ReDim Preserve ExtFreqBuf8k(Length0)
        ReDim ExtFreqLogBuf8k(Length0)
        FreqLog(ExtFreqBuf8k, ExtFreqLogBuf8k, Length0 + 1)

        ' get sine square table for 48000 and 96000
        ReDim ExtFreqSineSqrTable8k48(Length0)
        For Idx As Integer = 0 To Length0
            ' Sine squared of pi*f/48000; for example f = 12000 gives sin(pi/4)^2 = 0.5. The 96
            ' kHz table uses pi*f/96000.
            Dim Sine As Double = Math.Sin(KF48 * ExtFreqBuf8k(Idx))
            ExtFreqSineSqrTable8k48(Idx) = Sine * Sine
        Next
        ReDim ExtFreqSineSqrTable8k96(Length0)
        For Idx As Integer = 0 To Length0
            Dim Sine As Double = Math.Sin(KF96 * ExtFreqBuf8k(Idx))
            ExtFreqSineSqrTable8k96(Idx) = Sine * Sine
        Next

        ' init phase angle expontential table
        ReDim ExtFreqCpxExpTable8k48(4 * Length0 + 3)
        For Idx As Integer = 0 To Length0
            ' With w = 2*pi*f/48000, the four slots hold cos w, cos 2w, sin w and sin 2w.
            ExtFreqCpxExpTable8k48(4 * Idx + 0) = Math.Cos((2 * KF48) * ExtFreqBuf8k(Idx))
            ExtFreqCpxExpTable8k48(4 * Idx + 1) = Math.Cos((4 * KF48) * ExtFreqBuf8k(Idx))
            ExtFreqCpxExpTable8k48(4 * Idx + 2) = Math.Sin((2 * KF48) * ExtFreqBuf8k(Idx))
            ExtFreqCpxExpTable8k48(4 * Idx + 3) = Math.Sin((4 * KF48) * ExtFreqBuf8k(Idx))
        Next
        ReDim ExtFreqCpxExpTable8k96(4 * Length0 + 3)
        For Idx As Integer = 0 To Length0
            ' Here KF48 * f equals 2*pi*f/96000, so the same four-slot layout holds cos w, cos 2w,
            ' sin w and sin 2w at 96 kHz.
            ExtFreqCpxExpTable8k96(4 * Idx + 0) = Math.Cos(KF48 * ExtFreqBuf8k(Idx))
            ExtFreqCpxExpTable8k96(4 * Idx + 1) = Math.Cos((2 * KF48) * ExtFreqBuf8k(Idx))
            ExtFreqCpxExpTable8k96(4 * Idx + 2) = Math.Sin(KF48 * ExtFreqBuf8k(Idx))
            ExtFreqCpxExpTable8k96(4 * Idx + 3) = Math.Sin((2 * KF48) * ExtFreqBuf8k(Idx))
        Next

        ' init 16k ext freq buffer
        ReDim ExtFreqBuf16k(32768)
        FreqRes = FS / 16384.0
        FreqRes0 = FreqRes / 4.0
        ' At 48 kHz: 272 points at 0.732 Hz, then 410 at 1.465 Hz to 799.80 Hz, then 7919 full
        ' bins, 8602 points in all.
        Length = 4 * Fix(EXT_CFREQ1 / FreqRes)
        For Idx As Integer = 0 To Length
            ExtFreqBuf16k(Idx) = Idx * FreqRes0
        Next
        Length0 = Length
        FreqRes1 = FreqRes / 2.0
        Length1 = 2 * Fix((EXT_CFREQ2 - Length * FreqRes0) / FreqRes)
        For Idx As Integer = 1 To Length1
            ExtFreqBuf16k(Idx + Length0) = Idx * FreqRes1 + ExtFreqBuf16k(Length0)
        Next
        Length0 += Length1
        FreqRes2 = FreqRes
        Length2 = Fix((FS \ 2 - Length * FreqRes0 - Length1 * FreqRes1) / FreqRes)
        For Idx As Integer = 1 To Length2
            ExtFreqBuf16k(Idx + Length0) = Idx * FreqRes2 + ExtFreqBuf16k(Length0)
        Next
        Length0 += Length2

        ' init log 16k ext. freq buffer
        ReDim Preserve ExtFreqBuf16k(Length0)
        ReDim ExtFreqLogBuf16k(Length0)
        FreqLog(ExtFreqBuf16k, ExtFreqLogBuf16k, Length0 + 1)

        ' get sine square table for 48000 and 96000
        ReDim ExtFreqSineSqrTable16k48(Length0)
        For Idx As Integer = 0 To Length0
            Dim Sine As Double = Math.Sin(KF48 * ExtFreqBuf16k(Idx))
            ExtFreqSineSqrTable16k48(Idx) = Sine * Sine
        Next
        ReDim ExtFreqSineSqrTable16k96(Length0)
        For Idx As Integer = 0 To Length0
            Dim Sine As Double = Math.Sin(KF96 * ExtFreqBuf16k(Idx))
            ExtFreqSineSqrTable16k96(Idx) = Sine * Sine
        Next

        ' init phase angle expontential table
        ReDim ExtFreqCpxExpTable16k48(4 * Length0 + 3)
        For Idx As Integer = 0 To Length0
            ExtFreqCpxExpTable16k48(4 * Idx + 0) = Math.Cos((2 * KF48) * ExtFreqBuf16k(Idx))
            ExtFreqCpxExpTable16k48(4 * Idx + 1) = Math.Cos((4 * KF48) * ExtFreqBuf16k(Idx))
            ExtFreqCpxExpTable16k48(4 * Idx + 2) = Math.Sin((2 * KF48) * ExtFreqBuf16k(Idx))
            ExtFreqCpxExpTable16k48(4 * Idx + 3) = Math.Sin((4 * KF48) * ExtFreqBuf16k(Idx))
        Next
        ReDim ExtFreqCpxExpTable16k96(4 * Length0 + 3)
        For Idx As Integer = 0 To Length0
            ExtFreqCpxExpTable16k96(4 * Idx + 0) = Math.Cos(KF48 * ExtFreqBuf16k(Idx))
            ExtFreqCpxExpTable16k96(4 * Idx + 1) = Math.Cos((2 * KF48) * ExtFreqBuf16k(Idx))
            ExtFreqCpxExpTable16k96(4 * Idx + 2) = Math.Sin(KF48 * ExtFreqBuf16k(Idx))
            ExtFreqCpxExpTable16k96(4 * Idx + 3) = Math.Sin((2 * KF48) * ExtFreqBuf16k(Idx))
        Next

        ' init 32k ext freq buffer
        ReDim ExtFreqBuf32k(32768)
        FreqRes = FS / 32768.0
        FreqRes0 = FreqRes / 2.0
        ' At 48 kHz: 272 points at 0.732 Hz up to 199.22 Hz, then 16248 full bins, 16521 points in
        ' all.
        Length = 2 * Fix(EXT_CFREQ1 / FreqRes)
        For Idx As Integer = 0 To Length
            ExtFreqBuf32k(Idx) = Idx * FreqRes0
        Next
        Length0 = Length

        FreqRes1 = FreqRes
        Length1 = Fix((FS \ 2 - Length * FreqRes0) / FreqRes)

        For Idx As Integer = 1 To Length1
            ExtFreqBuf32k(Idx + Length0) = Idx * FreqRes1 + ExtFreqBuf32k(Length0)
        Next
        Length0 += Length1

        ' init log 32k ext. freq buffer
        ReDim Preserve ExtFreqBuf32k(Length0)
        ReDim ExtFreqLogBuf32k(Length0)
        FreqLog(ExtFreqBuf32k, ExtFreqLogBuf32k, Length0 + 1)

        ' get sine square table for 48000 and 96000
        ReDim ExtFreqSineSqrTable32k48(Length0)
        For Idx As Integer = 0 To Length0
            Dim Sine As Double = Math.Sin(KF48 * ExtFreqBuf32k(Idx))
            ExtFreqSineSqrTable32k48(Idx) = Sine * Sine
        Next
        ReDim ExtFreqSineSqrTable32k96(Length0)
        For Idx As Integer = 0 To Length0
            Dim Sine As Double = Math.Sin(KF96 * ExtFreqBuf32k(Idx))
            ExtFreqSineSqrTable32k96(Idx) = Sine * Sine
        Next

        ' init phase angle expontential table
        ReDim ExtFreqCpxExpTable32k48(4 * Length0 + 3)
        For Idx As Integer = 0 To Length0
            ExtFreqCpxExpTable32k48(4 * Idx + 0) = Math.Cos((2 * KF48) * ExtFreqBuf32k(Idx))
            ExtFreqCpxExpTable32k48(4 * Idx + 1) = Math.Cos((4 * KF48) * ExtFreqBuf32k(Idx))
            ExtFreqCpxExpTable32k48(4 * Idx + 2) = Math.Sin((2 * KF48) * ExtFreqBuf32k(Idx))
            ExtFreqCpxExpTable32k48(4 * Idx + 3) = Math.Sin((4 * KF48) * ExtFreqBuf32k(Idx))
        Next
        ReDim ExtFreqCpxExpTable32k96(4 * Length0 + 3)
        For Idx As Integer = 0 To Length0
            ExtFreqCpxExpTable32k96(4 * Idx + 0) = Math.Cos(KF48 * ExtFreqBuf32k(Idx))
            ExtFreqCpxExpTable32k96(4 * Idx + 1) = Math.Cos((2 * KF48) * ExtFreqBuf32k(Idx))
            ExtFreqCpxExpTable32k96(4 * Idx + 2) = Math.Sin(KF48 * ExtFreqBuf32k(Idx))
            ExtFreqCpxExpTable32k96(4 * Idx + 3) = Math.Sin((2 * KF48) * ExtFreqBuf32k(Idx))
        Next
    End Sub
    ''' <summary>
    ''' For each source interval from bin i to i+1 and each inserted point p, it stores
    ''' log(p/i)/log((i+1)/i) and log((i+1)/p)/log((i+1)/i). The two sum to 1 and place p linearly
    ''' in log frequency. ExtFreqFastUpSample uses the first as the weight of bin i+1 and the second
    ''' as the weight of bin i.
    ''' </summary>
    Private Sub InitFastUpSampleTables()

        ' vars.
        Dim FreqRes As Double
        Dim Df(1) As Double
        Dim Dm As Double
        Dim Length0, Length1, Length2 As Integer

        ' 8k fast -2-3-8 upsampling table
        FreqRes = FS / 8192.0
        Length0 = Fix(EXT_CFREQ1 / FreqRes)
        Length1 = Fix(EXT_CFREQ2 / FreqRes)
        Length2 = Fix(EXT_CFREQ3 / FreqRes)
        ReDim FastUpSampleTable8k8(14 * Length0 - 1)
        ReDim FastUpSampleTable8k4(6 * Length1 - 1)
        ReDim FastUpSampleTable8k2(2 * Length2 - 1)
        For Idx1 As Integer = 0 To 6
            ' Interval 0 starts at 0 Hz, where the log is undefined, so its points get weights 0
            ' and 1 and repeat the value at bin 0.
            FastUpSampleTable8k8(2 * Idx1 + 0) = 0
            FastUpSampleTable8k8(2 * Idx1 + 1) = 1
        Next
        For Idx0 As Integer = 1 To Length0 - 1
            Dm = 1 / Math.Log10((Idx0 + 1) / Idx0)
            For Idx1 As Integer = 0 To 6
                ' Example: i = 1 and p = 1.5 give log 1.5 / log 2 = 0.585 for bin 2 and 0.415 for
                ' bin 1.
                Df(0) = Math.Log10((Idx0 + (Idx1 + 1) * 0.125) / Idx0) * Dm
                Df(1) = Math.Log10((Idx0 + 1) / (Idx0 + (Idx1 + 1) * 0.125)) * Dm
                FastUpSampleTable8k8(14 * Idx0 + 2 * Idx1) = Df(0)
                FastUpSampleTable8k8(14 * Idx0 + 2 * Idx1 + 1) = Df(1)
            Next
        Next
        For Idx0 As Integer = Length0 To Length1 - 1
            Dm = 1 / Math.Log10((Idx0 + 1) / Idx0)
            For Idx1 As Integer = 0 To 2
                Df(0) = Math.Log10((Idx0 + (Idx1 + 1) * 0.25) / Idx0) * Dm
                Df(1) = Math.Log10((Idx0 + 1) / (Idx0 + (Idx1 + 1) * 0.25)) * Dm
                ' Each segment's table is indexed from that segment's first interval, Idx0 -
                ' Length0, matching the loop counters in ExtFreqFastUpSample.
                FastUpSampleTable8k4(6 * (Idx0 - Length0) + 2 * Idx1) = Df(0)
                FastUpSampleTable8k4(6 * (Idx0 - Length0) + 2 * Idx1 + 1) = Df(1)
            Next
        Next
        For Idx0 As Integer = Length1 To Length2 - 1
            Dm = 1 / Math.Log10((Idx0 + 1) / Idx0)
            Df(0) = Math.Log10((Idx0 + 0.5) / Idx0) * Dm
            Df(1) = Math.Log10((Idx0 + 1) / (Idx0 + 0.5)) * Dm
            FastUpSampleTable8k2(2 * (Idx0 - Length1)) = Df(0)
            FastUpSampleTable8k2(2 * (Idx0 - Length1) + 1) = Df(1)
        Next

        ' 16k fast -3-4 upsampling table
        FreqRes = FS / 16384.0
        Length0 = Fix(EXT_CFREQ1 / FreqRes)
        Length1 = Fix(EXT_CFREQ2 / FreqRes)
        ReDim FastUpSampleTable16k4(6 * Length0 - 1)
        ReDim FastUpSampleTable16k2(2 * Length1 - 1)
        For Idx1 As Integer = 0 To 2
            FastUpSampleTable16k4(2 * Idx1 + 0) = 0
            FastUpSampleTable16k4(2 * Idx1 + 1) = 1
        Next
        For Idx0 As Integer = 1 To Length0 - 1
            Dm = 1 / Math.Log10((Idx0 + 1) / Idx0)
            For Idx1 As Integer = 0 To 2
                Df(0) = Math.Log10((Idx0 + (Idx1 + 1) * 0.25) / Idx0) * Dm
                Df(1) = Math.Log10((Idx0 + 1) / (Idx0 + (Idx1 + 1) * 0.25)) * Dm
                FastUpSampleTable16k4(6 * Idx0 + 2 * Idx1) = Df(0)
                FastUpSampleTable16k4(6 * Idx0 + 2 * Idx1 + 1) = Df(1)
            Next
        Next
        For Idx0 As Integer = Length0 To Length1 - 1
            Dm = 1 / Math.Log10((Idx0 + 1) / Idx0)
            Df(0) = Math.Log10((Idx0 + 0.5) / Idx0) * Dm
            Df(1) = Math.Log10((Idx0 + 1) / (Idx0 + 0.5)) * Dm
            FastUpSampleTable16k2(2 * (Idx0 - Length0)) = Df(0)
            FastUpSampleTable16k2((2 * (Idx0 - Length0)) + 1) = Df(1)
        Next

        ' 32k fast -2 upsampling table
        FreqRes = FS / 32768.0
        Length0 = Fix(EXT_CFREQ1 / FreqRes)
        ReDim FastUpSampleTable32k2(2 * Length0 - 1)
        FastUpSampleTable32k2(0) = 0
        FastUpSampleTable32k2(1) = 1
        For Idx0 As Integer = 1 To Length0 - 1
            Dm = 1 / Math.Log10((Idx0 + 1) / Idx0)
            Df(0) = Math.Log10((Idx0 + 0.5) / Idx0) * Dm
            Df(1) = Math.Log10((Idx0 + 1) / (Idx0 + 0.5)) * Dm
            FastUpSampleTable32k2(2 * Idx0) = Df(0)
            FastUpSampleTable32k2(2 * Idx0 + 1) = Df(1)
        Next
    End Sub

    ' Freq. Buffer
    Private Function GetFreqBuffer(FftLen As Integer) As Double()
        ' Cached sizes return the shared array, so callers must not write into the result. Other
        ' sizes get a new array of N/2 + 1 linear frequencies on each call.
        Select Case FftLen
            Case 8192
                Return FreqBuf8k
            Case 16384
                Return FreqBuf16k
            Case 32768
                Return FreqBuf32k
            Case 65536
                Return FreqBuf64k
            Case Else

                ' alloc. result
                Dim ABuf(FftLen \ 2) As Double

                ' get freq. res.
                Dim FreqRes As Double = FS / FftLen

                ' fill output buffer with linear freq.
                For Idx As Integer = 0 To FftLen \ 2
                    ABuf(Idx) = Idx * FreqRes
                Next

                Return ABuf
        End Select
    End Function
    ''' <summary>
    ''' Same selection as GetFreqBuffer. An uncached size gets a new array that FreqLog converts in
    ''' place.
    ''' </summary>
    Private Function GetFreqLogBuffer(FftLen As Integer) As Double()
        Select Case FftLen
            Case 8192
                Return FreqLogBuf8k
            Case 16384
                Return FreqLogBuf16k
            Case 32768
                Return FreqLogBuf32k
            Case 65536
                Return FreqLogBuf64k
            Case Else

                ' alloc. result
                Dim ABuf(FftLen \ 2) As Double

                ' get freq. res.
                Dim FreqRes As Double = FS / FftLen

                ' fill output buffer with linear freq.
                For Idx As Integer = 0 To FftLen \ 2
                    ABuf(Idx) = Idx * FreqRes
                Next

                ' convert to log10
                FreqLog(ABuf, ABuf, (FftLen \ 2) + 1)

                Return ABuf
        End Select
    End Function

    ' Ext Freq. Buffer
    Private Function GetExtFreqBuffer(FftLen As Integer) As Double()
        ' Only 8192, 16384 and 32768 have refined grids. 65536 and any other size return the
        ' linear grid, matching the straight copy in both resamplers.
        Select Case FftLen
            Case 8192
                Return ExtFreqBuf8k
            Case 16384
                Return ExtFreqBuf16k
            Case 32768
                Return ExtFreqBuf32k
            Case 65536
                Return FreqBuf64k
            Case Else

                ' alloc. result
                Dim ABuf(FftLen \ 2) As Double

                ' get freq. res.
                Dim FreqRes As Double = FS / FftLen

                ' fill output buffer with linear freq.
                For Idx As Integer = 0 To FftLen \ 2
                    ABuf(Idx) = Idx * FreqRes
                Next

                Return ABuf
        End Select
    End Function
    ''' <summary>
    ''' Log versions of the extended grids, chosen by the same sizes as GetExtFreqBuffer.
    ''' </summary>
    Private Function GetExtFreqLogBuffer(FftLen As Integer) As Double()
        Select Case FftLen
            Case 8192
                Return ExtFreqLogBuf8k
            Case 16384
                Return ExtFreqLogBuf16k
            Case 32768
                Return ExtFreqLogBuf32k
            Case 65536
                ' There is no cached log grid for 65536, so a new one is built on each call.
                Dim ABuf(32768) As Double
                FreqLog(FreqBuf64k, ABuf, 32769)
                Return ABuf
            Case Else

                ' alloc. result
                Dim ABuf(FftLen \ 2) As Double

                ' get freq. res.
                Dim FreqRes As Double = FS / FftLen

                ' fill output buffer with linear freq.
                For Idx As Integer = 0 To FftLen \ 2
                    ABuf(Idx) = Idx * FreqRes
                Next

                ' convert to log10
                FreqLog(ABuf, ABuf, (FftLen \ 2) + 1)

                Return ABuf
        End Select
    End Function
    ''' <summary>
    ''' Any IirFs other than 48000 selects the 96 kHz values. Sizes without a cached table are
    ''' computed on the linear grid on each call.
    ''' </summary>
    Private Function GetExtFreqSineSqrTable(FftLen As Integer, IirFs As Integer) As Double()

        ' center frequency
        Dim ABuf() As Double
        Dim FreqRes As Double
        Dim Sine As Double
        Dim Idx As Integer

        Select Case FftLen
            Case 8192
                If IirFs = 48000 Then
                    Return ExtFreqSineSqrTable8k48
                Else
                    Return ExtFreqSineSqrTable8k96
                End If
            Case 16384
                If IirFs = 48000 Then
                    Return ExtFreqSineSqrTable16k48
                Else
                    Return ExtFreqSineSqrTable16k96
                End If
            Case 32768
                If IirFs = 48000 Then
                    Return ExtFreqSineSqrTable32k48
                Else
                    Return ExtFreqSineSqrTable32k96
                End If
            Case Else

                ' alloc. result
                ReDim ABuf(FftLen \ 2)

                ' get freq. res.
                FreqRes = FS / FftLen

                ' fill output buffer with linear freq.
                If IirFs = 48000 Then
                    For Idx = 0 To FftLen \ 2
                        Sine = Math.Sin(KF48 * Idx * FreqRes)
                        ABuf(Idx) = Sine * Sine
                    Next
                Else
                    For Idx = 0 To FftLen \ 2
                        Sine = Math.Sin(KF96 * Idx * FreqRes)
                        ABuf(Idx) = Sine * Sine
                    Next
                End If
                Return ABuf
        End Select
    End Function
    ''' <summary>
    ''' Same selection rule as the sine-square table. An uncached table has four values per linear
    ''' bin, 4 * (FftLen/2 + 1) entries, which the 2 * FftLen + 3 upper bound gives.
    ''' </summary>
    Private Function GetExtFreqCpxExpTable(FftLen As Integer, IirFs As Integer) As Double()

        Dim ABuf() As Double
        Dim FreqRes As Double
        Dim Idx As Integer
        Select Case FftLen
            Case 8192
                If IirFs = 48000 Then
                    Return ExtFreqCpxExpTable8k48
                Else
                    Return ExtFreqCpxExpTable8k96
                End If
            Case 16384
                If IirFs = 48000 Then
                    Return ExtFreqCpxExpTable16k48
                Else
                    Return ExtFreqCpxExpTable16k96
                End If
            Case 32768
                If IirFs = 48000 Then
                    Return ExtFreqCpxExpTable32k48
                Else
                    Return ExtFreqCpxExpTable32k96
                End If
            Case Else

                ' alloc. result 2 complex + 3
                ReDim ABuf(2 * FftLen + 3)

                ' get freq. res.
                FreqRes = FS / FftLen

                ' fill output buffer with linear freq.
                If IirFs = 48000 Then
                    For Idx = 0 To FftLen \ 2
                        ABuf(4 * Idx + 0) = Math.Cos((2 * KF48) * Idx * FreqRes)
                        ABuf(4 * Idx + 1) = Math.Cos((4 * KF48) * Idx * FreqRes)
                        ABuf(4 * Idx + 2) = Math.Sin((2 * KF48) * Idx * FreqRes)
                        ABuf(4 * Idx + 3) = Math.Sin((4 * KF48) * Idx * FreqRes)
                    Next
                Else
                    For Idx = 0 To FftLen \ 2
                        ABuf(4 * Idx + 0) = Math.Cos(KF48 * Idx * FreqRes)
                        ABuf(4 * Idx + 1) = Math.Cos((2 * KF48) * Idx * FreqRes)
                        ABuf(4 * Idx + 2) = Math.Sin(KF48 * Idx * FreqRes)
                        ABuf(4 * Idx + 3) = Math.Sin((2 * KF48) * Idx * FreqRes)
                    Next

                End If
                Return ABuf
        End Select
    End Function

    ' Ext. to lin. domain resamplers.
    Private Sub ExtFreqFastUpSample(X() As Double, Y() As Double, FftLen As Integer)

        ' vars
        Dim FreqRes As Double = FS / FftLen
        ' Len0, Len1 and Len2 count linear source intervals in each refined segment. At 48 kHz
        ' with 8192 points they are 34, 102 and 410, producing 272, 408 and 820 extended points. Y
        ' must have the extended length and X must hold N/2 + 1 values.
        Dim Len0 As Integer = Fix(EXT_CFREQ1 / FreqRes)
        Dim Len1 As Integer = Fix(EXT_CFREQ2 / FreqRes) - Len0
        Dim Len2 As Integer = Fix(EXT_CFREQ3 / FreqRes) - Len1 - Len0

        Select Case FftLen
            Case 8192

                ' 1/8 sample rate (fast -2-3-8)
                Dim L1 As Double = X(0)
                Dim L2 As Double
                Dim RightWeight As Double
                Dim LeftWeight As Double
                For Idx As Integer = 0 To Len0 - 1

                    ' interp. 1 src sample to 8 dst samples.
                    L2 = X(Idx + 1)
                    ' Each interval writes its left source value unchanged, then the interpolated
                    ' points from the table pairs. Its right value becomes the next interval's
                    ' left value.
                    Y(8 * Idx) = L1
                    RightWeight = FastUpSampleTable8k8(14 * Idx)
                    LeftWeight = FastUpSampleTable8k8(14 * Idx + 1)
                    Y(8 * Idx + 1) = L1 * LeftWeight + L2 * RightWeight
                    RightWeight = FastUpSampleTable8k8(14 * Idx + 2)
                    LeftWeight = FastUpSampleTable8k8(14 * Idx + 3)
                    Y(8 * Idx + 2) = L1 * LeftWeight + L2 * RightWeight
                    RightWeight = FastUpSampleTable8k8(14 * Idx + 4)
                    LeftWeight = FastUpSampleTable8k8(14 * Idx + 5)
                    Y(8 * Idx + 3) = L1 * LeftWeight + L2 * RightWeight
                    RightWeight = FastUpSampleTable8k8(14 * Idx + 6)
                    LeftWeight = FastUpSampleTable8k8(14 * Idx + 7)
                    Y(8 * Idx + 4) = L1 * LeftWeight + L2 * RightWeight
                    RightWeight = FastUpSampleTable8k8(14 * Idx + 8)
                    LeftWeight = FastUpSampleTable8k8(14 * Idx + 9)
                    Y(8 * Idx + 5) = L1 * LeftWeight + L2 * RightWeight
                    RightWeight = FastUpSampleTable8k8(14 * Idx + 10)
                    LeftWeight = FastUpSampleTable8k8(14 * Idx + 11)
                    Y(8 * Idx + 6) = L1 * LeftWeight + L2 * RightWeight
                    RightWeight = FastUpSampleTable8k8(14 * Idx + 12)
                    LeftWeight = FastUpSampleTable8k8(14 * Idx + 13)
                    Y(8 * Idx + 7) = L1 * LeftWeight + L2 * RightWeight

                    ' swap src samples.
                    L1 = L2
                Next

                ' 1/4 sample rate (fast -3-4)
                For Idx As Integer = 0 To Len1 - 1

                    ' interp. 1 src sample to 4 dst samples.
                    L2 = X(Idx + 1 + Len0)
                    Y(4 * Idx + 8 * Len0) = L1
                    RightWeight = FastUpSampleTable8k4(6 * Idx)
                    LeftWeight = FastUpSampleTable8k4(6 * Idx + 1)
                    Y(4 * Idx + 8 * Len0 + 1) = L1 * LeftWeight + L2 * RightWeight
                    RightWeight = FastUpSampleTable8k4(6 * Idx + 2)
                    LeftWeight = FastUpSampleTable8k4(6 * Idx + 3)
                    Y(4 * Idx + 8 * Len0 + 2) = L1 * LeftWeight + L2 * RightWeight
                    RightWeight = FastUpSampleTable8k4(6 * Idx + 4)
                    LeftWeight = FastUpSampleTable8k4(6 * Idx + 5)
                    Y(4 * Idx + 8 * Len0 + 3) = L1 * LeftWeight + L2 * RightWeight

                    ' swap src samples.
                    L1 = L2
                Next

                ' 1/2 sample rate (fast -2)
                For Idx As Integer = 0 To Len2 - 1

                    ' interp. 1 src sample to 2 dst samples.
                    L2 = X(Idx + 1 + Len0 + Len1)
                    ' After this last refined segment, source bins from Len0 + Len1 + Len2 onward
                    ' are copied one to one. For 8192 points at 48 kHz that is 3551 values,
                    ' starting at extended index 1500.
                    Y(2 * Idx + 8 * Len0 + 4 * Len1) = L1
                    RightWeight = FastUpSampleTable8k2(2 * Idx)
                    LeftWeight = FastUpSampleTable8k2(2 * Idx + 1)
                    Y(2 * Idx + 8 * Len0 + 4 * Len1 + 1) = L1 * LeftWeight + L2 * RightWeight

                    ' swap src samples.
                    L1 = L2
                Next

                ' copy rest.
                System.Buffer.BlockCopy(X, 8 * (Len0 + Len1 + Len2), Y, 8 * (8 * Len0 + 4 * Len1 + 2 * Len2), 8 * (X.Length - Len0 - Len1 - Len2))

            Case 16384

                ' 1/4 sample rate (fast -3-4)
                Dim L1 As Double = X(0)
                Dim L2 As Double
                Dim RightWeight As Double
                Dim LeftWeight As Double
                For Idx As Integer = 0 To Len0 - 1

                    ' interp. 1 src sample to -3-4 dst samples.
                    L2 = X(Idx + 1)
                    Y(4 * Idx) = L1
                    RightWeight = FastUpSampleTable16k4(6 * Idx)
                    LeftWeight = FastUpSampleTable16k4(6 * Idx + 1)
                    Y(4 * Idx + 1) = L1 * LeftWeight + L2 * RightWeight
                    RightWeight = FastUpSampleTable16k4(6 * Idx + 2)
                    LeftWeight = FastUpSampleTable16k4(6 * Idx + 3)
                    Y(4 * Idx + 2) = L1 * LeftWeight + L2 * RightWeight
                    RightWeight = FastUpSampleTable16k4(6 * Idx + 4)
                    LeftWeight = FastUpSampleTable16k4(6 * Idx + 5)
                    Y(4 * Idx + 3) = L1 * LeftWeight + L2 * RightWeight

                    ' swap src samples.
                    L1 = L2
                Next

                ' 1/2 sample rate (fast -2)
                For Idx As Integer = 0 To Len1 - 1

                    ' interp. 1 src sample to 2 dst samples.
                    L2 = X(Idx + 1 + Len0)
                    ' Same scheme with two segments. At 48 kHz they are 68 and 205 intervals,
                    ' giving 272 and 410 points before the one-to-one tail.
                    Y(2 * Idx + 4 * Len0) = L1
                    RightWeight = FastUpSampleTable16k2(2 * Idx)
                    LeftWeight = FastUpSampleTable16k2(2 * Idx + 1)
                    Y(2 * Idx + 4 * Len0 + 1) = L1 * LeftWeight + L2 * RightWeight

                    ' swap src samples.
                    L1 = L2
                Next

                ' copy rest.
                System.Buffer.BlockCopy(X, 8 * (Len0 + Len1), Y, 8 * (4 * Len0 + 2 * Len1), 8 * (X.Length - Len0 - Len1))

            Case 32768

                ' 1/2 sample rate (fast -2)
                Dim L1 As Double = X(0)
                Dim L2 As Double
                Dim RightWeight As Double
                Dim LeftWeight As Double
                For Idx As Integer = 0 To Len0 - 1

                    ' interp. 1 src sample to 2 dst samples.
                    L2 = X(Idx + 1)
                    Y(2 * Idx) = L1
                    RightWeight = FastUpSampleTable32k2(2 * Idx)
                    LeftWeight = FastUpSampleTable32k2(2 * Idx + 1)
                    Y(2 * Idx + 1) = L1 * LeftWeight + L2 * RightWeight

                    ' swap src samples.
                    L1 = L2
                Next

                ' copy rest.
                System.Buffer.BlockCopy(X, 8 * Len0, Y, 16 * Len0, 8 * (X.Length - Len0))

            Case Else
                ' Sizes without a refined grid, 65536 included, have an extended grid equal to the
                ' linear one, so a plain copy is exact.
                System.Buffer.BlockCopy(X, 0, Y, 0, 8 * X.Length)
        End Select
    End Sub
    Private Sub ExtFreqFastDownSample(X() As Double, Y() As Double, FftLen As Integer)

        ' vars
        Dim FreqRes As Double = FS / FftLen
        ' Picks the extended points that lie on linear bins, every 8th, 4th or 2nd point within
        ' each segment, so at those bins it exactly inverts ExtFreqFastUpSample. The tail copy
        ' length is taken from Y, the linear side.
        Dim Len0 As Integer = Fix(EXT_CFREQ1 / FreqRes)
        Dim Len1 As Integer = Fix(EXT_CFREQ2 / FreqRes) - Len0
        Dim Len2 As Integer = Fix(EXT_CFREQ3 / FreqRes) - Len1 - Len0

        Select Case FftLen
            Case 8192

                ' 1:8 until 200 Hz
                For Idx As Integer = 0 To Len0 - 1
                    Y(Idx) = X(Idx * 8)
                Next

                ' 1:4 until 800 Hz
                For Idx As Integer = 0 To Len1 - 1
                    Y(Idx + Len0) = X(4 * Idx + 8 * Len0)
                Next

                ' 1:2 until 3.2 kHz
                For Idx As Integer = 0 To Len2 - 1
                    ' Index 8 * Len0 + 4 * Len1 is the first point of the twofold segment, so
                    ' stepping by 2 lands on linear bins.
                    Y(Idx + Len0 + Len1) = X(2 * Idx + 8 * Len0 + 4 * Len1)
                Next

                ' copy rest.
                System.Buffer.BlockCopy(X, 8 * (8 * Len0 + 4 * Len1 + 2 * Len2), Y, 8 * (Len0 + Len1 + Len2), 8 * (Y.Length - Len0 - Len1 - Len2))

            Case 16384

                ' 1:4 until 200 Hz
                For Idx As Integer = 0 To Len0 - 1
                    Y(Idx) = X(Idx * 4)
                Next

                ' 1:2 until 800 Hz
                For Idx As Integer = 0 To Len1 - 1
                    Y(Idx + Len0) = X(2 * Idx + 4 * Len0)
                Next

                ' copy rest.
                System.Buffer.BlockCopy(X, 8 * (4 * Len0 + 2 * Len1), Y, 8 * (Len0 + Len1), 8 * (Y.Length - Len0 - Len1))

            Case 32768

                ' 1:2 until 200 Hz
                For Idx As Integer = 0 To Len0 - 1
                    Y(Idx) = X(2 * Idx)
                Next

                ' copy rest.
                System.Buffer.BlockCopy(X, 16 * Len0, Y, 8 * Len0, 8 * (Y.Length - Len0))

            Case Else
                System.Buffer.BlockCopy(X, 0, Y, 0, 8 * X.Length)
        End Select
    End Sub

    ' Aeq. Corr Updates
    Private Sub AeqCorr_ParallelUpdate(pStep As Integer)
        ' Step 0 builds the magnitude correction curve and step 1 the phase one, both on the
        ' extended log grid. Each starts with a range curve from the low and high points, then
        ' adjusts for each list item whose Perc is below 1.
        Dim ExtFreqLogBuf() As Double
        Dim CorrFreqL, CorrFreqH As AeqCorrItem
        Dim Corr() As AeqCorrItem

        If pStep = 0 Then

            ' alloc. result
            dReDim(_AeqMagnCorrPerc, _IrCutExtFreqLen)

            ' The magnitude curve is reallocated on every call and zeroed when disabled, so
            ' fdMagnInvWithTarget always receives an array of the current length.
            If Params.AeqMagnCorr.Enable Then

                ' get current aeq corr
                CorrFreqL = Params.AeqMagnCorr.CorrFreqL
                CorrFreqH = Params.AeqMagnCorr.CorrFreqH
                Corr = Params.AeqMagnCorr.Corr

                ' update auto values
                If Params.AeqMagnCorr.AutoRangeEnable Then

                    ' set auto range inside the current smoothed freq. limits
                    Params.AeqMagnCorr.AutoFreqL = _IrCutSmoothFreqL * 1.1225
                    ' For the FIR type only, the low edge is raised to at least 153600 / NrTaps;
                    ' 4096 taps give 37.5 Hz.
                    If Params.AeqType = AEQ_TYPE_FIR And Params.AeqMagnCorr.AutoFreqL < 153600.0 / Params.AeqFir.NrTaps Then
                        Params.AeqMagnCorr.AutoFreqL = 153600.0 / Params.AeqFir.NrTaps
                    End If
                    Params.AeqMagnCorr.AutoFreqH = _IrCutSmoothFreqH * 0.9438

                    ' set auto params
                    CorrFreqL = Params.AeqMagnCorr.AutoCorrFreqL
                    ' AutoFreqL and AutoFreqH are written before these items are read.
                    CorrFreqH = Params.AeqMagnCorr.AutoCorrFreqH
                End If
                ' AutoCorrEnable swaps the item list independently of AutoRangeEnable.
                If Params.AeqMagnCorr.AutoCorrEnable Then Corr = Params.AeqMagnCorr.AutoCorr

                ' update
                ExtFreqLogBuf = GetExtFreqLogBuffer(_IrCutFftLen)
                ' The last argument is 0 for the range pass and 1 for the item passes, which run
                ' after it in list order on the same array.
                fdAeqCorrUpdateCurve(ExtFreqLogBuf, CorrFreqL.Freq, CorrFreqH.Freq, CorrFreqL.Perc, CorrFreqH.Perc,
                                 CorrFreqL.Bw, CorrFreqH.Bw, 0, _AeqMagnCorrPerc, _IrCutExtFreqLen)
                For Idx As Integer = 0 To Corr.Length - 1
                    ' Items with Perc of 1 or more are skipped.
                    If Corr(Idx).Perc < 1 Then
                        fdAeqCorrUpdateCurve(ExtFreqLogBuf, Corr(Idx).Freq, Corr(Idx).Freq, Corr(Idx).Perc, Corr(Idx).Perc,
                                         Corr(Idx).Bw, Corr(Idx).Bw, 1, _AeqMagnCorrPerc, _IrCutExtFreqLen)
                    End If
                Next
            Else
                For Idx As Integer = 0 To _IrCutExtFreqLen - 1
                    _AeqMagnCorrPerc(Idx) = 0
                Next
            End If
        Else
            ' With phase correction disabled neither phase array is touched, and both keep their
            ' previous length and contents.
            If Params.AeqPhaseCorr.Enable Then

                ' get current aeq corr
                CorrFreqL = Params.AeqPhaseCorr.CorrFreqL
                CorrFreqH = Params.AeqPhaseCorr.CorrFreqH
                Corr = Params.AeqPhaseCorr.Corr

                ' update auto values
                If Params.AeqPhaseCorr.AutoRangeEnable Then

                    ' set auto range inside the current smoothed freq. limits
                    Params.AeqPhaseCorr.AutoFreqL = _IrCutSmoothFreqL * 1.1225
                    ' Unlike the magnitude range, this floor applies to every filter type.
                    If Params.AeqPhaseCorr.AutoFreqL < 153600.0 / Params.AeqFir.NrTaps Then
                        Params.AeqPhaseCorr.AutoFreqL = 153600.0 / Params.AeqFir.NrTaps
                    End If
                    Params.AeqPhaseCorr.AutoFreqH = _IrCutSmoothFreqH * 0.9438

                    ' set auto params
                    CorrFreqL = Params.AeqPhaseCorr.AutoCorrFreqL
                    CorrFreqH = Params.AeqPhaseCorr.AutoCorrFreqH
                End If
                If Params.AeqPhaseCorr.AutoCorrEnable Then Corr = Params.AeqPhaseCorr.AutoCorr

                ' update
                dReDim(_AeqPhaseCorrPerc, _IrCutExtFreqLen)
                dReDim(_AeqDsPhaseCorrPerc, _IrCutFftLenH + 1)
                ExtFreqLogBuf = GetExtFreqLogBuffer(_IrCutFftLen)
                fdAeqCorrUpdateCurve(ExtFreqLogBuf, CorrFreqL.Freq, CorrFreqH.Freq, CorrFreqL.Perc, CorrFreqH.Perc,
                                 CorrFreqL.Bw, CorrFreqH.Bw, 0, _AeqPhaseCorrPerc, _IrCutExtFreqLen)
                For Idx As Integer = 0 To Corr.Length - 1
                    If Corr(Idx).Perc < 1 Then
                        fdAeqCorrUpdateCurve(ExtFreqLogBuf, Corr(Idx).Freq, Corr(Idx).Freq, Corr(Idx).Perc, Corr(Idx).Perc,
                                         Corr(Idx).Bw, Corr(Idx).Bw, 1, _AeqPhaseCorrPerc, _IrCutExtFreqLen)
                    End If
                Next
                ' The linear-bin copy feeds fdPhaseInv in the FIR and FIR+IIR branches of
                ' Aeq_Update.
                ExtFreqFastDownSample(_AeqPhaseCorrPerc, _AeqDsPhaseCorrPerc, _IrCutFftLen)
            End If
        End If
    End Sub
End Class
