' Stand-in for an ASIO sound card whose output is cabled to its input (a loopback), for the
' tests and the example: these machines have no ASIO card or driver. Only the members that
' IR and IASIO call. Every recorded channel carries the first channel of what was played.

Namespace NAudio.Wave

    Public Class AsioAudioAvailableEventArgs
        Inherits EventArgs

        Private ReadOnly Samples() As Single

        Public Sub New(ByVal Samples() As Single)
            Me.Samples = Samples
        End Sub

        Public Function GetAsInterleavedSamples() As Single()
            Return Samples
        End Function
    End Class

    Public Class AsioOut
        Implements IDisposable

        Private Const BUFFER_FRAMES As Integer = 512
        Private Shared ReadOnly SampleRates() As Integer = {44100, 48000, 96000}

        Private Source As ISampleProvider
        Private RecordChannels As Integer
        Private Worker As System.Threading.Thread
        Private Running As Boolean

        Public Event AudioAvailable As EventHandler(Of AsioAudioAvailableEventArgs)

        ''' <summary>
        ''' The stub stores both offsets but never reads them, whereas NAudio uses them to choose
        ''' the first input and output channel.
        ''' </summary>
        Public Property InputChannelOffset As Integer
        Public Property ChannelOffset As Integer

        ''' <summary>
        ''' The stub fixes both counts at two, whereas NAudio reads them from the driver.
        ''' </summary>
        Public ReadOnly Property DriverInputChannelCount As Integer = 2
        Public ReadOnly Property DriverOutputChannelCount As Integer = 2

        Public Shared Function GetDriverNames() As String()
            ' The stub returns a fixed list, whereas NAudio reads the installed drivers from the
            ' registry.
            Return New String() {"Loopback ASIO"}
        End Function

        Public Sub New(ByVal driverIndex As Integer)
            If driverIndex <> 0 Then
                Throw New ArgumentException("No ASIO driver at index " & driverIndex)
            End If
        End Sub

        Public Sub InitRecordAndPlayback(ByVal waveProvider As IWaveProvider, ByVal recordChannels As Integer, ByVal recordOnlySampleRate As Integer)
            If Array.IndexOf(SampleRates, waveProvider.WaveFormat.SampleRate) < 0 Then
                Throw New ArgumentException("Sample rate " & waveProvider.WaveFormat.SampleRate & " not supported")
            End If
            Source = waveProvider.ToSampleProvider()
            Me.RecordChannels = recordChannels
        End Sub

        Public Sub Play()
            Running = True
            Worker = New System.Threading.Thread(AddressOf Pump)
            Worker.IsBackground = True
            Worker.Start()
        End Sub

        Public Sub [Stop]()
            Running = False
            If Worker IsNot Nothing AndAlso Worker IsNot System.Threading.Thread.CurrentThread Then
                Worker.Join()
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
        End Sub

        ' Reads the provider a buffer at a time, paced in real time, until it runs dry.
        Private Sub Pump()
            Dim PlayChannels As Integer = Source.WaveFormat.Channels
            Dim Played(BUFFER_FRAMES * PlayChannels - 1) As Single
            Dim Clock As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
            Dim Frames As Long = 0
            While Running
                Dim Count As Integer = Source.Read(Played, 0, Played.Length) \ PlayChannels
                If Count = 0 Then
                    Exit While
                End If
                Dim Recorded(Count * RecordChannels - 1) As Single
                For ff As Integer = 0 To Count - 1
                    For ch As Integer = 0 To RecordChannels - 1
                        Recorded(ff * RecordChannels + ch) = Played(ff * PlayChannels)
                    Next
                Next
                RaiseEvent AudioAvailable(Me, New AsioAudioAvailableEventArgs(Recorded))
                Frames += Count
                Dim Ahead As Long = Frames * 1000 \ Source.WaveFormat.SampleRate - Clock.ElapsedMilliseconds
                If Ahead > 0 Then
                    System.Threading.Thread.Sleep(CInt(Ahead))
                End If
            End While
            Running = False
        End Sub

    End Class

End Namespace
