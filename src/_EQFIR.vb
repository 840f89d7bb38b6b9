' Declares the COM dispatch interface for an equalizer FIR. Init fixes the sampling rate, tap
' count, smoothing type and number of parametric filters; the PF_ members set or change one filter
' chosen by Index; EQ_Update computes the filter; and the read-only arrays expose coefficients and
' responses. Clients bind by DispId, so the numbers 66 to 82 must stay as they are.
Imports System.Runtime.InteropServices

'****************************EQ FIR Library interface********************************
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Public Interface _EQFIR

    <DispId(66)>
    Function Init(ByVal Seed As Int32, ByVal SamplingRate As Int32, ByVal NrTaps As Int32, ByVal SmoothingType As Int32, ByVal NrPF As Int32) As Int32

    'Target Curve Parametric Filters setting
    <DispId(67)>
    Function PF_Init(ByVal Index As Int32, ByVal Type As Int32, ByVal Gain As Double, ByVal Freq As Double, ByVal Q As Double) As Int32
    ''' <summary>
    ''' PF_Update takes the same arguments as PF_Init, while each single-field PF_Update member
    ''' changes only one setting of the filter at Index.
    ''' </summary>
    <DispId(68)>
    Function PF_Update(ByVal Index As Int32, ByVal Type As Int32, ByVal Gain As Double, ByVal Freq As Double, ByVal Q As Double) As Int32
    <DispId(69)>
    Function PF_UpdateType(ByVal Index As Int32, ByVal Type As Int32) As Int32
    <DispId(70)>
    Function PF_UpdateGain(ByVal Index As Int32, ByVal Gain As Double) As Int32
    <DispId(71)>
    Function PF_UpdateFreq(ByVal Index As Int32, ByVal Freq As Double) As Int32
    <DispId(72)>
    Function PF_UpdateQ(ByVal Index As Int32, ByVal Q As Double) As Int32

    'Filter compute
    <DispId(73)>
    Function EQ_Update() As Int32

    '*********Filter Properties*********
    <DispId(74)>
    ReadOnly Property EqCoeff() As Double()
    <DispId(75)>
    ReadOnly Property EqResFreq() As Double()
    <DispId(76)>
    ReadOnly Property EqResMagn() As Double()

    <DispId(77)>
    ReadOnly Property TargetResMagn() As Double()

    'FILTERS PROPERTIES
    <DispId(78)>
    Property SamplingRate As Int32
    <DispId(79)>
    Property NrTaps As Int32
    <DispId(80)>
    Property NrPF As Int32
    <DispId(81)>
    Property SmoothingType As Int32
    ''' <summary>
    ''' NrFreqPoints is not an Init argument and can be set only through this property.
    ''' </summary>
    <DispId(82)>
    Property NrFreqPoints As Int32

End Interface
'/****************************EQ FIR Library interface********************************
