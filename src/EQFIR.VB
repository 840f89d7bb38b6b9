Imports System
Imports System.Runtime.InteropServices

<ClassInterface(ClassInterfaceType.None)>
Public Class EQFIR
    Implements _EQFIR

    Private Structure PFilter
        Dim Type As Integer '0: peaking, 1: low shelf, 2: high shelf 
        Dim Gain As Double
        Dim Freq As Double
        Dim Q As Double
        Dim Magn() As Double
        Dim Invalidated As Boolean
    End Structure

    Private _NrFreqPoints As Integer
    Private FreqPointsHalf As Integer
    Private _Seed As Integer = 0
    Private _NrTaps As Integer
    Private _SmoothingType As Integer
    Private _NrPF As Integer
    Private Fs As Integer
    Private FreqRes As Double

    Private fCoeff() As Double
    Private EqFreq() As Double
    Private EqMagn() As Double
    Private EqMagnLinear() As Double
    Private TargetMagn() As Double
    Private PF() As PFilter

    'Initializes the variables, otherwise the algorithm won't run
    Public Function Init(ByVal Seed As Integer, ByVal SamplingRate As Integer, ByVal NrTaps As Integer, ByVal SmoothingType As Integer, ByVal NrPF As Integer) As Integer Implements _EQFIR.Init
        Dim i As Integer

        If Seed = &H5BFF0700 Then
            Me._Seed = Seed
        End If

        Me._NrTaps = NrTaps
        Me._SmoothingType = SmoothingType
        Me._NrPF = NrPF
        Me.Fs = SamplingRate

        ReDim Me.PF(0 To NrPF - 1)

        For i = 0 To NrPF - 1
            PF(i).Type = 0
            PF(i).Gain = 0
            PF(i).Freq = 100
            PF(i).Q = 0
            PF(i).Invalidated = True
        Next
        NrFreqPoints = 16384
        Return 0
    End Function

    Public Function PF_Init(ByVal Index As Integer, ByVal Type As Integer, ByVal Gain As Double, ByVal Freq As Double, ByVal Q As Double) As Integer Implements _EQFIR.PF_Init
        If _Seed = 0 Then Return 0
        If Index < 0 Or Index >= _NrPF Then Return 1
        PF(Index).Type = Type
        PF(Index).Gain = Gain
        PF(Index).Freq = Freq
        PF(Index).Q = Q
        PF(Index).Invalidated = True
        Return 0
    End Function

    Public Function PF_Update(ByVal Index As Integer, ByVal Type As Integer, ByVal Gain As Double, ByVal Freq As Double, ByVal Q As Double) As Integer Implements _EQFIR.PF_Update
        If PF_Init(Index, Type, Gain, Freq, Q) = 0 Then EQ_Update()
        Return 0
    End Function

    Public Function PF_UpdateType(ByVal Index As Integer, ByVal Type As Integer) As Integer Implements _EQFIR.PF_UpdateType
        If PF_Init(Index, Type, PF(Index).Gain, PF(Index).Freq, PF(Index).Q) = 0 Then EQ_Update()
        Return 0
    End Function

    Public Function PF_UpdateGain(ByVal Index As Integer, ByVal Gain As Double) As Integer Implements _EQFIR.PF_UpdateGain
        If PF_Init(Index, PF(Index).Type, Gain, PF(Index).Freq, PF(Index).Q) = 0 Then EQ_Update()
        Return 0
    End Function

    Public Function PF_UpdateFreq(ByVal Index As Integer, ByVal Freq As Double) As Integer Implements _EQFIR.PF_UpdateFreq
        If PF_Init(Index, PF(Index).Type, PF(Index).Gain, Freq, PF(Index).Q) = 0 Then EQ_Update()
        Return 0
    End Function

    Public Function PF_UpdateQ(ByVal Index As Integer, ByVal Q As Double) As Integer Implements _EQFIR.PF_UpdateQ
        If PF_Init(Index, PF(Index).Type, PF(Index).Gain, PF(Index).Freq, Q) = 0 Then EQ_Update()
        Return 0
    End Function

    Public Function EQ_Update() As Integer Implements _EQFIR.EQ_Update
        If _Seed = 0 Then Return 0

        Dim NrTaps, i, j As Integer
        Dim fEqInput() As Complex.ComplexDouble
        Dim fEqOutput() As Complex.ComplexDouble
        Dim TargetFRINoCoeff() As Double

        For i = 0 To _NrPF - 1
            If PF(i).Invalidated = True Then
                ReDim PF(i).Magn(0 To FreqPointsHalf)

                If PF(i).Type = 0 Then
                    'Peaking
                    PF(i).Magn(0) = 0
                    For j = 1 To FreqPointsHalf
                        Dim w, oneOverw As Double

                        w = j * FreqRes / PF(i).Freq 'Relative frequency
                        oneOverw = 1 / w

                        PF(i).Magn(j) = PF(i).Gain / (1 + ((oneOverw - w) * PF(i).Q) ^ 2)
                    Next
                ElseIf PF(i).Type = 1 Then
                    'Low shelving filter
                    Dim Aw, Gw, Hw, Iw, Jw As Double

                    Aw = 10 ^ (PF(i).Gain / 40)

                    For j = 0 To FreqPointsHalf
                        Dim w, w2 As Double
                        w = j * FreqRes / PF(i).Freq
                        w2 = w * w

                        Jw = Aw * (Aw - w2)
                        Gw = Math.Sqrt(Aw) * Aw * w / PF(i).Q
                        Iw = 1 - Aw * w2
                        Hw = Math.Sqrt(Aw) * w / PF(i).Q

                        PF(i).Magn(j) = 10 * Math.Log10((Jw * Jw + Gw * Gw) / (Iw * Iw + Hw * Hw))
                    Next
                Else
                    'High shelving filter
                    Dim Aw, Gw, Hw, Iw, Jw As Double

                    Aw = 10 ^ (PF(i).Gain / 40)

                    For j = 0 To FreqPointsHalf
                        Dim w, w2 As Double
                        w = j * FreqRes / PF(i).Freq
                        w2 = w * w

                        Jw = Aw * (1 - Aw * w2)
                        Gw = Math.Sqrt(Aw) * Aw * w / PF(i).Q
                        Iw = Aw - w2
                        Hw = Math.Sqrt(Aw) * w / PF(i).Q

                        PF(i).Magn(j) = 10 * Math.Log10((Jw * Jw + Gw * Gw) / (Iw * Iw + Hw * Hw))
                    Next
                End If
            End If
        Next

        'Add magn's here for TargetFRI (no linear scale)
        ReDim TargetFRINoCoeff(0 To FreqPointsHalf)

        For j = 0 To FreqPointsHalf
            TargetFRINoCoeff(j) = 0

            For i = 0 To _NrPF - 1
                TargetFRINoCoeff(j) += PF(i).Magn(j)
            Next
        Next

        'The number of taps used must be odd
        NrTaps = _NrTaps
        If NrTaps Mod 2 = 0 Then
            NrTaps = NrTaps - 1
        End If

        ReDim fEqInput(0 To _NrFreqPoints - 1)
        For j = 0 To FreqPointsHalf
            fEqInput(j) = New Complex.ComplexDouble()
            fEqInput(j).Real = 10 ^ (TargetFRINoCoeff(j) / 20) * Math.Cos(j * Math.PI * (FreqPointsHalf - 1) / FreqPointsHalf)
            fEqInput(j).Imaginary = 10 ^ (TargetFRINoCoeff(j) / 20) * Math.Sin(-j * Math.PI * (FreqPointsHalf - 1) / FreqPointsHalf)
        Next

        'Complex conjugates for the upper half of the spectrum
        For j = FreqPointsHalf + 1 To _NrFreqPoints - 1
            fEqInput(j) = New Complex.ComplexDouble()
            fEqInput(j).Real = fEqInput(_NrFreqPoints - j).Real
            fEqInput(j).Imaginary = -fEqInput(_NrFreqPoints - j).Imaginary
        Next

        fEqOutput = FFT.FFT_Radix2(True, fEqInput, _NrFreqPoints)

        ReDim fCoeff(0 To _NrTaps - 1)
        For j = 0 To NrTaps - 1
            fCoeff(j) = fEqOutput(CInt(FreqPointsHalf - (NrTaps + 1) / 2 + j)).Real
        Next
        For j = NrTaps To _NrTaps - 1
            fCoeff(j) = 0
        Next

        If _SmoothingType = 0 Then
            Window.Windowing(fCoeff, NrTaps, Window.eWindowType.WT_RECT, 0)
        ElseIf _SmoothingType = 1 Then
            Window.Windowing(fCoeff, NrTaps, Window.eWindowType.WT_HAMMING, 0)
        Else
            Window.Windowing(fCoeff, NrTaps, Window.eWindowType.WT_BLACKMAN, 0)
        End If

        fEqInput = FFT.FFT_Radix2(False, fCoeff, _NrFreqPoints)
        For j = 0 To FreqPointsHalf
            TargetMagn(j) = TargetFRINoCoeff(j)
            EqMagnLinear(j) = Math.Sqrt(fEqInput(j).Real ^ 2 + fEqInput(j).Imaginary ^ 2)
            EqMagn(j) = 20 * Math.Log10(EqMagnLinear(j) + 0.0000000001)
        Next

        Return 0
    End Function

    Public Property SamplingRate() As Integer Implements _EQFIR.SamplingRate
        Get
            SamplingRate = Fs
        End Get
        Set(ByVal Value As Integer)

            If _Seed = 0 Then Exit Property

            Dim i As Integer

            Fs = Value

            FreqRes = Fs / _NrFreqPoints ' Difference between two points
            For i = 0 To _NrFreqPoints / 2
                EqFreq(i) = i * FreqRes
            Next
            For i = 0 To _NrPF - 1
                PF(i).Invalidated = True
            Next
            EQ_Update()
        End Set
    End Property

    'NrTaps
    Public Property NrTaps() As Integer Implements _EQFIR.NrTaps
        Get
            NrTaps = _NrTaps
        End Get
        Set(ByVal value As Integer)
            If _Seed = 0 Then Exit Property

            _NrTaps = value
            EQ_Update()
        End Set
    End Property

    'NrPF
    Public Property NrPF() As Integer Implements _EQFIR.NrPF
        Get
            NrPF = _NrPF
        End Get
        Set(ByVal value As Integer)
            Dim i As Integer

            If _Seed = 0 Then Exit Property

            _NrPF = value
            ReDim Me.PF(0 To _NrPF - 1)

            For i = 0 To _NrPF - 1
                PF(i).Type = 0
                PF(i).Gain = 0
                PF(i).Freq = 100
                PF(i).Q = 0
                PF(i).Invalidated = True
            Next
            EQ_Update()
        End Set
    End Property

    'SmoothingType
    Public Property SmoothingType() As Integer Implements _EQFIR.SmoothingType
        Get
            SmoothingType = _SmoothingType
        End Get
        Set(ByVal value As Integer)
            If _Seed = 0 Then Exit Property
            _SmoothingType = value
            EQ_Update()
        End Set
    End Property

    'NrFreqPoints
    Public Property NrFreqPoints() As Integer Implements _EQFIR.NrFreqPoints
        Get
            NrFreqPoints = _NrFreqPoints
        End Get
        Set(ByVal value As Integer)
            Dim i As Integer

            If _Seed = 0 Then Exit Property

            _NrFreqPoints = value
            FreqPointsHalf = _NrFreqPoints / 2
            ReDim EqFreq(0 To FreqPointsHalf)
            ReDim EqMagn(0 To FreqPointsHalf)
            ReDim EqMagnLinear(0 To FreqPointsHalf)
            ReDim TargetMagn(0 To FreqPointsHalf)

            FreqRes = Fs / _NrFreqPoints
            For i = 0 To FreqPointsHalf
                EqFreq(i) = i * FreqRes
            Next
        End Set
    End Property

    'EqCoeff
    Public ReadOnly Property EqCoeff() As Double() Implements _EQFIR.EqCoeff
        Get
            EqCoeff = fCoeff
        End Get
    End Property

    'EqResFreq
    'Get the equalizing frequency chart values
    Public ReadOnly Property EqResFreq() As Double() Implements _EQFIR.EqResFreq
        Get
            EqResFreq = EqFreq
        End Get
    End Property

    'EqResMagn
    'Get the equalizing dB Log-magnitude values
    Public ReadOnly Property EqResMagn() As Double() Implements _EQFIR.EqResMagn
        Get
            EqResMagn = EqMagn
        End Get
    End Property

    'EqResMagnLinear
    'Get the equalizing Magnitude values on linear scale
    Public ReadOnly Property EqResMagnLinear() As Double()
        Get
            EqResMagnLinear = EqMagnLinear
        End Get
    End Property

    'TargetResMagn
    'Get target magnitude values, the sum of the PF's magnitudes
    Public ReadOnly Property TargetResMagn() As Double() Implements _EQFIR.TargetResMagn
        Get
            TargetResMagn = TargetMagn
        End Get
    End Property

End Class
