' Stand-in for an ASIO device: the buffer of recorded inputs that the loopback driver hands on.
Public Class AsioAudioAvailableEventArgs
    Inherits EventArgs

    Private ReadOnly Samples() As Single

    Friend Sub New(ByVal Samples() As Single)
        Me.Samples = Samples
    End Sub

    ''' <summary>
    ''' The recorded inputs, interleaved.
    ''' </summary>
    Public Function GetAsInterleavedSamples() As Single()
        Return Samples
    End Function
End Class
