' Queries ASIO drivers through NAudio's AsioOut: each method opens the driver at the given index,
' reads or shows what it needs and disposes it again, so no driver stays open between calls.
' Failures are not thrown but come back as False, Nothing, 0 or 1 depending on the method.
Imports System.Runtime.InteropServices
Imports NAudio.Wave

''' <summary>
''' With ClassInterfaceType.None, COM clients reach these members only through the _IASIO interface.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
Public Class IASIO
    Implements _IASIO
#Region "Devices"

    ''' <summary>
    '''    Get available devices
    ''' </summary>
    Public Function GetAvailableAsioDrivers() As String() Implements _IASIO.GetAvailableAsioDrivers
        ' The DevIndex taken by the other methods selects an entry from this same list of driver
        ' names.
        Return AsioOut.GetDriverNames()
    End Function
    ''' <summary>
    '''  Is Device Available
    ''' </summary>
    Public Function IsDeviceAvailable(ByVal DevIndex As Integer) As Boolean Implements _IASIO.IsDeviceAvailable
        ' Availability means only that the driver could be opened; it is released straight away.
        Try
            Dim n As AsioOut = New AsioOut(DevIndex)
            n.Dispose()
            n = Nothing
        Catch
            Return False
        End Try
        Return True
    End Function
    Public Function GetInpChannelNames(ByVal DevIndex As Integer) As String() Implements _IASIO.GetInpChannelNames
        Dim RetArray As String() = Nothing
        Dim n As AsioOut = Nothing
        Try
            n = New AsioOut(DevIndex)
            ' A driver with no inputs yields Nothing, the same as a failure, so callers cannot
            ' tell the two apart.
            If n.DriverInputChannelCount > 0 Then
                ReDim RetArray(n.DriverInputChannelCount - 1)
                For i As Integer = 0 To RetArray.Length - 1
                    RetArray(i) = n.AsioInputChannelName(i)
                Next
            End If
            n.Dispose()
            n = Nothing
        Catch
            ' The driver is released even when a call on it throws.
            If n IsNot Nothing Then n.Dispose()
            Return Nothing
        End Try
        Return RetArray
    End Function
    Public Function GetOutChannelNames(ByVal DevIndex As Integer) As String() Implements _IASIO.GetOutChannelNames
        Dim RetArray As String() = Nothing
        Dim n As AsioOut = Nothing
        Try
            n = New AsioOut(DevIndex)
            ' As for inputs, no output channels and a failed open both give Nothing.
            If n.DriverOutputChannelCount > 0 Then
                ReDim RetArray(n.DriverOutputChannelCount - 1)
                For i As Integer = 0 To RetArray.Length - 1
                    RetArray(i) = n.AsioOutputChannelName(i)
                Next
            End If
            n.Dispose()
            n = Nothing
        Catch
            If n IsNot Nothing Then n.Dispose()
            Return Nothing
        End Try
        Return RetArray
    End Function
    ''' <summary>
    '''  Get Number of channels
    ''' </summary>
    Public Function GetInpChannelCount(ByVal DevIndex As Integer) As Integer Implements _IASIO.GetInpChannelCount
        ' 0 stands both for a driver with no inputs and for one that could not be opened.
        Dim RetCount As Integer = 0
        Try
            Dim n As AsioOut = New AsioOut(DevIndex)
            RetCount = n.DriverInputChannelCount
            n.Dispose()
            n = Nothing
        Catch
            Return 0
        End Try
        Return RetCount
    End Function
    Public Function GetOutChannelCount(ByVal DevIndex As Integer) As Integer Implements _IASIO.GetOutChannelCount
        Dim RetCount As Integer = 0
        Try
            Dim n As AsioOut = New AsioOut(DevIndex)
            RetCount = n.DriverOutputChannelCount
            n.Dispose()
            n = Nothing
        Catch
            Return 0
        End Try
        Return RetCount
    End Function
    ''' <summary>
    '''  Show Control Panel
    ''' </summary>
    Public Function ShowControlPanel(ByVal DevIndex As Integer) As Integer Implements _IASIO.ShowControlPanel
        Dim n As AsioOut = Nothing
        Try
            n = New AsioOut(DevIndex)
            ' Returns 0 when opening the driver and the panel call complete, and 1 when either
            ' throws.
            n.ShowControlPanel()
            n.Dispose()
            n = Nothing
        Catch
            If n IsNot Nothing Then n.Dispose()
            Return 1
        End Try
        Return 0
    End Function
#End Region

End Class
