' Stand-in for an ASIO device: one driver, "Loopback", with 2 inputs and 2 outputs. What an output
' plays comes back on the input of the same index; when ASIO_LOOPBACK_INPUT names a wav file, its
' samples (mixed to mono, repeated) are added to every input, like a microphone.

Public Class AsioOut
    Implements IDisposable

    Private Shared ReadOnly DriverNames() As String = {"Loopback"}
    ''' <summary>
    ''' The rates are a fixed list in this stub, whereas NAudio's AsioOut asks the driver whether it
    ''' supports the requested rate.
    ''' </summary>
    Private Shared ReadOnly SupportedRates() As Integer = {44100, 48000, 88200, 96000, 176400, 192000}
    Private Const NrChannels As Integer = 2
    Private Const FramesPerBuffer As Integer = 512

    Private Source As ISampleProvider
    Private RecordChannels As Integer
    Private SampleRate As Integer
    Private Microphone() As Single
    Private MicrophonePos As Integer
    Private Worker As Thread
    Private Running As Boolean

    Public Event AudioAvailable As EventHandler(Of AsioAudioAvailableEventArgs)
    Public Property InputChannelOffset As Integer
    Public Property ChannelOffset As Integer

    Public Shared Function GetDriverNames() As String()
        Return CType(DriverNames.Clone(), String())
    End Function

    Public Sub New(ByVal driverIndex As Integer)
        If driverIndex < 0 Or driverIndex >= DriverNames.Length Then
            Throw New ArgumentException("No ASIO driver at index " & driverIndex)
        End If
    End Sub

    Public ReadOnly Property DriverInputChannelCount As Integer
        Get
            Return NrChannels
        End Get
    End Property

    Public ReadOnly Property DriverOutputChannelCount As Integer
        Get
            Return NrChannels
        End Get
    End Property

    Public Function AsioInputChannelName(ByVal channel As Integer) As String
        Return "Loopback In " & (channel + 1)
    End Function

    Public Function AsioOutputChannelName(ByVal channel As Integer) As String
        Return "Loopback Out " & (channel + 1)
    End Function

    ''' <summary>
    ''' The loopback driver has no control panel to show.
    ''' </summary>
    Public Sub ShowControlPanel()
    End Sub

    Public Sub InitRecordAndPlayback(ByVal waveProvider As IWaveProvider, ByVal recordChannels As Integer, ByVal recordOnlySampleRate As Integer)
        SampleRate = If(waveProvider Is Nothing, recordOnlySampleRate, waveProvider.WaveFormat.SampleRate)
        If Array.IndexOf(SupportedRates, SampleRate) < 0 Then
            Throw New ArgumentException("Sample rate " & SampleRate & " is not supported by the driver")
        End If
        If waveProvider IsNot Nothing Then Source = waveProvider.ToSampleProvider()
        Me.RecordChannels = recordChannels
        Microphone = ReadMicrophone(Environment.GetEnvironmentVariable("ASIO_LOOPBACK_INPUT"))
    End Sub

    Private Shared Function ReadMicrophone(ByVal Path As String) As Single()
        If String.IsNullOrEmpty(Path) Then Return Nothing
        Using Reader As New WaveFileReader(Path)
            Dim Channels As Integer = Reader.WaveFormat.Channels
            Dim All(CInt(Reader.SampleCount * Channels) - 1) As Single
            Dim Count As Integer = Reader.ToSampleProvider().Read(All, 0, All.Length)
            Dim Mono(Math.Max(Count \ Channels, 1) - 1) As Single
            For i As Integer = 0 To Count - 1
                Mono(i \ Channels) += All(i) / Channels
            Next
            Return Mono
        End Using
    End Function

    ''' <summary>
    ''' A background thread produces buffers on its own timer here, whereas NAudio's AsioOut is
    ''' driven by the driver's buffer callbacks.
    ''' </summary>
    Public Sub Play()
        Running = True
        Worker = New Thread(AddressOf Run) With {.IsBackground = True}
        Worker.Start()
    End Sub

    Public Sub [Stop]()
        Running = False
        If Worker IsNot Nothing AndAlso Worker IsNot Thread.CurrentThread Then Worker.Join()
        Worker = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

    Private Sub Run()
        Dim SourceChannels As Integer = If(Source Is Nothing, 1, Source.WaveFormat.Channels)
        Dim Played(FramesPerBuffer * SourceChannels - 1) As Single
        Dim Outputs(NrChannels - 1, FramesPerBuffer - 1) As Single
        Dim Clock As Stopwatch = Stopwatch.StartNew()
        Dim Frames As Long = 0
        Do While Running
            Array.Clear(Outputs, 0, Outputs.Length)
            Dim Count As Integer = If(Source Is Nothing, 0, Source.Read(Played, 0, Played.Length))
            For i As Integer = 0 To Count - 1
                Dim Channel As Integer = ChannelOffset + i Mod SourceChannels
                If Channel < NrChannels Then Outputs(Channel, i \ SourceChannels) = Played(i)
            Next

            Dim Recorded(FramesPerBuffer * RecordChannels - 1) As Single
            For Frame As Integer = 0 To FramesPerBuffer - 1
                Dim Mic As Single = 0
                If Microphone IsNot Nothing Then
                    Mic = Microphone(MicrophonePos)
                    MicrophonePos = (MicrophonePos + 1) Mod Microphone.Length
                End If
                For c As Integer = 0 To RecordChannels - 1
                    Dim Channel As Integer = InputChannelOffset + c
                    Recorded(Frame * RecordChannels + c) = If(Channel < NrChannels, Outputs(Channel, Frame), 0) + Mic
                Next
            Next
            RaiseEvent AudioAvailable(Me, New AsioAudioAvailableEventArgs(Recorded))

            Frames += FramesPerBuffer
            Dim Wait As Long = Frames * 1000 \ SampleRate - Clock.ElapsedMilliseconds
            If Wait > 0 Then Thread.Sleep(CInt(Wait))
        Loop
    End Sub
End Class
