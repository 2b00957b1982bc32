Imports NAudio.Wave
Imports SeedMathLibv3
Imports Xunit

' Measure and MicTest on the loopback stand-in in stubs/NAudio.Asio. One class, so that its
' tests, which share tmp.wav and Rec.wav in the working folder, run one after another.
Public Class AsioTests

    ''' <summary>
    ''' This is the seed IR.Init accepts, the same one the example uses.
    ''' </summary>
    Private Const SEED As Integer = 2101243189

    ''' <summary>
    ''' Writes a mono 32-bit float WAV, which is the format the sweeps and the tone use.
    ''' </summary>
    Private Shared Sub WriteWav(ByVal Path As String, ByVal Fs As Integer, ByVal Samples() As Single)
        Using W As New WaveFileWriter(Path, WaveFormat.CreateIeeeFloatWaveFormat(Fs, 1))
            W.WriteSamples(Samples, 0, Samples.Length)
        End Using
    End Sub

    ' A logarithmic sweep, 20 Hz to 20 kHz, and its inverse: reversed, with the envelope that
    ' makes sweep * inverse an impulse.
    Private Shared Sub WriteSweep(ByVal Fs As Integer, ByVal Seconds As Double)
        Dim N As Integer = CInt(Fs * Seconds)
        ' 20 kHz / 20 Hz is 1000, so the frequency 20·e^(t/L) reaches 20 kHz at t = Seconds. For
        ' example, 0.5 s gives L ≈ 0.0724.
        Dim L As Double = Seconds / Math.Log(1000.0)
        Dim Sweep(N - 1) As Single
        Dim Inv(N - 1) As Single
        For nn As Integer = 0 To N - 1
            Sweep(nn) = CSng(0.5 * Math.Sin(2 * Math.PI * 20.0 * L * (Math.Exp(nn / (Fs * L)) - 1)))
        Next
        For nn As Integer = 0 To N - 1
            ' The envelope falls from 1 to about 1/1000 at the last sample, since e^(-Seconds/L) =
            ' 1/1000.
            Inv(nn) = CSng(Sweep(N - 1 - nn) * Math.Exp(-nn / (Fs * L)))
        Next
        ' Overwrites the shared files in the working folder, so each test must write its sweep
        ' before measuring.
        WriteWav("sweep.wav", Fs, Sweep)
        WriteWav("invsweep.wav", Fs, Inv)
    End Sub

    Private Shared Sub WaitFor(ByVal Done As Func(Of Boolean))
        Dim Clock As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        While Not Done()
            ' Fails after 60 s, so a status that never arrives cannot hang the test run.
            Assert.True(Clock.Elapsed.TotalSeconds < 60, "timed out")
            Threading.Thread.Sleep(20)
        End While
    End Sub

    <Fact>
    Public Sub Measure_RecordsTheLoopback()
        WriteSweep(48000, 0.5)
        Dim R As New IR()
        R.Init(SEED)
        Assert.Equal("", R.Measure(0, 0, 0, 48000, 100, "sweep.wav", "invsweep.wav"))
        ' A second Measure while the first still runs is refused; the empty string above meant the
        ' first one started.
        Assert.Equal("ASIO device busy", R.Measure(0, 0, 0, 48000, 100, "sweep.wav", "invsweep.wav"))
        WaitFor(Function() R.MeasureStatus = 3)
        Assert.Equal(100, R.ActivityProgress)
        ' Bins are 48000/4096 ≈ 11.72 Hz wide, so bin 26 ≈ 305 Hz and bin 683 ≈ 8004 Hz. Over a
        ' loopback the response should stay within ±1 dB.
        For k As Integer = 26 To 683 ' 300 Hz to 8 kHz
            Assert.InRange(R.IR_Magn(k), -1.0, 1.0)
        Next
        Assert.False(IO.File.Exists("Rec.wav"))
        ' With no reverb time the response peak lies near the end of the recording.
        WriteSweep(48000, 0.105)
        Assert.Equal("", R.Measure(0, 0, 0, 48000, 0, "sweep.wav", "invsweep.wav"))
        WaitFor(Function() R.MeasureStatus = 3)
        Assert.InRange(R.IR_Magn(683), -1.0, 1.0)
    End Sub

    <Fact>
    Public Sub Measure_ReportsMistakes()
        WriteSweep(48000, 0.1)
        Dim R As New IR()
        R.Init(SEED)
        Assert.Equal("File nosweep.wav not found", R.Measure(0, 0, 0, 48000, 100, "nosweep.wav", "invsweep.wav"))
        ' With two input channels, index 2 is out of range; in the same way, playback channel -1
        ' is refused below.
        Assert.Equal("Invalid recording channel", R.Measure(0, 2, 0, 48000, 100, "sweep.wav", "invsweep.wav"))
        Assert.Equal("Invalid playback channel", R.Measure(0, 0, -1, 48000, 100, "sweep.wav", "invsweep.wav"))
        ' Driver index 1 makes the stub's constructor throw, and both calls report that throw with
        ' the same message.
        Assert.Equal("Can't open ASIO device", R.Measure(1, 0, 0, 48000, 100, "sweep.wav", "invsweep.wav"))
        Assert.Equal("Can't open ASIO device", R.MicTest(1, 0, 0, 48000, "sweep.wav"))
        WriteSweep(8000, 0.1)
        ' 8000 Hz is not among the stub's rates, and the test expects this message rather than a
        ' generic one.
        Assert.Equal("Invalid recording sampling rate", R.Measure(0, 0, 0, 8000, 100, "sweep.wav", "invsweep.wav"))
        ' A refused run leaves tmp.wav free for the next one.
        IO.File.Open("tmp.wav", IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None).Dispose()
        Assert.Equal("Invalid recording sampling rate", R.MicTest(0, 0, 0, 8000, "sweep.wav"))
        IO.File.Open("tmp.wav", IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None).Dispose()
        ' Refused calls must not leave a measurement status behind.
        Assert.Equal(0, R.MeasureStatus)
    End Sub

    <Fact>
    Public Sub MicTest_FollowsTheInputLevel()
        ' A 1 s, 1 kHz tone at amplitude 0.5. The stub records the first played channel, so the
        ' input level should peak near 0.5.
        Dim Tone(47999) As Single
        For nn As Integer = 0 To Tone.Length - 1
            Tone(nn) = CSng(0.5 * Math.Sin(2 * Math.PI * 1000 * nn / 48000))
        Next
        WriteWav("tone.wav", 48000, Tone)
        WriteSweep(48000, 0.2)
        Dim R As New IR()
        R.Init(SEED)
        Assert.Equal("", R.MicTest(0, 0, 0, 48000, "tone.wav"))
        ' Status 1 means the test is running, and it already holds the card, as the busy Measure
        ' below shows.
        Assert.Equal(1, R.MicTestStatus)
        Assert.Equal("ASIO device busy", R.Measure(0, 0, 0, 48000, 100, "sweep.wav", "invsweep.wav"))
        Dim Peak As Single = 0
        ' Takes the peak at every poll, because RecPeakValue follows the current level and can
        ' fall before the status returns to 0.
        WaitFor(Function()
                    Peak = Math.Max(Peak, R.RecPeakValue)
                    Return R.MicTestStatus = 0
                End Function)
        Assert.InRange(Peak, 0.45F, 0.5F)
        ' The card is free as soon as the status says so.
        Assert.Equal("", R.Measure(0, 0, 0, 48000, 100, "sweep.wav", "invsweep.wav"))
        ' This waits for the measurement to finish so that it does not run on while the next test
        ' writes its files.
        WaitFor(Function() R.MeasureStatus = 3)
    End Sub

End Class
