' Declares platform-invoke entry points into sMathLibv2.dll, all using the Cdecl calling
' convention. Arrays cross as pointers to their first element with no length, so the Taps and
' FftLen arguments are the only sizes the native code sees, and every array must be allocated at
' least that large before the call. The empty Sub and Function bodies are ignored. The DLL is
' loaded on the first call, which throws DllNotFoundException if the DLL cannot be found.
Imports System.Runtime.InteropServices

Module mMath
    'MathLib.dll
    <DllImport("sMathLibv2.dll", EntryPoint:="sMathInit", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub sMathInit(ByVal X() As UInt32)
    End Sub
    <DllImport("sMathLibv2.dll", EntryPoint:="ComputeFilter", CallingConvention:=CallingConvention.Cdecl)>
    Public Function ComputeFilter(ByVal uTargetPhase() As Double, ByVal PeakOffset As Int32, ByVal Taps As Int32, ByVal Y() As Double, ByVal FftLen As Int32) As Int32
    End Function
    ''' <summary>
    ''' ByRef MaxMagndBError, and nPiShift in the next declaration, pass the address of the caller's
    ''' variable, so the native code can set these values.
    ''' </summary>
    <DllImport("sMathLibv2.dll", EntryPoint:="ComputeBestFilter", CallingConvention:=CallingConvention.Cdecl)>
    Public Function ComputeBestFilter(ByVal uTargetPhase() As Double, ByVal Taps As Int32, ByVal Y() As Double, ByRef MaxMagndBError As Double, ByVal FftLen As Int32) As Int32
    End Function
    <DllImport("sMathLibv2.dll", EntryPoint:="ComputeModifiedFilter", CallingConvention:=CallingConvention.Cdecl)>
    Public Function ComputeModifiedFilter(ByVal uTargetPhase() As Double, ByVal uTargetPhaseDiff() As Double, ByVal MaxGdSamples As Int32, ByVal Taps As Int32, ByVal Y() As Double, ByRef MaxMagndBError As Double, ByRef nPiShift As Int32, ByVal FftLen As Int32) As Int32
    End Function
    <DllImport("sMathLibv2.dll", EntryPoint:="ComputeEq", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub ComputeEq(ByVal uTargetPhase() As Double, ByVal Y() As Double, ByVal FftLen As Int32)
    End Sub
    ''' <summary>
    ''' TruncateEq takes two separate lengths, xFftLen and yFftLen, so X and Y may be sized for
    ''' different FFT lengths.
    ''' </summary>
    <DllImport("sMathLibv2.dll", EntryPoint:="TruncateEq", CallingConvention:=CallingConvention.Cdecl)>
    Public Function TruncateEq(ByVal X() As Double, ByVal Y() As Double, ByVal Taps As Int32, ByVal Latency As Int32, ByRef MaxMagndBError As Double, ByVal xFftLen As Int32, ByVal yFftLen As Int32) As Int32
    End Function
    <DllImport("sMathLibv2.dll", EntryPoint:="ComputeModifiedEq", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub ComputeModifiedEq(ByVal uTargetPhase() As Double, ByVal Y() As Double, ByVal MaxGdSamples As Int32, ByVal FftLen As Int32)
    End Sub

End Module
