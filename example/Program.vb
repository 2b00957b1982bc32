Imports NAudio.Wave
Imports SeedMathLibv3

' Measures a room (here the loopback stand-in for an ASIO card) and designs its correction.
Module Program

    Sub WriteWav(ByVal Path As String, ByVal Samples() As Single)
        Using W As New WaveFileWriter(Path, WaveFormat.CreateIeeeFloatWaveFormat(48000, 1))
            W.WriteSamples(Samples, 0, Samples.Length)
        End Using
    End Sub

    Sub Main()
        ' A 1 s logarithmic sweep from 20 Hz to 20 kHz, and its inverse filter: the sweep
        ' reversed in time, falling 6 dB per octave so that sweep * inverse is an impulse.
        Const Fs As Integer = 48000
        Dim L As Double = 1.0 / Math.Log(20000.0 / 20.0)
        Dim Sweep(Fs - 1) As Single
        Dim Inv(Fs - 1) As Single
        For n As Integer = 0 To Fs - 1
            Sweep(n) = CSng(0.5 * Math.Sin(2 * Math.PI * 20.0 * L * (Math.Exp(n / (Fs * L)) - 1)))
        Next
        For n As Integer = 0 To Fs - 1
            Inv(n) = CSng(Sweep(Fs - 1 - n) * Math.Exp(-n / (Fs * L)))
        Next
        WriteWav("sweep.wav", Sweep)
        WriteWav("invsweep.wav", Inv)

        Dim Room As New IR()
        Room.Init(2101243189)
        Console.WriteLine("ASIO drivers: " & String.Join(", ", New IASIO().GetAvailableAsioDrivers()))
        Dim Err As String = Room.Measure(0, 0, 0, Fs, 500, "sweep.wav", "invsweep.wav")
        If Err <> "" Then
            Console.WriteLine(Err)
            Return
        End If
        While Room.MeasureStatus <> 3
            Console.WriteLine("measuring: status {0}, {1}%", Room.MeasureStatus, Room.ActivityProgress)
            Threading.Thread.Sleep(250)
        End While

        Dim Freqs() As Integer = {100, 300, 1000, 4000, 8000, 16000}
        Dim BinHz As Double = Fs / 4096.0
        For Each f As Integer In Freqs
            Console.WriteLine("IR_Magn at {0} Hz: {1:F2} dB", f, Room.IR_Magn(CInt(f / BinHz)))
        Next

        Dim Filter As New IFIR()
        Filter.Init(1348266529, 4, 640)
        Dim Clipping As Integer = Filter.InvFilterGen(Room.IR_Samples, Fs, 10, 16000, 6.6)
        Console.WriteLine("FilterCoeff: {0} taps, clipping flag {1}", Filter.FilterCoeff.Length, Clipping)
        For Each f As Integer In Freqs
            Console.WriteLine("IRxFIR_Magn at {0} Hz: {1:F2} dB", f, Filter.IRxFIR_Magn(CInt(f / BinHz)))
        Next
    End Sub

End Module
