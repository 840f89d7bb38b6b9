<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
Partial Public Class FIR
    Implements _FIR

    Private _NrFreqPoints As Integer
    ''' <summary>
    ''' Equals Math.PI at Double precision, so results match code that uses Math.PI instead.
    ''' </summary>
    Const Pi As Double = 3.141592653589793

    Private _Seed As Integer
    Private fCoeff() As Double
    Private fWinCoeff() As Double
    Private fResFreq() As Double
    Private fResMagn() As Double
    Private fResPhase() As Double
    Private fResMagnLinear() As Double
    Private fLatency As Integer   'Latency in samples (for linear you have to divide by 2 and round up to nearest integer)
    Private SampleRate As Integer

    Private _TargetCurve As EQFIR
    Private ProfileCount As Integer

    '---------------------------------------
    ' variables for MirSRC
    Private MIR_TapsTable1024() As Integer = {1024}
    Private MIR_TapsTableLowLatency1024() As Integer = {512}

End Class
