''' <summary>
''' Cuts a fixed-length FIR filter out of an impulse response near its strongest sample, then scales
''' it and computes its magnitude and group-delay responses with matching plot axes. FilterGen does
''' all the work and fills private arrays that the read-only properties return. Those properties are
''' Nothing until FilterGen has run, and each later call replaces them. Init stores the seed only
''' when it matches one fixed value, and FilterGen does not read it.
''' </summary>
<Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class MFIR
    Implements _MFIR

    Private Const FFT_SIZE = 8192
    Private _Seed As Integer = 0
    Private _FilterCoeff() As Double
    Private _FilterMagn() As Double
    Private _FilterGroupDelay() As Double
    Private _PlotTime() As Double
    Private _PlotMagnFreq() As Double
    Private _PlotGroupDelayFreq() As Double

    Public Function Init(ByVal Seed As Integer) As Integer Implements _MFIR.Init
        If Seed = 1348266529 Then
            _Seed = Seed
        End If
        Return 0
    End Function

    Public ReadOnly Property FilterCoeff As Double() Implements _MFIR.FilterCoeff
        Get
            Return _FilterCoeff
        End Get
    End Property

    Public ReadOnly Property FilterMagn As Double() Implements _MFIR.FilterMagn
        Get
            Return _FilterMagn
        End Get
    End Property

    Public ReadOnly Property FilterGroupDelay As Double() Implements _MFIR.FilterGroupDelay
        Get
            Return _FilterGroupDelay
        End Get
    End Property

    Public ReadOnly Property PlotTime As Double() Implements _MFIR.PlotTime
        Get
            Return _PlotTime
        End Get
    End Property

    Public ReadOnly Property PlotMagnFreq As Double() Implements _MFIR.PlotMagnFreq
        Get
            Return _PlotMagnFreq
        End Get
    End Property

    Public ReadOnly Property PlotGroupDelayFreq As Double() Implements _MFIR.PlotGroupDelayFreq
        Get
            Return _PlotGroupDelayFreq
        End Get
    End Property

    Public Function FilterGen(ByRef IR() As Double, ByVal Fs As Integer, ByVal Mode As Integer, ByVal RefLeveldB As Double, ByVal FLen As Integer) As Integer Implements _MFIR.FilterGen
        Dim Result As Integer = 0
        Dim Max As Double
        Dim MaxPos As Integer
        Dim S() As Integer
        Dim E() As Integer
        Dim EMax As Double
        Dim SMax As Integer
        Dim ScaleTh As Double
        Dim MaxScale As Double
        Dim ScaleMul As Double
        Dim Temp() As Complex.ComplexDouble
        Dim Angle() As Double
        Dim Freq As Double
        Dim EN() As Double
        Dim FLenMax As Integer
        Dim i, j As Integer

        MaxPos = Utils.FindPeakIdx(IR)

        ReDim _FilterCoeff(0 To FLen - 1)

        ' Mode sets how close to the highest window energy the chosen window must come: 0 almost
        ' exactly, 1 within a factor of 1.003 (about 99.7 %), and any other value within 1.0005.
        If Mode = 0 Then
            ScaleMul = 1.0000001
        ElseIf Mode = 1 Then
            ScaleMul = 1.003
        Else
            ScaleMul = 1.0005
        End If

        ReDim S(0 To FLen - 1)
        SMax = 0
        ReDim E(0 To FLen - 1)
        FLenMax = FLen
        EMax = 0
        ReDim EN(0 To FLen - 1)

        ' Window i starts i samples before the peak, clamped at 0, and holds FLen samples, or
        ' fewer where IR ends; EN(i) is its energy.
        For i = 0 To FLen - 1
            S(i) = MaxPos - i
            If (MaxPos - i) < 0 Then S(i) = 0
            E(i) = S(i) + FLen
            If E(i) > IR.Length Then E(i) = IR.Length
            For j = S(i) To E(i) - 1
                EN(i) = EN(i) + IR(j) * IR(j)
            Next j
            If EN(i) > EMax Then
                EMax = EN(i)
            End If
        Next i
        ' The first i that passes is the window starting closest to the peak that still keeps
        ' nearly the best energy; with EN values 0.90, 0.998 and 1.0 in Mode 1, i = 1 wins, since
        ' 0.998*1.003 > 1.0.
        For i = 0 To FLen - 1
            If EN(i) * ScaleMul > EMax Then
                SMax = S(i)
                FLenMax = E(i)
                Exit For
            End If
        Next i
        For i = SMax To FLenMax - 1
            _FilterCoeff(i - SMax) = IR(i)
        Next i

        ' Gain of -RefLeveldB decibels; RefLeveldB 6 gives about 0.501.
        ScaleTh = 10 ^ (-RefLeveldB * (1.0 / 20))
        For i = 0 To FLen - 1
            _FilterCoeff(i) = _FilterCoeff(i) * ScaleTh
        Next i

        Max = 0
        For i = 0 To FLen - 1
            If Math.Abs(_FilterCoeff(i)) > Max Then
                Max = Math.Abs(_FilterCoeff(i))
            End If
        Next i
        ' A peak above 4 is scaled to exactly 4 and Result becomes 1; a peak of 8, for example,
        ' halves every coefficient.
        If Max > 4.0 Then
            MaxScale = 4.0
            For i = 0 To FLen - 1
                _FilterCoeff(i) = MaxScale * _FilterCoeff(i) / Max
            Next i
            Result = 1
        End If

        Temp = FFT.FFT_Radix2(False, _FilterCoeff, FFT_SIZE)
        ReDim _FilterMagn(0 To FFT_SIZE / 2)
        For i = 0 To FFT_SIZE / 2
            ' Power in dB; the 1e-20 term keeps an empty bin at -200 dB rather than passing zero
            ' to Log10.
            _FilterMagn(i) = 10.0 * Math.Log10(Temp(i).Real ^ 2 + Temp(i).Imaginary ^ 2 + 1.0E-20)
        Next i

        Angle = Utils.Unwrap(Utils.Angle(Temp))
        ReDim _FilterGroupDelay(0 To FFT_SIZE / 2 - 1)
        For i = 0 To FFT_SIZE / 2 - 1
            ' Delay in ms is minus the phase step per bin divided by the bin step of
            ' 2*pi*Fs/FFT_SIZE rad/s; at Fs 48000, one radian of step is about 27.2 ms.
            _FilterGroupDelay(i) = -1000.0 * FFT_SIZE / (2 * Math.PI * Fs) * (Angle(i + 1) - Angle(i))
        Next i

        ReDim _PlotTime(0 To FLen - 1)
        For i = 0 To FLen - 1
            _PlotTime(i) = i * 1000 / Fs
        Next i
        Freq = Fs / FFT_SIZE
        ReDim _PlotMagnFreq(0 To FFT_SIZE / 2)
        For i = 0 To FFT_SIZE / 2
            _PlotMagnFreq(i) = i * Freq
        Next i

        ReDim _PlotGroupDelayFreq(0 To FFT_SIZE / 2 - 1)
        For i = 0 To FFT_SIZE / 2 - 1
            ' Each delay value comes from bins i and i+1, so it is placed at the upper bin's
            ' frequency.
            _PlotGroupDelayFreq(i) = (i + 1) * Freq
        Next i

        Return Result
    End Function

End Class
