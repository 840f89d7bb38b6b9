' Builds an FIR correction filter that inverts a measured impulse response. InvFilterGen is called
' directly or through a SmoothInvFilterGen variant that first sets smoothing, band and boost
' parameters. It takes the IR to an 8192-point spectrum, replaces everything above UpperFreq with
' a flat pure delay, optionally smooths it, inverts it with Wiener regularisation and fades the
' correction out below LowerFreq, caching the result in _TempCpxBuf. InvFilterUpdate multiplies
' that cached spectrum by the EQFIR target curve, caps the boost, returns to the time domain and
' cuts out _FLen taps, then fills magnitude and group-delay arrays for the filter and for the IR
' convolved with it. Init must succeed first, and the target-curve update methods re-run only
' InvFilterUpdate, so they need InvFilterGen to have run once.
Imports System.Runtime.InteropServices

''' <summary>
''' With no automatic class interface, COM clients reach this class only through the members it
''' implements from _IFIR.
''' </summary>
<ClassInterface(ClassInterfaceType.None)>
Public Class IFIR
    Implements _IFIR
    ''' <summary>
    ''' Changing this changes every bin spacing, smoothing window, group-delay scale and plot axis.
    ''' </summary>
    Private Const FFT_SIZE As Integer = 8192 ' do not change 
    ''' <summary>
    ''' Zero until Init receives the accepted seed; InvFilterGen and the Mode setter test it so they
    ''' refuse work before the target curve exists.
    ''' </summary>
    Private _Seed As Integer = 0
    Private _FilterCoeff() As Double
    Private _FilterMagn() As Double
    Private _FilterGroupDelay() As Double
    Private _IRxFIR() As Double
    Private _IRxFIR_Magn() As Double
    Private _IRxFIR_GroupDelay() As Double
    Private _IRxFIR_PlotTime() As Double
    Private _PlotTime() As Double
    Private _PlotMagnFreq() As Double
    Private _PlotGroupDelayFreq() As Double
    ''' <summary>
    ''' Created in Init; its linear gain per FFT bin shapes every filter in InvFilterUpdate, and
    ''' InvFilterGen refreshes its SamplingRate and NrTaps on each call.
    ''' </summary>
    Private _TargetCurve As EQFIR
    Private _FLen As Integer = 640
    Private _Fs As Integer = 48000
    Private _Accuracy As Integer = 10
    Private _LowerFreq As Integer = 300
    Private _UpperFreq As Integer = 16000
    ''' <summary>
    ''' Ceiling on the gain of any bin in dB; 30 dB caps the linear magnitude at about 31.6.
    ''' </summary>
    Private _MaxBoost As Double = 30.0#
    ''' <summary>
    ''' In mode 0 the measured magnitude is divided by this level, so that level becomes unity gain.
    ''' </summary>
    Private _RefLeveldB As Double = 0.0#
    ''' <summary>
    ''' Wanted filter delay in milliseconds; InvFilterUpdate subtracts it from half the filter
    ''' length to choose which taps to keep.
    ''' </summary>
    Private _Latency As Double = 6.6
    Private _SmoothType As Integer = 0
    ''' <summary>
    ''' Magnitude smoothing touches only bins whose level is more than this many dB away from 0 dB.
    ''' </summary>
    Private _SmoothThr As Double = 0.0#
    ''' <summary>
    ''' Smoothing width as a fraction of an octave; 1/6 averages the bins within a factor 2^(1/12)
    ''' either side of each bin.
    ''' </summary>
    Private _SmoothOct As Double = 1.0# / 6.0#
    ''' <summary>
    ''' The last input IR placed on the FFT_SIZE grid; InvFilterUpdate convolves each new filter
    ''' with it.
    ''' </summary>
    Private _TempIR() As Double
    ''' <summary>
    ''' Inverse spectrum before the target curve is applied; caching it lets target-curve edits skip
    ''' the deconvolution.
    ''' </summary>
    Private _TempCpxBuf() As Complex.ComplexDouble
    ''' <summary>
    ''' 0 inverts magnitude and phase; any other value forces the magnitude to 1 so that only phase
    ''' is corrected.
    ''' </summary>
    Private _Mode As Integer = 0
#Region "Init"
    ''' <summary>
    ''' Does nothing unless Seed matches the one accepted value. On a match it stores FLen, selects
    ''' mode 0 and builds the target curve at 48 kHz with FFT_SIZE frequency points, so its arrays
    ''' line up with this class's bins. It returns 0 either way, so success shows only through later
    ''' calls.
    ''' </summary>
    Public Function Init(ByVal Seed As Integer, ByVal TargetCurveFilterNum As Integer, ByVal FLen As Integer) As Integer Implements _IFIR.Init
        If Seed = &H505CEA21 Then
            _Seed = Seed
            _Mode = 0 ' default mode
            _FLen = FLen
            _TargetCurve = New EQFIR()
            _TargetCurve.Init(&H5BFF0700, 48000, FLen, 0, TargetCurveFilterNum)
            _TargetCurve.NrFreqPoints = FFT_SIZE
        End If
        Return 0
    End Function
#End Region
#Region "Members" 'Properties
    Public ReadOnly Property FilterCoeff() As Double() Implements _IFIR.FilterCoeff
        Get
            Return _FilterCoeff
        End Get
    End Property

    Public ReadOnly Property FilterMagn() As Double() Implements _IFIR.FilterMagn
        Get
            Return _FilterMagn
        End Get
    End Property

    Public ReadOnly Property FilterGroupDelay() As Double() Implements _IFIR.FilterGroupDelay
        Get
            Return _FilterGroupDelay
        End Get
    End Property

    Public ReadOnly Property IRxFIR() As Double() Implements _IFIR.IRxFIR
        Get
            Return _IRxFIR
        End Get
    End Property

    Public ReadOnly Property IRxFIR_Magn() As Double() Implements _IFIR.IRxFIR_Magn
        Get
            Return _IRxFIR_Magn
        End Get
    End Property

    Public ReadOnly Property IRxFIR_GroupDelay() As Double() Implements _IFIR.IRxFIR_GroupDelay
        Get
            Return _IRxFIR_GroupDelay
        End Get
    End Property

    Public ReadOnly Property IRxFIR_PlotTime() As Double() Implements _IFIR.IRxFIR_PlotTime
        Get
            Return _IRxFIR_PlotTime
        End Get
    End Property

    Public ReadOnly Property PlotTime() As Double() Implements _IFIR.PlotTime
        Get
            Return _PlotTime
        End Get
    End Property

    Public ReadOnly Property PlotMagnFreq() As Double() Implements _IFIR.PlotMagnFreq
        Get
            Return _PlotMagnFreq
        End Get
    End Property

    Public ReadOnly Property PlotGroupDelayFreq() As Double() Implements _IFIR.PlotGroupDelayFreq
        Get
            Return _PlotGroupDelayFreq
        End Get
    End Property

    ''' <summary>
    ''' Reads straight from the target curve, so it needs Init to have succeeded.
    ''' </summary>
    Public ReadOnly Property TargetCurve_Magn() As Double() Implements _IFIR.TargetCurve_Magn
        Get
            Return _TargetCurve.TargetResMagn
        End Get
    End Property

    ''' <summary>
    ''' Unlike the update methods below, this does not rebuild the filter; the change appears at the
    ''' next update or InvFilterGen.
    ''' </summary>
    Public Function TargetCurve_PF_Init(ByVal Index As Integer, ByVal Type As Integer, ByVal Gain As Double, ByVal Freq As Double, ByVal Q As Double) As Integer Implements _IFIR.TargetCurve_PF_Init
        Return _TargetCurve.PF_Init(Index, Type, Gain, Freq, Q)
    End Function

    ''' <summary>
    ''' Each update forwards to the target curve, then rebuilds coefficients and plots through
    ''' InvFilterUpdate. It returns the target curve's own result, not the clipping flag, and needs
    ''' _TempCpxBuf from an earlier InvFilterGen.
    ''' </summary>
    Public Function TargetCurve_PF_Update(ByVal Index As Integer, ByVal Type As Integer, ByVal Gain As Double, ByVal Freq As Double, ByVal Q As Double) As Integer Implements _IFIR.TargetCurve_PF_Update
        Dim RetVar As Integer = _TargetCurve.PF_Update(Index, Type, Gain, Freq, Q)
        InvFilterUpdate()
        Return RetVar
    End Function

    Public Function TargetCurve_PF_UpdateType(ByVal Index As Integer, ByVal Type As Integer) As Integer Implements _IFIR.TargetCurve_PF_UpdateType
        Dim RetVar As Integer = _TargetCurve.PF_UpdateType(Index, Type)
        InvFilterUpdate()
        Return RetVar
    End Function

    Public Function TargetCurve_PF_UpdateGain(ByVal Index As Integer, ByVal Gain As Double) As Integer Implements _IFIR.TargetCurve_PF_UpdateGain
        Dim RetVar As Integer = _TargetCurve.PF_UpdateGain(Index, Gain)
        InvFilterUpdate()
        Return RetVar
    End Function

    Public Function TargetCurve_PF_UpdateFreq(ByVal Index As Integer, ByVal Freq As Double) As Integer Implements _IFIR.TargetCurve_PF_UpdateFreq
        Dim RetVar As Integer = _TargetCurve.PF_UpdateFreq(Index, Freq)
        InvFilterUpdate()
        Return RetVar
    End Function

    Public Function TargetCurve_PF_UpdateQ(ByVal Index As Integer, ByVal Q As Double) As Integer Implements _IFIR.TargetCurve_PF_UpdateQ
        Dim RetVar As Integer = _TargetCurve.PF_UpdateQ(Index, Q)
        InvFilterUpdate()
        Return RetVar
    End Function

    Public Function TargetCurve_UpdateSmoothing(ByVal SmoothingType As Integer) As Integer Implements _IFIR.TargetCurve_UpdateSmoothing
        _TargetCurve.SmoothingType = SmoothingType
        InvFilterUpdate()
        Return 0
    End Function

    ''' <summary>
    ''' Setting is ignored until Init succeeds; the new mode only acts on the next InvFilterGen,
    ''' since InvFilterUpdate never reads it.
    ''' </summary>
    Public Property Mode() As Integer Implements _IFIR.Mode
        Get
            Return _Mode
        End Get
        Set(ByVal value As Integer)
            If _Seed = 0 Then
                Return
            End If
            _Mode = value
        End Set
    End Property

#End Region
#Region "InvFilters"
    ''' <summary>
    ''' The octave fraction is 1/(6 - SmoothWidth): 0 gives 1/6, 3 gives 1/3, 5 gives a full octave.
    ''' This variant also resets LowerFreq to 300 Hz and MaxBoost to 30 dB, while RefLeveldB keeps
    ''' whatever an earlier call set.
    ''' </summary>
    Public Function SmoothInvFilterGen(ByRef IR() As Double, ByVal Fs As Integer, ByVal Accuracy As Integer, ByVal UpperFreq As Integer, ByVal Latency As Double, ByVal SmoothType As Integer, ByVal SmoothWidth As Integer, ByVal SmoothThr As Double) As Integer Implements _IFIR.SmoothInvFilterGen
        _SmoothType = SmoothType
        _SmoothOct = 1 / (6 - SmoothWidth)
        _SmoothThr = SmoothThr
        _LowerFreq = 300
        _MaxBoost = 30
        Return InvFilterGen(IR, Fs, Accuracy, UpperFreq, Latency)
    End Function

    ''' <summary>
    ''' As above but with a caller-chosen LowerFreq; MaxBoost is still reset to 30 dB and RefLeveldB
    ''' carries over.
    ''' </summary>
    Public Function SmoothInvFilterGen2(ByRef IR() As Double, ByVal Fs As Integer, ByVal Accuracy As Integer, ByVal LowerFreq As Integer, ByVal UpperFreq As Integer, ByVal Latency As Double, ByVal SmoothType As Integer, ByVal SmoothWidth As Integer, ByVal SmoothThr As Double) As Integer Implements _IFIR.SmoothInvFilterGen2
        _SmoothType = SmoothType
        _SmoothOct = 1 / (6 - SmoothWidth)
        _SmoothThr = SmoothThr
        _LowerFreq = LowerFreq
        _MaxBoost = 30
        Return InvFilterGen(IR, Fs, Accuracy, UpperFreq, Latency)
    End Function

    ''' <summary>
    ''' Adds MaxBoost; RefLeveldB still carries over from earlier calls.
    ''' </summary>
    Public Function SmoothInvFilterGen3(ByRef IR() As Double, ByVal Fs As Integer, ByVal Accuracy As Integer, ByVal LowerFreq As Integer, ByVal UpperFreq As Integer, ByVal Latency As Double, ByVal SmoothType As Integer, ByVal SmoothWidth As Integer, ByVal SmoothThr As Double, ByVal MaxBoost As Double) As Integer Implements _IFIR.SmoothInvFilterGen3
        _SmoothType = SmoothType
        _SmoothOct = 1 / (6 - SmoothWidth)
        _SmoothThr = SmoothThr
        _LowerFreq = LowerFreq
        _MaxBoost = MaxBoost
        Return InvFilterGen(IR, Fs, Accuracy, UpperFreq, Latency)
    End Function

    ''' <summary>
    ''' Sets every shared tuning value except Mode, so the result no longer depends on earlier
    ''' generator calls.
    ''' </summary>
    Public Function SmoothInvFilterGen4(ByRef IR() As Double, ByVal Fs As Integer, ByVal Accuracy As Integer, ByVal LowerFreq As Integer, ByVal UpperFreq As Integer, ByVal Latency As Double, ByVal SmoothType As Integer, ByVal SmoothWidth As Integer, ByVal SmoothThr As Double, ByVal MaxBoost As Double, ByVal RefLeveldB As Double) As Integer Implements _IFIR.SmoothInvFilterGen4
        _SmoothType = SmoothType
        _SmoothOct = 1 / (6 - SmoothWidth)
        _SmoothThr = SmoothThr
        _LowerFreq = LowerFreq
        _MaxBoost = MaxBoost
        _RefLeveldB = RefLeveldB
        Return InvFilterGen(IR, Fs, Accuracy, UpperFreq, Latency)
    End Function

    ''' <summary>
    ''' Takes the smoothing width directly as an octave fraction instead of deriving it from
    ''' SmoothWidth.
    ''' </summary>
    Public Function SmoothInvFilterGen5(ByRef IR() As Double, ByVal Fs As Integer, ByVal Accuracy As Integer, ByVal LowerFreq As Integer, ByVal UpperFreq As Integer, ByVal Latency As Double, ByVal SmoothType As Integer, ByVal SmoothOct As Double, ByVal SmoothThr As Double, ByVal MaxBoost As Double, ByVal RefLeveldB As Double) As Integer Implements _IFIR.SmoothInvFilterGen5
        _SmoothType = SmoothType
        _SmoothOct = SmoothOct
        _SmoothThr = SmoothThr
        _LowerFreq = LowerFreq
        _MaxBoost = MaxBoost
        _RefLeveldB = RefLeveldB
        Return InvFilterGen(IR, Fs, Accuracy, UpperFreq, Latency)
    End Function

    ''' <summary>
    ''' Returns the clipping flag from InvFilterUpdate (1 when the coefficients were scaled down,
    ''' else 0), or 0 with no work before Init. Accuracy from 1 to 10 sets the Wiener regularisation
    ''' below.
    ''' </summary>
    Public Function InvFilterGen(ByRef IR() As Double, ByVal Fs As Integer, ByVal Accuracy As Integer, ByVal UpperFreq As Integer, ByVal Latency As Double) As Integer Implements _IFIR.InvFilterGen
        If _Seed = 0 Then
            Return 0
        End If
        _Fs = Fs
        _Accuracy = Accuracy
        _Latency = Latency
        _TargetCurve.SamplingRate = Fs
        _TargetCurve.NrTaps = _FLen
        _UpperFreq = UpperFreq
        ' A fresh zeroed buffer on each call; it stays in the field for InvFilterUpdate's
        ' convolution.
        _TempIR = New Double(FFT_SIZE - 1) {}
        Dim FreqOut As Double, t1 As Double, t2 As Double
        Dim CompFFT As Complex.ComplexDouble()
        Dim CompInvFFT As Complex.ComplexDouble()
        Dim InvChunkMagn() As Double
        Dim ChunkPhase() As Double
        Dim InvChunkPhase() As Double
        Dim t3 As Double
        Dim t4 As Integer
        Dim t5 As Double
        Dim t6 As Double
        Dim TargetCurveFreq_LowerFreqBin As Integer
        Dim TargetCurveFreq_UpperFreqBin As Integer
        Dim v As Double
        Dim i As Integer
        Dim Temp1() As Double, Temp2() As Double
        Dim k As Integer

        ' The IR is centred on FFT_SIZE/2: a 1000-sample IR has IRStart 500 and fills indices 3596
        ' to 4595. The IR must not be longer than FFT_SIZE.
        Dim IRStart As Integer = CInt(Math.Ceiling(IR.Length / 2))
        For i = 0 To IR.Length - 1
            _TempIR(FFT_SIZE \ 2 - IRStart + i) = IR(i)
        Next
        CompFFT = FFT.FFT_Radix2(False, Utils.FFTShift(_TempIR), FFT_SIZE)
        ' Unwrapped so that bin-to-bin differences give a continuous phase slope.
        InvChunkPhase = Utils.Unwrap(Utils.Angle(CompFFT))
        ' Frequency Smoothing       
        If _Mode = 0 Then
            InvChunkMagn = Utils.Magn(CompFFT)
            ' Dividing by 10^(RefLeveldB/20) makes that level the unity point; RefLeveldB 6
            ' divides by about 1.995.
            Dim GainNorm As Double = 10 ^ (_RefLeveldB * 0.05)
            For i = 0 To InvChunkMagn.Length - 1
                InvChunkMagn(i) = InvChunkMagn(i) / GainNorm
            Next
        Else
            ' Unit magnitude makes the inversion below change phase only.
            InvChunkMagn = New Double(FFT_SIZE - 1) {}
            For i = 0 To FFT_SIZE - 1
                InvChunkMagn(i) = 1
            Next
        End If

        ' Bin spacing in Hz: 48000/8192 = 5.859375.
        FreqOut = _Fs / FFT_SIZE
        ' Here this holds the bin of UpperFreq: 16000 Hz at 48 kHz gives bin 2731.
        TargetCurveFreq_LowerFreqBin = Math.Round(UpperFreq / FreqOut)

        v = 1.0# / 6.0#
        ' t3 and t4 bound a band of plus and minus 1/6 octave around that bin, 2433 and 3066 for
        ' bin 2731, with t4 capped at Nyquist.
        t3 = Math.Round((TargetCurveFreq_LowerFreqBin + 1) * 2 ^ -v) - 1
        t4 = Math.Round((TargetCurveFreq_LowerFreqBin + 1) * 2 ^ v) - 1
        If t4 > (FFT_SIZE / 2) Then t4 = FFT_SIZE / 2
        ' Holds the phase step of each bin in the band; t6 becomes their mean slope, used later as
        ' a constant delay above the band.
        ChunkPhase = New Double(t4 - t3 - 1) {}
        t6 = 0
        For i = 0 To ChunkPhase.Length - 1
            ChunkPhase(i) = InvChunkPhase(t3 + 1 + i) - InvChunkPhase(t3 + i)
            t6 = t6 + ChunkPhase(i)
        Next
        t6 = t6 / ChunkPhase.Length

        ' Twice the band width; only the first t4 - t3 values are read, as blend weights across
        ' the band.
        Dim HanningWin() As Double = Window.HanningWin((t4 - t3) * 2)

        ' Must run upward because each phase builds on the bin below. Across the band the phase
        ' slope blends from the measured slope to t6 and the magnitude blends toward 1. Mirror
        ' bins get the same magnitude and negated phase so the time response stays real.
        For i = t3 + 1 To t4
            ' phase response
            InvChunkPhase(i) = InvChunkPhase(i - 1) + (1 - HanningWin(i - (t3 + 1))) * ChunkPhase(i - (t3 + 1)) + HanningWin(i - (t3 + 1)) * t6
            InvChunkPhase(FFT_SIZE - i) = -InvChunkPhase(i)
            ' magn response
            InvChunkMagn(i) = (1 - HanningWin(i - (t3 + 1))) * InvChunkMagn(i) + HanningWin(i - (t3 + 1))
            InvChunkMagn(FFT_SIZE - i) = InvChunkMagn(i)
        Next
        ' Above the band the response becomes unit magnitude with constant slope t6, a pure delay,
        ' so nothing there is corrected.
        For i = t4 + 1 To FFT_SIZE / 2 - 1
            InvChunkPhase(i) = InvChunkPhase(i - 1) + t6
            InvChunkPhase(FFT_SIZE - i) = -InvChunkPhase(i)
            InvChunkMagn(i) = 1
            InvChunkMagn(FFT_SIZE - i) = 1
        Next
        ' Fractional Octave Smoothing Setup & fix Nyquist
        InvChunkMagn(FFT_SIZE / 2) = 1
        ' Nyquist has no mirror bin; its magnitude is forced to 1 and its phase is copied from the
        ' bin below.
        InvChunkPhase(FFT_SIZE / 2) = InvChunkPhase(FFT_SIZE / 2 - 1)
        ' Fractional Octave Smoothing

        t2 = 2 ^ (_SmoothOct / 2.0#)
        ' Window edges are round(i/t2) and round(i*t2). At 1/6 octave t2 is about 1.0595, so bin
        ' 1000 averages bins 944 to 1059 and bin 1 averages only itself.
        t1 = 1.0# / t2
        ' Averages go to Temp1 and Temp2 and are copied back afterwards, so every window reads
        ' unsmoothed values.
        Temp1 = New Double((FFT_SIZE / 2)) {}
        Temp2 = New Double((FFT_SIZE / 2)) {}
        ' Magnitude
        If _Mode = 0 Then
            ' SmoothType 0 skips smoothing, 1 smooths magnitude only, and any other positive value
            ' also smooths phase.
            If _SmoothType > 0 Then
                If _SmoothType = 1 Then
                    For i = 1 To FFT_SIZE / 2
                        ' Only bins more than _SmoothThr dB from 0 dB are averaged; the rest keep
                        ' their value.
                        If Math.Abs(20.0# * Math.Log10(InvChunkMagn(i))) > _SmoothThr Then
                            t3 = Math.Round(i * t1)
                            t4 = Math.Round(i * t2)
                            If t4 > (FFT_SIZE / 2) Then t4 = FFT_SIZE / 2
                            t6 = 0
                            For k = t3 To t4
                                t6 = t6 + InvChunkMagn(k)
                            Next
                            Temp1(i) = t6 / (t4 - t3 + 1)
                        Else
                            Temp1(i) = InvChunkMagn(i)
                        End If
                    Next
                    ' Copied back with mirroring; bin 0 is never touched and Nyquist has no
                    ' mirror.
                    For i = 1 To FFT_SIZE / 2 - 1
                        InvChunkMagn(i) = Temp1(i)
                        InvChunkMagn(FFT_SIZE - i) = Temp1(i)
                    Next
                    InvChunkMagn(FFT_SIZE \ 2) = Temp1(FFT_SIZE \ 2)
                Else
                    For i = 1 To FFT_SIZE / 2
                        If Math.Abs(20.0# * Math.Log10(InvChunkMagn(i))) > _SmoothThr Then
                            t3 = Math.Round(i * t1)
                            t4 = Math.Round(i * t2)
                            If t4 > (FFT_SIZE / 2) Then t4 = FFT_SIZE / 2
                            t6 = 0
                            For k = t3 To t4
                                t6 = t6 + InvChunkMagn(k)
                            Next
                            Temp1(i) = t6 / (t4 - t3 + 1)
                        Else
                            Temp1(i) = InvChunkMagn(i)
                        End If
                    Next
                    ' Phase averaging is not gated by the threshold and works on the unwrapped
                    ' phase.
                    For i = 1 To FFT_SIZE / 2
                        t3 = Math.Round(i * t1)
                        t4 = Math.Round(i * t2)
                        If t4 > (FFT_SIZE / 2) Then t4 = FFT_SIZE / 2
                        t6 = 0
                        For k = t3 To t4
                            t6 = t6 + InvChunkPhase(k)
                        Next
                        Temp2(i) = t6 / (t4 - t3 + 1)
                    Next
                    For i = 1 To FFT_SIZE / 2 - 1
                        InvChunkMagn(i) = Temp1(i)
                        InvChunkMagn(FFT_SIZE - i) = Temp1(i)
                        InvChunkPhase(i) = Temp2(i)
                        InvChunkPhase(FFT_SIZE - i) = -Temp2(i)
                    Next
                    InvChunkMagn(FFT_SIZE \ 2) = Temp1(FFT_SIZE \ 2)
                    InvChunkPhase(FFT_SIZE \ 2) = Temp2(FFT_SIZE \ 2)
                End If
            End If
        Else
            ' With magnitude fixed at 1, only phase smoothing applies, and only for SmoothType 2.
            If _SmoothType = 2 Then
                For i = 1 To FFT_SIZE / 2
                    t3 = Math.Round(i * t1)
                    t4 = Math.Round(i * t2)
                    If t4 > (FFT_SIZE / 2) Then t4 = FFT_SIZE / 2
                    t6 = 0
                    For k = t3 To t4
                        t6 = t6 + InvChunkPhase(k)
                    Next
                    Temp2(i) = t6 / (t4 - t3 + 1)
                Next
                For i = 1 To FFT_SIZE / 2 - 1
                    InvChunkPhase(i) = Temp2(i)
                    InvChunkPhase(FFT_SIZE - i) = -Temp2(i)
                Next
                InvChunkPhase(FFT_SIZE / 2) = Temp2(FFT_SIZE / 2)
            End If

        End If
        CompInvFFT = New Complex.ComplexDouble(FFT_SIZE - 1) {}
        For i = 0 To FFT_SIZE - 1
            CompInvFFT(i) = New Complex.ComplexDouble(InvChunkMagn(i) * Math.Cos(InvChunkPhase(i)), InvChunkMagn(i) * Math.Sin(InvChunkPhase(i)))
        Next

        ' Wiener deconvolution
        Dim Beta As Double, CoeffDivider As Double, tRealAB As Double, tImagAB As Double
        Dim RealCompInvFFT(FFT_SIZE - 1) As Complex.ComplexDouble
        ' Beta runs from 0 at Accuracy 10 (plain inversion) to 0.1 at Accuracy 1. Each bin becomes
        ' conj(H)(1+Beta)/(|H|^2+Beta): unit-magnitude bins invert to exactly 1/H, while with Beta
        ' 0.1 a bin of magnitude 0.1 gets gain 1.0 instead of 10.
        Beta = 0.1 * (10 - Accuracy) / 9
        For i = 0 To FFT_SIZE - 1
            'Wiener
            CoeffDivider = CompInvFFT(i).Real * CompInvFFT(i).Real + CompInvFFT(i).Imaginary * CompInvFFT(i).Imaginary
            tRealAB = CompInvFFT(i).Real / (CoeffDivider + Beta) * (1 + Beta)
            tImagAB = -CompInvFFT(i).Imaginary / (CoeffDivider + Beta) * (1 + Beta)
            RealCompInvFFT(i) = New Complex.ComplexDouble(tRealAB, tImagAB)
        Next
        Dim TempPhase() As Double = Utils.Unwrap(Utils.Angle(RealCompInvFFT))
        Dim TempMagn() As Double = Utils.Magn(RealCompInvFFT)
        For i = 0 To FFT_SIZE - 1
            ' Adding three whole turns leaves every bin's complex value unchanged but shifts the
            ' unwrapped values that the low-band adjustment works on.
            TempPhase(i) = TempPhase(i) + Math.PI * 6
        Next
        ' Width in octaves of the low-frequency transition: one octave, or half an octave for
        ' filters longer than 640 taps.
        Dim tFiltLen As Double = 1
        If _FLen > 640 Then
            tFiltLen = 0.5
        End If
        ' Filter Correction
        TargetCurveFreq_LowerFreqBin = Math.Round((_LowerFreq * 2 ^ (-(tFiltLen / 2.0)) / FreqOut))
        TargetCurveFreq_UpperFreqBin = Math.Round(((TargetCurveFreq_LowerFreqBin + 1) * 2 ^ (tFiltLen))) - 1
        'Unwrapped Mean Phase
        t5 = 0
        For i = TargetCurveFreq_LowerFreqBin To TargetCurveFreq_UpperFreqBin
            t5 = t5 + TempPhase(i)
        Next
        t5 = t5 / (TargetCurveFreq_UpperFreqBin - TargetCurveFreq_LowerFreqBin + 1)
        'LowerFreq Bin
        t4 = Math.Floor(_LowerFreq / FreqOut)
        ' t2 counts the whole turns in that bin's phase. Subtracting whole turns from every bin
        ' keeps the spectrum identical but brings the phase at t4 within half a turn of zero, so
        ' 7.0 rad becomes 0.72 and 10.0 becomes -2.57.
        t2 = Math.Floor(Math.Abs(TempPhase(t4)) / (2 * Math.PI))
        If Math.Abs(TempPhase(t4)) Mod (2 * Math.PI) < Math.PI Then
            'Adjust the phase so that the new LowerFreqBin Phase % (2*Pi) ~ 0
            For i = 0 To FFT_SIZE - 1
                TempPhase(i) = TempPhase(i) - Math.Sign(TempPhase(t4)) * t2 * 2 * Math.PI
            Next
        Else
            'Adjust the phase so that the new LowerFreqBin Phase % (2*Pi) ~ Pi
            For i = 0 To FFT_SIZE - 1
                TempPhase(i) = TempPhase(i) - Math.Sign(TempPhase(t4)) * (t2 + 1) * 2 * Math.PI
            Next
        End If
        'Zero Phase Response until TargetCurveAdjFreq(1) 
        t3 = t4 - TargetCurveFreq_LowerFreqBin
        ' Below LowerFreq the phase becomes a straight line from 0 at DC to the phase at t4, a
        ' constant delay.
        For i = 1 To t4
            TempPhase(i) = i / t4 * TempPhase(t4)
            TempPhase(FFT_SIZE - i) = -TempPhase(i)
        Next
        ' Up to the ramp start the magnitude is 1, so no correction. From there to t4 it fades
        ' linearly into the inverse: with t3 = 15, bin 37 keeps 1/15 of the correction and bin 51
        ' all of it.
        For i = 1 To TargetCurveFreq_LowerFreqBin
            TempMagn(i) = 1
            TempMagn(FFT_SIZE - i) = 1
        Next
        For i = (TargetCurveFreq_LowerFreqBin + 1) To t4
            TempMagn(i) = 1 - (i - TargetCurveFreq_LowerFreqBin) / t3 + ((i - TargetCurveFreq_LowerFreqBin) / t3) * TempMagn(i)
            TempMagn(FFT_SIZE - i) = TempMagn(i)
        Next
        ' Adjust DC value
        TempMagn(0) = 1
        ' DC gets unit gain and zero phase.
        TempPhase(0) = 0
        ' Cached for InvFilterUpdate, which reapplies the target curve to it on every edit.
        _TempCpxBuf = New Complex.ComplexDouble(FFT_SIZE - 1) {}
        For i = 0 To FFT_SIZE - 1
            _TempCpxBuf(i) = New Complex.ComplexDouble(TempMagn(i) * Math.Cos(TempPhase(i)), TempMagn(i) * Math.Sin(TempPhase(i)))
        Next
        ' Time axis in ms for the filter taps; tap 48 at 48 kHz is 1 ms.
        _PlotTime = New Double(_FLen - 1) {}
        For i = 0 To (_FLen - 1)
            _PlotTime(i) = (i * 1000) / Fs
        Next
        ' The convolved IR's axis is centred: index 4096 is 0 ms and index 0 is about -85.3 ms at
        ' 48 kHz.
        _IRxFIR_PlotTime = New Double(FFT_SIZE - 1) {}
        For i = 0 To FFT_SIZE - 1
            _IRxFIR_PlotTime(i) = (i - (FFT_SIZE / 2.0#)) * 1000.0# / (Fs)
        Next
        _PlotMagnFreq = New Double(FFT_SIZE \ 2) {}
        For i = 0 To FFT_SIZE \ 2
            _PlotMagnFreq(i) = i * FreqOut
        Next
        ' Group-delay points start one bin up, since each value comes from the phase step between
        ' bins i and i+1.
        _PlotGroupDelayFreq = New Double((FFT_SIZE / 2) - 1) {}
        For i = 0 To FFT_SIZE / 2 - 1
            _PlotGroupDelayFreq(i) = (i + 1) * FreqOut
        Next

        Return InvFilterUpdate()
    End Function

    ''' <summary>
    ''' Turns the cached inverse spectrum into _FLen coefficients and refreshes every plot array,
    ''' returning 1 if the taps had to be scaled down, else 0. It reads _TempCpxBuf and _TempIR, so
    ''' InvFilterGen must have run before.
    ''' </summary>
    Private Function InvFilterUpdate() As Integer
        Dim CompInvFFT As Complex.ComplexDouble()
        Dim ChunkMagn() As Double
        Dim ChunkPhase() As Double
        Dim InvFilterDelay As Double
        Dim WindowLength As Double
        Dim TempIR() As Double
        Dim n As Integer
        Dim thr As Double
        Dim CorrFFT() As Complex.ComplexDouble
        Dim CorrInvFFT() As Complex.ComplexDouble

        CompInvFFT = New Complex.ComplexDouble(FFT_SIZE - 1) {}
        ' The target curve's real gain scales both parts of each bin; upper bins reuse the gain of
        ' mirror bin FFT_SIZE - i, which keeps conjugate symmetry and a real IR.
        For i As Integer = 0 To FFT_SIZE / 2
            CompInvFFT(i) = New Complex.ComplexDouble(_TempCpxBuf(i).Real * _TargetCurve.EqResMagnLinear(i), _TempCpxBuf(i).Imaginary * _TargetCurve.EqResMagnLinear(i))
        Next
        For i As Integer = FFT_SIZE / 2 + 1 To FFT_SIZE - 1
            CompInvFFT(i) = New Complex.ComplexDouble(_TempCpxBuf(i).Real * _TargetCurve.EqResMagnLinear(FFT_SIZE - i), _TempCpxBuf(i).Imaginary * _TargetCurve.EqResMagnLinear(FFT_SIZE - i))
        Next
        ChunkMagn = Utils.Magn(CompInvFFT)
        ChunkPhase = Utils.Angle(CompInvFFT)
        ' Limits each bin's magnitude to MaxBoost dB while keeping its phase.
        thr = 10 ^ (_MaxBoost * 0.05)
        For i As Integer = 0 To FFT_SIZE - 1
            If ChunkMagn(i) > thr Then
                ChunkMagn(i) = thr
            End If
        Next
        For i As Integer = 0 To FFT_SIZE - 1
            CompInvFFT(i) = New Complex.ComplexDouble(ChunkMagn(i) * Math.Cos(ChunkPhase(i)), ChunkMagn(i) * Math.Sin(ChunkPhase(i)))
        Next
        CompInvFFT = FFT.FFT_Radix2(True, CompInvFFT, FFT_SIZE)

        TempIR = New Double(FFT_SIZE - 1) {}
        For i As Integer = 0 To FFT_SIZE - 1
            TempIR(i) = CompInvFFT(i).Real
        Next
        TempIR = Utils.FFTShift(TempIR)
        ' Delay and Length
        WindowLength = (1000 * _FLen) / (2 * _Fs)
        InvFilterDelay = (WindowLength - _Latency)
        n = Math.Round((InvFilterDelay * _Fs) / 1000)
        Dim MaxVal As Double = 0.0#
        ReDim _FilterCoeff(_FLen - 1)
        For i As Integer = 0 To _FLen - 1
            _FilterCoeff(i) = TempIR(CInt((FFT_SIZE - _FLen) / 2 + n + i - 1))
            If Math.Abs(_FilterCoeff(i)) > MaxVal Then
                MaxVal = Math.Abs(_FilterCoeff(i))
            End If
        Next
        Dim ClippInd As Integer = 0
        ' clip filter
        If MaxVal > 4 Then
            For i As Integer = 0 To _FLen - 1
                _FilterCoeff(i) = 4 * _FilterCoeff(i) / MaxVal
            Next
            ClippInd = 1
        End If
        ' Transformed with length FFT_SIZE so the results match the frequency axes built in
        ' InvFilterGen.
        CorrFFT = FFT.FFT_Radix2(False, _FilterCoeff, FFT_SIZE)
        ReDim _FilterMagn(FFT_SIZE \ 2)
        For k As Integer = 0 To FFT_SIZE \ 2
            ' Power in dB; the 1e-20 term floors silent bins at -200 dB instead of taking the log
            ' of zero.
            _FilterMagn(k) = 10 * Math.Log10(CorrFFT(k).Real ^ 2 + CorrFFT(k).Imaginary ^ 2 + 1 * 10 ^ -20)
        Next
        Dim CorrFFT_Phase() As Double = Utils.Unwrap(Utils.Angle(CorrFFT))
        ReDim _FilterGroupDelay(FFT_SIZE / 2 - 1)
        For i As Integer = 0 To FFT_SIZE \ 2 - 1
            ' Group delay in ms from the phase step between neighbouring bins: a pure 48-sample
            ' delay steps -2π·48/8192 per bin and gives 1 ms at 48 kHz.
            _FilterGroupDelay(i) = (-FFT_SIZE * 1000 / (2 * Math.PI * _Fs)) * (CorrFFT_Phase(i + 1) - CorrFFT_Phase(i))
        Next
        ' Calculate the IR of the Equalization Filter
        _IRxFIR = FFT_Filt(_FilterCoeff, _TempIR)
        CorrInvFFT = FFT.FFT_Radix2(False, Utils.FFTShift(_IRxFIR), FFT_SIZE)
        ReDim _IRxFIR_Magn(FFT_SIZE \ 2)
        For k As Integer = 0 To FFT_SIZE \ 2
            _IRxFIR_Magn(k) = 10 * Math.Log10(CorrInvFFT(k).Real ^ 2 + CorrInvFFT(k).Imaginary ^ 2 + 1 * 10 ^ -20)
        Next
        Dim CorrInvFFT_Phase() As Double = Utils.Unwrap(Utils.Angle(CorrInvFFT))
        ReDim _IRxFIR_GroupDelay(FFT_SIZE / 2 - 1)
        For i As Integer = 0 To FFT_SIZE \ 2 - 1
            _IRxFIR_GroupDelay(i) = (-FFT_SIZE * 1000 / (2 * Math.PI * _Fs)) * (CorrInvFFT_Phase(i + 1) - CorrInvFFT_Phase(i))
        Next
        Return ClippInd
    End Function

    ''' <summary>
    ''' Linear convolution through FFTs. The result of NextPowerOfTwo is used as an exponent of two,
    ''' and the transform length must reach Filter.Length + x.Length - 1 so the spectral product
    ''' does not wrap around. Only the first x.Length samples are returned, so output n sums
    ''' Filter(k)·x(n - k) and the tail past x is dropped.
    ''' </summary>
    Private Function FFT_Filt(ByVal Filter As Double(), ByVal x As Double()) As Double()
        Dim XLen As Integer = Utils.NextPowerOfTwo(Filter.Length + x.Length - 1)
        Dim rfftLength As Integer = 2 ^ XLen
        Dim FilterFFT As Complex.ComplexDouble() = FFT.FFT_Radix2(False, Filter, rfftLength)
        Dim xFFT As Complex.ComplexDouble() = FFT.FFT_Radix2(False, x, rfftLength)
        Dim Filtered As Complex.ComplexDouble() = New Complex.ComplexDouble(rfftLength - 1) {}
        For n As Integer = 0 To rfftLength - 1
            Filtered(n) = FilterFFT(n) * xFFT(n)
        Next
        Dim FilteredIFFT() As Complex.ComplexDouble = FFT.FFT_Radix2(True, Filtered, rfftLength)
        Dim Outx() As Double = New Double(x.Length - 1) {}
        For n As Integer = 0 To x.Length - 1
            Outx(n) = FilteredIFFT(n).Real
        Next
        Return Outx
    End Function
#End Region

End Class
