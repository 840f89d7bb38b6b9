' Declares the COM dispatch interface for FIR design: initialisation with or without a target
' curve, several generator functions, import of existing coefficients, and read-only arrays for
' the designed coefficients, their frequency response and latency. Clients bind by DispId, so each
' number must stay unique within this interface. Reusing a number that another interface also uses
' is harmless, because each interface has its own dispatch table.
Imports System.Runtime.InteropServices

'****************************FIR Library interface********************************
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Public Interface _FIR

    <DispId(1)>
    Function Init(ByVal Seed As Int32) As Int32
    <DispId(2)>
    Function InitWithTargetCurve(ByVal Seed As Int32, ByVal NrPF As Int32, ByVal NrFreqPoints As Int32) As Int32
    ''' <summary>
    ''' InitApTables is the only member here that takes a file path, and APFirFilterGen and MPeqGen
    ''' each take an Fs argument of their own rather than relying on the SamplingRate property.
    ''' </summary>
    <DispId(701)>
    Function InitApTables(ByVal FullFilename As String) As Int32
    ''' <summary>
    ''' WinFilterGen takes an exact NumTaps plus AllowEvenTaps and StopBandAtt, while MFirFilterGen,
    ''' APFirFilterGen and MPeqGen take MaxTaps instead.
    ''' </summary>
    <DispId(3)>
    Function WinFilterGen(ByVal NumTaps As Int32, ByVal FType As Int32, ByVal Fc1 As Double, ByVal Fc2 As Double, ByVal WType As Int32, ByVal StopBandAtt As Double, ByVal AllowEvenTaps As Boolean) As Int32
    <DispId(110)>
    Function MFirFilterGen(ByVal MaxTaps As Int32, ByVal FType As Int32, ByVal Fc1 As Double, ByVal Fc2 As Double, ByVal WType As Int32) As Int32
    <DispId(211)>
    Function APFirFilterGen(ByVal MaxTaps As Int32, ByVal FType1 As Int32, ByVal Fc1 As Double, ByVal Q1 As Double, ByVal FType2 As Int32, ByVal Fc2 As Double, ByVal Q2 As Double, ByVal WType As Int32, ByVal Fs As Int32) As Int32
    <DispId(711)>
    Function MPeqGen(ByRef uTargetPhase() As Double, ByVal MaxTaps As Int32, ByVal LatencyMode As Int32, ByVal TargetLatency As Int32, ByVal Fs As Int32) As Int32

    <DispId(112)>
    Function IsFirLowPass(ByRef Freq() As Double, ByRef MagndB() As Double) As Int32
    <DispId(113)>
    Function Import(ByRef FIR() As Double, ByVal FFT_Len As Int32, ByVal SamplingRate As Int32) As Int32

    '*********Filter Properties*********
    <DispId(4)>
    ReadOnly Property FilterCoeff() As Double()
    <DispId(5)>
    ReadOnly Property FilterResFreq() As Double()
    <DispId(6)>
    ReadOnly Property FilterResMagn() As Double()
    ''' <summary>
    ''' FilterResPhase uses DispId 111, the same number _IFIR gives to Mode, which is valid only
    ''' because the two members belong to separate interfaces.
    ''' </summary>
    <DispId(111)>
    ReadOnly Property FilterResPhase() As Double()
    <DispId(7)>
    ReadOnly Property FilterLatency() As Int32

    'FILTERS PROPERTIES
    <DispId(8)>
    Property SamplingRate As Int32
    <DispId(9)>
    Property NrFreqPoints As Int32

    <DispId(10)>
    ReadOnly Property TargetCurve_Magn() As Double()
    ''' <summary>
    ''' The TargetCurve_ members repeat the set in _IFIR, but under DispIds 10 to 17 here instead of
    ''' 58 to 65.
    ''' </summary>
    <DispId(11)>
    Function TargetCurve_PF_Init(ByVal Index As Int32, ByVal Type As Int32, ByVal Gain As Double, ByVal Freq As Double, ByVal Q As Double) As Int32
    <DispId(12)>
    Function TargetCurve_PF_Update(ByVal Index As Int32, ByVal Type As Int32, ByVal Gain As Double, ByVal Freq As Double, ByVal Q As Double) As Int32
    <DispId(13)>
    Function TargetCurve_PF_UpdateType(ByVal Index As Int32, ByVal Type As Int32) As Int32
    <DispId(14)>
    Function TargetCurve_PF_UpdateGain(ByVal Index As Int32, ByVal Gain As Double) As Int32
    <DispId(15)>
    Function TargetCurve_PF_UpdateFreq(ByVal Index As Int32, ByVal Freq As Double) As Int32
    <DispId(16)>
    Function TargetCurve_PF_UpdateQ(ByVal Index As Int32, ByVal Q As Double) As Int32
    <DispId(17)>
    Function TargetCurve_UpdateSmoothing(ByVal SmoothingType As Int32) As Int32


End Interface
'/****************************FIR Library interface********************************
