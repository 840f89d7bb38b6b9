' Declares a COM dispatch interface whose WinXOverGen takes a tap count, three frequencies, a
' window type and stop-band attenuation. LowPass, BandPass and HighPass each return an FIR object,
' and the values in XOverMagn pair with the XOverMagnFreq axis. SamplingRate is read and written
' as a property rather than passed to the generator.
Imports System.Runtime.InteropServices

'****************************XOver3 FIR Library interface********************************
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Public Interface _XOver3FIR

    ''' <summary>
    ''' InitWithTargetCurve takes NrPF but, unlike _FIR, no NrFreqPoints.
    ''' </summary>
    <DispId(83)>
    Function Init(ByVal Seed As Int32) As Int32
    <DispId(84)>
    Function InitWithTargetCurve(ByVal Seed As Int32, ByVal NrPF As Int32) As Int32

    <DispId(85)>
    Function WinXOverGen(ByVal NumTaps As Int32, ByVal Fc1 As Double, ByVal Fc2 As Double, ByVal Fc3 As Double, ByVal WType As Int32, ByVal StopBandAtt As Double) As Int32

    <DispId(86)>
    ReadOnly Property LowPass() As FIR
    <DispId(87)>
    ReadOnly Property BandPass() As FIR
    <DispId(88)>
    ReadOnly Property HighPass() As FIR

    <DispId(89)>
    Property SamplingRate() As Int32

    <DispId(90)>
    ReadOnly Property XOverMagnFreq() As Double()
    <DispId(91)>
    ReadOnly Property XOverMagn() As Double()

End Interface
'****************************XOver3 FIR Library interface********************************
