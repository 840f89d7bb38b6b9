' Designs a two-way crossover at 2 kHz and prints a few magnitude points of both bands.
Module Program
    Sub Main()
        Dim XOver As New XOverFIR()
        XOver.Init(2065423781)
        XOver.SamplingRate = 48000
        XOver.WinXOverGen(255, 2000, 1, 60)
        Console.WriteLine("Freq (Hz)   LowPass (dB)   HighPass (dB)")
        For Each Hz As Double In {100, 500, 1000, 2000, 4000, 8000, 16000}
            Dim Bin As Integer = CInt(Hz / XOver.LowPass.FilterResFreq(1))
            Console.WriteLine("{0,9:F0} {1,14:F2} {2,15:F2}", XOver.LowPass.FilterResFreq(Bin), XOver.LowPass.FilterResMagn(Bin), XOver.HighPass.FilterResMagn(Bin))
        Next
    End Sub
End Module
