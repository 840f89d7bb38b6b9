' Declares a COM dispatch interface whose WinXOverGen takes a single frequency Fc and exposes
' LowPass and HighPass as FIR objects; unlike _XOver3FIR, it has no InitWithTargetCurve.
Imports System.Runtime.InteropServices

'****************************XOver FIR Library interface********************************
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Public Interface _XOverFIR

    <DispId(18)>
    Function Init(ByVal Seed As Int32) As Int32

    <DispId(19)>
    Function WinXOverGen(ByVal NumTaps As Int32, ByVal Fc As Double, ByVal WType As Int32, ByVal StopBandAtt As Double) As Int32

    <DispId(20)>
    ReadOnly Property LowPass() As FIR
    <DispId(21)>
    ReadOnly Property HighPass() As FIR

    <DispId(22)>
    Property SamplingRate() As Int32

End Interface
'****************************XOver FIR Library interface********************************
