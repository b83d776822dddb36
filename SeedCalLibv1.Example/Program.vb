''' <summary>
''' Does the measuring application's part around AEQ: makes the sweep and its inverse, takes a
''' recording (a text file, one sample per line at 48 kHz, or the sweep itself as a loopback), fills
''' the parameters, and prints what AEQ found.
''' Usage: Program [recording.txt] [fir|iir|firiir]
''' </summary>
Public Module Program
    Public Const FS As Integer = 48000
    Public Const SWEEP_LEN As Integer = 32768

    ''' <summary>
    ''' A logarithmic sweep from 20 Hz to 20 kHz, and its inverse: the sweep reversed in time with
    ''' an envelope falling 6 dB per octave, so that sweep convolved with inverse is a band-limited
    ''' impulse.
    ''' </summary>
    Public Sub MakeSweep(ByRef Sweep() As Double, ByRef InvSweep() As Double)
        Dim F1 As Double = 20, F2 As Double = 20000
        Dim T As Double = SWEEP_LEN / FS, R As Double = Math.Log(F2 / F1)
        ReDim Sweep(SWEEP_LEN - 1)
        ReDim InvSweep(SWEEP_LEN - 1)
        For Idx As Integer = 0 To SWEEP_LEN - 1
            Dim Time As Double = Idx / FS
            Sweep(Idx) = Math.Sin(2 * Math.PI * F1 * T / R * (Math.Exp(Time / T * R) - 1))
        Next
        For Idx As Integer = 0 To SWEEP_LEN - 1
            InvSweep(Idx) = Sweep(SWEEP_LEN - 1 - Idx) * Math.Exp(-Idx / FS / T * R)
        Next
    End Sub

    ''' <summary>
    ''' The parameters the application hands to Init: room mode, a manual window from 2 ms before
    ''' time 0 to 300 ms, 1/6-octave magnitude and 1/3-octave phase smoothing, a flat target,
    ''' magnitude correction over the range AEQ finds in the measured band (AutoFreqL to AutoFreqH,
    ''' within 20 Hz to 20 kHz, rolling off over 0.1 octave), a 4096-tap FIR and 10 IIR bells.
    ''' </summary>
    Public Function MakeParams(AeqType As Integer) As AeqParams
        Dim P As New AeqParams
        P.AeqMode = AEQ.AEQ_MODE_ROOM
        P.AeqType = AeqType
        P.AeqMaxBoostdB = 6
        P.IrCutWin.RoomStart = -0.002
        P.IrCutWin.RoomEnd = 0.3
        P.IrCutWin.Taper = 50
        P.MagnSmoothing.FreqL = {20}
        P.MagnSmoothing.FreqH = {20000}
        P.MagnSmoothing.OctFactor = {1 / 6}
        P.PhaseSmoothing.FreqL = {20}
        P.PhaseSmoothing.FreqH = {20000}
        P.PhaseSmoothing.OctFactor = {1 / 3}
        P.Target.Level = 0
        P.Target.Type = AEQ.AEQ_TARGET_TYPE_FLAT
        P.Target.StartFreq = {-1}
        P.Target.Peq = {}
        P.PostEq.Peq = {}
        P.AeqMagnCorr.Enable = True
        P.AeqMagnCorr.AutoRangeEnable = True
        P.AeqMagnCorr.FreqL = New AeqCorrItem With {.Freq = 20, .Perc = 0, .Bw = 0.1}
        P.AeqMagnCorr.FreqH = New AeqCorrItem With {.Freq = 20000, .Perc = 0, .Bw = 0.1}
        P.AeqMagnCorr.Corr = {}
        P.AeqPhaseCorr.Corr = {}
        P.AeqFir.NrTaps = 4096
        P.AeqFir.AutoLatencyEnable = True
        P.AeqFir.MinimizeError = True
        P.AeqFir.MaxFreq = 20000
        P.AeqIir.Fs = FS
        P.AeqIir.NrFilters = 10
        P.AeqIir.MaxFilterGaindB = 6
        P.AeqIir.MinFilterGaindB = -12
        Return P
    End Function

    Public Function Main(Args() As String) As Integer
        Dim Sweep() As Double = Nothing, InvSweep() As Double = Nothing
        MakeSweep(Sweep, InvSweep)
        Dim Rec() As Double = Sweep
        If Args.Length > 0 Then
            Try
                Rec = IO.File.ReadAllLines(Args(0)).Where(Function(L) L.Trim() <> "").Select(Function(L) Double.Parse(L, CultureInfo.InvariantCulture)).ToArray()
            Catch Ex As Exception
                Console.Error.WriteLine("Cannot read the recording " & Args(0) & ": " & Ex.Message)
                Return 1
            End Try
        End If
        Dim AeqType As Integer = AEQ.AEQ_TYPE_FIR
        If Args.Length > 1 AndAlso Args(1) = "iir" Then AeqType = AEQ.AEQ_TYPE_IIR
        If Args.Length > 1 AndAlso Args(1) = "firiir" Then AeqType = AEQ.AEQ_TYPE_FIRIIR

        Dim Engine As New AEQ
        Dim Done As New AutoResetEvent(False)
        AddHandler Engine.DataAvailable, Sub() Done.Set()
        Try
            Engine.Start(2126237820, FS)
            Dim P As AeqParams = MakeParams(AeqType)
            Engine.Init(P)
            Engine.ImportRecording(Rec, InvSweep)
            Done.WaitOne()

            Console.WriteLine("IR latency: {0} samples ({1:0.00} ms)", Engine.IrLatency, Engine.IrLatency * 1000.0 / FS)
            Console.WriteLine("Cut window: {0} samples ({1:0.0} ms)", Engine.IrCutTime.Length, Engine.IrCutTime.Length * 1000.0 / FS)
            Dim Corr As AeqCorrParams = Engine.AeqMagnCorr
            If Corr.AutoRangeEnable Then
                Console.WriteLine("Correction range: {0:0} Hz to {1:0} Hz", Corr.AutoFreqL, Corr.AutoFreqH)
            Else
                Console.WriteLine("Correction range: {0:0} Hz to {1:0} Hz", Corr.FreqL.Freq, Corr.FreqH.Freq)
            End If
            If AeqType <> AEQ.AEQ_TYPE_IIR Then
                Console.WriteLine("FIR: {0} taps, latency {1:0.00} ms", Engine.AeqFirCoef.Length, Engine.AeqFirLatencyMs)
            End If
            If AeqType <> AEQ.AEQ_TYPE_FIR Then
                For Idx As Integer = 0 To Engine.AeqIirFreq.Length - 1
                    Console.WriteLine("Bell {0}: {1} Hz, {2:+0.0;-0.0;0.0} dB, Q index {3}", Idx + 1, Engine.AeqIirFreq(Idx),
                                      (Engine.AeqIirGain(Idx) - 30) / 2, Engine.AeqIirQ(Idx))
                Next
            End If
        Finally
            Engine.Close()
        End Try
        Return 0
    End Function
End Module
