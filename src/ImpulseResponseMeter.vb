' Plays a test wave file on an ASIO device through NAudio while recording one input channel, then
' turns a recorded sweep into an impulse response and derives plot data from impulse responses
' supplied by the caller. Measure and MicTest each check the device, channels and files, write the
' test signal plus trailing silence to tmp.wav, start playback with a recording callback, and hand
' off to a background thread that polls the sample counter. Measure's thread deconvolves Rec.wav
' with the stored inverse sweep through FFT_Filt and scales the result with ComputeNormFactor.
' Import, Window and InterpolateMeasure work on caller arrays laid out on the FFT_SIZE grid. The
' device, readers, counters, progress and peak level are shared instance state, so the busy checks
' let only one measure or test run at a time. Measure, MicTest, Import, Window and
' InterpolateMeasure return at once until Init has stored the accepted seed.
Imports System.IO
Imports System.Threading
Imports NAudio.Wave

''' <summary>
''' With ClassInterfaceType.None, COM clients reach this class only through IImpulseResponseMeter
''' and get no generated class interface.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class ImpulseResponseMeter
    Implements IImpulseResponseMeter


    ''' <summary>
    ''' A measurement moves from RECORDING to COMPUTING to COMPLETED. STOPPED is only the initial
    ''' value, and a COMPLETED measurement does not block a new one.
    ''' </summary>
    Private Enum eMeasureStatus
        MEASURE_STOPPED
        MEASURE_RECORDING
        MEASURE_COMPUTING
        MEASURE_COMPLETED
    End Enum

    Private Enum eMicTestStatus
        TEST_STOPPED
        TEST_RUNNING
    End Enum

    ''' <summary>
    ''' This is the common grid length for IR_Compute's normalization, Import's plots and
    ''' InterpolateMeasure's output. At 48000 Hz it spans about 170.67 ms, with bins 5.859 Hz apart.
    ''' </summary>
    Const FFT_SIZE As Integer = 8192

    Private AsioHelper As New IASIO
    Private AsioDev As AsioOut
    Dim SweepReader As AudioFileReader  'file reader
    Private RecWriter As WaveFileWriter
    ''' <summary>
    ''' This holds the smoothed recording level read by RecPeakValue. It is reset to this small
    ''' non-zero floor when a measure or test ends.
    ''' </summary>
    Private PeakValue As Single = 0.00001
    ''' <summary>
    ''' The ASIO callback thread adds to this counter and the polling thread reads it. It is set to
    ''' zero before each Play.
    ''' </summary>
    Private RecordedSampleCount As Integer
    Dim PlaybackTotSamples As Integer
    ''' <summary>
    ''' This is filled by Measure and kept until IR_Compute, on the background thread, uses it as
    ''' the deconvolution filter.
    ''' </summary>
    Dim InvSweepSamples(1) As Single
    Dim Fs As Integer
    Dim Progress As Integer
    Dim BgThread As Thread
    Dim _MeasureStatus As eMeasureStatus = eMeasureStatus.MEASURE_STOPPED
    Dim _MicTestStatus As eMicTestStatus = eMicTestStatus.TEST_STOPPED
    ''' <summary>
    ''' It stays zero unless Init receives the one accepted value. Zero makes the public operations
    ''' return early.
    ''' </summary>
    Dim _Seed As Integer = 0

    Private _IR_Samples() As Double
    Private _IR_PlotSamples() As Double
    Private _IR_PlotTime() As Double
    Private _IR_Magn() As Double
    Private _IR_MagnFreq() As Double
    Private _IR_GroupDelay() As Double
    Private _IR_GroupDelayFreq() As Double
    Private _ExtIr() As Double


    ''' <summary>
    ''' Any other seed leaves _Seed unchanged. Because of that, a seed accepted earlier stays in
    ''' force, and the function always returns 0.
    ''' </summary>
    Public Function Init(ByVal Seed As Integer) As Integer Implements IImpulseResponseMeter.Init

        If Seed = 2101243189 Then
            _Seed = Seed
        End If

        Return 0
    End Function


    Public ReadOnly Property IR_Samples() As Double() Implements IImpulseResponseMeter.IR_Samples
        Get
            Return _IR_Samples
        End Get
    End Property
    Public ReadOnly Property IR_PlotSamples() As Double() Implements IImpulseResponseMeter.IR_PlotSamples
        Get
            Return _IR_PlotSamples
        End Get
    End Property

    Public ReadOnly Property IR_PlotTime() As Double() Implements IImpulseResponseMeter.IR_PlotTime
        Get
            Return _IR_PlotTime
        End Get
    End Property

    Public ReadOnly Property IR_Magn() As Double() Implements IImpulseResponseMeter.IR_Magn
        Get
            Return _IR_Magn
        End Get
    End Property

    Public ReadOnly Property IR_MagnFreq() As Double() Implements IImpulseResponseMeter.IR_MagnFreq
        Get
            Return _IR_MagnFreq
        End Get
    End Property

    Public ReadOnly Property IR_GroupDelay() As Double() Implements IImpulseResponseMeter.IR_GroupDelay
        Get
            Return _IR_GroupDelay
        End Get
    End Property

    Public ReadOnly Property IR_GroupDelayFreq() As Double() Implements IImpulseResponseMeter.IR_GroupDelayFreq
        Get
            Return _IR_GroupDelayFreq
        End Get
    End Property

    ''' <summary>
    ''' The return value is an error message, or an empty string once recording has started. The
    ''' measurement itself finishes later on BgThread, so callers poll MeasureStatus and
    ''' ActivityProgress and then read IR_Samples.
    ''' </summary>
    Public Function Measure(ByVal DevIndex As Integer, ByVal RecCh As Integer, ByVal PlayCh As Integer, ByVal SamplingRate As Integer,
                            ByVal ReverbTimeMs As Integer, ByVal SweepWav As String, ByVal InvSweepWav As String) As String Implements IImpulseResponseMeter.Measure

        Dim AvailableDevices() As String

        ' Without the accepted seed nothing is opened or started, and the empty string is
        ' returned.
        If _Seed = 0 Then Return ""

        ' Measure and MicTest share AsioDev, SweepReader, the counters and BgThread. Either
        ' running operation therefore blocks both.
        If (_MeasureStatus = eMeasureStatus.MEASURE_RECORDING) Or (_MeasureStatus = eMeasureStatus.MEASURE_COMPUTING) Or (_MicTestStatus = eMicTestStatus.TEST_RUNNING) Then
            Return "ASIO device busy"
        End If
        Try
            AsioDev = New AsioOut(DevIndex)
        Catch
            ' The driver list is fetched only to name the failing device in the message. An index
            ' outside the list gets the generic text.
            AvailableDevices = AsioHelper.GetAvailableAsioDrivers()
            If (DevIndex >= 0) And (DevIndex < AvailableDevices.Length) Then
                DeviceClose()
                Return "Can't open " & AvailableDevices(DevIndex) & " device"
            Else
                DeviceClose()
                Return "Can't open ASIO device"
            End If
        End Try

        If (RecCh < 0) Or (RecCh >= AsioDev.DriverInputChannelCount) Then
            DeviceClose()
            Return "Invalid recording channel"
        End If

        If (PlayCh < 0) Or (PlayCh >= AsioDev.DriverOutputChannelCount) Then
            DeviceClose()
            Return "Invalid playback channel"
        End If

        If System.IO.File.Exists(SweepWav) = False Then
            DeviceClose()
            Return "File " & SweepWav & " not found"
        End If
        If System.IO.File.Exists(InvSweepWav) = False Then
            DeviceClose()
            Return "File " & InvSweepWav & " not found"
        End If

        Fs = SamplingRate

        ' These offsets select which single input and output channel the driver maps. That is why
        ' each was range-checked against the driver's channel counts above.
        AsioDev.InputChannelOffset = RecCh
        AsioDev.ChannelOffset = PlayCh

        Dim ReaderSweep As WaveFileReader
        Dim SweepSamples() As Single
        Try
            '=== Read inverse sweep ===
            Dim ReaderInvSweep As New WaveFileReader(InvSweepWav)
            ' The array is sized by the inverse sweep's SampleCount and then kept in the field for
            ' IR_Compute.
            ReDim InvSweepSamples(ReaderInvSweep.SampleCount - 1)
            ReaderInvSweep.ToSampleProvider.Read(InvSweepSamples, 0, ReaderInvSweep.SampleCount)
            ReaderInvSweep.Close()

            '=== Read sweep & write temp file ===
            ReaderSweep = New WaveFileReader(SweepWav)
            ReDim SweepSamples(ReaderSweep.SampleCount - 1)
            ReaderSweep.ToSampleProvider.Read(SweepSamples, 0, ReaderSweep.SampleCount)
        Catch
            ' A file that is not a readable wave file: the driver is released, the error passed on.
            DeviceClose()
            Throw
        End Try
        Dim WriterSweep As WaveFileWriter = Nothing
        Try
            WriterSweep = New WaveFileWriter("tmp.wav", ReaderSweep.WaveFormat)
            WriterSweep.WriteSamples(SweepSamples, 0, SweepSamples.Length)
            ' The silence covers the reverb tail plus 4 s. For example, 48000 Hz and 1000 ms give
            ' 48000 * 5000 / 1000 = 240000 zero samples after the sweep.
            Dim Silence(CInt(SamplingRate * (ReverbTimeMs + 4000) / 1000) - 1) As Single
            For ix As Integer = 0 To Silence.Length - 1
                Silence(ix) = 0
            Next
            WriterSweep.WriteSamples(Silence, 0, Silence.Length)
        Catch
            DeviceClose()
            ReaderSweep.Close()
            If WriterSweep IsNot Nothing Then WriterSweep.Dispose()
            Return "Can't create temp wav file"
        End Try
        WriterSweep.Close()
        ReaderSweep.Close()

        '=== Open temp wav ===
        SweepReader = New AudioFileReader("tmp.wav")
        Try
            ' This sets up one recording channel at the requested rate with tmp.wav as the
            ' playback source. A driver that rejects the rate ends here with the device closed.
            AsioDev.InitRecordAndPlayback(SweepReader, 1, SamplingRate)
        Catch ex As Exception
            DeviceClose()
            SweepReader.Close()
            Return "Invalid recording sampling rate"
        End Try
        ' The handler is attached only after initialization succeeds, so a failed setup leaves no
        ' callback writing to RecWriter.
        AddHandler AsioDev.AudioAvailable, AddressOf Measure_AudioAvailable

        ' RecWriter must exist before Play, because Measure_AudioAvailable writes to it from the
        ' first buffer onward.
        RecWriter = New WaveFileWriter("Rec.wav", New WaveFormat(SamplingRate, 1))
        ' The temp file's length is converted to sample frames. For example, a 3 s sweep plus 5 s
        ' of silence at 48000 Hz gives 8000 * 48000 / 1000 = 384000.
        PlaybackTotSamples = (SweepReader.TotalTime.TotalMilliseconds * SweepReader.WaveFormat.SampleRate) / 1000
        RecordedSampleCount = 0
        Progress = 0

        AsioDev.Play()
        ' The status is set after Play. A poll made in between still sees the previous status.
        _MeasureStatus = eMeasureStatus.MEASURE_RECORDING

        BgThread = New Thread(New ThreadStart(AddressOf MeasureBackgroundTask))
        BgThread.Start()

        Return ""
    End Function

    ''' <summary>
    ''' This follows the same validation and start-up path as Measure but records nothing to disk.
    ''' Callers watch RecPeakValue and ActivityProgress until MicTestStatus returns to stopped.
    ''' </summary>
    Public Function MicTest(ByVal DevIndex As Integer, ByVal RecCh As Integer, ByVal PlayCh As Integer, ByVal Fs As Integer, ByVal TestWav As String) As String Implements IImpulseResponseMeter.MicTest

        Dim AvailableDevices() As String

        If _Seed = 0 Then Return ""

        If (_MeasureStatus = eMeasureStatus.MEASURE_RECORDING) Or (_MeasureStatus = eMeasureStatus.MEASURE_COMPUTING) Or (_MicTestStatus = eMicTestStatus.TEST_RUNNING) Then
            Return "ASIO device busy"
        End If
        Try
            AsioDev = New AsioOut(DevIndex)
        Catch
            AvailableDevices = AsioHelper.GetAvailableAsioDrivers()
            If (DevIndex >= 0) And (DevIndex < AvailableDevices.Length) Then
                DeviceClose()
                Return "Can't open " & AvailableDevices(DevIndex) & " device"
            Else
                DeviceClose()
                Return "Can't open ASIO device"
            End If
        End Try

        If (RecCh < 0) Or (RecCh >= AsioDev.DriverInputChannelCount) Then
            DeviceClose()
            Return "Invalid recording channel"
        End If

        If (PlayCh < 0) Or (PlayCh >= AsioDev.DriverOutputChannelCount) Then
            DeviceClose()
            Return "Invalid playback channel"
        End If

        If System.IO.File.Exists(TestWav) = False Then
            DeviceClose()
            Return "File " & TestWav & " not found"
        End If

        AsioDev.InputChannelOffset = RecCh
        AsioDev.ChannelOffset = PlayCh

        '=== Read sweep & write temp file ===
        Dim ReaderSweep As WaveFileReader
        Dim SweepSamples() As Single
        Try
            ReaderSweep = New WaveFileReader(TestWav)
            ReDim SweepSamples(ReaderSweep.SampleCount - 1)
            ReaderSweep.ToSampleProvider.Read(SweepSamples, 0, ReaderSweep.SampleCount)
        Catch
            DeviceClose()
            Throw
        End Try
        Dim WriterSweep As WaveFileWriter = Nothing
        Try
            WriterSweep = New WaveFileWriter("tmp.wav", ReaderSweep.WaveFormat)
            WriterSweep.WriteSamples(SweepSamples, 0, SweepSamples.Length)
            ' Only the fixed 4 s of silence is appended here. The polling threshold of total minus
            ' 4 s therefore falls exactly at the end of the test signal.
            Dim Silence(CInt(Fs * 4000 / 1000) - 1) As Single
            For ix As Integer = 0 To Silence.Length - 1
                Silence(ix) = 0
            Next
            WriterSweep.WriteSamples(Silence, 0, Silence.Length)
        Catch
            DeviceClose()
            ReaderSweep.Close()
            If WriterSweep IsNot Nothing Then WriterSweep.Dispose()
            Return "Can't create temp wav file"
        End Try
        WriterSweep.Close()
        ReaderSweep.Close()

        '=== Open temp wav ===
        SweepReader = New AudioFileReader("tmp.wav")
        Try
            AsioDev.InitRecordAndPlayback(SweepReader, 1, Fs)
        Catch ex As Exception
            DeviceClose()
            SweepReader.Close()
            Return "Invalid recording sampling rate"
        End Try
        ' MicTest's handler only updates the level and counter, so no RecWriter is opened for a
        ' test.
        AddHandler AsioDev.AudioAvailable, AddressOf MicTest_AudioAvailable

        PlaybackTotSamples = (SweepReader.TotalTime.TotalMilliseconds * SweepReader.WaveFormat.SampleRate) / 1000
        RecordedSampleCount = 0
        Progress = 0

        AsioDev.Play()
        _MicTestStatus = eMicTestStatus.TEST_RUNNING

        BgThread = New Thread(New ThreadStart(AddressOf MicTestBackgroundTask))
        BgThread.Start()

        Return ""
    End Function

    ''' <summary>
    ''' AsioOut raises this for each driver buffer. It updates the level meter and the counter and
    ''' appends the buffer to Rec.wav.
    ''' </summary>
    Private Sub Measure_AudioAvailable(ByVal sender As Object, ByVal e As AsioAudioAvailableEventArgs)
        Dim RecBuffer() As Single = e.GetAsInterleavedSamples()
        Dim CurVal As Single
        Dim MaxVal As Single = 0
        For i As Integer = 0 To RecBuffer.Length - 1
            CurVal = Math.Abs(RecBuffer(i))
            If (CurVal > MaxVal) Then
                MaxVal = CurVal
            End If
        Next
        ' This is exponential smoothing of each buffer's absolute peak. For example, starting from
        ' 0.00001, a buffer peaking at 0.5 gives 0.8 * 0.00001 + 0.2 * 0.5 = 0.100008.
        PeakValue = CSng(0.8 * PeakValue + 0.2 * MaxVal)
        ' The buffer is interleaved. With the single recording channel set up in
        ' InitRecordAndPlayback, its length equals the number of frames, matching
        ' PlaybackTotSamples.
        RecordedSampleCount += RecBuffer.Length

        RecWriter.WriteSamples(RecBuffer, 0, RecBuffer.Length)
    End Sub

    ''' <summary>
    ''' This handler does the same level and count update as Measure_AudioAvailable but writes
    ''' nothing.
    ''' </summary>
    Private Sub MicTest_AudioAvailable(ByVal sender As Object, ByVal e As AsioAudioAvailableEventArgs)
        Dim RecBuffer() As Single = e.GetAsInterleavedSamples()
        Dim CurVal As Single
        Dim MaxVal As Single = 0
        For i As Integer = 0 To RecBuffer.Length - 1
            CurVal = Math.Abs(RecBuffer(i))
            If (CurVal > MaxVal) Then
                MaxVal = CurVal
            End If
        Next
        PeakValue = CSng(0.8 * PeakValue + 0.2 * MaxVal)
        RecordedSampleCount += RecBuffer.Length
    End Sub

    ''' <summary>
    ''' It returns at once when no device is open, so every error path and the background threads
    ''' can call it. It clears AsioDev so that a later Measure or MicTest creates a new device.
    ''' </summary>
    Private Sub DeviceClose()
        If AsioDev Is Nothing Then Return
        AsioDev.Stop()
        AsioDev.Dispose()
        AsioDev = Nothing
    End Sub

    ''' <summary>
    ''' This runs on BgThread. It turns the sample counter into recording progress, then finishes
    ''' the measurement on the same thread.
    ''' </summary>
    Private Sub MeasureBackgroundTask()
        Dim PerctComplete As Integer

        ' Polls every 100 ms. The last 4 s of silence are not waited for. For example, at 48000 Hz
        ' with 408000 total and 108000 recorded, progress is 100 * 108000 / 216000 = 50%.
        Do While (True)
            PerctComplete = 100.0F * RecordedSampleCount / (PlaybackTotSamples - 4 * SweepReader.WaveFormat.SampleRate)

            If (PerctComplete < 0) Then
                PerctComplete = 0
            ElseIf (PerctComplete > 100) Then
                PerctComplete = 100
            End If
            Progress = PerctComplete

            ' The device is stopped before RecWriter is closed so that no callback writes to the
            ' file after its header is finalized. IR_Compute then reopens Rec.wav.
            If (RecordedSampleCount >= (PlaybackTotSamples - 4 * SweepReader.WaveFormat.SampleRate)) Then
                DeviceClose()
                SweepReader.Close()
                RecWriter.Close()
                Progress = 0
                ' Progress goes back to 0 and then climbs through 10, 40 and 70 inside IR_Compute
                ' and FFT_Filt before reaching 100.
                _MeasureStatus = eMeasureStatus.MEASURE_COMPUTING
                IR_Compute()
                _MeasureStatus = eMeasureStatus.MEASURE_COMPLETED
                PeakValue = 0.00001
                Progress = 100
                ' Only tmp.wav is removed here. Rec.wav is deleted by IR_Compute once it has been
                ' read.
                File.Delete("tmp.wav")
                Exit Do
            End If

            Thread.Sleep(100)
        Loop

    End Sub
    ''' <summary>
    ''' This runs on BgThread for a mic test. It ends once the test signal has played, without
    ''' waiting for the 4 s of silence.
    ''' </summary>
    Private Sub MicTestBackgroundTask()
        Dim PerctComplete As Integer

        Do While (True)
            PerctComplete = 100.0F * RecordedSampleCount / (PlaybackTotSamples - 4 * SweepReader.WaveFormat.SampleRate)

            If (PerctComplete < 0) Then
                PerctComplete = 0
            ElseIf (PerctComplete > 100) Then
                PerctComplete = 100
            End If
            Progress = PerctComplete

            ' Progress and the peak are reset before the device closes. The status changes to
            ' stopped last, so a new operation is not let in until the device and reader are
            ' released.
            If (RecordedSampleCount >= (PlaybackTotSamples - 4 * SweepReader.WaveFormat.SampleRate)) Then
                PeakValue = 0.00001
                Progress = 100
                DeviceClose()
                SweepReader.Close()
                _MicTestStatus = eMicTestStatus.TEST_STOPPED
                Exit Do
            End If

            Thread.Sleep(100)
        Loop

    End Sub

    ''' <summary>
    ''' Deconvolves the recording with the inverse sweep and cuts 40 ms on each side of the
    ''' strongest sample. It scales that slice by a gain found from its spectrum and stores it in
    ''' _IR_Samples.
    ''' </summary>
    Private Sub IR_Compute()

        Dim PadIrSamples() As Double
        Dim IrFftSamples(FFT_SIZE - 1) As Double
        Dim PeakLoc As Integer
        Dim LowFreq As Integer
        Dim HiFreq As Integer
        Dim DeltaMs As Integer
        Dim DeltaSamples As Integer
        Dim nStart As Integer
        Dim nEnd As Integer
        Dim IrSmpLen As Integer
        Dim n As Integer
        Dim IrFFT() As Complex.ComplexDouble
        Dim NormFactor As Double


        '=== Open rec wav ===
        Dim ReaderRec As New WaveFileReader("Rec.wav")
        Dim RecordedSamples(ReaderRec.SampleCount - 1) As Single
        ReaderRec.ToSampleProvider.Read(RecordedSamples, 0, ReaderRec.SampleCount)
        ReaderRec.Close()
        ' The recording is deleted right after it is read into memory.
        File.Delete("Rec.wav")

        ' Both signals are widened to Double because FFT_Filt and the FFT routine take Double
        ' arrays.
        Dim InvSweep(InvSweepSamples.Length - 1) As Double
        Dim RecorderSeq(RecordedSamples.Length - 1) As Double
        For n = 0 To InvSweepSamples.Length - 1
            InvSweep(n) = InvSweepSamples(n)
        Next
        For n = 0 To RecordedSamples.Length - 1
            RecorderSeq(n) = RecordedSamples(n)
        Next

        Progress = 10
        ' The output has the recording's length and holds the inverse-sweep filtered recording,
        ' whose strongest sample is taken as the impulse peak.
        PadIrSamples = FFT_Filt(InvSweep, RecorderSeq)

        PeakLoc = Utils.FindPeakIdx(PadIrSamples)
        LowFreq = 300
        HiFreq = 8000
        DeltaMs = 40
        ' At 48000 Hz this gives 40 * 48000 / 1000 = 1920 samples on each side of the peak.
        DeltaSamples = (DeltaMs * Fs) / 1000

        ' If the peak lies too close to the start, the half-width shrinks to PeakLoc so the slice
        ' stays centred on the peak.
        nStart = PeakLoc - DeltaSamples
        If (nStart < 0) Then
            DeltaSamples += nStart
            nStart = 0
        End If

        ' The same rule applies at the end: the half-width becomes the room left after the peak,
        ' and nStart is recomputed to keep the slice symmetric.
        nEnd = PeakLoc + DeltaSamples
        If (nEnd > PadIrSamples.Length - 1) Then
            nEnd = PadIrSamples.Length - 1
            DeltaSamples = nEnd - PeakLoc
            nStart = PeakLoc - DeltaSamples
        End If

        ' The slice always has an odd length with the peak in the middle, for example 2 * 1920 + 1
        ' = 3841.
        IrSmpLen = DeltaSamples + 1 + DeltaSamples

        For n = 0 To IrSmpLen - 1
            ' The peak lands at index FFT_SIZE \ 2 - 1. With a half-width of 1920, the slice fills
            ' indices 2175 to 6015 of the 8192-point buffer, and the rest stays zero.
            IrFftSamples((FFT_SIZE \ 2 - DeltaSamples) + n - 1) = PadIrSamples(nStart + n)
        Next

        ' The spectrum is used only to derive the gain. The stored samples are the time-domain
        ' slice after scaling.
        IrFFT = FFT.FFT_Radix2(False, IrFftSamples, FFT_SIZE)

        ' Only the bins from DC up to Nyquist are passed in.
        NormFactor = ComputeNormFactor(IrFFT, FFT_SIZE \ 2 + 1)

        For n = 0 To FFT_SIZE - 1
            IrFftSamples(n) *= NormFactor
        Next

        ReDim _IR_Samples(IrSmpLen - 1)
        For n = 0 To IrSmpLen - 1
            ' The slice is read back from the same offsets it was written to, so _IR_Samples holds
            ' exactly the scaled 2 * DeltaSamples + 1 samples.
            _IR_Samples(n) = IrFftSamples((FFT_SIZE \ 2 - DeltaSamples) + n - 1)
        Next

    End Sub


    ''' <summary>
    ''' Returns a linear amplitude gain that brings the strongest part of the first N bins to about
    ''' 0 dB. It averages the dB of the bins within 20 dB of the maximum, then refines the gain in
    ''' 0.2 dB steps.
    ''' </summary>
    Public Function ComputeNormFactor(ByVal FD() As Complex.ComplexDouble, ByVal N As Integer) As Double
        Dim DB(N - 1) As Double
        Dim SgnDB() As Integer
        Dim ix As Integer, count As Integer, dBMax As Double, dBSum As Double, dBTot As Double
        Dim dBGain As Double


        ReDim SgnDB(N - 1)

        For ix = 0 To N - 1
            ' This is the power in dB. The 1.0E-20 term keeps Log10 finite, so a zero bin reads
            ' -200 dB.
            DB(ix) = 10D * Math.Log10(FD(ix).Real * FD(ix).Real + FD(ix).Imaginary * FD(ix).Imaginary + 1.0E-20)
        Next

        dBMax = -200D
        For ix = 0 To N - 1
            If (DB(ix) > dBMax) Then
                dBMax = DB(ix)
            End If
        Next

        ' The loudest bin always passes the 20 dB test, so count is at least 1 whenever N is at
        ' least 1. A spectrum that is all zeros selects every bin.
        count = 0
        dBSum = 0D
        For ix = 0 To N - 1
            If ((dBMax - DB(ix)) < 20D) Then
                dBSum += DB(ix)
                SgnDB(ix) = 1
                count += 1
            End If
        Next

        dBTot = dBSum / count
        ' The first estimate is the gain that brings the mean of the selected bins to 0 dB.
        dBGain = -dBTot

        For ix = 0 To N - 1
            DB(ix) += dBGain
        Next

        Dim cMin As Double = 1.0E+10
        Dim iMin As Integer = 0
        Dim q, a, B As Double
        ' This tries offsets from -5 dB to +5 dB in 0.2 dB steps. It keeps the first offset with
        ' the smallest sum of square roots of the selected bins' distance from 0 dB, and ties go
        ' to the lower offset.
        For cIX As Integer = -25 To 25
            a = cIX * 0.2
            B = 0D
            For ix = 0 To N - 1
                If (SgnDB(ix) <> 0) Then
                    q = DB(ix) + a
                    If (q < 0D) Then
                        q = -q
                    End If
                    ' A square-root cost grows more slowly than a linear or squared one, so a few
                    ' far-off bins pull the choice less.
                    B += Math.Sqrt(q)
                End If
            Next
            If (B < cMin) Then
                cMin = B
                iMin = cIX
            End If
        Next
        dBGain += iMin * 0.2

        ' The dB gain is converted to amplitude. For example, selected bins all at -6 dB give a
        ' gain of +6 dB and an offset of 0, so the return value is 10^0.3, about 1.995.
        Return 10D ^ (dBGain * 0.05)
    End Function

    ''' <summary>
    ''' Convolves x with Filter through the FFT and keeps only the first x.Length output samples.
    ''' Progress is moved to 40 and 70 along the way.
    ''' </summary>
    Public Function FFT_Filt(ByVal Filter() As Double, ByVal x() As Double) As Double()

        Dim N As Integer, K_x As Integer, K As Integer

        Dim FFT_X_filter() As Complex.ComplexDouble, FFT_X() As Complex.ComplexDouble
        Dim FFT_Y() As Complex.ComplexDouble, y() As Complex.ComplexDouble
        Dim n_x As Integer
        Dim k1 As Integer


        N = Filter.Length + x.Length - 1
        K = Utils.NextPowerOfTwo(N)
        ' Utils.NextPowerOfTwo's result is used as an exponent here, so k1 is a power of two.
        k1 = Math.Pow(2D, K)
        FFT_X_filter = FFT.FFT_Radix2(False, Filter, k1)
        Progress = 40

        FFT_X = FFT.FFT_Radix2(False, x, k1)
        Progress = 70
        ReDim FFT_Y(k1 - 1)
        For K_x = 0 To k1 - 1
            ' This is a pointwise product of the spectra, which is circular convolution of the
            ' zero-padded inputs. It equals linear convolution because k1 covers the full
            ' Filter.Length + x.Length - 1 output.
            FFT_Y(K_x) = FFT_X_filter(K_x) * FFT_X(K_x)
        Next
        y = FFT.FFT_Radix2(True, FFT_Y, k1)
        ' The tail past x.Length - 1 is dropped.
        n_x = x.Length - 1
        Dim FiltOut(n_x) As Double
        For K_x = 0 To n_x
            FiltOut(K_x) = y(K_x).Real
        Next
        Return FiltOut
    End Function

    ''' <summary>
    ''' Stores IR as the current response and builds FFT_SIZE-point time and frequency plot data
    ''' from it. Fs is replaced by SamplingRate.
    ''' </summary>
    Public Function Import(ByRef IR() As Double, ByVal SamplingRate As Integer) As Integer Implements IImpulseResponseMeter.Import

        Dim n As Integer
        Dim IR_FFT() As Complex.ComplexDouble

        If (_Seed = 0) Then Return 0

        ' This keeps a reference to the caller's array rather than a copy. Later changes to that
        ' array show through IR_Samples.
        _IR_Samples = IR
        Fs = SamplingRate
        Dim deltaf As Double = Fs / FFT_SIZE

        ReDim _IR_PlotTime(FFT_SIZE - 1)
        For n = 0 To FFT_SIZE - 1
            ' The time axis runs in milliseconds, centred on FFT_SIZE \ 2. At 48000 Hz it spans
            ' -85.33 ms to about +85.31 ms in 0.0208 ms steps.
            _IR_PlotTime(n) = (n - FFT_SIZE \ 2) * 1000.0 / Fs
        Next

        Dim PeakIdx As Integer = (_IR_Samples.Length \ 2)

        'Allocate FFT FFT_SIZE samples
        ReDim _IR_PlotSamples(FFT_SIZE - 1)
        For n = 0 To IR.Length - 1
            ' The middle sample of IR goes to index FFT_SIZE \ 2. IR must be short enough that the
            ' offsets FFT_SIZE \ 2 - Length \ 2 + n stay inside the 8192-sample buffer.
            _IR_PlotSamples(FFT_SIZE \ 2 - PeakIdx + n) = IR(n)
        Next
        IR_FFT = FFT.FFT_Radix2(False, Utils.FFTShift(_IR_PlotSamples), FFT_SIZE)

        'Compute and save the IR Frequency Response Magnitude
        ReDim _IR_Magn(FFT_SIZE / 2)
        ReDim _IR_MagnFreq(FFT_SIZE / 2)
        For n = 0 To FFT_SIZE / 2
            ' This fills FFT_SIZE / 2 + 1 bins, DC through Nyquist, in dB of power with a -200 dB
            ' floor. At 48000 Hz deltaf is 5.859 Hz.
            _IR_Magn(n) = 10D * Math.Log10(IR_FFT(n).Real ^ 2D + IR_FFT(n).Imaginary ^ 2D + 1.0E-20)
            _IR_MagnFreq(n) = n * deltaf
        Next

        'Compute and save the IR Group Delay
        Dim FaseComplessa() As Double

        FaseComplessa = Utils.Unwrap(Utils.Angle(IR_FFT))

        ReDim _IR_GroupDelay(FFT_SIZE / 2 - 1)
        ReDim _IR_GroupDelayFreq(FFT_SIZE / 2 - 1)
        For n = 0 To FFT_SIZE / 2 - 1
            ' Group delay is minus the phase step over the angular step 2 * pi * Fs / FFT_SIZE, in
            ' milliseconds. Each value is labelled with the upper bin of its pair, so the
            ' frequencies start at deltaf.
            _IR_GroupDelay(n) = -1000D * FFT_SIZE / (2D * Math.PI * Fs) * (FaseComplessa(n + 1) - FaseComplessa(n))
            _IR_GroupDelayFreq(n) = (n + 1) * deltaf
        Next

        Return 0
    End Function

    ''' <summary>
    ''' Builds a time-domain response from a measured magnitude and phase table, centred on FFT_SIZE
    ''' \ 2 and scaled by ComputeNormFactor. The result is stored in _ExtIr and returned. Freq needs
    ''' at least two points.
    ''' </summary>
    Public Function InterpolateMeasure(ByRef Freq() As Double, ByRef MagndB() As Double, ByRef PhaseDeg() As Double) As Double() Implements IImpulseResponseMeter.InterpolateMeasure

        Dim UpperLogFreq, B, FracIndex As Double, kA As Integer, Index As Double, FFTsize As Integer
        Dim C() As Complex.ComplexDouble
        Dim FFTdata() As Complex.ComplexDouble
        Dim MagnY() As Double
        Dim fc As Double
        Dim PhaseY As Double
        Dim rawMag() As Double
        Dim Mag As Double
        Dim hFFTSize As Integer
        Dim FFTRes As Double
        Dim LowerLogFreq As Double
        Dim Spl21, Spl22 As Double
        Dim k As Integer

        If _Seed = 0 Then Return Nothing

        ' Assume given Freq is sorted and has constant freq spacing
        Dim RefFs As Integer = 48000

        Dim DeltaF As Double
        DeltaF = Freq(1) - Freq(0)

        ' The transform length is a power of two derived from 48000 / DeltaF. FFTRes is its bin
        ' width, for example 5.859 Hz when FFTsize is 8192.
        FFTsize = 2 ^ Utils.NextPowerOfTwo(CInt(RefFs / DeltaF))
        hFFTSize = FFTsize \ 2
        FFTRes = RefFs / FFTsize


        ' Account sensor cutoffs in interpolation
        ' Deal with DC and Nyquist bin
        Dim skipDCOffset As Integer = 0
        Dim MagCorrPoints As Integer = Freq.Length
        ' The arrays have two spare slots for an added 0 Hz point and an added 24000 Hz point.
        ' When a point is not added, its slot keeps its zero default.
        Dim modMagCorrFreq(MagCorrPoints + 1) As Double
        Dim modMagCorrdB(MagCorrPoints + 1) As Double
        Dim modMagCorrPhase(MagCorrPoints + 1) As Double


        ' The added DC point is 20 dB below the first measured point with zero phase. The measured
        ' points then shift up by one slot.
        If (Freq(0) > 0D) Then ' If 0Hz freq resp is not defined, use -20dB extrapolation
            skipDCOffset += 1
            MagCorrPoints += 1
            modMagCorrFreq(0) = 0D
            modMagCorrdB(0) = MagndB(0) - 20D
            modMagCorrPhase(0) = 0D
        End If
        ' Likewise, a Nyquist point 20 dB below the last measured point is appended after the
        ' measured data.
        If (Freq(Freq.Length - 1) < RefFs \ 2) Then
            ' If FS/2Hz freq resp is not defined, use -20dB extrapolation
            MagCorrPoints += 1
            modMagCorrFreq(skipDCOffset + Freq.Length) = RefFs \ 2
            modMagCorrdB(skipDCOffset + Freq.Length) = MagndB(Freq.Length - 1) - 20D
            modMagCorrPhase(skipDCOffset + Freq.Length) = 0D
        End If
        For i As Integer = 0 To Freq.Length - 1
            modMagCorrFreq(skipDCOffset + i) = Freq(i)
            modMagCorrdB(skipDCOffset + i) = MagndB(i)
            ' Phase arrives in degrees and is stored in radians before unwrapping.
            modMagCorrPhase(skipDCOffset + i) = PhaseDeg(i) * (Math.PI / 180D)
        Next

        Dim UnwrappedPhase() As Double = Utils.Unwrap(modMagCorrPhase)

        ' Desired sensor frequency response, minimum phase
        ' Input arguments := frequency (Hz), log-magnitude, radians

        ' Do dB interpolation prior to ensure strictly minimum phase
        ' 10^(dB/20) is ill-conditioned
        ' Linear interpolation for magnitude
        kA = 1 ' Extrapolation lower bound
        ' The lowest table point is placed at log10 of 0.0001 Hz, because log10 of 0 Hz is
        ' undefined. kA indexes the upper bracketing point.
        LowerLogFreq = -4D
        UpperLogFreq = Math.Log10(modMagCorrFreq(1))
        FracIndex = 1D / (UpperLogFreq - LowerLogFreq) 'lower extrapolation 
        ReDim C(FFTsize - 1)
        For i As Integer = 0 To FFTsize - 1
            C(i) = New Complex.ComplexDouble
        Next
        Mag = 10D ^ (modMagCorrdB(0) * 0.05)
        C(0).Real = Mag * Math.Cos(UnwrappedPhase(0))
        C(0).Imaginary = Mag * Math.Sin(UnwrappedPhase(0))
        ' Each bin from 1 to hFFTSize advances kA until its log frequency is bracketed. This works
        ' only because the table is sorted in rising order.
        For k = 1 To hFFTSize
            Index = Math.Log10(CDbl(k) * FFTRes)
            While (Index > UpperLogFreq)
                kA += 1
                LowerLogFreq = UpperLogFreq
                UpperLogFreq = Math.Log10(modMagCorrFreq(kA))
                FracIndex = 1D / (UpperLogFreq - LowerLogFreq)
            End While

            ' These are linear weights in log frequency and always sum to 1. For example, 316.2 Hz
            ' between 100 Hz and 1000 Hz gives Index 2.5 and weights of 0.5 each.
            Spl21 = (Index - LowerLogFreq) * FracIndex
            Spl22 = (UpperLogFreq - Index) * FracIndex

            ' Interpolation is done on dB and on unwrapped phase, and only then turned into a
            ' complex bin.
            B = modMagCorrdB(kA) * Spl21 + modMagCorrdB(kA - 1) * Spl22
            PhaseY = UnwrappedPhase(kA) * Spl21 + UnwrappedPhase(kA - 1) * Spl22

            Mag = 10D ^ (B * 0.05)
            C(k).Real = Mag * Math.Cos(PhaseY)
            C(k).Imaginary = Mag * Math.Sin(PhaseY)
        Next

        ' Bins above Nyquist are set to the conjugates of bins hFFTSize - 1 down to 1. This makes
        ' the spectrum Hermitian, so the inverse transform is real and only the real part is kept.
        For k = 1 To hFFTSize - 1
            C(k + hFFTSize).Real = C(hFFTSize - k).Real
            C(k + hFFTSize).Imaginary = -C(hFFTSize - k).Imaginary
        Next
        FFTdata = FFT.FFT_Radix2(True, C, FFTsize)

        ReDim rawMag(FFTsize - 1)
        For i As Integer = 0 To FFTsize - 1
            rawMag(i) = FFTdata(i).Real
        Next

        ' The result of Utils.FFTShift on the real output is what gets copied into _ExtIr, read
        ' from the middle outward.
        MagnY = Utils.FFTShift(rawMag)

        ' Interpolated sensor IR ==
        fc = ComputeNormFactor(C, hFFTSize)

        ReDim _ExtIr(FFT_SIZE - 1)

        ' A longer transform has its centred FFT_SIZE samples copied. For example, FFTsize 16384
        ' copies MagnY(4096) through MagnY(12287).
        If (FFT_SIZE <= FFTsize) Then
            ' Truncate high-frequency ripple if algorithm specifies
            For n As Integer = 0 To FFT_SIZE - 1
                _ExtIr(n) = MagnY(hFFTSize - FFT_SIZE \ 2 + n) * fc
            Next
        Else
            ' Zero-pad
            For n As Integer = 0 To FFTsize - 1
                ' A shorter transform is placed centred in the 8192-sample array, with zeros on
                ' both sides.
                _ExtIr(n + FFT_SIZE \ 2 - hFFTSize) = MagnY(n) * fc
            Next
        End If
        Return _ExtIr

    End Function

    ''' <summary>
    ''' Cuts a slice symmetric about IR's strongest sample, usLen microseconds each side. It stores
    ''' the slice in _IR_Samples either as is or tapered. The plot, magnitude and group-delay arrays
    ''' keep what Import last computed.
    ''' </summary>
    Public Function Window(ByRef IR() As Double, ByVal WinType As Integer, ByVal usLen As Integer, ByVal SamplingRate As Integer) As Integer Implements IImpulseResponseMeter.Window

        Dim WinSamples() As Double
        Dim PeakLoc, nStart, nEnd, DeltaSamples, LenM As Integer

        If _Seed = 0 Then Return 0

        ' Fs is replaced by the rate passed in here, and that value stays in effect for later
        ' calls.
        Fs = SamplingRate

        ' Find peak of impulse response
        PeakLoc = Utils.FindPeakIdx(IR)

        ' Compute the length in samples of the user-specified
        ' kernel length
        DeltaSamples = usLen * Fs / 1000000.0

        ' If DeltaSamples is longer than available IR data relative to
        ' PeakLoc, shrink to fit
        nStart = PeakLoc - DeltaSamples
        ' DeltaSamples is usLen * Fs / 1e6, rounded to an integer. For example, 5000 us at 48000
        ' Hz gives 240. Near either end of IR it shrinks so the slice stays centred on the peak.
        If nStart < 0 Then
            DeltaSamples += nStart
            nStart = 0
        End If

        nEnd = PeakLoc + DeltaSamples
        If (nEnd > IR.Length - 1) Then
            nEnd = IR.Length - 1
            DeltaSamples = nEnd - PeakLoc
            nStart = PeakLoc - DeltaSamples
        End If

        ' Total kernel length
        LenM = 2 * DeltaSamples + 1

        ' This replaces _IR_Samples with a new array of LenM samples, always odd in length, and
        ' does not alter IR.
        ReDim _IR_Samples(LenM - 1)

        WinSamples = SeedMathLibv15.Window.TukeyWin(LenM, 0.3)


        ' WinType 0 copies the slice unchanged. Any other value multiplies it by the TukeyWin
        ' weights computed with parameter 0.3.
        If WinType = 0 Then
            For i As Integer = 0 To LenM - 1
                _IR_Samples(i) = IR(nStart + i)
            Next
        Else
            For i As Integer = 0 To LenM - 1
                _IR_Samples(i) = IR(nStart + i) * WinSamples(i)
            Next

        End If

        Return 0
    End Function

    ''' <summary>
    ''' During a measurement this first shows recording progress from 0 to 100. It then restarts at
    ''' 0 for the computation and ends at 100.
    ''' </summary>
    Public ReadOnly Property ActivityProgress() As Integer Implements IImpulseResponseMeter.ActivityProgress
        Get
            Return Progress
        End Get
    End Property

    ''' <summary>
    ''' The status is returned as the enum's ordinal: 0 stopped, 1 recording, 2 computing, 3
    ''' completed.
    ''' </summary>
    Public ReadOnly Property MeasureStatus() As Integer Implements IImpulseResponseMeter.MeasureStatus
        Get
            Return _MeasureStatus
        End Get
    End Property

    Public ReadOnly Property MicTestStatus() As Integer Implements IImpulseResponseMeter.MicTestStatus
        Get
            Return _MicTestStatus
        End Get
    End Property

    ''' <summary>
    ''' The value is updated on the ASIO callback thread and is meaningful only while a measure or
    ''' test is running.
    ''' </summary>
    Public ReadOnly Property RecPeakValue() As Single Implements IImpulseResponseMeter.RecPeakValue
        Get
            Return PeakValue
        End Get
    End Property

End Class
