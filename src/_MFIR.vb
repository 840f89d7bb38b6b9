' Declares a COM dispatch interface in which Init comes first and FilterGen then takes an impulse
' response, sampling rate, mode, reference level and length FLen. Read-only arrays expose the
' coefficients, magnitude, group delay and plot axes. DispIds 945 to 952 form the late-binding
' contract.
Imports System.Runtime.InteropServices

'****************************MultiChannel FIR Math Library interface********************************
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Public Interface _MFIR

    <DispId(945)>
    Function Init(ByVal Seed As Int32) As Int32

    'Filter Gen and properties
    <DispId(946)>
    Function FilterGen(ByRef IR() As Double, ByVal Fs As Int32, ByVal Mode As Int32, ByVal RefLeveldB As Double, ByVal FLen As Int32) As Int32

    'Filter Properties
    <DispId(947)>
    ReadOnly Property FilterCoeff() As Double()
    <DispId(948)>
    ReadOnly Property FilterMagn() As Double()
    <DispId(949)>
    ReadOnly Property FilterGroupDelay() As Double()

    'IR Plot
    <DispId(950)>
    ReadOnly Property PlotTime() As Double()
    <DispId(951)>
    ReadOnly Property PlotMagnFreq() As Double()
    <DispId(952)>
    ReadOnly Property PlotGroupDelayFreq() As Double()

End Interface
'****************************MultiChannel FIR Math Library interface********************************
