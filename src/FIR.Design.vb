' Designs FIR filter coefficients and exposes them, plus a frequency response in dB and a latency,
' through the _FIR members. Every public member that does work first checks `_Seed`, so one of the
' init routines must run first. Init and InitWithTargetCurve set `_Seed` and the NrFreqPoints
' property, which sizes and fills the response arrays shared with WinFilterGen. WinFilterGen
' builds a windowed-sinc filter and either computes its response or hands it to the target-curve
' path. MFirFilterGen derives coefficients instead from the squared magnitude of a biquad sampled
' on an 8192-point grid and inverse-transformed.
Partial Public Class FIR
    Implements _FIR



#Region " FUNCTION RESULT "
    ' .........................................................................................
    ' ..... Local Variables ..................................................................

    ' ..... Internal Parameters ..............................................................

    ' ..... Return Result ....................................................................
    Public ReadOnly Property FilterCoeff() As Double() Implements _FIR.FilterCoeff
        Get
            ' Returns the live array rather than a copy, so a caller that writes into it changes
            ' the stored coefficients. After a failed WinFilterGen it is Nothing.
            Return fCoeff
        End Get
    End Property

    ''' <summary>
    ''' Frequency axis in Hz, one entry per bin from 0 up to half of NrFreqPoints. It is written by
    ''' both the SamplingRate and NrFreqPoints setters.
    ''' </summary>
    Public ReadOnly Property FilterResFreq() As Double() Implements _FIR.FilterResFreq
        Get
            Return fResFreq
        End Get
    End Property

    ''' <summary>
    ''' Magnitude in dB, filled by WinFilterGen only when no target curve is configured
    ''' (ProfileCount = 0).
    ''' </summary>
    Public ReadOnly Property FilterResMagn() As Double() Implements _FIR.FilterResMagn
        Get
            Return fResMagn
        End Get
    End Property

    ''' <summary>
    ''' Nothing in this class writes fResPhase, so it holds whatever other code assigns to it.
    ''' </summary>
    Public ReadOnly Property FilterResPhase() As Double() Implements _FIR.FilterResPhase
        Get
            Return fResPhase
        End Get
    End Property

    ''' <summary>
    ''' Centre delay in samples, set by WinFilterGen from the requested tap count. For example, 64
    ''' taps give 31 and 63 taps give 31, matching the odd filter actually built when even taps are
    ''' not allowed.
    ''' </summary>
    Public ReadOnly Property FilterLatency() As Int32 Implements _FIR.FilterLatency
        Get
            Return fLatency
        End Get
    End Property


#End Region

#Region " FUNCTION PARAMETERS "
    ' .........................................................................................
    ' ..... Sampling Rate ....................................................................
    Public Property SamplingRate() As Int32 Implements _FIR.SamplingRate
        Get
            Return SampleRate
        End Get
        Set(ByVal value As Int32)
            ' Only the frequency axis is rescaled here. Existing coefficients are not redesigned,
            ' because WinFilterGen and MFirFilterGen read SampleRate at the time they run.
            SampleRate = value

            ' Bin spacing: with 48000 Hz and 16384 points, _Ws is about 2.93 Hz, and the last bin,
            ' 8192, lands on 24000 Hz.
            Dim _Ws As Double = SampleRate / _NrFreqPoints
            ' This relies on fResFreq already being sized by the NrFreqPoints setter to hold
            ' _NrFreqPoints / 2 + 1 entries.
            For n As Int32 = 0 To _NrFreqPoints / 2
                fResFreq(n) = n * _Ws
            Next

            ' .... Target Curve ..............................................................
            If ProfileCount = 0 Then Exit Property
            ' ProfileCount is only non-zero after InitWithTargetCurve has created _TargetCurve, so
            ' this check prevents touching a missing object.
            _TargetCurve.SamplingRate = value
        End Set
    End Property

    ' .........................................................................................
    ' ..... Frequency Points .................................................................
    Public Property NrFreqPoints() As Int32 Implements _FIR.NrFreqPoints
        Get
            Return _NrFreqPoints
        End Get
        Set(ByVal value As Int32)

            ' `_Seed = Nothing` compares the Int32 with 0, so the size cannot change before a
            ' successful Init or InitWithTargetCurve. The init routines therefore assign _Seed
            ' before calling this setter.
            If _Seed = Nothing Then Exit Property

            _NrFreqPoints = value

            ' `ReDim` without Preserve discards the previous response data. The arrays hold bins 0
            ' to N/2; for example, 16384 points give 8193 entries.
            ReDim fResFreq(_NrFreqPoints / 2)
            ReDim fResMagn(_NrFreqPoints / 2)
            ReDim fResMagnLinear(_NrFreqPoints / 2)

            ' .................................................................................
            Dim _Ws As Double = SampleRate / _NrFreqPoints
            ' Rebuilds the frequency axis for the new size with the current SampleRate, exactly as
            ' the SamplingRate setter does.
            For n As Int32 = 0 To _NrFreqPoints / 2
                fResFreq(n) = n * _Ws
            Next

            ' .... Target Curve ..............................................................
            If ProfileCount = 0 Then Exit Property
            ' Keeps the target curve on the same frequency grid as this filter's response arrays.
            _TargetCurve.NrFreqPoints = value
        End Set
    End Property

    Public ReadOnly Property TargetCurve_Magn() As Double() Implements _FIR.TargetCurve_Magn
        Get
            ' Reads straight from _TargetCurve, so this only works after InitWithTargetCurve has
            ' created it.
            Return _TargetCurve.TargetResMagn
        End Get
    End Property

#End Region

#Region " TARGET CURVE "
    ' .........................................................................................
    ' ..... Parametric Filters of Target Curve ...............................................
    Public Function TargetCurve_PF_Init(ByVal Index As Int32, ByVal [Type] As Int32, ByVal Gain As Double, ByVal Freq As Double, ByVal Q As Double) As Int32 Implements _FIR.TargetCurve_PF_Init
        ' Unlike the update functions below, this does not call WinFilterAddTarget, so several
        ' bands can be set up before the combined filter is rebuilt.
        Return _TargetCurve.PF_Init(Index, [Type], Gain, Freq, Q)
    End Function

    Public Function TargetCurve_PF_Update(ByVal Index As Int32, ByVal [Type] As Int32, ByVal Gain As Double, ByVal Freq As Double, ByVal Q As Double) As Int32 Implements _FIR.TargetCurve_PF_Update
        ' Each update first changes the parametric band in _TargetCurve, then calls
        ' WinFilterAddTarget to rebuild the combined filter. It returns the target curve's own
        ' result code unchanged.
        Dim Result As Int32 = _TargetCurve.PF_Update(Index, [Type], Gain, Freq, Q)
        WinFilterAddTarget()
        Return Result
    End Function

    Public Function TargetCurve_PF_UpdateType(ByVal Index As Int32, ByVal [Type] As Int32) As Int32 Implements _FIR.TargetCurve_PF_UpdateType
        Dim Result As Int32 = _TargetCurve.PF_UpdateType(Index, [Type])
        WinFilterAddTarget()
        Return Result
    End Function

    Public Function TargetCurve_PF_UpdateGain(ByVal Index As Int32, ByVal Gain As Double) As Int32 Implements _FIR.TargetCurve_PF_UpdateGain
        Dim Result As Int32 = _TargetCurve.PF_UpdateGain(Index, Gain)
        WinFilterAddTarget()
        Return Result
    End Function

    Public Function TargetCurve_PF_UpdateFreq(ByVal Index As Int32, ByVal Freq As Double) As Int32 Implements _FIR.TargetCurve_PF_UpdateFreq
        Dim Result As Int32 = _TargetCurve.PF_UpdateFreq(Index, Freq)
        WinFilterAddTarget()
        Return Result
    End Function

    Public Function TargetCurve_PF_UpdateQ(ByVal Index As Int32, ByVal Q As Double) As Int32 Implements _FIR.TargetCurve_PF_UpdateQ
        Dim Result As Int32 = _TargetCurve.PF_UpdateQ(Index, Q)
        WinFilterAddTarget()
        Return Result
    End Function

    ' .........................................................................................
    ' ..... Smoothing of Target Curve ........................................................
    Public Function TargetCurve_UpdateSmoothing(ByVal SmoothingType As Int32) As Int32 Implements _FIR.TargetCurve_UpdateSmoothing
        ' Always reports 0; there is no validation of SmoothingType here.
        _TargetCurve.SmoothingType = SmoothingType
        WinFilterAddTarget()
        Return 0
    End Function

#End Region

#Region " INITIALIZATION AND CONFIGURATION "
    ' .........................................................................................
    ' .. Initialization .......................................................................
    Public Function Init(ByVal Seed As Int32) As Int32 Implements _FIR.Init
        ' On a mismatch, `Exit Function` returns the default 0, the same value as success, but
        ' _Seed stays unset, so the guarded members keep doing nothing.
        If Seed <> 1875472293 Then Exit Function

        ' _Seed must be set before the NrFreqPoints assignment below, because that setter exits
        ' while _Seed is 0.
        _Seed = Seed

        ' .... Parameters ...............................................................
        NrFreqPoints = 16384

        ' .... Initialize FIR Filter ....................................................
        Dim Key() As UInt32 = {&H0UI, &H0UI, &H0UI, &H0UI}
        mMath.sMathInit(Key)

        Return 0
    End Function

    ' .........................................................................................
    ' ..... Initialization with Target Curve .................................................
    Public Function InitWithTargetCurve(ByVal Seed As Int32, ByVal NrPF As Int32, ByVal NrFreqPoints As Int32) As Int32 Implements _FIR.InitWithTargetCurve
        ' Same seed check as Init; a mismatch returns 0 and leaves the instance uninitialised.
        If Seed <> 1875472293 Then Exit Function

        _Seed = Seed
        ' `Me.` is needed because the parameter shadows the property. This runs the setter, which
        ' sizes the response arrays.
        Me.NrFreqPoints = NrFreqPoints
        ' ProfileCount is set only after the NrFreqPoints setter has run. That setter forwards to
        ' _TargetCurve whenever ProfileCount is non-zero, and on a first call _TargetCurve does
        ' not exist yet.
        ProfileCount = NrPF

        ' .... Initialize Target Curve ..................................................
        _TargetCurve = New EQFIR
        ' A new EQFIR replaces any earlier target curve, so previous parametric band settings are
        ' lost on re-initialisation.
        _TargetCurve.Init(1543440128, 48000, 512, 2, ProfileCount)
        ' Done explicitly here because the property setter above skipped forwarding while the
        ' target curve was not yet created.
        _TargetCurve.NrFreqPoints = NrFreqPoints

        Return 0
    End Function

    ' .........................................................................................
    ' .. All Pass FIR Tables ..................................................................
    Public Function InitApTables(ByVal FullFilename As String) As Int32 Implements _FIR.InitApTables
        ' Before initialisation this returns 0, the same as success, without reading anything.
        If _Seed = Nothing Then Return 0

        ' .... Init Tables ..............................................................
        If System.IO.File.Exists(FullFilename) = False Then Return 1
        ' The reader is declared outside the Try so the Catch block can close it if a read throws.
        Dim FileReader As System.IO.BinaryReader = Nothing
        Try
            ' `FileMode.Open` requires the file to exist; the File.Exists check above turns a
            ' missing file into result 1 before any exception.
            FileReader = New System.IO.BinaryReader(System.IO.File.Open(FullFilename, IO.FileMode.Open))

            ' .... All Pass Filters .....................................................
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableBW2Ripple002Fs48)
            ' All tables come from one sequential reader, so this call order must match the order
            ' in which the tables are stored in the file. Inserting or reordering a call shifts
            ' every later table.
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableBW2Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableBW2Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableBW2Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableLR2Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableLR2Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableLR2Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableLR2Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableBS2Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableBS2Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableBS2Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableBS2Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableBW4Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableBW4Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableBW4Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableBW4Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableLR4Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableLR4Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableLR4Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableLR4Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableBS4Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableBS4Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableBS4Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableBS4Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableBW6Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableBW6Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableBW6Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableBW6Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableLR6Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableLR6Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableLR6Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableLR6Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableBW8Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableBW8Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableBW8Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableBW8Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableLR8Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableLR8Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableLR8Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableLR8Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableNXF75Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableNXF75Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableNXF75Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableNXF75Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableNXF70Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableNXF70Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableNXF70Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableNXF70Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableNXF65Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableNXF65Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableNXF65Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableNXF65Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableNXF60Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableNXF60Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableNXF60Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableNXF60Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableNXF55Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableNXF55Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableNXF55Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableNXF55Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableNXF50Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableNXF50Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableNXF50Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableNXF50Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableNXF45Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableNXF45Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableNXF45Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableNXF45Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableNXF40Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableNXF40Ripple002Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_TapsTableNXF40Ripple010Fs48)
            InitApTable(FileReader, APFIR_Tables.APFIR_OffsetTableNXF40Ripple010Fs48)
            ' The explicit close happens only on the success path; the Catch block handles the
            ' failure path.
            FileReader.Close()
            FileReader.Dispose()
        Catch ex As Exception
            ' Any exception in any table load ends the whole load with result 1, leaving the
            ' tables read so far in place.
            If FileReader IsNot Nothing Then FileReader.Close()
            Return 1
        End Try

        ' ....  Success ................................................................
        Return 0

    End Function

#End Region

#Region " FILTER GENERATOR "
    ' .........................................................................................
    ' .... Generate Window Filter ............................................................
    Public Function WinFilterGen(ByVal NumTaps As Int32, ByVal FType As Int32, ByVal Fc1 As Double, ByVal Fc2 As Double, ByVal WType As Int32, ByVal StopBandAtt As Double, ByVal AllowEvenTaps As Boolean) As Int32 Implements _FIR.WinFilterGen
        ' Returns 0 without designing anything when not initialised, so a 0 result alone does not
        ' prove coefficients were produced.
        If _Seed = Nothing Then Return 0

        ' Cutoff normalised to Nyquist. For example, 1000 Hz at 48000 Hz gives W1 ≈ 0.0417, where
        ' 1.0 would be half the sampling rate.
        Dim W1 As Double = 2 * Fc1 / SampleRate
        Dim n As Int32
        Dim k As Double
        Dim Wl, Wh As Double
        Dim WinRes As Int32
        Dim ResFFT As Complex.ComplexDouble()
        Dim Taps As Int32

        ' The array always has NumTaps entries, even when fewer taps are designed below.
        ReDim fCoeff(NumTaps - 1)

        ' .... Update Number of Taps ..............................................................
        Taps = NumTaps
        ' An even request becomes odd so the filter has a true centre tap. For example, NumTaps =
        ' 64 designs 63 taps, and the unused final slot is zeroed.
        If AllowEvenTaps = False Then
            If Taps Mod 2 = 0 Then
                Taps -= 1
                ' This slot is outside the 0 to Taps-1 range that the design loops and the
                ' windowing write to, so it stays exactly 0.
                fCoeff(NumTaps - 1) = 0
            End If
        End If
        ' The target curve is told the effective (possibly reduced) tap count, not the requested
        ' one.
        If ProfileCount <> 0 Then
            _TargetCurve.NrTaps = Taps
        End If

        ' .... Generate Selected Filter Type ....................................................
        Select Case FType
            ' Ideal lowpass impulse response sampled around the centre. k runs symmetrically, so
            ' for Taps = 5 it takes the values -2 to 2.
            Case eFilterType.FTYPE_LP
                ' .... Lowpass Filter Function ............................................
                For n = 0 To Taps - 1
                    ' For an odd Taps, k is an integer and k = 0 falls on the centre tap; for an
                    ' even Taps, k is always a half-integer, for example -1.5 to 1.5 for 4 taps.
                    k = n - (Taps - 1) / 2
                    fCoeff(n) = W1 * Utils.Sinc(W1 * k * Pi)
                Next
            Case eFilterType.FTYPE_HP
                ' With AllowEvenTaps = False, Taps is always odd here, so the even branch is
                ' reachable only when even taps are allowed.
                If Taps Mod 2 = 1 Then
                    ' .... Highpass Odd Length .............................................
                    For n = 0 To Taps - 1
                        k = n - (Taps - 1) / 2
                        ' Highpass as a unit impulse (the full-band term with W = 1) minus a
                        ' lowpass at W1.
                        fCoeff(n) = Utils.Sinc(k * Pi) - W1 * Utils.Sinc(W1 * k * Pi)
                    Next
                Else
                    ' .... Highpass Even Length ............................................
                    For n = 0 To Taps - 1
                        k = n - (Taps - 1) / 2
                        If k = 0 Then
                            fCoeff(n) = 0
                        Else
                            fCoeff(n) = Math.Cos(W1 * k * Pi) / Pi / k + Math.Cos(k * Pi)
                        End If
                    Next
                End If
            ' Bandpass as the difference of two lowpass responses at Wh and Wl, written out with
            ' Sin instead of Sinc.
            Case eFilterType.FTYPE_BP
                ' .... Bandpass Filter Function ...........................................
                Wl = W1
                Wh = 2 * Fc2 / SampleRate
                For n = 0 To Taps - 1
                    k = n - (Taps - 1) / 2
                    ' At k = 0 the expression would divide by zero; its limit, Wh - Wl, is the
                    ' passband width, which is used instead.
                    If k = 0 Then
                        fCoeff(n) = Wh - Wl
                    Else
                        fCoeff(n) = (Math.Sin(Wh * k * Pi) - Math.Sin(Wl * k * Pi)) / Pi / k
                    End If
                Next
            ' Band-stop is built from three sinc terms: a unit impulse, minus the lowpass at the
            ' upper edge, plus the lowpass at the lower edge. Fc1 must be below Fc2 for this to
            ' reject the band between them.
            Case eFilterType.FTYPE_NT
                ' .... Notch Filter Function ..............................................
                Wl = W1
                Wh = 2 * Fc2 / SampleRate
                For n = 0 To Taps - 1
                    k = n - (Taps - 1) / 2
                    fCoeff(n) = Utils.Sinc(k * Pi) - Wh * Utils.Sinc(Wh * k * Pi) + Wl * Utils.Sinc(Wl * k * Pi)
                Next
            Case Else
                ' .......................................................... Unknown Filter
                fCoeff = Nothing
                ' An unknown filter type clears fCoeff and returns 1; latency and the response
                ' arrays keep their previous values.
                Return 1
        End Select

        ' .... Windowing ........................................................................
        WinRes = Window.Windowing(fCoeff, Taps, WType, StopBandAtt)
        ' The window is applied only to the first Taps entries. A window failure also clears
        ' fCoeff, so callers must check the result code before reading FilterCoeff.
        If WinRes = 1 Then
            fCoeff = Nothing
            Return 1
        End If

        ' ..... Calculate Latency .................................................................
        If NumTaps Mod 2 = 0 Then
            ' Latency is based on the requested NumTaps, so a reduced even request still reports
            ' the centre of the odd filter: 64 gives 64 / 2 - 1 = 31.
            fLatency = (NumTaps / 2 - 1)
        Else
            fLatency = ((NumTaps - 1) / 2)
        End If

        ' Without a target curve, the response is computed directly from the windowed coefficients
        ' over _NrFreqPoints bins. Only bins 0 to N/2 are kept, matching fResFreq.
        If ProfileCount = 0 Then
            ' ..... Calculate Frequency Response ...................................................
            ResFFT = FFT.FFT_Radix2(False, fCoeff, _NrFreqPoints)

            ' ..... Result ...........................................................................
            For n = 0 To _NrFreqPoints / 2
                ' The linear magnitude of each bin is kept separately from the dB value.
                fResMagnLinear(n) = Math.Sqrt(ResFFT(n).Real ^ 2 + ResFFT(n).Imaginary ^ 2)
                ' The 1e-10 offset avoids Log10(0); an exact zero bin reads as -200 dB instead of
                ' failing.
                fResMagn(n) = 20 * Math.Log10(fResMagnLinear(n) + 1.0E-10)
            Next
        Else
            ' .... Target Curve ..............................................................
            fWinCoeff = fCoeff.Clone()
            ' fWinCoeff was just given a separate array copy of the windowed filter, so later
            ' changes to fCoeff do not alter it. WinFilterAddTarget then combines the filter with
            ' the target curve, and the target curve's update functions call it again.
            WinFilterAddTarget()

        End If

        ' The target-curve path also reaches here and always returns 0, regardless of what
        ' WinFilterAddTarget did.
        Return 0

    End Function

    ''' <summary>
    ''' Designs a filter from a biquad's squared magnitude instead of a window. It leaves fLatency
    ''' and the response arrays untouched.
    ''' </summary>
    Public Function MFirFilterGen(ByVal MaxTaps As Int32, ByVal FType As Int32, ByVal Fc1 As Double, ByVal Fc2 As Double, ByVal WType As Int32) As Int32 Implements _FIR.MFirFilterGen
        ' .... Init Targetable FIR Filters .....................................................
        If _Seed = Nothing Then Return 0

        ' .... Number of Taps ....................................................................
        Dim TapsIndex As Int32 = CInt(Fc1)
        ' The integer part of Fc1 is used as a 1-based table index for the tap count, and Fc1 is
        ' also used as the cutoff frequency below. WType = 0 selects MIR_TapsTable1024; any other
        ' value selects the low-latency table.
        Dim Taps As Int32
        ' An index past the end of the table uses the last entry; for example, index 3 reads entry
        ' 2.
        If WType = 0 Then
            If TapsIndex <= MIR_TapsTable1024.Length Then
                Taps = MIR_TapsTable1024(TapsIndex - 1)
            Else
                Taps = MIR_TapsTable1024(MIR_TapsTable1024.Length - 1)
            End If
        ElseIf TapsIndex <= MIR_TapsTableLowLatency1024.Length Then
            Taps = MIR_TapsTableLowLatency1024(TapsIndex - 1)
        Else
            Taps = MIR_TapsTableLowLatency1024(MIR_TapsTableLowLatency1024.Length - 1)
        End If
        ' MaxTaps caps the tap count after the table lookup.
        If Taps > MaxTaps Then
            Taps = MaxTaps
        End If

        Dim MIR_IntFs As Int32
        Dim MIR_Fin1, MIR_CS, MIR_AA, MIR_BB0, MIR_BB1 As Double
        Dim MIR_LP_A1, MIR_LP_A2, MIR_LP_B0, MIR_LP_B1, MIR_LP_B2, MIR_LP_Alpha, MIR_HP_G As Double
        Dim MIR_H_NUM_lpfSos1, MIR_H_NUM_lpfSos2, MIR_H_NUM_lpfSos3, MIR_H_NUM_lpfSos4 As Double
        Dim MIR_LP_Fcsinsq As Double
        Dim lpfCoeffsHz_Ex1() As Double
        Dim lpfCoeffsA_Ex1() As Complex.ComplexDouble
        Dim C_LP_Ex1 As Complex.ComplexDouble()
        Dim LC_LP_Ex1 As Int32
        Dim i2, i3, i4, i5, i6 As Int32

        ' .... Tables ............................................................................
        Dim BIQUAD As Double

        ' Lowpass: evaluate the biquad's squared magnitude on a fine grid, inverse-transform it
        ' into a symmetric impulse response, then cut out Taps samples around time zero.
        If FType = eFilterType.FTYPE_LP Then
            ' ******************************************************************************
            ' .... LOWPASS 1024 ...........................................................
            ' ******************************************************************************
            ' .... Initialitation ........................................................
            MIR_IntFs = 8192
            ' Converts Hz to radians per sample, so MIR_Fin1 * Fc1 is the biquad's normalised
            ' angular cutoff. For example, 1000 Hz at 48000 Hz gives about 0.131 rad.
            MIR_Fin1 = 2 * Pi / SampleRate
            BIQUAD = 0.707
            MIR_CS = System.Math.Cos(MIR_Fin1 * Fc1)
            ' BIQUAD acts as the Q, fixed at 0.707; MIR_AA = sin(w0) / (2Q) sets the resonance.
            MIR_AA = System.Math.Sin(MIR_Fin1 * Fc1) / (2 * BIQUAD)
            MIR_BB0 = (1 + MIR_AA)
            MIR_BB1 = 1 / MIR_BB0

            ' Lowpass biquad coefficients, all divided by 1 + MIR_AA so the leading denominator
            ' term is 1. b0 and b2 are half of b1.
            MIR_LP_A1 = -(2 * MIR_CS) * MIR_BB1
            MIR_LP_A2 = (1 - MIR_AA) * MIR_BB1
            MIR_LP_B1 = (1 - MIR_CS) * MIR_BB1
            MIR_LP_B0 = 1 / 2 * (1 - MIR_CS) * MIR_BB1
            MIR_LP_B2 = MIR_LP_B0

            ' These terms let the next loop get |H|² from phi = sin²(w/2) alone: numerator
            ' ((b0+b1+b2)/2)² - phi(4·b0·b2(1-phi) + b1(b0+b2)), with the same form for the
            ' denominator using 1, a1 and a2.
            MIR_LP_Alpha = (MIR_LP_B0 + MIR_LP_B1 + MIR_LP_B2) * 0.5
            MIR_LP_Alpha = MIR_LP_Alpha * MIR_LP_Alpha
            MIR_HP_G = (1 + MIR_LP_A1 + MIR_LP_A2) * 0.5
            MIR_HP_G = MIR_HP_G * MIR_HP_G
            MIR_H_NUM_lpfSos4 = 4 * MIR_LP_A2
            MIR_H_NUM_lpfSos3 = MIR_LP_A1 * (1 + MIR_LP_A2)
            MIR_H_NUM_lpfSos2 = 4 * MIR_LP_B0 * MIR_LP_B2
            MIR_H_NUM_lpfSos1 = MIR_LP_B1 * (MIR_LP_B0 + MIR_LP_B2)

            ' ....  Calculate Magnitude Response ....................................
            ReDim lpfCoeffsHz_Ex1(MIR_IntFs - 1)
            ReDim lpfCoeffsA_Ex1(MIR_IntFs - 1)

            ' Grid index i2 maps to w = 2π·i2/8192 across the full circle, so the spectrum is real
            ' and mirror-symmetric. Its inverse transform is therefore a real impulse response
            ' centred at index 0.
            For i2 = 0 To MIR_IntFs - 1
                ' ....  Response ..............................................................
                MIR_LP_Fcsinsq = System.Math.Sin(Pi * i2 / MIR_IntFs)
                MIR_LP_Fcsinsq = MIR_LP_Fcsinsq * MIR_LP_Fcsinsq

                ' The squared magnitude means the resulting FIR matches the biquad applied twice
                ' in magnitude, with zero phase.
                lpfCoeffsHz_Ex1(i2) = (MIR_LP_Alpha - MIR_LP_Fcsinsq * (MIR_H_NUM_lpfSos2 * (1 - MIR_LP_Fcsinsq) + MIR_H_NUM_lpfSos1)) / (MIR_HP_G - MIR_LP_Fcsinsq * (MIR_H_NUM_lpfSos4 * (1 - MIR_LP_Fcsinsq) + MIR_H_NUM_lpfSos3))

                ' ....  Complex ..............................................................
                lpfCoeffsA_Ex1(i2) = New Complex.ComplexDouble
                ' Only the real part is set, so the grid holds a zero-phase spectrum.
                lpfCoeffsA_Ex1(i2).Real = lpfCoeffsHz_Ex1(i2)
            Next

            ' ....  Filter Calculation ..................................................
            C_LP_Ex1 = FFT.FFT_Radix2(True, lpfCoeffsA_Ex1, MIR_IntFs)

            ' ....  Calculate Fir Filter .................................................
            ReDim fCoeff(Taps - 1)
            ' Negative-time samples sit at the end of the inverse-transform output. For Taps = 4,
            ' LC_LP_Ex1 = 2, so fCoeff(0) and fCoeff(1) come from bins 8190 and 8191, and
            ' fCoeff(2) from bin 0.
            LC_LP_Ex1 = Taps \ 2
            For i3 = 0 To LC_LP_Ex1 - 1
                ' ....  Calculate Fir Filter .............................................
                fCoeff(i3) = C_LP_Ex1(MIR_IntFs - LC_LP_Ex1 + i3).Real
            Next
            ' The time-zero sample becomes the centre coefficient at index LC_LP_Ex1.
            fCoeff(LC_LP_Ex1) = C_LP_Ex1(0).Real
            ' The upper half is filled by mirroring through fCoeff(Taps - i4). For Taps = 4 this
            ' sets fCoeff(3) = fCoeff(1), about the centre at index 2.
            For i4 = LC_LP_Ex1 + 1 To Taps - 1
                ' ....  Calculate Fir Filter .............................................
                fCoeff(i4) = fCoeff(Taps - i4)
            Next

        ElseIf FType = eFilterType.FTYPE_HP Then
            ' ******************************************************************************
            ' .... HIGHPASS ...............................................................
            ' ******************************************************************************
            ' .... Initialitation (Lowpass Prototype) ...................................
            MIR_IntFs = 8192
            ' Highpass starts from the identical lowpass prototype and converts it by spectral
            ' inversion after building the FIR.
            MIR_Fin1 = 2 * Pi / SampleRate
            BIQUAD = 0.707
            MIR_CS = System.Math.Cos(MIR_Fin1 * Fc1)
            MIR_AA = System.Math.Sin(MIR_Fin1 * Fc1) / (2 * BIQUAD)
            MIR_BB0 = (1 + MIR_AA)
            MIR_BB1 = 1 / MIR_BB0

            MIR_LP_A1 = -(2 * MIR_CS) * MIR_BB1
            MIR_LP_A2 = (1 - MIR_AA) * MIR_BB1
            MIR_LP_B1 = (1 - MIR_CS) * MIR_BB1
            MIR_LP_B0 = 1 / 2 * (1 - MIR_CS) * MIR_BB1
            MIR_LP_B2 = MIR_LP_B0

            MIR_LP_Alpha = (MIR_LP_B0 + MIR_LP_B1 + MIR_LP_B2) * 0.5
            MIR_LP_Alpha = MIR_LP_Alpha * MIR_LP_Alpha
            MIR_HP_G = (1 + MIR_LP_A1 + MIR_LP_A2) * 0.5
            MIR_HP_G = MIR_HP_G * MIR_HP_G
            MIR_H_NUM_lpfSos4 = 4 * MIR_LP_A2
            MIR_H_NUM_lpfSos3 = MIR_LP_A1 * (1 + MIR_LP_A2)
            MIR_H_NUM_lpfSos2 = 4 * MIR_LP_B0 * MIR_LP_B2
            MIR_H_NUM_lpfSos1 = MIR_LP_B1 * (MIR_LP_B0 + MIR_LP_B2)

            ' ....  Calculate Magnitude Response ........................................
            ReDim lpfCoeffsHz_Ex1(MIR_IntFs - 1)
            ReDim lpfCoeffsA_Ex1(MIR_IntFs - 1)

            For i2 = 0 To MIR_IntFs - 1
                ' ....  Response ..............................................................
                MIR_LP_Fcsinsq = System.Math.Sin(Pi * i2 / MIR_IntFs)
                MIR_LP_Fcsinsq = MIR_LP_Fcsinsq * MIR_LP_Fcsinsq

                lpfCoeffsHz_Ex1(i2) = (MIR_LP_Alpha - MIR_LP_Fcsinsq * (MIR_H_NUM_lpfSos2 * (1 - MIR_LP_Fcsinsq) + MIR_H_NUM_lpfSos1)) / (MIR_HP_G - MIR_LP_Fcsinsq * (MIR_H_NUM_lpfSos4 * (1 - MIR_LP_Fcsinsq) + MIR_H_NUM_lpfSos3))

                ' ....  Complex ..............................................................
                lpfCoeffsA_Ex1(i2) = New Complex.ComplexDouble
                lpfCoeffsA_Ex1(i2).Real = lpfCoeffsHz_Ex1(i2)
            Next

            ' ....  Filter Calculation ..................................................
            C_LP_Ex1 = FFT.FFT_Radix2(True, lpfCoeffsA_Ex1, MIR_IntFs)

            ' ....  Calculate Fir Filter .................................................
            ReDim fCoeff(Taps - 1)
            LC_LP_Ex1 = Taps \ 2
            For i3 = 0 To LC_LP_Ex1 - 1
                ' ....  Calculate Fir Filter .............................................
                fCoeff(i3) = C_LP_Ex1(MIR_IntFs - LC_LP_Ex1 + i3).Real
            Next
            fCoeff(LC_LP_Ex1) = C_LP_Ex1(0).Real
            For i4 = LC_LP_Ex1 + 1 To Taps - 1
                ' ....  Calculate Fir Filter .............................................
                fCoeff(i4) = fCoeff(Taps - i4)
            Next
            For i5 = 0 To Taps - 1
                ' Quantises each coefficient to a multiple of 2^-21 (about 4.77e-7) before
                ' inversion, so the inverted taps stay on that same grid.
                fCoeff(i5) = Math.Round(fCoeff(i5) * 2 ^ 21) / 2 ^ 21
            Next

            ' ....  Spectral Inversion ...................................................
            For i6 = 0 To Taps - 1
                ' Negating every tap and then adding 1 at the centre turns the response into a
                ' unit impulse minus the lowpass, which gives the highpass.
                fCoeff(i6) = -fCoeff(i6)
            Next
            ' The centre index must match the one used for C_LP_Ex1(0) above, or the inversion
            ' would not line up with the lowpass peak.
            fCoeff(LC_LP_Ex1) = 1 + fCoeff(LC_LP_Ex1)
        ElseIf FType = eFilterType.FTYPE_BP Then

            ' ******************************************************************************
            ' .... BANDPASS ...............................................................
            ' ******************************************************************************
            ' .... Initialitation 1 .....................................................
            MIR_IntFs = 8192
            ' Bandpass: a highpass biquad at Fc1 and a lowpass biquad at Fc2, whose squared
            ' magnitudes are multiplied bin by bin before one inverse transform.
            MIR_Fin1 = 2 * Pi / SampleRate
            BIQUAD = 0.707

            ' .... Initialitation HP Filter ................................................
            MIR_CS = System.Math.Cos(MIR_Fin1 * Fc1)
            ' Reuses the lowpass variable names, but the numerator below holds highpass
            ' coefficients.
            MIR_AA = System.Math.Sin(MIR_Fin1 * Fc1) / (2 * BIQUAD)
            MIR_BB0 = (1 + MIR_AA)
            MIR_BB1 = 1 / MIR_BB0

            MIR_LP_A1 = -(2 * MIR_CS) * MIR_BB1
            MIR_LP_A2 = (1 - MIR_AA) * MIR_BB1
            ' The highpass numerator: b1 = -(1 + cos w0) and b0 = b2 = (1 + cos w0) / 2. The
            ' denominator is the same as for the lowpass.
            MIR_LP_B1 = (-1 - MIR_CS) * MIR_BB1
            MIR_LP_B0 = 1 / 2 * (1 + MIR_CS) * MIR_BB1
            MIR_LP_B2 = MIR_LP_B0

            MIR_LP_Alpha = (MIR_LP_B0 + MIR_LP_B1 + MIR_LP_B2) * 0.5
            MIR_LP_Alpha = MIR_LP_Alpha * MIR_LP_Alpha
            MIR_HP_G = (1 + MIR_LP_A1 + MIR_LP_A2) * 0.5
            MIR_HP_G = MIR_HP_G * MIR_HP_G
            MIR_H_NUM_lpfSos4 = 4 * MIR_LP_A2
            MIR_H_NUM_lpfSos3 = MIR_LP_A1 * (1 + MIR_LP_A2)
            MIR_H_NUM_lpfSos2 = 4 * MIR_LP_B0 * MIR_LP_B2
            MIR_H_NUM_lpfSos1 = MIR_LP_B1 * (MIR_LP_B0 + MIR_LP_B2)

            ' ....  Calculate Magnitude Response ........................................
            ReDim lpfCoeffsHz_Ex1(MIR_IntFs - 1)
            ReDim lpfCoeffsA_Ex1(MIR_IntFs - 1)

            For i2 = 0 To MIR_IntFs - 1
                ' ....  Response ..............................................................
                MIR_LP_Fcsinsq = System.Math.Sin(Pi * i2 / MIR_IntFs)
                MIR_LP_Fcsinsq = MIR_LP_Fcsinsq * MIR_LP_Fcsinsq

                ' The highpass squared magnitude is stored in the complex grid first; the lowpass
                ' pass below multiplies into it.
                lpfCoeffsHz_Ex1(i2) = (MIR_LP_Alpha - MIR_LP_Fcsinsq * (MIR_H_NUM_lpfSos2 * (1 - MIR_LP_Fcsinsq) + MIR_H_NUM_lpfSos1)) / (MIR_HP_G - MIR_LP_Fcsinsq * (MIR_H_NUM_lpfSos4 * (1 - MIR_LP_Fcsinsq) + MIR_H_NUM_lpfSos3))

                ' ....  Complex ..............................................................
                lpfCoeffsA_Ex1(i2) = New Complex.ComplexDouble
                lpfCoeffsA_Ex1(i2).Real = lpfCoeffsHz_Ex1(i2)
            Next

            ' ==========================================================================================================
            ' .... Initialitation LP Filter ...............................................
            MIR_CS = System.Math.Cos(MIR_Fin1 * Fc2)
            ' The same biquad variables are now recomputed at Fc2 with lowpass coefficients,
            ' overwriting the highpass values that are already folded into lpfCoeffsA_Ex1.
            MIR_AA = System.Math.Sin(MIR_Fin1 * Fc2) / (2 * BIQUAD)
            MIR_BB0 = (1 + MIR_AA)
            MIR_BB1 = 1 / MIR_BB0

            MIR_LP_A1 = -(2 * MIR_CS) * MIR_BB1
            MIR_LP_A2 = (1 - MIR_AA) * MIR_BB1
            MIR_LP_B1 = (1 - MIR_CS) * MIR_BB1
            MIR_LP_B0 = 1 / 2 * (1 - MIR_CS) * MIR_BB1
            MIR_LP_B2 = MIR_LP_B0

            MIR_LP_Alpha = (MIR_LP_B0 + MIR_LP_B1 + MIR_LP_B2) * 0.5
            MIR_LP_Alpha = MIR_LP_Alpha * MIR_LP_Alpha
            MIR_HP_G = (1 + MIR_LP_A1 + MIR_LP_A2) * 0.5
            MIR_HP_G = MIR_HP_G * MIR_HP_G
            MIR_H_NUM_lpfSos4 = 4 * MIR_LP_A2
            MIR_H_NUM_lpfSos3 = MIR_LP_A1 * (1 + MIR_LP_A2)
            MIR_H_NUM_lpfSos2 = 4 * MIR_LP_B0 * MIR_LP_B2
            MIR_H_NUM_lpfSos1 = MIR_LP_B1 * (MIR_LP_B0 + MIR_LP_B2)

            ' .... Calculate result of both Filters ......................................
            For i3 = 0 To MIR_IntFs - 1
                ' ....  Response ..............................................................
                MIR_LP_Fcsinsq = System.Math.Sin(Pi * i3 / MIR_IntFs)
                MIR_LP_Fcsinsq = MIR_LP_Fcsinsq * MIR_LP_Fcsinsq

                ' lpfCoeffsHz_Ex1 now holds only the lowpass response. Its product with the stored
                ' highpass response gives the band-pass shape that is inverse-transformed next.
                lpfCoeffsHz_Ex1(i3) = (MIR_LP_Alpha - MIR_LP_Fcsinsq * (MIR_H_NUM_lpfSos2 * (1 - MIR_LP_Fcsinsq) + MIR_H_NUM_lpfSos1)) / (MIR_HP_G - MIR_LP_Fcsinsq * (MIR_H_NUM_lpfSos4 * (1 - MIR_LP_Fcsinsq) + MIR_H_NUM_lpfSos3))

                ' ....  Equalised Response ................................................
                lpfCoeffsA_Ex1(i3).Real *= lpfCoeffsHz_Ex1(i3)
            Next

            ' ....  Filter Calculation ..................................................
            C_LP_Ex1 = FFT.FFT_Radix2(True, lpfCoeffsA_Ex1, MIR_IntFs)

            ' ....  Calculate Fir Filter .................................................
            ReDim fCoeff(Taps - 1)
            ' The same extraction and mirroring as the lowpass case, centred on index LC_LP_Ex1.
            LC_LP_Ex1 = Taps \ 2
            For i4 = 0 To LC_LP_Ex1 - 1
                ' ....  Calculate Fir Filter .............................................
                fCoeff(i4) = C_LP_Ex1(MIR_IntFs - LC_LP_Ex1 + i4).Real
            Next
            fCoeff(LC_LP_Ex1) = C_LP_Ex1(0).Real
            For i5 = LC_LP_Ex1 + 1 To Taps - 1
                ' ....  Calculate Fir Filter .............................................
                fCoeff(i5) = fCoeff(Taps - i5)
            Next
        Else
            ' ******************************************************************************
            ' .... Direct Pass Filter .....................................................
            ' ******************************************************************************
            ReDim fCoeff(MaxTaps - 1)
            ' Any other FType gives a unit impulse of length MaxTaps, with every other tap left at
            ' 0, so the signal passes with no delay.
            fCoeff(0) = 1
        End If

        ' ....  Success ................................................................
        Return 0

    End Function

#End Region

End Class
