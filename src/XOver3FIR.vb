' Three-way crossover exposed to COM through _XOver3FIR, holding a low, a band and a high FIR
' filter and keeping their sampling rates in step. Init or InitWithTargetCurve must be called with
' the matching Seed first; otherwise _Seed stays 0 and WinXOverGen returns 0 without designing
' anything. WinXOverGen then designs the three bands from the crossover points, and XOverMagn
' combines the filters' linear magnitude responses into one dB curve on the low-pass filter's
' frequency axis.
Imports System.Runtime.InteropServices

<ClassInterface(ClassInterfaceType.None)> _
Public Class XOver3FIR
    Implements _XOver3FIR

#Region "Características Publicas"
    ' A creatable COM class must have a Public Sub New() 
    ' with no parameters, otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject.
    Private _Seed As Integer = 0

    ''' <summary>
    ''' Created with the object and handed out by the LowPass, BandPass and HighPass properties, so
    ''' callers reach the same instances this class designs.
    ''' </summary>
    Private LowPassFilter As New FIR
    Private BandPassFilter As New FIR
    Private HighPassFilter As New FIR
    ''' <summary>
    ''' Changed only through SamplingRate, which forwards it to every filter; WinXOverGen compares
    ''' Fc3 against half of it.
    ''' </summary>
    Private Fs As Integer = 48000

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Returns 0 whether or not Seed matches; a mismatch leaves _Seed at 0 and the filters without
    ''' this Init call.
    ''' </summary>
    Public Function Init(ByVal Seed As Integer) As Integer Implements _XOver3FIR.Init
        If Seed = 1518223575 Then
            _Seed = Seed
            LowPassFilter.Init(1875472293)
            BandPassFilter.Init(1875472293)
            HighPassFilter.Init(1875472293)
        End If
        Return 0
    End Function

    Public Function InitWithTargetCurve(ByVal Seed As Integer, ByVal NrPF As Integer) As Integer Implements _XOver3FIR.InitWithTargetCurve
        If Seed = 1518223575 Then
            _Seed = Seed
            ' Each filter receives NrPF and a fixed size of 4096.
            LowPassFilter.InitWithTargetCurve(1875472293, NrPF, 4096)
            BandPassFilter.InitWithTargetCurve(1875472293, NrPF, 4096)
            HighPassFilter.InitWithTargetCurve(1875472293, NrPF, 4096)
        End If
        Return 0
    End Function

    Public ReadOnly Property LowPass() As FIR Implements _XOver3FIR.LowPass
        Get
            Return LowPassFilter
        End Get
    End Property

    Public ReadOnly Property BandPass() As FIR Implements _XOver3FIR.BandPass
        Get
            Return BandPassFilter
        End Get
    End Property

    Public ReadOnly Property HighPass() As FIR Implements _XOver3FIR.HighPass
        Get
            Return HighPassFilter
        End Get
    End Property

    Public Property SamplingRate() As Integer Implements _XOver3FIR.SamplingRate
        Get
            Return Fs
        End Get
        Set(ByVal Value As Integer)
            ' Only assigns the rate; filters already generated are not redesigned until
            ' WinXOverGen runs again.
            Fs = Value
            LowPassFilter.SamplingRate = Fs
            BandPassFilter.SamplingRate = Fs
            HighPassFilter.SamplingRate = Fs
        End Set
    End Property

    Public ReadOnly Property XOverMagnFreq() As Double() Implements _XOver3FIR.XOverMagnFreq
        Get
            Return LowPassFilter.FilterResFreq
        End Get
    End Property

    Public ReadOnly Property XOverMagn() As Double() Implements _XOver3FIR.XOverMagn
        Get
            ' Sized from the low-pass response, so the other two responses must be at least as
            ' long.
            Dim SumMagndB(LowPassFilter.FilterResMagnLinear.Length - 1) As Double
            Dim i As Integer = 0

            For i = 0 To SumMagndB.Length - 1
                ' Sums linear magnitudes, not complex responses, before the dB conversion: two
                ' filters at 0.5 and one at 0 give 0 dB, and the 1e-10 floor keeps an all-zero bin
                ' at -200 dB.
                SumMagndB(i) = 20 * Math.Log10(LowPassFilter.FilterResMagnLinear(i) + BandPassFilter.FilterResMagnLinear(i) + HighPassFilter.FilterResMagnLinear(i) + 10 ^ -10)
            Next

            Return SumMagndB
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 on success or when not initialised, otherwise 1, 2 or 3 for the first filter whose
    ''' WinFilterGen returned True; filters after it are not generated.
    ''' </summary>
    Public Function WinXOverGen(ByVal NumTaps As Integer, ByVal Fc1 As Double, ByVal Fc2 As Double, _
                                ByVal Fc3 As Double, ByVal WType As Integer, ByVal StopBandAtt As Double) As Integer Implements _XOver3FIR.WinXOverGen
        If _Seed = 0 Then
            Return 0
        End If

        If LowPassFilter.WinFilterGen(NumTaps, FIR.eFilterType.FTYPE_LP, Fc1, 0, WType, StopBandAtt, False) Then
            Return 1
        End If

        If BandPassFilter.WinFilterGen(NumTaps, FIR.eFilterType.FTYPE_BP, Fc1, Fc2, WType, StopBandAtt, False) Then
            Return 2
        End If

        ' With Fc3 below Nyquist the top band is a band-pass from Fc2 to Fc3; at Fs = 48000, Fc3 =
        ' 24000 or more makes it a high-pass from Fc2.
        If (Fc3 < Fs / 2) Then
            If HighPassFilter.WinFilterGen(NumTaps, FIR.eFilterType.FTYPE_BP, Fc2, Fc3, WType, StopBandAtt, False) Then
                Return 3
            End If
        Else
            If HighPassFilter.WinFilterGen(NumTaps, FIR.eFilterType.FTYPE_HP, Fc2, 0, WType, StopBandAtt, False) Then
                Return 3
            End If
        End If

        Return 0
    End Function

#End Region
End Class
