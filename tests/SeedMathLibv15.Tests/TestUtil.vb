''' <summary>
''' The seeds the library holds, and the measurements the tests take of its results.
''' </summary>
Module TestUtil
    Public Const FirSeed As Integer = 1875472293
    Public Const XOverSeed As Integer = 2065423781
    Public Const XOver3Seed As Integer = 1518223575
    Public Const EqSeed As Integer = &H5BFF0700
    Public Const IFirSeed As Integer = &H505CEA21
    Public Const MFirSeed As Integer = 1348266529
    Public Const MeterSeed As Integer = 2101243189
    Public Const PsdSeed As Integer = 1661258964

    ''' <summary>
    ''' Magnitude in dB of the taps at Hz, sampled at Fs.
    ''' </summary>
    Function ResponseDb(ByVal Taps() As Double, ByVal Hz As Double, ByVal Fs As Double) As Double
        Dim Re, Im As Double
        For n As Integer = 0 To Taps.Length - 1
            Re += Taps(n) * Math.Cos(2 * Math.PI * Hz * n / Fs)
            Im -= Taps(n) * Math.Sin(2 * Math.PI * Hz * n / Fs)
        Next
        Return 10 * Math.Log10(Re * Re + Im * Im + 1.0E-30)
    End Function

    ''' <summary>
    ''' Largest deviation from 0 dB of the taps' response, from DC to Nyquist in Points steps.
    ''' </summary>
    Function MaxDeviationDb(ByVal Taps() As Double, Optional ByVal Points As Integer = 512) As Double
        Dim Worst As Double = 0
        For k As Integer = 0 To Points
            Worst = Math.Max(Worst, Math.Abs(ResponseDb(Taps, k * 0.5 / Points, 1)))
        Next
        Return Worst
    End Function

    ''' <summary>
    ''' Index of the array entry nearest to Value in an ascending grid.
    ''' </summary>
    Function BinOf(ByVal Grid() As Double, ByVal Value As Double) As Integer
        Dim Best As Integer = 0
        For i As Integer = 1 To Grid.Length - 1
            If Math.Abs(Grid(i) - Value) < Math.Abs(Grid(Best) - Value) Then Best = i
        Next
        Return Best
    End Function

    Function ArgMax(ByVal Values() As Double) As Integer
        Dim Best As Integer = 0
        For i As Integer = 1 To Values.Length - 1
            If Values(i) > Values(Best) Then Best = i
        Next
        Return Best
    End Function

    Function Tone(ByVal Hz As Double, ByVal Seconds As Double, ByVal Fs As Integer) As Single()
        Dim Samples(CInt(Seconds * Fs) - 1) As Single
        For n As Integer = 0 To Samples.Length - 1
            Samples(n) = CSng(0.5 * Math.Sin(2 * Math.PI * Hz * n / Fs))
        Next
        Return Samples
    End Function

    Sub WriteWav(ByVal Path As String, ByVal Samples() As Single, ByVal Fs As Integer)
        Using Writer As New WaveFileWriter(Path, New WaveFormat(Fs, 16, 1))
            Writer.WriteSamples(Samples, 0, Samples.Length)
        End Using
    End Sub
End Module
