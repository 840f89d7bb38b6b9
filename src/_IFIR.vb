' Declares the COM dispatch interface for generating a filter from an impulse response passed
' ByRef. Init takes the target-curve filter count and a length, InvFilterGen and its
' SmoothInvFilterGen variants build the filter, and read-only arrays expose coefficients,
' magnitude, group delay and plot axes. Clients bind by DispId, so every number here is part of
' the contract.
Imports System.Runtime.InteropServices

'****************************FIR Math Library interface********************************
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Public Interface _IFIR

    <DispId(45)>
    Function Init(ByVal Seed As Int32, ByVal TargetCurveFilterNum As Int32, ByVal FLen As Int32) As Int32

    <DispId(46)>
    Function InvFilterGen(ByRef IR() As Double, ByVal Fs As Int32, ByVal Accuracy As Int32, ByVal UpperFreq As Int32, ByVal Latency As Double) As Int32
    ''' <summary>
    ''' Each SmoothInvFilterGen variant keeps the previous argument list and extends it: the first
    ''' adds SmoothType, SmoothWidth and SmoothThr to the InvFilterGen arguments, 2 adds LowerFreq,
    ''' 3 adds MaxBoost, and 4 adds RefLeveldB.
    ''' </summary>
    <DispId(47)>
    Function SmoothInvFilterGen(ByRef IR() As Double, ByVal Fs As Int32, ByVal Accuracy As Int32, ByVal UpperFreq As Int32, ByVal Latency As Double, ByVal SmoothType As Int32, ByVal SmoothWidth As Int32, ByVal SmoothThr As Double) As Int32
    <DispId(48)>
    Function SmoothInvFilterGen2(ByRef IR() As Double, ByVal Fs As Int32, ByVal Accuracy As Int32, ByVal LowerFreq As Int32, ByVal UpperFreq As Int32, ByVal Latency As Double, ByVal SmoothType As Int32, ByVal SmoothWidth As Int32, ByVal SmoothThr As Double) As Int32
    ''' <summary>
    ''' Each newer variant has its own DispId (248, 348, 349), and the earlier signatures stay in
    ''' place, so late-bound callers written against an earlier variant keep binding.
    ''' </summary>
    <DispId(248)>
    Function SmoothInvFilterGen3(ByRef IR() As Double, ByVal Fs As Int32, ByVal Accuracy As Int32, ByVal LowerFreq As Int32, ByVal UpperFreq As Int32, ByVal Latency As Double, ByVal SmoothType As Int32, ByVal SmoothWidth As Int32, ByVal SmoothThr As Double, ByVal MaxBoost As Double) As Int32
    <DispId(348)>
    Function SmoothInvFilterGen4(ByRef IR() As Double, ByVal Fs As Int32, ByVal Accuracy As Int32, ByVal LowerFreq As Int32, ByVal UpperFreq As Int32, ByVal Latency As Double, ByVal SmoothType As Int32, ByVal SmoothWidth As Int32, ByVal SmoothThr As Double, ByVal MaxBoost As Double, ByVal RefLeveldB As Double) As Int32
    ''' <summary>
    ''' SmoothInvFilterGen5 matches the fourth variant except that SmoothOct, a Double, replaces the
    ''' Int32 SmoothWidth, so this argument also accepts non-integer values.
    ''' </summary>
    <DispId(349)>
    Function SmoothInvFilterGen5(ByRef IR() As Double, ByVal Fs As Int32, ByVal Accuracy As Int32, ByVal LowerFreq As Int32, ByVal UpperFreq As Int32, ByVal Latency As Double, ByVal SmoothType As Int32, ByVal SmoothOct As Double, ByVal SmoothThr As Double, ByVal MaxBoost As Double, ByVal RefLeveldB As Double) As Int32

    ''' <summary>
    ''' Mode is the only writable property in this interface; _FIR reuses DispId 111 for a different
    ''' member, which is allowed across interfaces.
    ''' </summary>
    <DispId(111)>
    Property Mode() As Int32

    <DispId(148)>
    ReadOnly Property FilterCoeff() As Double()
    <DispId(49)>
    ReadOnly Property FilterMagn() As Double()
    <DispId(50)>
    ReadOnly Property FilterGroupDelay() As Double()

    <DispId(51)>
    ReadOnly Property IRxFIR() As Double()
    <DispId(52)>
    ReadOnly Property IRxFIR_Magn() As Double()
    <DispId(53)>
    ReadOnly Property IRxFIR_GroupDelay() As Double()

    <DispId(54)>
    ReadOnly Property IRxFIR_PlotTime() As Double()

    <DispId(55)>
    ReadOnly Property PlotTime() As Double()
    <DispId(56)>
    ReadOnly Property PlotMagnFreq() As Double()
    <DispId(57)>
    ReadOnly Property PlotGroupDelayFreq() As Double()

    'Target Curve Parametric Filters setting
    <DispId(58)>
    ReadOnly Property TargetCurve_Magn() As Double()
    ''' <summary>
    ''' The TargetCurve_ members use DispIds 58 to 65 here and 10 to 17 in _FIR, so a client must
    ''' use the numbers of the interface it actually holds.
    ''' </summary>
    <DispId(59)>
    Function TargetCurve_PF_Init(ByVal Index As Int32, ByVal Type As Int32, ByVal Gain As Double, ByVal Freq As Double, ByVal Q As Double) As Int32
    <DispId(60)>
    Function TargetCurve_PF_Update(ByVal Index As Int32, ByVal Type As Int32, ByVal Gain As Double, ByVal Freq As Double, ByVal Q As Double) As Int32
    <DispId(61)>
    Function TargetCurve_PF_UpdateType(ByVal Index As Int32, ByVal Type As Int32) As Int32
    <DispId(62)>
    Function TargetCurve_PF_UpdateGain(ByVal Index As Int32, ByVal Gain As Double) As Int32
    <DispId(63)>
    Function TargetCurve_PF_UpdateFreq(ByVal Index As Int32, ByVal Freq As Double) As Int32
    <DispId(64)>
    Function TargetCurve_PF_UpdateQ(ByVal Index As Int32, ByVal Q As Double) As Int32
    <DispId(65)>
    Function TargetCurve_UpdateSmoothing(ByVal SmoothingType As Int32) As Int32

End Interface
'****************************FIR Math Library interface********************************
