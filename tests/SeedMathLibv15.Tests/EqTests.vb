''' <summary>
''' Checks EQFIR's peaking and shelving bands at 48 kHz, IFIR's inverse filters on the echo IRs from
''' EchoIR, and MFIR's FilterGen on a decaying pulse. Inverse filters pass when SpreadDb of the
''' corrected response falls below a third of what ImpulseResponseMeter shows for the raw IR, or
''' when a phase-only mode stays flat, a target band reshapes the filter or a lower boost limit
''' lowers the peak.
''' </summary>
Public Class EqTests
    Private Shared Function NewEq() As EQFIR
        Dim Eq As New EQFIR()
        Eq.Init(EqSeed, 48000, 1023, 0, 2)
        Return Eq
    End Function

    <Fact>
    Public Sub EQFIR_PeakingBandRaisesItsFrequency()
        Dim Eq As EQFIR = NewEq()
        ' The target must be exact to ±0.05 dB, while the realised 1023-tap response only has to
        ' come within ±0.5 dB.
        Assert.Equal(0, Eq.PF_Init(0, 0, 6, 1000, 1))
        Assert.Equal(0, Eq.EQ_Update())
        Dim At1k As Integer = BinOf(Eq.EqResFreq, 1000)
        Assert.InRange(Eq.TargetResMagn(At1k), 5.95, 6.05)
        Assert.InRange(Eq.EqResMagn(At1k), 5.5, 6.5)
        Assert.InRange(Eq.EqResMagn(BinOf(Eq.EqResFreq, 15000)), -0.3, 0.3)
        Assert.Equal(1023, Eq.EqCoeff.Length)
    End Sub

    <Fact>
    Public Sub EQFIR_LowShelfActsBelowAndHighShelfAbove()
        Dim Eq As EQFIR = NewEq()
        Dim High As Integer = BinOf(Eq.EqResFreq, 10000)
        ' Neither PF_Init nor EQ_Update is needed, because TargetResMagn reflects each update at
        ' once: type 1 moves bin 0 by -3 dB and leaves 10 kHz alone, type 2 the reverse.
        Eq.PF_Update(0, 1, -3, 200, 0.7)
        Assert.InRange(Eq.TargetResMagn(0), -3.01, -2.99)
        Assert.InRange(Eq.TargetResMagn(High), -0.01, 0.01)
        Eq.PF_UpdateType(0, 2)
        Assert.InRange(Eq.TargetResMagn(0), -0.01, 0.01)
        Assert.InRange(Eq.TargetResMagn(High), -3.01, -2.99)
    End Sub

    <Fact>
    Public Sub EQFIR_RefusesABadIndexAndAWrongSeed()
        Dim Eq As EQFIR = NewEq()
        ' With Init's last argument 2, index 2 is refused as well as -1.
        Assert.Equal(1, Eq.PF_Init(2, 0, 6, 1000, 1))
        Assert.Equal(1, Eq.PF_Init(-1, 0, 6, 1000, 1))

        Dim Locked As New EQFIR()
        ' Seed 12345 instead of EqSeed: nothing throws, but EqCoeff stays Nothing after EQ_Update.
        Locked.Init(12345, 48000, 1023, 0, 2)
        Locked.PF_Init(0, 0, 6, 1000, 1)
        Locked.EQ_Update()
        Assert.Null(Locked.EqCoeff)
    End Sub

    ''' <summary>
    ''' A direct impulse in the middle of the IR and an echo Delay samples after it.
    ''' </summary>
    Private Shared Function EchoIR(ByVal Echo As Double, Optional ByVal Delay As Integer = 3) As Double()
        Dim IR(1023) As Double
        IR(512) = 1
        ' The default echo of 0.5 after 3 samples at 48 kHz ripples the magnitude between
        ' 20·log10(1.5) = 3.5 dB and 20·log10(0.5) = -6.0 dB, dipping at 8 kHz, so the spread is
        ' about 9.5 dB.
        IR(512 + Delay) = Echo
        Return IR
    End Function

    ''' <summary>
    ''' Spread in dB of a 4097-bin magnitude between 300 Hz and 16 kHz at 48 kHz.
    ''' </summary>
    Private Shared Function SpreadDb(ByVal MagndB() As Double) As Double
        ' At 24000/4096 = 5.86 Hz a bin, bins 52 to 2730 run from about 305 Hz to 16 kHz.
        Dim Band = MagndB.Skip(52).Take(2731 - 52)
        Return Band.Max() - Band.Min()
    End Function

    <Fact>
    Public Sub IFIR_InvFilterGenFlattensTheIR()
        Dim Meter As New ImpulseResponseMeter()
        Meter.Init(MeterSeed)
        Meter.Import(EchoIR(0.5), 48000)
        For Way As Integer = 0 To 2
            Dim Inverse As New IFIR()
            Inverse.Init(IFirSeed, 1, 640)
            Select Case Way
                Case 0 : Inverse.InvFilterGen(EchoIR(0.5), 48000, 10, 16000, 6.6)
                Case 1 : Inverse.SmoothInvFilterGen(EchoIR(0.5), 48000, 10, 16000, 6.6, 1, 0, 0)
                Case 2 : Inverse.SmoothInvFilterGen2(EchoIR(0.5), 48000, 10, 300, 16000, 6.6, 2, 0, 0)
            End Select
            Assert.Equal(640, Inverse.FilterCoeff.Length)
            Assert.True(SpreadDb(Inverse.IRxFIR_Magn) < SpreadDb(Meter.IR_Magn) / 3)
        Next
    End Sub

    <Fact>
    Public Sub IFIR_ModeOneCorrectsPhaseOnly()
        Dim Inverse As New IFIR()
        ' A Mode set before Init is dropped and reads back 0, so it is set again after Init.
        Inverse.Mode = 1
        Assert.Equal(0, Inverse.Mode)
        Inverse.Init(IFirSeed, 1, 640)
        Inverse.Mode = 1
        Inverse.InvFilterGen(EchoIR(0.5), 48000, 10, 16000, 6.6)
        Assert.True(SpreadDb(Inverse.FilterMagn) < 1)
    End Sub

    <Fact>
    Public Sub IFIR_TargetCurveUpdateReshapesTheFilter()
        Dim Inverse As New IFIR()
        Inverse.Init(IFirSeed, 1, 640)
        Inverse.InvFilterGen(EchoIR(0.5), 48000, 10, 16000, 6.6)
        Dim At1k As Integer = BinOf(Inverse.PlotMagnFreq, 1000)
        Dim Before As Double = Inverse.FilterMagn(At1k)
        ' TargetCurve_PF_Update alone, with no fresh InvFilterGen, must lift FilterMagn at 1 kHz
        ' by 4 to 8 dB.
        Assert.Equal(0, Inverse.TargetCurve_PF_Update(0, 0, 6, 1000, 1))
        Assert.InRange(Inverse.FilterMagn(At1k) - Before, 4, 8)
    End Sub

    <Fact>
    Public Sub IFIR_MaxBoostLimitsTheDeepestDip()
        Dim Largest(3) As Double
        For Way As Integer = 0 To 3
            Dim Inverse As New IFIR()
            Inverse.Init(IFirSeed, 1, 640)
            Select Case Way
                ' Echo 0.97 makes the 8 kHz dip 20·log10(0.03) = -30.5 dB deep; each run given 6
                ' as its limit must peak over 6 dB below the run given 30.
                Case 0 : Inverse.SmoothInvFilterGen3(EchoIR(0.97), 48000, 10, 300, 16000, 6.6, 0, 0, 0, 30)
                Case 1 : Inverse.SmoothInvFilterGen3(EchoIR(0.97), 48000, 10, 300, 16000, 6.6, 0, 0, 0, 6)
                Case 2 : Inverse.SmoothInvFilterGen4(EchoIR(0.97), 48000, 10, 300, 16000, 6.6, 0, 0, 0, 6, 0)
                Case 3 : Inverse.SmoothInvFilterGen5(EchoIR(0.97), 48000, 10, 300, 16000, 6.6, 0, 1.0 / 6, 0, 6, 0)
            End Select
            Largest(Way) = Inverse.FilterMagn.Max()
        Next
        For Way As Integer = 1 To 3
            Assert.True(Largest(Way) < Largest(0) - 6)
        Next
    End Sub

    <Fact>
    Public Sub MFIR_FilterGenTakesTheIRFromItsPeakScaledAndLimited()
        Dim IR(999) As Double
        For n As Integer = 0 To 99
            IR(300 + n) = 0.9 ^ n
        Next
        Dim Filter As New MFIR()
        Filter.Init(MFirSeed)
        ' The peak sits at index 300, so with zeros in the third and fourth arguments the 256 taps
        ' are exactly IR(300) to IR(555).
        Assert.Equal(0, Filter.FilterGen(IR, 48000, 0, 0, 256))
        Assert.Equal(256, Filter.FilterCoeff.Length)
        Assert.Equal(IR.Skip(300).Take(256), Filter.FilterCoeff)
        Filter.FilterGen(IR, 48000, 0, 6, 256)
        ' 6 in the fourth argument scales by 10^(-6/20) ≈ 0.5012.
        Assert.InRange(Filter.FilterCoeff(0), 0.501, 0.502)

        IR(300) = 10
        ' With the peak raised to 10, FilterGen returns 1 and scales by 0.4: the peak becomes 4
        ' and the next sample 0.9 × 0.4 = 0.36.
        Assert.Equal(1, Filter.FilterGen(IR, 48000, 0, 0, 256))
        Assert.Equal(4.0, Filter.FilterCoeff.Max(), 9)
        Assert.Equal(0.36, Filter.FilterCoeff(1), 9)
    End Sub
End Class
