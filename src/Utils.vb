''' <summary>
''' Numerical helpers for filter design and spectrum display: first- and second-order high/low-pass
''' coefficient design, the phase response of those sections and of an all-pass pair, the Bessel and
''' sinc functions used by the windows, circular shifting, magnitude and angle extraction from
''' complex spectra, phase unwrapping, power-of-two sizing and peak search. ComputeHpLp produces an
''' IirCoefs value that ComputeHpLpPhase evaluates on an FFT-bin grid. Both phase routines patch
''' zero samples that sit beside large phases and then pass the array through Unwrap. The module
''' holds only constants, so no call depends on an earlier one.
''' </summary>
Module Utils
    ''' <summary>
    ''' Selector values for ComputeHpLp; any value other than HIGH_PASS takes the low-pass branch.
    ''' </summary>
    Friend Const HIGH_PASS As Integer = &H0
    Friend Const LOW_PASS As Integer = &H1

    ''' <summary>
    ''' One section normalised so the leading denominator term is 1, evaluated by ComputeHpLpPhase
    ''' as (b0 + b1 z^-1 + b2 z^-2) / (1 + a1 z^-1 + a2 z^-2); first-order designs leave b2 and a2
    ''' at 0.
    ''' </summary>
    Friend Structure IirCoefs
        Dim b0 As Double
        Dim b1 As Double
        Dim b2 As Double
        Dim a1 As Double
        Dim a2 As Double
    End Structure

    ''' <summary>
    ''' Designs by the bilinear transform at rate Fs: order 1 uses the prewarped tan(pi*Freq/Fs) and
    ''' ignores Q, order 2 uses cos and sin of 2*pi*Freq/Fs with Q setting Alpha, and any other
    ''' Order returns all-zero coefficients.
    ''' </summary>
    Friend Function ComputeHpLp(ByVal HpLp As Integer, ByVal Order As Integer, ByVal Freq As Double, ByVal Q As Double, ByVal Fs As Double) As IirCoefs
        Dim f As New IirCoefs
        Dim phase As Double
        Dim Omg As Double = System.Math.PI / Fs
        phase = 2 * System.Math.PI / Fs
        If (Order = 1) Then
            Dim a0 As Double
            Dim a1 As Double
            Dim b0 As Double

            ' Example: Freq = 12000 and Fs = 48000 give tan(pi/4) = 1, so a0 = 2, a1 = 0, b0 =
            ' 0.5, and the low-pass section becomes 0.5 + 0.5 z^-1 with no feedback term.
            Dim Ff As Double = System.Math.Tan(Omg * Freq)
            a0 = (1 + Ff)
            a1 = (1 - Ff)
            b0 = 1 / (a0)
            If (HpLp = HIGH_PASS) Then
                f.b0 = b0
                f.b1 = -f.b0
                f.b2 = 0
                ' Negated because IirCoefs stores the denominator as 1 + a1 z^-1; every term is
                ' divided by a0 through the reciprocal b0.
                f.a1 = -a1 * b0
                f.a2 = 0
            Else
                f.b0 = Ff * b0
                f.b1 = f.b0
                f.b2 = 0
                f.a1 = -a1 * b0
                f.a2 = 0
            End If

        ElseIf (Order = 2) Then
            Dim Alpha As Double
            Dim C As Double
            Dim a0 As Double

            Dim Omg0 As Double = phase * Freq
            C = System.Math.Cos(Omg0)
            ' Example: Freq = 12000 and Fs = 48000 put Omg0 at pi/2, so C = 0, and Q = 0.707 gives
            ' Alpha of about 0.707; a0 then holds the reciprocal 1/(1+Alpha), about 0.586, which
            ' scales every coefficient below.
            Alpha = System.Math.Sin(Omg0) / (2 * Q)
            a0 = 1 / (1 + Alpha)
            If (HpLp = HIGH_PASS) Then
                ' b0 + b1 + b2 = (1+C)*a0 - (1+C)*a0 = 0, so the high-pass gain is zero at DC.
                f.b0 = 0.5 * (1 + C) * a0
                f.b1 = -(1 + C) * a0
                f.b2 = f.b0
                f.a1 = -2 * C * a0
                f.a2 = (1 - Alpha) * a0
            Else
                ' b0 - b1 + b2 = 0 here, so the low-pass gain is zero at Nyquist.
                f.b0 = 0.5 * (1 - C) * a0
                f.b1 = (1 - C) * a0
                f.b2 = f.b0
                f.a1 = -2 * C * a0
                f.a2 = (1 - Alpha) * a0
            End If
        End If

        ComputeHpLp = f
    End Function

    ''' <summary>
    ''' Evaluates H at angles i*2*pi/FftLen for i = 0 to N-1 and returns its phase times Factor; for
    ''' a whole-number Factor that equals the phase of Factor identical sections in cascade. N must
    ''' be at least 2 because Phase(1) is read below.
    ''' </summary>
    Friend Function ComputeHpLpPhase(ByVal Coef As IirCoefs, ByVal Factor As Double, ByVal N As Integer, ByVal FftLen As Integer) As Double()
        Dim Phase(N - 1) As Double
        Dim Omg As Double
        Dim Re1, Im1, Re2, Im2, ReDiv, ImDiv As Double

        Dim Step1 As Double = 2 * Math.PI / FftLen
        Dim i As Integer
        Dim j As Integer

        For i = 0 To N - 1
            Omg = i * Step1
            Re1 = Coef.b0 + Coef.b1 * Math.Cos(Omg) + Coef.b2 * Math.Cos(2 * Omg)
            Im1 = Coef.b1 * Math.Sin(Omg) + Coef.b2 * Math.Sin(2 * Omg)
            Re2 = 1 + Coef.a1 * Math.Cos(Omg) + Coef.a2 * Math.Cos(2 * Omg)
            Im2 = Coef.a1 * Math.Sin(Omg) + Coef.a2 * Math.Sin(2 * Omg)
            ' Im1 and Im2 hold the negated imaginary parts of numerator and denominator (e^-jw =
            ' cos w - j sin w), and this quotient formula accounts for that, so ReDiv and ImDiv
            ' are the true real and imaginary parts of H.
            ReDiv = (Re1 * Re2 + Im1 * Im2) / (Re2 * Re2 + Im2 * Im2)
            ImDiv = (Re1 * Im2 - Im1 * Re2) / (Re2 * Re2 + Im2 * Im2)
            Phase(i) = Factor * Math.Atan2(ImDiv, ReDiv)
        Next

        ' An exactly zero phase next to a value beyond pi/2 is replaced by plus or minus Factor*pi
        ' with the neighbour's sign, so Unwrap sees no false jump; for example the second-order
        ' high-pass numerator vanishes at DC, atan2(0, 0) gives 0 there, while bin 1 lies near pi.
        If ((Phase(0) = 0) AndAlso (Math.Abs(Phase(1)) > (Math.PI / 2))) Then
            Phase(0) = Math.Sign(Phase(1)) * Factor * Math.PI
        End If
        ' Same patch for later bins, such as the low-pass zero at Nyquist; each test reads the
        ' already patched previous value.
        For j = 1 To N - 1
            If ((Phase(j) = 0) AndAlso (Math.Abs(Phase(j - 1)) > (Math.PI / 2))) Then
                Phase(j) = Math.Sign(Phase(j - 1)) * Factor * Math.PI
            End If
        Next

        ComputeHpLpPhase = Unwrap(Phase)
    End Function
    ''' <summary>
    ''' Evaluates a first-order all-pass (wr + z^-1)/(1 + wr z^-1) and a second-order all-pass whose
    ''' denominator mirrors its numerator, on the same bin grid as ComputeHpLpPhase, and returns the
    ''' unwrapped phase of (H1+H2)^2 or -(H1-H2)^2, whichever is larger. N must be at least 2.
    ''' </summary>
    Friend Function ComputeNXFPhase(ByVal Freq As Double, ByVal Q As Double, ByVal N As Integer, ByVal FftLen As Integer, ByVal Fs As Double) As Double()
        Dim NumRe, NumIm, DenRe, DenIm, H1Re, H1Im, H2Re, H2Im As Double
        Dim wr, Alpha, NumB0, NumB1, NumB2, DenA1, DenA2, Omg, Omg2 As Double
        Dim Sq1Re, Sq1Im, Sq2Re, Sq2Im, CrossRe, CrossIm As Double
        Dim PPR, PPI, PNR, PNI, MagP, MagN As Double
        Dim Phase(N - 1) As Double

        Omg = Math.PI / Fs ' Bilinear Transform
        Omg2 = 2 * Math.PI / Fs
        Dim ww As Double
        Dim Omg0 As Double = Omg2 * Freq
        Dim Step1 As Double = 2 * Math.PI / FftLen

        ' Example: Freq = 12000 and Fs = 48000 give tan(pi/4) = 1, so wr = 0 and the first section
        ' reduces to a pure delay z^-1.
        wr = (Math.Tan(Omg * Freq) - 1) / (Math.Tan(Omg * Freq) + 1)
        Alpha = Math.Sin(Omg0) / (2 * Q)
        NumB0 = (1 - Alpha) / (1 + Alpha)
        NumB1 = -2 * Math.Cos(Omg0) / (1 + Alpha)

        'SET THE FIR-NUM OF BQ SECTION:
        NumB2 = 1
        ' Reversing the numerator order (1 + NumB1 z^-1 + NumB0 z^-2) makes the section all-pass.
        DenA1 = NumB1
        DenA2 = NumB0
        Dim i As Integer
        For i = 0 To N - 1
            ww = i * Step1

            ' First-order all-pass section:
            NumRe = wr + Math.Cos(ww)
            NumIm = Math.Sin(ww)
            DenRe = 1 + wr * Math.Cos(ww)
            DenIm = wr * Math.Sin(ww)
            ' Same conjugate division as in ComputeHpLpPhase, so H1Re and H1Im are the true real
            ' and imaginary parts.
            H1Re = (NumRe * DenRe + NumIm * DenIm) / (DenRe * DenRe + DenIm * DenIm)
            H1Im = (NumRe * DenIm - NumIm * DenRe) / (DenRe * DenRe + DenIm * DenIm)

            ' Second-order all-pass section:
            NumRe = NumB0 + NumB1 * Math.Cos(ww) + NumB2 * Math.Cos(2 * ww)
            NumIm = NumB1 * Math.Sin(ww) + NumB2 * Math.Sin(2 * ww)
            DenRe = 1 + DenA1 * Math.Cos(ww) + DenA2 * Math.Cos(2 * ww)
            DenIm = DenA1 * Math.Sin(ww) + DenA2 * Math.Sin(2 * ww)
            H2Re = (NumRe * DenRe + NumIm * DenIm) / (DenRe * DenRe + DenIm * DenIm)
            H2Im = (NumRe * DenIm - NumIm * DenRe) / (DenRe * DenRe + DenIm * DenIm)

            Sq1Re = H1Re * H1Re - H1Im * H1Im
            Sq1Im = H1Re * H1Im + H1Im * H1Re
            Sq2Re = H2Re * H2Re - H2Im * H2Im
            Sq2Im = H2Re * H2Im + H2Im * H2Re
            CrossRe = 2 * (H1Re * H2Re - H1Im * H2Im)
            CrossIm = 2 * (H1Re * H2Im + H1Im * H2Re)

            ' PP is (H1+H2)^2 and PN is -(H1-H2)^2, built from the squares plus or minus the cross
            ' term 2*H1*H2.
            PPR = Sq1Re + Sq2Re + CrossRe
            PPI = Sq1Im + Sq2Im + CrossIm
            PNR = -(Sq1Re + Sq2Re - CrossRe)
            PNI = -(Sq1Im + Sq2Im - CrossIm)
            MagP = PPR * PPR + PPI * PPI
            MagN = PNR * PNR + PNI * PNI
            ' With |H1| = |H2| = 1, |H1+H2|^2 + |H1-H2|^2 = 4, so the larger of the two squares
            ' has magnitude at least 2 and atan2 is never taken on a vanishing value.
            If MagP > MagN Then
                Phase(i) = Math.Atan2(PPI, PPR)
            Else
                Phase(i) = Math.Atan2(PNI, PNR)
            End If
        Next

        ' Same zero-phase patch as in ComputeHpLpPhase, without a scaling factor.
        If ((Phase(0) = 0) AndAlso (Math.Abs(Phase(1)) > (Math.PI / 2))) Then
            Phase(0) = Math.Sign(Phase(1)) * Math.PI
        End If
        For i = 1 To N - 1
            If ((Phase(i) = 0) AndAlso (Math.Abs(Phase(i - 1)) > (Math.PI / 2))) Then
                Phase(i) = Math.Sign(Phase(i - 1)) * Math.PI
            End If
        Next

        ComputeNXFPhase = Unwrap(Phase)
    End Function

    ''' <summary>
    ''' Zeroth-order modified Bessel function from the series 1 + sum of ((x/2)^n / n!)^2, cut after
    ''' n = 9; the Integer factorial peaks at 9! = 362880. Example: x = 2 gives 1 + 1 + 0.25 +
    ''' 0.0278 + 0.0017 + ... = 2.2796.
    ''' </summary>
    Friend Function Bessel(ByVal x As Double) As Double
        Dim Vx, N As Integer
        Dim K As Double
        Dim acc As Double = 0
        K = 1

        For N = 1 To 9
            K = (x / 2) ^ N
            Vx = 1
            For m As Integer = 1 To N
                Vx = Vx * m
            Next
            acc = acc + (K / Vx) ^ 2
        Next
        Bessel = 1 + acc
        Return Bessel
    End Function

    ''' <summary>
    ''' Unnormalised sin(x)/x; inputs within 1e-5 of zero return exactly 1 so x = 0 never divides by
    ''' zero.
    ''' </summary>
    Friend Function Sinc(ByVal x As Double) As Double
        If (x > -0.00001) And (x < 0.00001) Then
            Sinc = 1
        Else
            Sinc = Math.Sin(x) / x
        End If

        Return Sinc
    End Function

    ''' <summary>
    ''' Rotates right: Res(i) = x((i - Shift) mod length). Example: Shift = 2 on five elements puts
    ''' x(3), x(4) first, then x(0) to x(2).
    ''' </summary>
    Friend Function CircShift(ByVal x() As Double, ByVal Shift As Integer) As Double()
        Dim XsLen As Integer = x.Length
        Dim Res(XsLen - 1) As Double
        Dim r As Integer
        Dim i As Integer

        ' Floor keeps r in 0 to length-1 for negative Shift: Shift = -1 on length 8 gives r = -1 -
        ' (-1)*8 = 7, a left rotation by one.
        r = Shift - Math.Floor(Shift / XsLen) * XsLen ' FOR NEGATIVE SHIFT VALUES
        For i = 0 To r - 1
            Res(i) = x(i + XsLen - r)
        Next
        For i = r To XsLen - 1
            Res(i) = x(i - r)
        Next

        Return Res
    End Function

    Friend Function FFTShift(ByVal x() As Double) As Double()
        ' Rotates by floor(length/2), moving the upper half of the bins to the front; with five
        ' bins, bin 0 lands at index 2.
        Return CircShift(x, CInt(Math.Floor(x.Length / 2)))
    End Function

    Friend Function Magn(ByVal x() As Complex.ComplexDouble) As Double()
        Dim Res(x.Length - 1) As Double
        Dim i As Integer
        For i = 0 To x.Length - 1
            Res(i) = Math.Sqrt(x(i).Real * x(i).Real + x(i).Imaginary * x(i).Imaginary)
        Next
        Return Res
    End Function

    ''' <summary>
    ''' Squared magnitude of only the first N elements, so N must not exceed x.Length.
    ''' </summary>
    Friend Function SqrMagnr(ByVal x() As Complex.ComplexDouble, ByVal N As Integer) As Double()
        Dim Res(N - 1) As Double
        Dim i As Integer
        For i = 0 To N - 1
            Res(i) = x(i).Real * x(i).Real + x(i).Imaginary * x(i).Imaginary
        Next
        Return Res
    End Function
    Friend Function MagndB(ByVal x() As Complex.ComplexDouble) As Double()
        Dim Res(x.Length - 1) As Double
        Dim i As Integer
        For i = 0 To x.Length - 1
            ' 10*log10 of the power equals 20*log10 of the magnitude; the 1e-20 floor turns a zero
            ' bin into -200 dB instead of negative infinity.
            Res(i) = 10 * Math.Log10(x(i).Real * x(i).Real + x(i).Imaginary * x(i).Imaginary + 10 ^ -20)
        Next
        Return Res
    End Function

    Friend Function Angle(ByVal x() As Complex.ComplexDouble) As Double()
        Dim Res(x.Length - 1) As Double
        Dim i As Integer
        For i = 0 To x.Length - 1
            ' Atan2 gives the wrapped phase in (-pi, pi]; Unwrap removes the jumps.
            Res(i) = Math.Atan2(x(i).Imaginary, x(i).Real)
        Next
        Return Res
    End Function

    ''' <summary>
    ''' Same as Angle but over the first N elements only.
    ''' </summary>
    Friend Function Angler(ByVal x() As Complex.ComplexDouble, ByVal N As Integer) As Double()
        Dim Res(N - 1) As Double
        Dim i As Integer
        For i = 0 To N - 1
            Res(i) = Math.Atan2(x(i).Imaginary, x(i).Real)
        Next
        Return Res
    End Function
    ''' <summary>
    ''' Wraps each step between neighbours into the range -pi to pi, keeps the correction (wrapped
    ''' minus raw) only where the raw step reaches pi in magnitude, and adds the running sum of
    ''' corrections to every later sample. Phase needs at least two values, since Aux2(0) and
    ''' PhAcc(0) are always read.
    ''' </summary>
    Friend Function Unwrap(ByVal Phase() As Double) As Double()
        Dim N As Integer = Phase.Length

        Dim Res(N - 1) As Double
        Dim Problem(N - 2) As Double
        Dim Aux1(N - 2) As Double
        Dim Aux2(N - 2) As Double
        Dim PhAcc(N - 2) As Double

        Dim PiLimit As Double = Math.PI
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer

        For i = 0 To N - 2
            Problem(i) = Phase(i + 1) - Phase(i)
        Next

        For j = 0 To N - 2
            ' Floor-based modulo; example: a step of 5.9 becomes 5.9 - 2*pi = -0.383.
            Aux1(j) = Problem(j) + Math.PI - Math.Floor((Problem(j) + Math.PI) / (2 * Math.PI)) * (2 * Math.PI) - Math.PI
        Next

        For j = 0 To N - 2
            ' A positive step of exactly pi would wrap to -pi; it is kept at +pi instead.
            If Aux1(j) = -Math.PI And Problem(j) > 0 Then
                Aux1(j) = Math.PI
            End If
        Next

        For k = 0 To N - 2
            Aux2(k) = Aux1(k) - Problem(k)
        Next

        For k = 0 To N - 2
            If Math.Abs(Problem(k)) < PiLimit Then
                Aux2(k) = 0
            End If
        Next

        ' Trace: Phase = {3.0, -3.0} gives step -6.0, wrapped to 0.283, correction 6.283, so the
        ' result is {3.0, 3.283}.
        PhAcc(0) = Aux2(0)
        For k = 1 To N - 2
            PhAcc(k) = PhAcc(k - 1) + Aux2(k)
        Next

        ' Res(k) uses the corrections of steps 0 to k-1; the first sample is left as it was.
        Res(0) = Phase(0)
        For k = 1 To N - 1
            Res(k) = Phase(k) + PhAcc(k - 1)
        Next

        Return Res
    End Function
    ''' <summary>
    ''' Same unwrapping over only the first N entries; N must be from 2 to Phase.Length.
    ''' </summary>
    Friend Function Unwrapr(ByVal Phase() As Double, ByVal N As Integer) As Double()
        Dim Res(N - 1) As Double
        Dim Problem(N - 2) As Double
        Dim Aux1(N - 2) As Double
        Dim Aux2(N - 2) As Double
        Dim PhAcc(N - 2) As Double

        Dim PiLimit As Double = Math.PI
        Dim i, j, k, l, m As Integer

        For i = 0 To N - 2
            Problem(i) = Phase(i + 1) - Phase(i)
        Next

        For j = 0 To N - 2
            Aux1(j) = Problem(j) + Math.PI - Math.Floor((Problem(j) + Math.PI) / (2 * Math.PI)) * (2 * Math.PI) - Math.PI
        Next

        For j = 0 To N - 2
            If Aux1(j) = -Math.PI And Problem(j) > 0 Then
                Aux1(j) = Math.PI
            End If
        Next

        For k = 0 To N - 2
            Aux2(k) = Aux1(k) - Problem(k)
        Next

        For k = 0 To N - 2
            If Math.Abs(Problem(k)) < PiLimit Then
                Aux2(k) = 0
            End If
        Next

        PhAcc(0) = Aux2(0)
        For l = 1 To N - 2
            PhAcc(l) = PhAcc(l - 1) + Aux2(l)
        Next

        Res(0) = Phase(0)
        For m = 1 To N - 1
            Res(m) = Phase(m) + PhAcc(m - 1)
        Next

        Return Res
    End Function
    ''' <summary>
    ''' Returns the exponent, not the power: the smallest i of at least 1 with 2^i &gt;= x. Example:
    ''' x = 1000 gives 10 (1024); any x up to 2, including zero or negatives, gives 1.
    ''' </summary>
    Friend Function NextPowerOfTwo(ByVal x As Integer) As Integer
        Dim i As Integer = 1
        Do
            If x <= 2 ^ i Then
                Exit Do
            End If
            i += 1
        Loop

        Return i
    End Function

    ''' <summary>
    ''' Max and Min start at 0, so only positive values can become the maximum and only negative
    ''' ones the minimum; an empty array returns 0.
    ''' </summary>
    Friend Function FindPeakIdx(ByVal x As Double()) As Integer
        Dim Max As Double = 0
        Dim Min As Double = 0
        Dim PeakMaxIdx As Integer = 0
        Dim PeakMinIdx As Integer = 0
        Dim i As Integer = 0

        For i = 0 To x.Length - 1
            If (x(i) > Max) Then
                Max = x(i)
                PeakMaxIdx = i
            ElseIf (x(i) < Min) Then
                Min = x(i)
                PeakMinIdx = i
            End If
        Next

        ' The positive peak wins when it is at least as large; otherwise the earlier of the two
        ' indices is returned, e.g. {0.5, -0.8} gives 0 and {-1, -2} gives 0, since PeakMaxIdx
        ' stays 0.
        If (Max >= -Min) Then
            Return PeakMaxIdx
        ElseIf (PeakMaxIdx < PeakMinIdx) Then
            Return PeakMaxIdx
        Else
            Return PeakMinIdx
        End If
    End Function
End Module
