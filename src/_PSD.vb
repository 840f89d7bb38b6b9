Imports System.Runtime.InteropServices

'****************************PSD Analyzer Library interface********************************
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Public Interface _PSD

    ''' <summary>
    ''' This interface uses DispIds 92–101.
    ''' </summary>
    <DispId(92)>
    Function Init(ByVal Seed As Int32) As Int32

    'ASIO functions
    <DispId(93)>
    Function StartAcquire(ByVal DevIndex As Int32, ByVal RecCh As Int32, ByVal Fs As Int32) As String
    ''' <summary>
    ''' StopAcquire returns a String like StartAcquire, not a numeric code.
    ''' </summary>
    <DispId(94)>
    Function StopAcquire() As String

    'PSD Spectrum properties
    <DispId(95)>
    ReadOnly Property Spectrum() As Double()
    ''' <summary>
    ''' Spectrum and SpectrumFreq are read together, as are SpectrumOct and SpectrumOctFreq.
    ''' </summary>
    <DispId(96)>
    ReadOnly Property SpectrumFreq() As Double()
    <DispId(97)>
    ReadOnly Property SpectrumOct() As Double()
    <DispId(98)>
    ReadOnly Property SpectrumOctFreq() As Double()

    'PSD Analyzer settings
    <DispId(99)>
    Property NrPoints() As Int32
    ''' <summary>
    ''' NrPoints and NrAvg are read/write. All the spectrum properties are read-only.
    ''' </summary>
    <DispId(100)>
    Property NrAvg() As Int32

    ''' <summary>
    ''' Check this before reading the Spectrum properties.
    ''' </summary>
    <DispId(101)>
    ReadOnly Property IsDataAvailable() As Boolean 'Start Analyzer calculating Spectrum

End Interface
'/****************************PSD Analyzer Library interface********************************
