''' <summary>
''' Tests the FIR designer by building filters from fixed arguments and checking the coefficient
''' arrays and the frequency responses the object keeps afterwards. Almost every test goes through
''' NewFir, which seeds the object and sets 48 kHz before any design call; BinOf from TestUtil turns
''' a frequency into the nearest bin of FilterResFreq. The target-curve test calls
''' TargetCurve_PF_Init before WinFilterGen and the update calls after it. The target-curve and
''' phase tests compare two designs or read the returned latency. The crossover tests read the
''' LowPass, BandPass and HighPass members that the crossover objects expose.
''' </summary>
Public Class FirTests
    Private Shared Function NewFir() As FIR
        Dim Filter As New FIR()
        Filter.Init(FirSeed)
        Filter.SamplingRate = 48000
        Return Filter
    End Function

    <Fact>
    Public Sub WinFilterGen_DesignsALowpass()
        Dim Filter As FIR = NewFir()
        Assert.Equal(0, Filter.WinFilterGen(101, 0, 1000, 0, 1, 60, False))
        Assert.Equal(101, Filter.FilterCoeff.Length)
        ' A symmetric 101-tap design reports (101 - 1) / 2 = 50 samples of latency.
        Assert.Equal(50, Filter.FilterLatency)
        Assert.InRange(Filter.FilterResMagn(BinOf(Filter.FilterResFreq, 200)), -0.1, 0.1)
        Assert.True(Filter.FilterResMagn(BinOf(Filter.FilterResFreq, 5000)) < -40)

        ' Kaiser below 21 dB is the flat window.
        Assert.Equal(0, Filter.WinFilterGen(101, 0, 1000, 0, 1, 20, False))
        ' The flat window is only asked to hold the passband within half a dB rather than 0.1 dB.
        Assert.InRange(Filter.FilterResMagn(BinOf(Filter.FilterResFreq, 200)), -0.5, 0.5)
    End Sub

    <Fact>
    Public Sub WinFilterGen_RefusesUnknownTypesAndAWrongSeed()
        Dim Filter As FIR = NewFir()
        ' Type 9 and window 99 both return 1 and leave FilterCoeff as Nothing, so a refused design
        ' produces no coefficients.
        Assert.Equal(1, Filter.WinFilterGen(101, 9, 1000, 0, 1, 60, False))
        Assert.Null(Filter.FilterCoeff)
        Assert.Equal(1, Filter.WinFilterGen(101, 0, 1000, 0, 99, 60, False))
        Assert.Null(Filter.FilterCoeff)

        Dim Locked As New FIR()
        Locked.Init(12345)
        ' With an unrecognised seed the call still returns 0 but no coefficients appear, so
        ' callers can't tell a locked object by the return code alone.
        Assert.Equal(0, Locked.WinFilterGen(101, 0, 1000, 0, 1, 60, False))
        Assert.Null(Locked.FilterCoeff)
    End Sub

    <Fact>
    Public Sub WinFilterGen_NotchPassesDcUnchanged()
        Dim Filter As FIR = NewFir()
        Assert.Equal(0, Filter.WinFilterGen(201, 3, 1000, 3000, 1, 60, False))
        ' Coefficients summing to about 1 mean unit gain at DC, while the response is more than 40
        ' dB down at 2 kHz, between the 1000 and 3000 arguments.
        Assert.InRange(Filter.FilterCoeff.Sum(), 0.99, 1.01)
        Assert.True(Filter.FilterResMagn(BinOf(Filter.FilterResFreq, 2000)) < -40)
        Assert.InRange(Filter.FilterResMagn(BinOf(Filter.FilterResFreq, 10000)), -0.1, 0.1)
    End Sub

    <Fact>
    Public Sub WinFilterGen_EveryTaperKeepsDcAndBlackmanNuttallReaches100dB()
        For WType As Integer = 1 To 10
            Dim Filter As FIR = NewFir()
            Assert.Equal(0, Filter.WinFilterGen(201, 0, 2000, 0, WType, 60, False))
            ' Bin 0 is DC, so every window type 1 to 10 must leave the passband gain within 0.05
            ' dB of unity.
            Assert.InRange(Filter.FilterResMagn(0), -0.05, 0.05)
            If WType = 7 Then ' Blackman-Nuttall
                Dim From As Integer = BinOf(Filter.FilterResFreq, 4000)
                ' For window 7, every bin from 4 kHz up to Nyquist must lie below -100 dB.
                Assert.True(Filter.FilterResMagn.Skip(From).Max() < -100)
            End If
        Next
    End Sub

    <Fact>
    Public Sub TargetCurve_RaisesTheResponseAtItsBand()
        Dim Plain As New FIR()
        Plain.InitWithTargetCurve(FirSeed, 1, 16384)
        Plain.SamplingRate = 48000
        Plain.WinFilterGen(255, 0, 8000, 0, 1, 60, False)
        Dim At1k As Integer = BinOf(Plain.FilterResFreq, 1000)
        ' The unshaped design at the same seed, length and cutoff is the baseline, so the
        ' difference isolates the target curve's contribution at 1 kHz.
        Dim Before As Double = Plain.FilterResMagn(At1k)

        Dim Shaped As New FIR()
        Shaped.InitWithTargetCurve(FirSeed, 1, 16384)
        Shaped.SamplingRate = 48000
        Assert.Equal(0, Shaped.TargetCurve_PF_Init(0, 0, 0, 1000, 1))
        Shaped.WinFilterGen(255, 0, 8000, 0, 1, 60, False)
        ' No second WinFilterGen call follows, so the update itself refreshes FilterResMagn;
        ' raising the band to 6 dB lifts the response by about 6 dB.
        Assert.Equal(0, Shaped.TargetCurve_PF_Update(0, 0, 6, 1000, 1))
        Assert.InRange(Shaped.FilterResMagn(At1k) - Before, 5, 7)
        Assert.InRange(Shaped.TargetCurve_Magn(At1k), 5.9, 6.1)
        ' Changing only the gain to 3 dB brings the lift down to about 3 dB, again without
        ' redesigning.
        Assert.Equal(0, Shaped.TargetCurve_PF_UpdateGain(0, 3))
        Assert.InRange(Shaped.FilterResMagn(At1k) - Before, 2.7, 3.3)
    End Sub

    <Fact>
    Public Sub Import_GivesTheResponseAndIsFirLowPassTellsLowpasses()
        Dim Source As FIR = NewFir()
        Source.WinFilterGen(101, 0, 1000, 0, 1, 60, False)
        Dim Imported As New FIR()
        Imported.Init(FirSeed)
        Assert.Equal(0, Imported.Import(Source.FilterCoeff, 4096, 48000))
        ' A 4096-point grid gives 4096 / 2 + 1 = 2049 bins from DC to Nyquist.
        Assert.Equal(2049, Imported.FilterResMagn.Length)
        Assert.InRange(Imported.FilterResMagn(BinOf(Imported.FilterResFreq, 200)), -0.1, 0.1)
        Assert.True(Imported.FilterResMagn(BinOf(Imported.FilterResFreq, 5000)) < -40)
        Assert.Equal(1, Imported.IsFirLowPass(Imported.FilterResFreq, Imported.FilterResMagn))

        ' A single unit tap is flat at every frequency, so the same check reports it is not a
        ' lowpass.
        Imported.Import(New Double() {1}, 4096, 48000)
        Assert.Equal(0, Imported.IsFirLowPass(Imported.FilterResFreq, Imported.FilterResMagn))
    End Sub

    <Fact>
    Public Sub XOverFIR_SplitsAtItsCutoff()
        Dim XOver As New XOverFIR()
        XOver.Init(XOverSeed)
        XOver.SamplingRate = 48000
        ' The split at 2000 Hz is checked one step either side, at 500 Hz and 8000 Hz, where one
        ' branch passes and the other is at least 40 dB down.
        Assert.Equal(0, XOver.WinXOverGen(255, 2000, 1, 60))
        Dim Low As Integer = BinOf(XOver.LowPass.FilterResFreq, 500)
        Dim High As Integer = BinOf(XOver.LowPass.FilterResFreq, 8000)
        Assert.InRange(XOver.LowPass.FilterResMagn(Low), -0.1, 0.1)
        Assert.True(XOver.HighPass.FilterResMagn(Low) < -40)
        Assert.InRange(XOver.HighPass.FilterResMagn(High), -0.1, 0.1)
        Assert.True(XOver.LowPass.FilterResMagn(High) < -40)
    End Sub

    <Fact>
    Public Sub XOver3FIR_EachBandPassesItsRangeAndTheSumStaysFlat()
        For Each WithTarget As Boolean In {False, True}
            Dim XOver As New XOver3FIR()
            If WithTarget Then XOver.InitWithTargetCurve(XOver3Seed, 1) Else XOver.Init(XOver3Seed)
            XOver.SamplingRate = 48000
            ' The run is repeated with and without a target curve, and both must keep each band
            ' flat and the summed response XOverMagn within 0.5 dB from 100 Hz to 18 kHz.
            Assert.Equal(0, XOver.WinXOverGen(511, 500, 4000, 24000, 1, 60))
            Dim Freq() As Double = XOver.XOverMagnFreq
            Assert.InRange(XOver.LowPass.FilterResMagn(BinOf(Freq, 100)), -0.5, 0.5)
            Assert.InRange(XOver.BandPass.FilterResMagn(BinOf(Freq, 1500)), -0.5, 0.5)
            Assert.InRange(XOver.HighPass.FilterResMagn(BinOf(Freq, 10000)), -0.5, 0.5)
            Assert.True(XOver.HighPass.FilterResMagn(BinOf(Freq, 1500)) < -30)
            Dim Sum() As Double = XOver.XOverMagn
            For Each Hz As Double In {100, 500, 1500, 4000, 10000, 18000}
                Assert.InRange(Sum(BinOf(Freq, Hz)), -0.5, 0.5)
            Next
        Next
    End Sub

    ''' <summary>
    ''' The unwrapped phase of a 4th-order Linkwitz-Riley lowpass on 4097 bins of an 8192 grid.
    ''' </summary>
    Private Shared Function Lr4Phase(ByVal Fc As Double, ByVal Fs As Double) As Double()
        ' Biquad lowpass coefficients with Q 0.707; squaring this second-order response gives the
        ' fourth-order curve, so its phase is doubled below.
        Dim w0 As Double = 2 * Math.PI * Fc / Fs, Alpha As Double = Math.Sin(w0) / (2 * 0.707)
        Dim b() As Double = {(1 - Math.Cos(w0)) / 2, 1 - Math.Cos(w0), (1 - Math.Cos(w0)) / 2}
        Dim a() As Double = {1 + Alpha, -2 * Math.Cos(w0), 1 - Alpha}
        Dim Phase(4096) As Double
        For k As Integer = 0 To 4096
            ' k runs over 4097 points from DC (k = 0) to Nyquist (k = 4096).
            Dim w As Double = Math.PI * k / 4096
            Dim Num As New Numerics.Complex(b(0) + b(1) * Math.Cos(w) + b(2) * Math.Cos(2 * w), -b(1) * Math.Sin(w) - b(2) * Math.Sin(2 * w))
            Dim Den As New Numerics.Complex(a(0) + a(1) * Math.Cos(w) + a(2) * Math.Cos(2 * w), -a(1) * Math.Sin(w) - a(2) * Math.Sin(2 * w))
            Phase(k) = 2 * (Num / Den).Phase
            ' Unwrapping removes the whole multiples of 2π that a jump from the previous bin
            ' contains, so a step of about 6.1 rad is pulled back to about -0.18 rad.
            If k > 0 Then Phase(k) -= 2 * Math.PI * Math.Round((Phase(k) - Phase(k - 1)) / (2 * Math.PI))
        Next
        Return Phase
    End Function

    <Fact>
    Public Sub MPeqGen_EqualisesThePhaseWithAFlatFilter()
        Dim Filter As FIR = NewFir()
        Dim Phase() As Double = Lr4Phase(500, 48000)
        Dim Latency As Integer = Filter.MPeqGen(Phase, 1024, 0, 200, 48000)
        Assert.InRange(Latency, 0, 200)
        Assert.Equal(1024, Filter.FilterCoeff.Length)
        ' Equalising only the phase must keep the magnitude within 0.2 dB of flat at all 513 test
        ' points.
        Assert.True(MaxDeviationDb(Filter.FilterCoeff) < 0.2)
        ' When the fourth argument is 0, the returned latency is 0 while the filter keeps its full
        ' 1024 taps.
        Assert.Equal(0, Filter.MPeqGen(Phase, 1024, 0, 0, 48000))
        Assert.Equal(1024, Filter.FilterCoeff.Length)
    End Sub
End Class
