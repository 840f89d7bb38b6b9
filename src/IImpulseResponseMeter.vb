' Declares the COM dispatch interface for impulse-response measurement: a measurement and a
' microphone test on a device, import of an existing response, windowing, and read-only arrays for
' plotting the result. Because the interface is InterfaceIsIDispatch, clients bind by DispId, so
' the numbers are the contract and must stay unique and unchanged.
Imports System.Runtime.InteropServices

'****************************IR Library interface********************************
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Public Interface IImpulseResponseMeter

    <DispId(30)>
    Function Init(ByVal Seed As Int32) As Int32

    'ASIO functions
    <DispId(31)>
    Function Measure(ByVal DevIndex As Int32, ByVal RecCh As Int32, ByVal PlayCh As Int32, ByVal Fs As Int32, ByVal ReverbTimeMs As Int32, ByVal SweepWav As String, ByVal InvSweepWav As String) As String
    <DispId(32)>
    Function MicTest(ByVal DevIndex As Int32, ByVal RecCh As Int32, ByVal PlayCh As Int32, ByVal Fs As Int32, ByVal TestWav As String) As String
    ''' <summary>
    ''' DispId 134 breaks the run of numbers in the 30s, but it is the value clients call, so
    ''' renumbering it to fit the sequence would break existing callers.
    ''' </summary>
    <DispId(134)>
    ReadOnly Property ActivityProgress() As Int32 'IR measure/MicTest progress feedback
    <DispId(35)>
    ReadOnly Property MeasureStatus() As Int32
    <DispId(36)>
    ReadOnly Property MicTestStatus() As Int32
    <DispId(37)>
    ReadOnly Property RecPeakValue() As Single
    'Import
    <DispId(33)>
    Function Import(ByRef IR() As Double, ByVal SamplingRate As Int32) As Int32
    ''' <summary>
    ''' DispId 333 also sits outside the range, and this member returns a Double array where Import
    ''' returns an Int32.
    ''' </summary>
    <DispId(333)>
    Function InterpolateMeasure(ByRef Freq() As Double, ByRef MagndB() As Double, ByRef PhaseDeg() As Double) As Double()

    'measure filter
    <DispId(34)>
    Function Window(ByRef IR() As Double, ByVal WinType As Int32, ByVal usLen As Int32, ByVal SamplingRate As Int32) As Int32

    'measure filter properties
    <DispId(38)>
    ReadOnly Property IR_Samples() As Double()

    <DispId(39)>
    ReadOnly Property IR_PlotSamples() As Double()
    <DispId(40)>
    ReadOnly Property IR_PlotTime() As Double()
    <DispId(41)>
    ReadOnly Property IR_Magn() As Double()
    <DispId(42)>
    ReadOnly Property IR_MagnFreq() As Double()
    <DispId(43)>
    ReadOnly Property IR_GroupDelay() As Double()
    <DispId(44)>
    ReadOnly Property IR_GroupDelayFreq() As Double()

End Interface
'/****************************IR Library interface********************************
