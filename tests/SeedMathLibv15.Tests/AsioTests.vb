''' <summary>
''' Runs on the loopback ASIO stand-in. Measure and MicTest write into the current folder, so each
''' test works in a folder of its own; the tests of this class run one after another.
''' </summary>
Public Class AsioTests
    Implements IDisposable

    Private ReadOnly Home As String = Environment.CurrentDirectory
    Private ReadOnly Work As String = IO.Directory.CreateTempSubdirectory().FullName

    Public Sub New()
        ' xUnit makes a new instance per test, so each test gets its own temp folder, made current
        ' because Measure and MicTest resolve relative names such as sweep.wav and tmp.wav there.
        Environment.CurrentDirectory = Work
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = Home
        ' Clearing the variable stops the loopback stub from mixing the tone of the
        ' SpectrumAnalyzer test into later tests, since the stub reads it each time recording is
        ' set up.
        Environment.SetEnvironmentVariable("ASIO_LOOPBACK_INPUT", Nothing)
        IO.Directory.Delete(Work, True)
    End Sub

    ''' <summary>
    ''' Polls every 20 ms and returns False after 30 s, so a stuck run fails its assertion instead
    ''' of hanging.
    ''' </summary>
    Private Shared Function WaitFor(ByVal Condition As Func(Of Boolean)) As Boolean
        Dim Clock As Stopwatch = Stopwatch.StartNew()
        Do Until Condition()
            If Clock.Elapsed.TotalSeconds > 30 Then Return False
            Thread.Sleep(20)
        Loop
        Return True
    End Function

    Private Shared Function NewMeter() As ImpulseResponseMeter
        Dim Meter As New ImpulseResponseMeter()
        Meter.Init(MeterSeed)
        Return Meter
    End Function

    Private Shared Sub WriteSweep(ByVal Fs As Integer)
        ' Frequency 20 + 19980·t/T climbs from 20 Hz to 20 kHz over T = 0.5 s; at 44100 Hz that is
        ' 22050 samples. The time-reversed copy is its matched filter, so convolving with it
        ' compresses the sweep into a peak.
        Dim T As Double = 0.5
        Dim Sweep(CInt(T * Fs) - 1), Inverse(CInt(T * Fs) - 1) As Single
        For n As Integer = 0 To Sweep.Length - 1
            Dim Time As Double = n / Fs
            Sweep(n) = CSng(0.5 * Math.Sin(2 * Math.PI * (20 * Time + (20000 - 20) * Time * Time / (2 * T))))
        Next
        For n As Integer = 0 To Sweep.Length - 1
            Inverse(n) = Sweep(Sweep.Length - 1 - n)
        Next
        WriteWav("sweep.wav", Sweep, Fs)
        WriteWav("inverse.wav", Inverse, Fs)
    End Sub

    <Fact>
    Public Sub IASIO_ListsTheLoopbackDevice()
        Dim Asio As New IASIO()
        ' Index 0 is the stub's only driver; index 1 is unavailable, with 0 channels, Nothing for
        ' names and 1 from ShowControlPanel.
        Assert.Equal(New String() {"Loopback"}, Asio.GetAvailableAsioDrivers())
        Assert.True(Asio.IsDeviceAvailable(0))
        Assert.False(Asio.IsDeviceAvailable(1))
        Assert.Equal(2, Asio.GetInpChannelCount(0))
        Assert.Equal(2, Asio.GetOutChannelCount(0))
        Assert.Equal(0, Asio.GetOutChannelCount(1))
        Assert.Equal(2, Asio.GetInpChannelNames(0).Length)
        Assert.Equal(2, Asio.GetOutChannelNames(0).Length)
        Assert.Null(Asio.GetInpChannelNames(1))
        Assert.Equal(0, Asio.ShowControlPanel(0))
        Assert.Equal(1, Asio.ShowControlPanel(1))
    End Sub

    <Fact>
    Public Sub Measure_FindsTheLoopbackImpulse()
        WriteSweep(44100)
        Dim Meter As ImpulseResponseMeter = NewMeter()
        Assert.Equal("", Meter.Measure(0, 1, 1, 44100, 20, "sweep.wav", "inverse.wav"))
        ' A second Measure while the first runs is refused rather than queued.
        Assert.Equal("ASIO device busy", Meter.Measure(0, 1, 1, 44100, 20, "sweep.wav", "inverse.wav"))
        Assert.True(WaitFor(Function() Meter.MeasureStatus = 3))
        Assert.Equal(100, Meter.ActivityProgress)

        Dim IR() As Double = Meter.IR_Samples
        Dim Middle As Integer = IR.Length \ 2
        ' Loopback on channel 1 should put the impulse at the centre of IR_Samples; each sample
        ' more than 20 away must stay under a fifth of that peak.
        Dim Peak As Double = Math.Abs(IR(Middle))
        For n As Integer = 0 To IR.Length - 1
            If Math.Abs(n - Middle) > 20 Then Assert.True(Math.Abs(IR(n)) < Peak / 5)
        Next
        Assert.False(IO.File.Exists("Rec.wav"))
    End Sub

    <Fact>
    Public Sub Measure_RefusesWhatItCannotRun()
        WriteSweep(48000)
        Dim Meter As ImpulseResponseMeter = NewMeter()
        Assert.Equal("Can't open ASIO device", Meter.Measure(3, 0, 0, 48000, 100, "sweep.wav", "inverse.wav"))
        Assert.Equal("Invalid recording channel", Meter.Measure(0, 2, 0, 48000, 100, "sweep.wav", "inverse.wav"))
        Assert.Equal("Invalid playback channel", Meter.Measure(0, 0, -1, 48000, 100, "sweep.wav", "inverse.wav"))
        Assert.Equal("File none.wav not found", Meter.Measure(0, 0, 0, 48000, 100, "none.wav", "inverse.wav"))
        ' 22050 is not among the stub driver's rates; the sweep files are rewritten at that rate
        ' before the call.
        WriteSweep(22050)
        Assert.Equal("Invalid recording sampling rate", Meter.Measure(0, 0, 0, 22050, 100, "sweep.wav", "inverse.wav"))
        Assert.Equal(0, Meter.MeasureStatus)
        ' The temp file is no longer held open.
        IO.File.Open("tmp.wav", IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None).Dispose()
    End Sub

    <Fact>
    Public Sub MicTest_ShowsTheRecordedLevelAndHandsTheDeviceOn()
        WriteWav("tone.wav", Tone(1000, 0.5, 48000), 48000)
        WriteSweep(48000)
        Dim Meter As ImpulseResponseMeter = NewMeter()
        ' The tone goes out on output 0, which the stub loops back to input 0, so RecPeakValue
        ' should pass 0.1 before MicTestStatus returns to 0.
        Assert.Equal("", Meter.MicTest(0, 0, 0, 48000, "tone.wav"))
        Dim Loudest As Single = 0
        Dim Clock As Stopwatch = Stopwatch.StartNew()
        Do Until Meter.MicTestStatus = 0 Or Clock.Elapsed.TotalSeconds > 30
            Loudest = Math.Max(Loudest, Meter.RecPeakValue)
        Loop
        Assert.True(Loudest > 0.1)
        ' A Measure started right after MicTestStatus reaches 0 succeeds, so MicTest has let go of
        ' the device.
        Assert.Equal("", Meter.Measure(0, 0, 0, 48000, 20, "sweep.wav", "inverse.wav"))
        Assert.True(WaitFor(Function() Meter.MeasureStatus = 3))
    End Sub

    <Fact>
    Public Sub SpectrumAnalyzer_ShowsTheMicrophoneTone()
        WriteWav("tone.wav", Tone(1000, 1, 48000), 48000)
        ' Set before StartAcquire because the stub reads the file when recording is set up, then
        ' adds the tone to every input.
        Environment.SetEnvironmentVariable("ASIO_LOOPBACK_INPUT", IO.Path.Combine(Work, "tone.wav"))
        Dim Analyzer As New SpectrumAnalyzer()
        Analyzer.Init(PsdSeed)
        Assert.Equal("Invalid recording channel", Analyzer.StartAcquire(0, 2, 48000))
        Assert.Equal("", Analyzer.StartAcquire(0, 0, 48000))
        Assert.True(WaitFor(Function() Analyzer.IsDataAvailable))
        Assert.Equal("", Analyzer.StopAcquire())

        Dim Freq() As Double = Analyzer.SpectrumFreq
        Assert.InRange(Freq(ArgMax(Analyzer.Spectrum)), 1000 - Freq(1), 1000 + Freq(1))
        Dim Edges() As Double = Analyzer.SpectrumOctFreq
        ' SpectrumOctFreq holds 31 lower and upper edge pairs at 2i and 2i+1; Single fails unless
        ' exactly one band covers 1000 Hz, and that band's level must be the largest.
        Dim Band As Integer = Enumerable.Range(0, 31).Single(Function(i) Edges(2 * i) <= 1000 And Edges(2 * i + 1) > 1000)
        Assert.Equal(Analyzer.SpectrumOct.Max(), Analyzer.SpectrumOct(2 * Band))

        ' At 44.1 kHz the top band's edge passes Fs/2; an NrAvg above the history still averages.
        WriteWav("tone.wav", Tone(1000, 1, 44100), 44100)
        Analyzer.NrAvg = 60
        Assert.Equal("", Analyzer.StartAcquire(0, 0, 44100))
        Assert.True(WaitFor(Function() Analyzer.IsDataAvailable))
        Analyzer.StopAcquire()
        ' Edges come from the 48 kHz run, and Edges(60) is band 30's lower edge turned into a bin
        ' of a 513-bin grid at 44.1 kHz. The level may not pass the loudest bin from Top on plus
        ' 10·log10 of the bin count: a 16000 Hz edge gives Top 371, 142 bins and at most 21.5 dB
        ' added.
        Dim Top As Integer = CInt(Math.Floor(Edges(60) * 1024 / 44100))
        Assert.InRange(Analyzer.SpectrumOct(60), -200, Analyzer.Spectrum.Skip(Top).Max() + 10 * Math.Log10(513 - Top))
    End Sub
End Class
