''' <summary>
''' Exercises FIR's table-driven APFirFilterGen and its MFirFilterGen, with each design test
''' starting from NewFir, which runs Init with FirSeed, sets 48 kHz and must load APFIR_Tables.bin
''' from the output folder with result 0. All-pass results are judged by the returned tap count,
''' FilterCoeff's length and a MaxDeviationDb bound, which widens from 0.1 to 0.5 once MaxTaps lies
''' below the table count.
''' </summary>
Public Class ApFirTests
    Private Shared ReadOnly Tables As String = IO.Path.Combine(AppContext.BaseDirectory, "APFIR_Tables.bin")

    Private Shared Function NewFir() As FIR
        Dim Filter As New FIR()
        Filter.Init(FirSeed)
        Filter.SamplingRate = 48000
        Assert.Equal(0, Filter.InitApTables(Tables))
        Return Filter
    End Function

    <Fact>
    Public Sub InitApTables_LoadsTheShippedFileOnlyAfterInit()
        ' Before Init the call reports 0 even for a file that does not exist; only after Init does
        ' a missing file give 1, and the real table file still loads afterwards.
        Dim Filter As New FIR()
        Assert.Equal(0, Filter.InitApTables("missing.bin"))
        Filter.Init(FirSeed)
        Assert.Equal(1, Filter.InitApTables("missing.bin"))
        Assert.Equal(0, Filter.InitApTables(Tables))
    End Sub

    <Fact>
    Public Sub APFirFilterGen_FirstBandTakesTheTableCountAndIsAllPass()
        Dim Filter As FIR = NewFir()
        ' With one band in the first slot the count follows WType, not MaxTaps: 2048 taps for
        ' WType 0 and 1024 for WType 1, both under the 4096 limit.
        Assert.Equal(2048, Filter.APFirFilterGen(4096, 7, 100, 0.707, 0, 0, 0, 0, 48000))
        Assert.Equal(2048, Filter.FilterCoeff.Length)
        Assert.True(MaxDeviationDb(Filter.FilterCoeff) < 0.1)
        Assert.Equal(1024, Filter.APFirFilterGen(4096, 7, 100, 0.707, 0, 0, 0, 1, 48000))
        Assert.True(MaxDeviationDb(Filter.FilterCoeff) < 0.1)

        ' Fc - 1 = 0.7 lies inside the one-entry tables but rounds past their end.
        Assert.Equal(2048, Filter.APFirFilterGen(4096, 7, 1.7, 0.707, 0, 0, 0, 0, 48000))
        Assert.Equal(2048, Filter.APFirFilterGen(4096, 0, 0, 0, 7, 1.7, 0.707, 0, 48000))
        Assert.InRange(Filter.APFirFilterGen(1024, 7, 1.7, 0.707, 7, 2000, 0.707, 0, 48000), 1, 1024)
    End Sub

    <Fact>
    Public Sub APFirFilterGen_SearchesWhenTheTableCountExceedsMaxTaps()
        Dim Filter As FIR = NewFir()
        ' Each row holds FType1, Fc1, FType2 and Fc2; MaxTaps 512 is below the counts seen above,
        ' so the result only has to land within 1 to 512.
        For Each Bands As Double() In {New Double() {7, 100, 0, 0}, New Double() {0, 0, 7, 100}, New Double() {7, 200, 7, 2000}}
            Dim Taps As Integer = Filter.APFirFilterGen(512, CInt(Bands(0)), Bands(1), 0.707, CInt(Bands(2)), Bands(3), 0.707, 0, 48000)
            Assert.InRange(Taps, 1, 512)
            Assert.InRange(Filter.FilterCoeff.Length, 1, 512)
            Assert.True(MaxDeviationDb(Filter.FilterCoeff) < 0.5)
        Next
    End Sub

    <Fact>
    Public Sub APFirFilterGen_SecondBandAndBothBandsUseTheirTables()
        Dim Filter As FIR = NewFir()
        Assert.Equal(1024, Filter.APFirFilterGen(4096, 0, 0, 0, 7, 100, 0.707, 1, 48000))
        Assert.True(MaxDeviationDb(Filter.FilterCoeff) < 0.1)
        For WType As Integer = 0 To 1
            Dim Taps As Integer = Filter.APFirFilterGen(4096, 7, 200, 0.707, 7, 2000, 0.707, WType, 48000)
            Assert.InRange(Taps, 1024, 4096)
            Assert.True(MaxDeviationDb(Filter.FilterCoeff) < If(WType = 0, 0.04, 0.1) + 0.01)
        Next
    End Sub

    <Fact>
    Public Sub APFirFilterGen_WithNoBandGivesAUnitImpulse()
        Dim Filter As FIR = NewFir()
        ' With both band types 0 the return is 0 and FilterCoeff is a single 1.
        Assert.Equal(0, Filter.APFirFilterGen(4096, 0, 0, 0, 0, 0, 0, 0, 48000))
        Assert.Equal(New Double() {1}, Filter.FilterCoeff)
    End Sub

    <Fact>
    Public Sub MFirFilterGen_DesignsEachTypeFromItsTapTable()
        Dim Filter As FIR = NewFir()
        ' Here the return is 0, not a tap count; the 1000 Hz low pass has 1024 taps mirrored about
        ' index 512 for k 1 to 511, leaving index 0 unpaired, and a sum, its gain at 0 Hz, of
        ' about 1.
        Assert.Equal(0, Filter.MFirFilterGen(4096, 0, 1000, 0, 0))
        Dim Low() As Double = Filter.FilterCoeff
        Assert.Equal(1024, Low.Length)
        For k As Integer = 1 To 511
            Assert.Equal(Low(512 - k), Low(512 + k))
        Next
        Assert.InRange(Low.Sum(), 0.99, 1.01)

        Filter.MFirFilterGen(4096, 1, 1000, 0, 0)
        Assert.InRange(Filter.FilterCoeff.Sum(), -0.01, 0.01)

        Filter.MFirFilterGen(4096, 2, 300, 3000, 0)
        Assert.InRange(ResponseDb(Filter.FilterCoeff, 1000, 48000), -1, 0.5)
        Assert.True(ResponseDb(Filter.FilterCoeff, 0, 48000) < -40)

        ' Type 5 fills all 4096 taps, with 1 at index 0 and a total of exactly 1.
        Filter.MFirFilterGen(4096, 5, 1000, 0, 0)
        Assert.Equal(4096, Filter.FilterCoeff.Length)
        Assert.Equal(1.0, Filter.FilterCoeff.Sum())
        Assert.Equal(1.0, Filter.FilterCoeff(0))

        Filter.MFirFilterGen(4096, 0, 1000, 0, 1)
        ' WType 1 halves the low pass to 512 taps.
        Assert.Equal(512, Filter.FilterCoeff.Length)
    End Sub
End Class
