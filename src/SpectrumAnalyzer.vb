''' <summary>
''' Records one ASIO input channel through NAudio and turns it into a running, averaged power
''' spectrum in dB, both per FFT bin and per third-octave band. The driver callback writes into the
''' ring CircBuf and moves only wPtr. The background thread takes frames of CurNrPoints samples,
''' moves only rPtr, and publishes through the Spectrum properties and the IsDataAvailable flag.
''' StartAcquire opens the device and starts the thread; DeviceClose ends both. Until Init stores
''' its one accepted seed, nothing starts and NrPoints and NrAvg ignore writes.
''' </summary>
<Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class SpectrumAnalyzer
    Implements _PSD

    Private _Seed As Integer = 0
    Private AsioDrivers As New IASIO()
    Private AsioDev As NAudio.Wave.AsioOut = Nothing
    Private Fs As Integer = 48000
    Private _NrPoints As Integer = 1024
    ''' <summary>
    ''' This is the frame length the background thread is using; it takes the value of _NrPoints
    ''' only when the thread notices a change at the start of a pass.
    ''' </summary>
    Private CurNrPoints As Integer = _NrPoints
    Private _NrAvg As Integer = 10

    Private CircBufLen As Integer = 480000
    Private CircBuf(0 To CircBufLen - 1) As Single
    Private rPtr As Integer = 0
    Private wPtr As Integer = 0


    Private AvgSpectrum() As Double = New Double(0 To CurNrPoints / 2) {}
    Private AvgSpectrumFreq() As Double = New Double(0 To CurNrPoints / 2) {}
    ''' <summary>
    ''' There are 31 bands, each with a lower-edge and an upper-edge entry, hence indices 0 to 61.
    ''' </summary>
    Private AvgSpectrumOct() As Double = New Double(0 To 61) {}
    Private AvgSpectrumOctFreq() As Double = New Double(0 To 61) {}
    Private _IsDataAvailable As Boolean = False
    Private BgThread As System.Threading.Thread
    Private BgThreadEndRequest As Boolean = False
    Private Const MaxNrAvg As Integer = 50


    Public Function Init(ByVal Seed As Integer) As Integer Implements _PSD.Init
        If Seed = 1661258964 Then
            _Seed = Seed
        End If
        Return 0
    End Function

    Public Function StartAcquire(ByVal DevIndex As Integer, ByVal RecCh As Integer, ByVal SamplingRate As Integer) As String Implements _PSD.StartAcquire
        Dim ErrMsg As String
        Dim AvailableDevices() As String
        Dim i As Integer

        ' Without an accepted seed, this opens nothing and returns the same empty string as a
        ' successful start.
        If _Seed = 0 Then Return ""

        Try
            AsioDev = New NAudio.Wave.AsioOut(DevIndex)
        Catch
            ' The device is named in the message only when DevIndex is a valid index into the
            ' driver list.
            AvailableDevices = AsioDrivers.GetAvailableAsioDrivers()
            If (DevIndex >= 0) And (DevIndex < AvailableDevices.Length) Then
                DeviceClose()
                ErrMsg = "Can't open " & AvailableDevices(DevIndex) & " device"
            Else
                DeviceClose()
                ErrMsg = "Can't open ASIO device"
            End If
            GoTo ErrorHandler
        End Try

        If (RecCh < 0) Or (RecCh >= AsioDev.DriverInputChannelCount) Then
            DeviceClose()
            Return "Invalid recording channel"
        End If

        Fs = SamplingRate
        AsioDev.InputChannelOffset = RecCh
        Try
            ' Only one channel is recorded, so the interleaved buffer in the callback holds plain
            ' mono samples.
            AsioDev.InitRecordAndPlayback(Nothing, 1, SamplingRate)
        Catch ex As Exception
            DeviceClose()
            ErrMsg = "Invalid recording sampling rate"
            GoTo ErrorHandler
        End Try
        AddHandler AsioDev.AudioAvailable, AddressOf Acquire_AudioAvailable

        ' The ring, both pointers and the data flag are reset before Play, so the first callback
        ' writes into an empty buffer.
        For i = 0 To CircBufLen - 1
            CircBuf(i) = 0.0
        Next i

        ReDim AvgSpectrumFreq(0 To CurNrPoints / 2)
        For i = 0 To CurNrPoints \ 2
            AvgSpectrumFreq(i) = CDbl(i) * Fs / CurNrPoints
        Next i

        ' 1.2599 is about the cube root of 2, giving third-octave edges from 17.8 Hz to about 23
        ' kHz; each band's upper edge equals the next band's lower edge.
        For i = 0 To 30
            AvgSpectrumOctFreq(2 * i + 0) = 17.8 * 1.2599 ^ (i + 0)
            AvgSpectrumOctFreq(2 * i + 1) = 17.8 * 1.2599 ^ (i + 1)
        Next i

        rPtr = 0
        wPtr = 0
        _IsDataAvailable = False
        AsioDev.Play()
        ' The end flag is cleared before Start so that the new thread does not exit on a request
        ' left over from an earlier DeviceClose.
        BgThread = New System.Threading.Thread(AddressOf AcquireBackgroundTask)
        BgThreadEndRequest = False
        BgThread.Start()

        Return ""

ErrorHandler:
        Return ErrMsg
    End Function

    Public Function StopAcquire() As String Implements _PSD.StopAcquire
        If (Not IsNothing(AsioDev)) Then
            DeviceClose()
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Runs on the driver callback; it clips the block to the free space in the ring, dropping
    ''' samples that do not fit, and writes them in one piece or two.
    ''' </summary>
    Private Sub Acquire_AudioAvailable(ByVal sender As Object, ByVal e As NAudio.Wave.AsioAudioAvailableEventArgs)
        Dim buffer() As Single = e.GetAsInterleavedSamples()
        Dim NrSamples As Integer = buffer.Length
        Dim TempRd As Integer = rPtr
        Dim i, j As Integer

        If (wPtr < TempRd) Then
            If (NrSamples > TempRd - wPtr) Then
                NrSamples = TempRd - wPtr
            End If
        Else
            If (NrSamples > CircBufLen - wPtr + TempRd) Then
                NrSamples = CircBufLen - wPtr + TempRd
            End If
        End If

        If (CircBufLen - wPtr >= NrSamples) Then
            For i = 0 To NrSamples - 1
                CircBuf(wPtr + i) = buffer(i)
            Next i
            wPtr = wPtr + NrSamples
            If (wPtr = CircBufLen) Then
                wPtr = 0
            End If
            Exit Sub
        Else
            ' In the wrap case, with CircBufLen 480000, wPtr 479800 and 500 samples, 200 samples
            ' go at the end and 300 at the start, leaving wPtr at 300.
            For i = 0 To CircBufLen - wPtr - 1
                CircBuf(wPtr + i) = buffer(i)
            Next i
            For j = CircBufLen - wPtr To NrSamples - 1
                CircBuf(j - CircBufLen + wPtr) = buffer(j)
            Next j
            wPtr = NrSamples - CircBufLen + wPtr
        End If
    End Sub

    Public ReadOnly Property Spectrum As Double() Implements _PSD.Spectrum
        Get
            Return AvgSpectrum
        End Get
    End Property

    Public ReadOnly Property SpectrumFreq As Double() Implements _PSD.SpectrumFreq
        Get
            Return AvgSpectrumFreq
        End Get
    End Property

    Public ReadOnly Property SpectrumOct As Double() Implements _PSD.SpectrumOct
        Get
            Return AvgSpectrumOct
        End Get
    End Property

    Public ReadOnly Property SpectrumOctFreq As Double() Implements _PSD.SpectrumOctFreq
        Get
            Return AvgSpectrumOctFreq
        End Get
    End Property

    Public Property NrPoints As Integer Implements _PSD.NrPoints
        Get
            Return _NrPoints
        End Get
        Set(ByVal value As Integer)
            If (_Seed <> 0) Then
                _NrPoints = value
            End If
        End Set
    End Property

    Public Property NrAvg As Integer Implements _PSD.NrAvg
        Get
            Return _NrAvg
        End Get
        Set(ByVal value As Integer)
            If (_Seed <> 0) Then
                _NrAvg = value
            End If
        End Set
    End Property

    Public ReadOnly Property IsDataAvailable As Boolean Implements _PSD.IsDataAvailable
        Get
            ' Reading clears the flag, so each finished spectrum reports True once, to whichever
            ' caller reads first.
            Dim temp As Boolean
            temp = _IsDataAvailable
            _IsDataAvailable = False
            Return temp
        End Get
    End Property

    Private Sub AcquireBackgroundTask()
        Dim CurIdx, wPtr, i, k As Integer
        Dim NrAvgCur As Integer
        Dim CircBufCopy(0 To CurNrPoints - 1) As Double
        ' This is the history of power spectra, one row per frame; rows 0 to MaxNrAvg - 1 form a
        ' ring indexed by CurIdx.
        Dim AcqCircBuf(0 To MaxNrAvg, 0 To CurNrPoints / 2) As Double
        Dim OctStop(0 To 30) As Integer
        Dim OctStart(0 To 30) As Integer
        Dim DataReady As Boolean
        Dim FirstPass As Boolean

        DataReady = False
        CurIdx = 0
        NrAvgCur = 0
        FirstPass = True

        While True
            If BgThreadEndRequest Then
                Exit While
            End If
            ' On the first pass, and whenever NrPoints has changed, every frame-sized array is
            ' rebuilt, which also clears the history, and the band-to-bin ranges are recomputed.
            If (CurNrPoints <> _NrPoints) Or FirstPass Then
                FirstPass = False
                _IsDataAvailable = False
                CurNrPoints = _NrPoints
                ReDim AcqCircBuf(0 To MaxNrAvg, 0 To CurNrPoints / 2)
                ReDim CircBufCopy(0 To CurNrPoints - 1)
                ReDim AvgSpectrumFreq(0 To CurNrPoints / 2)
                ReDim AvgSpectrum(0 To CurNrPoints / 2)
                For k = 0 To CurNrPoints \ 2
                    AvgSpectrumFreq(k) = CDbl(k) * Fs / CurNrPoints
                Next k

                ' A band edge maps to bin floor(f*N/Fs), and each band stops one bin below the
                ' next band's start; with N 1024 and Fs 48000, band 20 starts at
                ' floor(1808/46.875) = 38.
                OctStop(30) = Math.Floor(AvgSpectrumOctFreq(61) * CurNrPoints / Fs)
                OctStart(30) = Math.Floor(AvgSpectrumOctFreq(60) * CurNrPoints / Fs)
                For k = 29 To 0 Step -1
                    OctStop(k) = OctStart(k + 1) - 1
                    OctStart(k) = Math.Floor(AvgSpectrumOctFreq(2 * k) * CurNrPoints / Fs)
                    ' A band narrower than a bin has its start pulled down to its stop, so it
                    ' covers at most that one bin.
                    If OctStart(k) > OctStop(k) Then
                        OctStart(k) = OctStop(k)
                    End If
                Next k
            End If
            ' Read once per frame, so a change takes effect on the next frame. The history holds
            ' MaxNrAvg frames, so a larger NrAvg averages those.
            NrAvgCur = Math.Min(_NrAvg, MaxNrAvg)
            ' This copy of the writer's pointer shadows the field, so the checks and the copy
            ' below all use one consistent value.
            wPtr = Me.wPtr

            'enough samples for FFT?
            If (wPtr >= rPtr) Then
                ' In the unwrapped case, a frame is taken only when at least CurNrPoints unread
                ' samples lie between rPtr and wPtr.
                If (wPtr - rPtr >= CurNrPoints) Then
                    'copy samples to temp buffer
                    For i = 0 To CurNrPoints - 1
                        CircBufCopy(i) = CircBuf(rPtr + i)
                    Next i
                    rPtr = rPtr + CurNrPoints
                    DataReady = True
                End If
            Else
                If ((CircBufLen - rPtr) >= (CurNrPoints)) Then
                    'copy samples to temp buffer
                    For i = 0 To CurNrPoints - 1
                        CircBufCopy(i) = CircBuf(rPtr + i)
                    Next i
                    rPtr = rPtr + CurNrPoints
                    If (rPtr = CircBufLen) Then
                        rPtr = 0
                    End If
                    DataReady = True
                ElseIf ((CircBufLen - rPtr + wPtr) >= (CurNrPoints)) Then
                    'copy samples to temp buffer
                    For i = 0 To CircBufLen - rPtr - 1
                        ' A frame can straddle the end of the ring; with rPtr 479500, wPtr 600 and
                        ' N 1024, it copies 500 tail samples and then 524 from the start, leaving
                        ' rPtr at 524.
                        CircBufCopy(i) = CircBuf(rPtr + i)
                    Next i
                    For i = CircBufLen - rPtr To CurNrPoints - 1
                        CircBufCopy(i) = CircBuf(i - CircBufLen + rPtr)
                    Next i
                    rPtr = CurNrPoints - CircBufLen + rPtr
                    DataReady = True
                End If
            End If

            If (DataReady) Then
                DataReady = False
                Window.Windowing(CircBufCopy, CurNrPoints, Window.eWindowType.WT_HAMMING, 0.0)

                Dim acq As Complex.ComplexDouble() = FFT.FFT_Radix2(False, CircBufCopy, CurNrPoints)
                For i = 0 To CurNrPoints \ 2
                    ' Each bin's power from 0 to N/2 goes into the current history row and also
                    ' starts the running sum in CircBufCopy, which is reused for this.
                    AcqCircBuf(CurIdx, i) = acq(i).Real * acq(i).Real + acq(i).Imaginary * acq(i).Imaginary
                    CircBufCopy(i) = AcqCircBuf(CurIdx, i)
                Next i

                ' Adds the NrAvgCur - 1 previous rows, wrapping below row 0 by adding MaxNrAvg;
                ' rows not yet filled since the last rebuild still hold zero but count in the
                ' divisor.
                For i = 1 To NrAvgCur - 1
                    If (CurIdx - i >= 0) Then
                        For k = 0 To CurNrPoints \ 2
                            CircBufCopy(k) += AcqCircBuf(CurIdx - i, k)
                        Next k
                    Else
                        For k = 0 To CurNrPoints \ 2
                            CircBufCopy(k) += AcqCircBuf(CurIdx - i + MaxNrAvg, k)
                        Next k
                    End If
                Next i

                ' Divides by the number of frames summed and by N squared; a fixed 7 dB is added
                ' afterwards.
                Dim Scale As Double = 1.0 / (CDbl(NrAvgCur) * CurNrPoints * CurNrPoints)
                For i = 0 To CurNrPoints \ 2
                    AvgSpectrum(i) = 10.0 * Math.Log10(CircBufCopy(i) * Scale + 1.0E-20) + 7.0
                Next i

                For i = 0 To 30
                    Dim Sum As Double = 0.0
                    For k = OctStart(i) To Math.Min(OctStop(i), CurNrPoints \ 2)
                        ' Bin 0 (DC) and bins above N/2, where the band edges pass Fs/2, are left
                        ' out of every band. A band with no bin in between gets only the 1e-20
                        ' floor, about -193 dB.
                        If (k > 0) Then
                            Sum += CircBufCopy(k)
                        End If
                    Next k
                    AvgSpectrumOct(2 * i + 0) = 10.0 * Math.Log10(Sum * Scale + 1.0E-20) + 7.0
                    ' Both edge entries of a band get the same level, so each band plots as a flat
                    ' step against SpectrumOctFreq.
                    AvgSpectrumOct(2 * i + 1) = AvgSpectrumOct(2 * i + 0)
                Next i

                ' CurIdx wraps at MaxNrAvg, so the newest row overwrites the oldest.
                CurIdx = CurIdx + 1
                If CurIdx >= MaxNrAvg Then
                    CurIdx = 0
                End If

                _IsDataAvailable = True
            Else
                ' With too few samples, the thread waits 20 ms and then rechecks both the data and
                ' the end request.
                System.Threading.Thread.Sleep(20)
            End If
        End While

    End Sub

    Private Sub DeviceClose()
        If Not IsNothing(AsioDev) Then
            AsioDev.Stop()
        End If
        ' The device is stopped first, then the thread is asked to end, and the device is disposed
        ' only after the thread has exited.
        BgThreadEndRequest = True
        If Not IsNothing(BgThread) Then
            While (BgThread.IsAlive)
                System.Threading.Thread.Sleep(20)
            End While
        End If
        If Not IsNothing(AsioDev) Then
            AsioDev.Dispose()
            AsioDev = Nothing
        End If
        ' Restores the default frame length; on its first pass, the next thread run replaces it
        ' with _NrPoints.
        CurNrPoints = 1024
    End Sub

End Class
