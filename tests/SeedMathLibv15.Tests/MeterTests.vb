''' <summary>
''' Tests the impulse-response meter on synthetic impulses: Import fills the magnitude, group-delay
''' and plot arrays, Window trims a response around its peak, and InterpolateMeasure builds an
''' 8192-sample response from a flat measurement. Each meter comes from NewMeter, which seeds it
''' first.
''' </summary>
Public Class MeterTests
    Private Shared Function NewMeter() As ImpulseResponseMeter
        Dim Meter As New ImpulseResponseMeter()
        Meter.Init(MeterSeed)
        Return Meter
    End Function

    <Fact>
    Public Sub Import_GivesMagnitudeAndGroupDelay()
        Dim IR(1023) As Double
        ' The impulse sits 48 samples after the centre, which is 1 ms at 48 kHz, and that is the
        ' group delay expected below.
        IR(512 + 48) = 1
        Dim Meter As ImpulseResponseMeter = NewMeter()
        Assert.Equal(0, Meter.Import(IR, 48000))
        ' Bins follow an 8192-point grid, so bin 1000 is 1000 × 48000 / 8192 ≈ 5859.4 Hz.
        Assert.Equal(1000 * 48000 / 8192.0, Meter.IR_MagnFreq(1000), 9)
        Assert.InRange(Meter.IR_Magn(1000), -0.001, 0.001)
        Assert.Equal(1.0, Meter.IR_GroupDelay(1000), 6)
        ' The group-delay grid is one bin ahead of the magnitude grid, so index 1000 holds bin
        ' 1001.
        Assert.Equal(1001 * 48000 / 8192.0, Meter.IR_GroupDelayFreq(1000), 9)

        Dim Odd(98) As Double
        Odd(49) = 1
        Assert.Equal(0, Meter.Import(Odd, 48000))
        ' With an odd length of 99 and the peak at sample 49, the plot time is zero at the peak,
        ' and the group delay is zero.
        Assert.Equal(0.0, Meter.IR_PlotTime(ArgMax(Meter.IR_PlotSamples)))
        Assert.Equal(0.0, Meter.IR_GroupDelay(1000), 6)
    End Sub

    <Fact>
    Public Sub Window_KeepsThePeakInTheMiddleAndTapersOnRequest()
        Dim IR(999) As Double
        For n As Integer = 0 To 999
            IR(n) = 0.1
        Next
        IR(500) = 1
        Dim Meter As ImpulseResponseMeter = NewMeter()
        Meter.Window(IR, 0, 1000, 48000)
        ' With 1000 and 48000 the window keeps 48 samples on each side of the peak, giving 2 × 48
        ' + 1 = 97 samples.
        Assert.Equal(97, Meter.IR_Samples.Length)
        Assert.Equal(1.0, Meter.IR_Samples(48))
        Assert.Equal(0.1, Meter.IR_Samples(0))
        Meter.Window(IR, 1, 1000, 48000)
        Assert.Equal(0.0, Meter.IR_Samples(0), 9)
        Assert.Equal(1.0, Meter.IR_Samples(48))

        For Each Peak As Integer In {5, 900}
            Dim Edge(999) As Double
            Edge(Peak) = 1
            Meter.Window(Edge, 0, 5000, 48000)
            ' A peak near either end shortens both sides to the shorter distance: at sample 900
            ' that is 99, giving 199 samples with the peak at index 99.
            Dim Half As Integer = Math.Min(Peak, 999 - Peak)
            Assert.Equal(2 * Half + 1, Meter.IR_Samples.Length)
            Assert.Equal(1.0, Meter.IR_Samples(Half))
        Next
    End Sub

    <Fact>
    Public Sub InterpolateMeasure_CentresAFlatSensorOnCoarseAndFineGrids()
        ' A meter that was never seeded returns Nothing.
        Assert.Null(New ImpulseResponseMeter().InterpolateMeasure({100.0, 200.0}, {0.0, 0.0}, {0.0, 0.0}))
        For Each Spacing As Double In {100, 10}
            Dim Count As Integer = CInt(10000 / Spacing)
            Dim Freq(Count - 1), Magn(Count - 1), Phase(Count - 1) As Double
            For i As Integer = 0 To Count - 1
                Freq(i) = (i + 1) * Spacing
            Next
            Dim IR() As Double = NewMeter().InterpolateMeasure(Freq, Magn, Phase)
            Assert.Equal(8192, IR.Length)
            ' Zero magnitude and phase give a single peak in the middle of the 8192 samples, on
            ' both the 100-point and 1000-point grids.
            Assert.Equal(4096, ArgMax(IR))
        Next
    End Sub
End Class
