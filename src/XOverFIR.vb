' Two-way crossover exposed to COM through _XOverFIR, splitting at one frequency Fc into a
' low-pass and a high-pass FIR filter that share one sampling rate. Init with the matching Seed
' must come first; otherwise _Seed stays 0 and WinXOverGen returns 0 without designing either
' filter.
Imports System.Runtime.InteropServices

<ClassInterface(ClassInterfaceType.None)> _
Public Class XOverFIR
    Implements _XOverFIR

#Region "Características Publicas"
    ' A creatable COM class must have a Public Sub New() 
    ' with no parameters, otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject.
    Private _Seed As Integer = 0

    Private LowPassFilter As New FIR
    Private HighPassFilter As New FIR
    Private Fs As Integer = 48000

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Returns 0 whether or not Seed matches; a mismatch leaves _Seed at 0.
    ''' </summary>
    Public Function Init(ByVal Seed As Integer) As Integer Implements _XOverFIR.Init
        If Seed = 2065423781 Then
            _Seed = Seed
            LowPassFilter.Init(1875472293)
            HighPassFilter.Init(1875472293)
        End If
        Return 0
    End Function

    Public ReadOnly Property LowPass() As FIR Implements _XOverFIR.LowPass
        Get
            Return LowPassFilter
        End Get
    End Property

    Public ReadOnly Property HighPass() As FIR Implements _XOverFIR.HighPass
        Get
            Return HighPassFilter
        End Get
    End Property

    Public Property SamplingRate() As Integer Implements _XOverFIR.SamplingRate
        Get
            Return Fs
        End Get
        Set(ByVal Value As Integer)
            ' Forwards the rate to both filters without redesigning them.
            Fs = Value
            LowPassFilter.SamplingRate = Fs
            HighPassFilter.SamplingRate = Fs
        End Set
    End Property

    ''' <summary>
    ''' Both filters share Fc, NumTaps, window and attenuation; returns 1 or 2 for the first filter
    ''' whose WinFilterGen returned True, otherwise 0.
    ''' </summary>
    Public Function WinXOverGen(ByVal NumTaps As Integer, ByVal Fc As Double, ByVal WType As Integer, ByVal StopBandAtt As Double) As Integer Implements _XOverFIR.WinXOverGen
        If _Seed = 0 Then
            Return 0
        End If

        If LowPassFilter.WinFilterGen(NumTaps, FIR.eFilterType.FTYPE_LP, Fc, 0, WType, StopBandAtt, False) Then
            Return 1
        End If

        If HighPassFilter.WinFilterGen(NumTaps, FIR.eFilterType.FTYPE_HP, Fc, 0, WType, StopBandAtt, False) Then
            Return 2
        End If

        Return 0
    End Function

#End Region
End Class
