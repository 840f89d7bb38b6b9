' Builds FIR equalizer coefficients from a target and analyses imported or windowed filters.
' MPeqGen turns the target into a full-length curve through mMath, then ComputeBestEq tries
' truncation positions, first every 24 samples in parallel and then sample by sample around the
' best one, and copies the winning taps into the shared fCoeff array. Import and
' WinFilterAddTarget also leave their coefficients in fCoeff and refill the class's response
' arrays from a radix-2 FFT, so these arrays describe whichever of them ran last. InitApTable
' reads a length-prefixed table of 16-bit values from a stream.
Imports System.IO
Imports System.Threading.Tasks

Partial Public Class FIR
    Implements _FIR


#Region "Enums"
    ' LP HP
    Public Enum eFilterType As UInteger
        ''' <summary>
        ''' Members take consecutive values from 0, so adding one anywhere but the end renumbers
        ''' every member after it.
        ''' </summary>
        FTYPE_LP = 0
        FTYPE_HP
        FTYPE_BP
        FTYPE_NT
    End Enum

    Public Enum HpLpFilterType As UInteger
        ''' <summary>
        ''' Values run from 0 in declaration order, so a new member belongs at the end to keep
        ''' stored numbers meaning the same type.
        ''' </summary>
        HPLP_BYPASS = 0
        HPLP_BW_1
        HPLP_BW_2
        HPLP_LR_2
        HPLP_BS_2
        HPLP_BW_3
        HPLP_BW_4
        HPLP_LR_4
        HPLP_BS_4
        HPLP_BW_6
        HPLP_LR_6
        HPLP_BW_8
        HPLP_LR_8
        HPLP_CUSTOM
        HPLP_EXT
        HPLP_HARDMAN
    End Enum


#End Region



#Region "Min Phase Equalizer"
    ''' <summary>
    '''      Compute modified filter with different group delay
    ''' </summary>
    Public Function MPeqGen(ByRef uTargetPhase As Double(), _
                                   ByVal MaxTaps As Integer, _
                                   ByVal LatencyMode As Integer, _
                                   ByVal MaxLatency As Integer, _
                                   ByVal Fs As Integer) As Integer Implements _FIR.MPeqGen

        Dim CompFFTlen As Integer
        Dim CompEQTaps As Integer
        Dim TargetMaxMagndBError As Double
        Dim TargetCurve As Double()
        Dim BestLatency As Integer, MaxMagndBError As Double

        ' Compute FFT length
        CompFFTlen = CInt(2 ^ (Utils.NextPowerOfTwo(uTargetPhase.Length)))
        ' The FFT length is 2 raised to what Utils.NextPowerOfTwo returns, so that result is used
        ' as an exponent; e.g. 10 gives 1024. The EQ length is set to the same size.
        CompEQTaps = CompFFTlen
        BestLatency = 0

        ReDim TargetCurve(CompFFTlen - 1)
        ' fCoeff is reallocated here and receives the chosen taps from ComputeBestEq, so any
        ' earlier coefficients are discarded.
        ReDim fCoeff(MaxTaps - 1)


        ' Set target error
        If LatencyMode = 0 Then
            ' Any LatencyMode other than 1 gets the stricter 0.03 dB goal; mode 1 accepts 0.15 dB,
            ' which lets the position scan stop sooner and so at a lower latency.
            TargetMaxMagndBError = 0.03
        ElseIf LatencyMode = 1 Then
            TargetMaxMagndBError = 0.15
        Else
            TargetMaxMagndBError = 0.03
        End If

        ' Compute normal eq
        Call mMath.ComputeEq(uTargetPhase, TargetCurve, CompFFTlen)
        ' ComputeBestEq returns the chosen truncation position, which is what this function
        ' reports as latency, and sets MaxMagndBError to that position's residual error.
        BestLatency = ComputeBestEq(TargetCurve, fCoeff, MaxTaps, MaxLatency, _
                                    TargetMaxMagndBError, MaxMagndBError, _
                                    CompFFTlen, CompEQTaps)

        ' If error is high try a modified target curve
        If MaxMagndBError > 0.15 Then
            ' The fallback always uses the 0.15 dB goal, whatever LatencyMode asked for.
            TargetMaxMagndBError = 0.15
            ' Tries modified curves with parameter 140, 130, down to 0 (15 tries) and stops at the
            ' first result under 0.15 dB; if none gets there, fCoeff and the latency are those of
            ' the last try, with 0.
            For Val As Int32 = 140 To 0 Step -10
                Call mMath.ComputeModifiedEq(uTargetPhase, TargetCurve, Val, CompFFTlen)
                BestLatency = ComputeBestEq(TargetCurve, fCoeff, MaxTaps, MaxLatency, _
                                            TargetMaxMagndBError, MaxMagndBError, _
                                            CompFFTlen, CompEQTaps)
                If MaxMagndBError < 0.15 Then
                    Exit For
                End If
            Next
        End If
        Return BestLatency

    End Function
    ''' <summary>
    '''  Compute best eq
    ''' </summary>
    Private Function ComputeBestEq(ByVal xCoeff() As Double, _
                                   ByRef yCoeff() As Double, _
                                   ByVal MaxTaps As Integer, _
                                   ByVal MaxLatency As Integer, _
                                   ByVal TargetMaxMagndBError As Double, _
                                   ByRef MaxMagndBError As Double, _
                                   ByVal xFftLen As Integer, _
                                   ByVal yFftLen As Integer) As Integer
        ' Step of taper positions
        Dim PosStep As Integer = 24
        ' Number of tapers
        Dim NCoarseTapers As Integer = MaxLatency \ PosStep + 1
        ' Time before max
        Dim tBeforeMax As Integer
        Dim BestTp As Integer
        ' errors
        Dim ResidualErr(NCoarseTapers - 1) As Double
        ' taper coeffs
        Dim TaperCoeffs(NCoarseTapers - 1)() As Double

        ' Optimise
        Parallel.For(0, NCoarseTapers, Sub(counter As Integer)
                                      ' Each task allocates its own tap array and writes only its
                                      ' own slot of TaperCoeffs and ResidualErr, so no two tasks
                                      ' write the same element. Positions counter*24 cover 0 to
                                      ' MaxLatency; e.g. MaxLatency 100 gives 5 positions, 0
                                      ' through 96.
                                      Dim tCoeffs(MaxTaps - 1) As Double
                                      TaperCoeffs(counter) = tCoeffs
                                      mMath.TruncateEq(xCoeff, TaperCoeffs(counter), MaxTaps, counter * PosStep,
                                      ResidualErr(counter), xFftLen, yFftLen)
                                  End Sub)

        ' Find Best
        MaxMagndBError = 1.0E+20
        ' Scans in rising position order and keeps the lowest error; the first position under the
        ' target ends the scan, so an earlier position wins over a better one further on.
        For counter As Integer = 0 To NCoarseTapers - 1
            If ResidualErr(counter) < MaxMagndBError Then
                MaxMagndBError = ResidualErr(counter)
                BestTp = counter * PosStep
                If MaxMagndBError < TargetMaxMagndBError Then Exit For
            End If
        Next

        ' set Tmin tmax
        tBeforeMax = BestTp - (PosStep - 1)
        ' The fine window spans 23 samples either side of the coarse winner, clamped to
        ' 0..MaxLatency; e.g. BestTp 48 with MaxLatency 100 gives 25..71, 47 positions.
        Dim tAfterMax As Integer = BestTp + (PosStep - 1)
        If tBeforeMax < 0 Then tBeforeMax = 0
        If tAfterMax > MaxLatency Then tAfterMax = MaxLatency

        ' Fine tuning
        Dim NFineTapers As Integer = tAfterMax - tBeforeMax + 1
        ' Both arrays are rebuilt and the error reset, so the result comes only from fine-pass
        ' positions; the coarse winner lies inside the window and is tried again.
        ReDim ResidualErr(NFineTapers - 1)
        ReDim TaperCoeffs(NFineTapers - 1)
        MaxMagndBError = 1.0E+20
        ' set taper positions, four at a time; the last group takes the one to three left over
        For counter As Integer = 0 To NFineTapers - 1 Step 4
            ' Only the last group can be smaller than 4; e.g. 47 positions run as 11 groups of 4
            ' and one of 3.
            Dim NGroup As Integer = Math.Min(4, NFineTapers - counter)
            Parallel.For(0, NGroup, Sub(n As Integer)
                                   Dim tCoeffs(MaxTaps - 1) As Double
                                   TaperCoeffs(counter + n) = tCoeffs
                                   mMath.TruncateEq(xCoeff, TaperCoeffs(counter + n), MaxTaps, tBeforeMax + counter + n,
                                   ResidualErr(counter + n), xFftLen, yFftLen)
                               End Sub)
            ' Exit For in this loop leaves only the inner loop; the check after it ends the outer
            ' one.
            For c0 As Integer = 0 To NGroup - 1
                If ResidualErr(counter + c0) < MaxMagndBError Then
                    MaxMagndBError = ResidualErr(counter + c0)
                    BestTp = tBeforeMax + counter + c0  ' Update the new coeff positions
                    If MaxMagndBError < TargetMaxMagndBError Then Exit For
                End If
            Next
            ' As in the coarse pass, the first position under the target ends the scan.
            If MaxMagndBError < TargetMaxMagndBError Then Exit For
        Next

        ' return best coeffs
        For counter As Integer = 0 To MaxTaps - 1
            ' BestTp - tBeforeMax is the fine-pass index of the winner, whose array was filled;
            ' slots past the last group run stay Nothing and are never picked. yCoeff must already
            ' hold MaxTaps elements, since it is not resized here.
            yCoeff(counter) = TaperCoeffs(BestTp - tBeforeMax)(counter)
        Next
        ComputeBestEq = BestTp

    End Function
#End Region

#Region "Import Foreign Filters"

    ''' <summary>
    ''' Returns 0 when any point above 22 kHz lies above -3 dB, otherwise 1, which includes empty
    ''' input. MagndB must be at least as long as Freq.
    ''' </summary>
    Public Function IsFirLowPass(ByRef Freq() As Double, _
                                 ByRef MagndB() As Double) As Integer Implements _FIR.IsFirLowPass
        For counter As Integer = 0 To Freq.Length - 1
            If Freq(counter) > 22000 And MagndB(counter) > -3 Then
                Return 0
            End If
        Next
        Return 1
    End Function
    ''' <summary>
    '''  import
    ''' </summary>
    Public Function Import(ByRef FIR() As Double, _
                           ByVal FFT_Len As Integer, _
                           ByVal SamplingRate As Integer) As Integer Implements _FIR.Import

        ' Returns 0 without touching any state when _Seed is 0; the normal path also returns 0, so
        ' the return value does not show which happened.
        If _Seed = 0 Then Return 0
        ' fCoeff now refers to the caller's array itself, so later changes through either name are
        ' seen by both.
        fCoeff = FIR
        SampleRate = SamplingRate
        Dim CoeffsPadded As Double()   ' Fir coeffs
        Dim FFTresult As Complex.ComplexDouble()  ' Result array
        Dim FFT_len2 As Integer
        Dim FreqPerBin As Double = SampleRate / FFT_Len

        FFT_len2 = fCoeff.Length / 2
        ' Coefficients are zero-padded to FFT_Len, which must be a power of two for the radix-2
        ' FFT and no smaller than the coefficient count; e.g. 48000 Hz over 65536 points gives
        ' about 0.732 Hz per bin.
        CoeffsPadded = New Double(FFT_Len - 1) {}
        For counter As Integer = 0 To fCoeff.Length - 1
            CoeffsPadded(counter) = fCoeff(counter)
        Next
        FFTresult = FFT.FFT_Radix2(False, CoeffsPadded, FFT_Len)
        ' FFT_Len / 2 is a Double in Visual Basic; for an even length it converts exactly, giving
        ' N/2+1 bins from DC to Nyquist.
        ReDim fResMagn(FFT_Len / 2)                       ' resulting magnitudes
        ReDim fResFreq(FFT_Len / 2)                       ' resulting freq

        ' resulting magnitude and freq response
        For counter As Integer = 0 To FFT_Len / 2
            ' 10*log10 of the power equals 20*log10 of the magnitude; the 1e-20 floor puts a zero
            ' bin at -200 dB instead of minus infinity.
            fResMagn(counter) = 10 * Math.Log10(FFTresult(counter).Real ^ 2 + FFTresult(counter).Imaginary ^ 2 + 1.0E-20)
            fResFreq(counter) = counter * FreqPerBin
        Next
        ' phase
        ReDim fResPhase(FFT_Len / 2)
        For counter As Integer = 0 To fResPhase.Length - 1
            ' Phase is in radians, wrapped to -pi..pi and not unwrapped.
            fResPhase(counter) = Math.Atan2(FFTresult(counter).Imaginary, FFTresult(counter).Real)
        Next
        Return 0
    End Function


#Region "AP table"
    ''' <summary>
    ''' Reads a 4-byte count, then that many bytes of 16-bit values stored low byte first, into
    ''' ApTable, which is replaced by a new array.
    ''' </summary>
    Private Sub InitApTable(ByVal reader As BinaryReader, ByRef ApTable() As Int16)
        Dim n As Integer, byteR As Byte(), byteArr As Byte(), LE As Boolean
        LE = BitConverter.IsLittleEndian
        byteR = reader.ReadBytes(4)
        Dim tmp As Byte
        If LE = False Then
            tmp = byteR(0)
            byteR(0) = byteR(3)
            byteR(3) = tmp
            tmp = byteR(1)
            byteR(1) = byteR(2)
            byteR(2) = tmp
        End If

        ' The file holds the count low byte first; on big-endian hosts the swap above has put it
        ' in host order. For example, bytes 00 10 00 00 give 4096.
        n = BitConverter.ToInt32(byteR, 0)

        ' ReadBytes can return fewer than n bytes at the end of the stream; the table is sized
        ' from the bytes actually read.
        byteArr = reader.ReadBytes(n)

        If LE = False Then
            ' Swaps each byte pair so that BlockCopy, which copies raw bytes, yields Int16 values
            ' in host order.
            For counter As Integer = 0 To byteArr.Length \ 2 - 1
                tmp = byteArr(2 * counter)
                byteArr(2 * counter) = byteArr(2 * counter + 1)
                byteArr(2 * counter + 1) = tmp
            Next
        End If

        ReDim ApTable(byteArr.Length \ 2 - 1)
        Buffer.BlockCopy(byteArr, 0, ApTable, 0, byteArr.Length)
    End Sub
#End Region

#End Region

#Region "Get Filter Magnitude"
    ''' <summary>
    '''  Filter Magnitude
    ''' </summary>
    Public Function WinFilterAddTarget() As Integer

        ' Multiplies the spectrum of the windowed design (fWinCoeff, kept by WinFilterGen) by the
        ' target's linear magnitude and transforms back into fCoeff.
        ' _NrFreqPoints, _TargetCurve, fResMagnLinear and fResMagn must already be set.
        Dim ResultCurve As Complex.ComplexDouble() = FFT.FFT_Radix2(False, fWinCoeff, _NrFreqPoints)

        ' Bins 0 to N/2 are scaled by the target's linear magnitude; phase is kept because real
        ' and imaginary parts get the same factor.
        For counter As Integer = 0 To _NrFreqPoints / 2
            ResultCurve(counter) = New Complex.ComplexDouble( _
                                ResultCurve(counter).Real * _TargetCurve.EqResMagnLinear(counter), _
                                ResultCurve(counter).Imaginary * _TargetCurve.EqResMagnLinear(counter))
        Next
        ' Upper bins reuse the factor of their mirror bin N-k, e.g. with N 8 bin 5 uses 3 and bin
        ' 7 uses 1, so the spectrum stays conjugate-symmetric, the inverse is real and only its
        ' real part is kept.
        For counter As Integer = _NrFreqPoints / 2 + 1 To _NrFreqPoints - 1
            ResultCurve(counter) = New Complex.ComplexDouble( _
                                ResultCurve(counter).Real * _TargetCurve.EqResMagnLinear(_NrFreqPoints - counter), _
                                ResultCurve(counter).Imaginary * _TargetCurve.EqResMagnLinear(_NrFreqPoints - counter))
        Next

        ' compute fir coeffs
        Dim FirCoeffs As Complex.ComplexDouble() = FFT.FFT_Radix2(True, ResultCurve, _NrFreqPoints)
        ' Only the first fCoeff.Length samples of the inverse are kept, so the response computed
        ' next is that of the truncated filter, not of the ideal product.
        For counter As Integer = 0 To fCoeff.Length - 1
            fCoeff(counter) = FirCoeffs(counter).Real
        Next

        ' Compute the real fft for the returned fir
        ResultCurve = FFT.FFT_Radix2(False, fCoeff, _NrFreqPoints)
        For counter As Integer = 0 To _NrFreqPoints / 2
            fResMagnLinear(counter) = Math.Sqrt(ResultCurve(counter).Real ^ 2 + ResultCurve(counter).Imaginary ^ 2)
            ' The 1e-10 floor keeps silent bins at -200 dB.
            fResMagn(counter) = 20 * Math.Log10(fResMagnLinear(counter) + 1.0E-10)
        Next
        Return 0

    End Function
    ''' <summary>
    ''' Returns the internal array itself, so callers see later recalculations and their own edits
    ''' change the class's data.
    ''' </summary>
    Public ReadOnly Property FilterResMagnLinear() As Double()
        Get
            Return fResMagnLinear
        End Get
    End Property
#End Region

End Class
