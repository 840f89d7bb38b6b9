' Declares the COM dispatch interface for ASIO drivers: listing the available drivers, checking a
' device, reading its input and output channel names and counts, and opening its control panel.
' Each device-specific call selects the device by DevIndex.
Imports System.Runtime.InteropServices

'****************************ASIO Library interface********************************
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Public Interface _IASIO

    <DispId(23)>
    Function GetAvailableAsioDrivers() As String()
    <DispId(24)>
    Function IsDeviceAvailable(ByVal DevIndex As Int32) As Boolean
    ''' <summary>
    ''' Channel names and channel counts come from separate calls, so a caller that pairs them
    ''' should pass the same DevIndex to both.
    ''' </summary>
    <DispId(25)>
    Function GetInpChannelNames(ByVal DevIndex As Int32) As String()
    <DispId(26)>
    Function GetOutChannelNames(ByVal DevIndex As Int32) As String()

    '*********Return Driver Input Channel numbers*********
    <DispId(27)>
    Function GetInpChannelCount(ByVal DevIndex As Int32) As Int32
    <DispId(28)>
    Function GetOutChannelCount(ByVal DevIndex As Int32) As Int32

    'Asio Control Panel
    <DispId(29)>
    Function ShowControlPanel(ByVal DevIndex As Int32) As Int32

End Interface
'/****************************ASIO Library interface********************************
