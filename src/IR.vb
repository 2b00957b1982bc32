' Measures an acoustic impulse response through an ASIO device. It plays a sweep file followed by
' silence on one output channel and records one input channel to Rec.wav. A background thread
' polls the recorded sample count, which the driver callback raises. Once the sweep and reverb
' time have been captured, it convolves the recording with an inverse sweep, keeps a short window
' around the strongest peak, normalises it, and derives magnitude and group-delay curves. MicTest
' follows the same playback and record path but only tracks input level, and Import builds the
' same curves from a caller-supplied IR. Callers poll ActivityProgress, MeasureStatus,
' MicTestStatus and RecPeakValue while the work runs.
Option Strict On
Option Explicit On
Imports NAudio.Wave

''' <summary>
''' With ClassInterfaceType.None, COM clients reach the class only through the interfaces it
''' implements.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class IR
	Implements _IR

	''' <summary>
	''' Sets the length of the plot buffer and of every spectrum below: at 48 kHz that is 85.33 ms
	''' of signal and 11.72 Hz per bin.
	''' </summary>
	Const FFT_SIZE As Integer = 4096
	''' <summary>
	''' MeasureStatus exposes these as integers 0 to 3 in declaration order; only RECORDING and
	''' COMPUTING count as busy, so a COMPLETED measurement does not block a new one.
	''' </summary>
	Private Enum eMeasureStatus
		MEASURE_STOPPED
		MEASURE_RECORDING
		MEASURE_COMPUTING
		MEASURE_COMPLETED
	End Enum

	''' <summary>
	''' MicTestStatus exposes these as 0 and 1.
	''' </summary>
	Private Enum eMicTestStatus
		TEST_STOPPED
		TEST_RUNNING
	End Enum


	''' <summary>
	''' Used only to look up a driver name for the "Can't open" error message.
	''' </summary>
	Private AsioDrivers As New IASIO
	Private AsioDev As AsioOut
	Private SweepReader As AudioFileReader
	Private RecWriter As WaveFileWriter
	''' <summary>
	''' Smoothed absolute input peak, shared by both audio callbacks; it starts at, and is reset to,
	''' 1e-5 rather than 0.
	''' </summary>
	Private PeakValue As Single = 0.00001F
	Private RecordedSampleCount As Integer
	''' <summary>
	''' Length of tmp.wav in samples at its own rate; the background tasks finish 4 s of samples
	''' short of this.
	''' </summary>
	Private PlaybackTotSamples As Integer
	Private InvSweepSamples() As Single = New Single(1) {}
	Private Fs As Integer
	Private Progress As Integer
	Private BgThread As System.Threading.Thread
	Private _MeasureStatus As eMeasureStatus = eMeasureStatus.MEASURE_STOPPED
	Private _MicTestStatus As eMicTestStatus = eMicTestStatus.TEST_STOPPED
	''' <summary>
	''' Stays 0 unless Init receives the one value it accepts, and while it is 0 Measure, MicTest
	''' and Import return at once without doing anything.
	''' </summary>
	Private _Seed As Integer = 0
	Public Function Init(ByVal Seed As Integer) As Integer
		If Seed = 2101243189 Then
			_Seed = Seed
		End If
		Return 0
	End Function

	''' <summary>
	''' Filled either by Import or by IR_Compute at the end of a measurement; the properties below
	''' hand out these arrays directly.
	''' </summary>
	Private _IR_Samples() As Double
	Private _IR_PlotSamples() As Double
	Private _IR_PlotTime() As Double
	Private _IR_Magn() As Double
	Private _IR_MagnFreq() As Double
	Private _IR_GroupDelay() As Double
	Private _IR_GroupDelayFreq() As Double
	Public ReadOnly Property IR_Samples As Double()
		Get
			Return _IR_Samples
		End Get
	End Property
	Public ReadOnly Property IR_PlotSamples As Double()
		Get
			Return _IR_PlotSamples
		End Get
	End Property
	Public ReadOnly Property IR_PlotTime As Double()
		Get
			Return _IR_PlotTime
		End Get
	End Property
	Public ReadOnly Property IR_Magn As Double()
		Get
			Return _IR_Magn
		End Get
	End Property
	Public ReadOnly Property IR_MagnFreq As Double()
		Get
			Return _IR_MagnFreq
		End Get
	End Property
	Public ReadOnly Property IR_GroupDelay As Double()
		Get
			Return _IR_GroupDelay
		End Get
	End Property
	Public ReadOnly Property IR_GroupDelayFreq As Double()
		Get
			Return _IR_GroupDelayFreq
		End Get
	End Property
	''' <summary>
	''' Returns "" once playback and the background task have started, or an error message after
	''' closing the device. The result arrives later: poll MeasureStatus until it reads COMPLETED.
	''' </summary>
	Public Function Measure(ByVal DevIndex As Integer, ByVal RecCh As Integer, ByVal PlayCh As Integer, ByVal SamplingRate As Integer, ByVal ReverbTimeMs As Integer, ByVal SweepWav As String, ByVal InvSweepWav As String) As String
		If _Seed = 0 Then
			Return ""
		End If
		' Measure and MicTest share AsioDev, tmp.wav and the counters, so neither may start while
		' the other is active.
		If _MeasureStatus = eMeasureStatus.MEASURE_RECORDING Or _MeasureStatus = eMeasureStatus.MEASURE_COMPUTING Or _MicTestStatus = eMicTestStatus.TEST_RUNNING Then
			Return "ASIO device busy"
		End If

		Try
			AsioDev = New AsioOut(DevIndex)
		Catch
			' The driver list is fetched only after opening fails, just to name the device in the
			' message.
			Dim AsioList() As String = AsioDrivers.GetAvailableAsioDrivers
			If DevIndex >= 0 And DevIndex < AsioList.Length Then
				DeviceClose()
				Return "Can't open " & AsioList(DevIndex) & " device"
			Else
				DeviceClose()
				Return "Can't open ASIO device"
			End If
		End Try

		If RecCh < 0 Or RecCh >= AsioDev.DriverInputChannelCount Then
			DeviceClose()
			Return "Invalid recording channel"
		End If
		If PlayCh < 0 Or PlayCh >= AsioDev.DriverOutputChannelCount Then
			DeviceClose()
			Return "Invalid playback channel"
		End If

		If Not System.IO.File.Exists(SweepWav) Then
			DeviceClose()
			Return "File " & SweepWav & " not found"
		End If
		If Not System.IO.File.Exists(InvSweepWav) Then
			DeviceClose()
			Return "File " & InvSweepWav & " not found"
		End If

		' Fs is also used by IR_Compute for window lengths and frequency bins, so it must match
		' the rate the recording is made at.
		Fs = SamplingRate
		' The offsets choose which single driver channel is recorded and which is played.
		AsioDev.InputChannelOffset = RecCh
		AsioDev.ChannelOffset = PlayCh

		' The inverse sweep is read into the InvSweepSamples field now, because IR_Compute later
		' uses it on the background thread.
		Dim InvReader As New WaveFileReader(InvSweepWav)
		InvSweepSamples = New Single(CInt(InvReader.SampleCount - 1)) {}
		Dim InvSampleProv As ISampleProvider = InvReader.ToSampleProvider()
		InvSampleProv.Read(InvSweepSamples, 0, CInt(InvReader.SampleCount))
		InvReader.Close()

		Dim SweepWavReader As New WaveFileReader(SweepWav)
		Dim SweepSamples As Single() = New Single(CInt(SweepWavReader.SampleCount - 1)) {}
		Dim SweepSampleProv As ISampleProvider = SweepWavReader.ToSampleProvider()
		SweepSampleProv.Read(SweepSamples, 0, CInt(SweepWavReader.SampleCount))

		Dim myWriter As WaveFileWriter = Nothing
		Try
			myWriter = New WaveFileWriter("tmp.wav", SweepWavReader.WaveFormat)
			myWriter.WriteSamples(SweepSamples, 0, SweepSamples.Length)

			' Silence of reverb time plus 4 s follows the sweep; at 48 kHz with 1000 ms reverb
			' that is 48000*5000/1000 = 240000 zero samples.
			Dim z(CInt(SamplingRate * (ReverbTimeMs + 4000) / 1000) - 1) As Single
			For i As Integer = 0 To z.Length - 1
				z(i) = 0
			Next
			myWriter.WriteSamples(z, 0, z.Length)

		Catch
			DeviceClose()
			SweepWavReader.Close()
			Return "Can't create temp wav file"
		End Try
		myWriter.Close()
		SweepWavReader.Close()

		' AudioFileReader plays the padded tmp.wav, and its length sets when recording is
		' considered complete.
		SweepReader = New AudioFileReader("tmp.wav")

		Try
			' Requests one recording channel at SamplingRate; an unsupported rate makes this
			' throw.
			AsioDev.InitRecordAndPlayback(SweepReader, 1, SamplingRate)
		Catch ex As Exception
			DeviceClose()
			SweepReader.Close()
			Return "Invalid recording sampling rate"
		End Try
		' The handler must be attached and RecWriter created before Play, since the driver starts
		' raising AudioAvailable once playback begins.
		AddHandler AsioDev.AudioAvailable, AddressOf Measure_AudioAvailable
		RecWriter = New WaveFileWriter("Rec.wav", New WaveFormat(SamplingRate, 1))
		' Worked example: a 2 s sweep at 48 kHz plus 240000 zeros gives 336000 samples. The
		' background task then stops at 336000 - 4*48000 = 144000, i.e. the sweep plus 1 s of
		' reverb, so playback is still running when recording ends.
		PlaybackTotSamples = CInt(SweepReader.TotalTime.TotalMilliseconds * SweepReader.WaveFormat.SampleRate / 1000)
		RecordedSampleCount = 0
		Progress = 0

		AsioDev.Play()

		_MeasureStatus = eMeasureStatus.MEASURE_RECORDING

		' The status is set before the thread starts, so a caller polling straight after the
		' return already sees RECORDING.
		BgThread = New System.Threading.Thread(AddressOf MeasureBackgroundTask)
		BgThread.Start()
		Return ""
	End Function

	''' <summary>
	''' Here the Fs parameter hides the Fs field, so the field keeps its old value. The test file
	''' gets only 4 s of silence, so the background task finishes once a count equal to the test
	''' file's length has been recorded.
	''' </summary>
	Public Function MicTest(ByVal DevIndex As Integer, ByVal RecCh As Integer, ByVal PlayCh As Integer, ByVal Fs As Integer, ByVal TestWav As String) As String
		If _Seed = 0 Then
			Return ""
		End If

		If _MeasureStatus = eMeasureStatus.MEASURE_RECORDING Or _MeasureStatus = eMeasureStatus.MEASURE_COMPUTING Or _MicTestStatus = eMicTestStatus.TEST_RUNNING Then
			Return "ASIO device busy"
		End If

		Try
			AsioDev = New AsioOut(DevIndex)
		Catch
			Dim AsioList() As String = AsioDrivers.GetAvailableAsioDrivers
			If DevIndex >= 0 And DevIndex < AsioList.Length Then
				DeviceClose()
				Return "Can't open " & AsioList(DevIndex) & " device"
			Else
				DeviceClose()
				Return "Can't open ASIO device"
			End If
		End Try

		If RecCh < 0 Or RecCh >= AsioDev.DriverInputChannelCount Then
			DeviceClose()
			Return "Invalid recording channel"
		End If
		If PlayCh < 0 Or PlayCh >= AsioDev.DriverOutputChannelCount Then
			DeviceClose()
			Return "Invalid playback channel"
		End If

		If Not System.IO.File.Exists(TestWav) Then
			DeviceClose()
			Return "File " & TestWav & " not found"
		End If

		AsioDev.InputChannelOffset = RecCh
		AsioDev.ChannelOffset = PlayCh
		Dim TestWavReader As New WaveFileReader(TestWav)
		Dim TestSamples As Single() = New Single(CInt(TestWavReader.SampleCount - 1)) {}
		Dim TestSampleProv As ISampleProvider = TestWavReader.ToSampleProvider()
		TestSampleProv.Read(TestSamples, 0, CInt(TestWavReader.SampleCount))

		Dim myWriter As WaveFileWriter = Nothing
		Try
			myWriter = New WaveFileWriter("tmp.wav", TestWavReader.WaveFormat)
			myWriter.WriteSamples(TestSamples, 0, TestSamples.Length)

			Dim z(CInt(Fs * 4000 / 1000) - 1) As Single
			For i As Integer = 0 To z.Length - 1
				z(i) = 0
			Next
			myWriter.WriteSamples(z, 0, z.Length)
		Catch
			DeviceClose()
			TestWavReader.Close()
			Return "Can't create temp wav file"
		End Try
		myWriter.Close()
		TestWavReader.Close()

		SweepReader = New AudioFileReader("tmp.wav")

		Try
			AsioDev.InitRecordAndPlayback(SweepReader, 1, Fs)
		Catch ex As Exception
			DeviceClose()
			SweepReader.Close()
			Return "Invalid recording sampling rate"
		End Try
		AddHandler AsioDev.AudioAvailable, AddressOf MicTest_AudioAvailable

		PlaybackTotSamples = CInt(SweepReader.TotalTime.TotalMilliseconds * SweepReader.WaveFormat.SampleRate / 1000)
		RecordedSampleCount = 0
		Progress = 0

		AsioDev.Play()

		_MicTestStatus = eMicTestStatus.TEST_RUNNING

		BgThread = New System.Threading.Thread(AddressOf MicTestBackgroundTask)
		BgThread.Start()
		Return ""
	End Function

	''' <summary>
	''' Returns 0 whether or not anything was computed. The caller's array becomes _IR_Samples
	''' without being copied here.
	''' </summary>
	Public Function Import(ByRef IR() As Double, ByVal SamplingRate As Integer) As Integer Implements _IR.Import
		If _Seed = 0 Then
			Return 0
		End If

		_IR_Samples = IR
		Dim UnwrapDat() As Double
		Dim FreqRes As Double
		Dim SMin As Integer
		Dim IRComplex() As Complex.ComplexDouble
		Dim d As Double

		Fs = SamplingRate
		' Bin spacing of the FFT_SIZE-point spectrum, e.g. 48000/4096 = 11.71875 Hz.
		FreqRes = Fs / FFT_SIZE

		ReDim _IR_PlotTime(FFT_SIZE - 1)
		For i As Integer = 0 To _IR_PlotTime.Length - 1
			' Time axis in ms centred on index FFT_SIZE/2; at 48 kHz index 0 is -42.67 ms and
			' index 4095 is +42.64 ms.
			_IR_PlotTime(i) = (i - FFT_SIZE / 2) * 1000 / Fs
		Next

		SMin = CInt(Math.Min(_IR_Samples.Length, FFT_SIZE) / 2)

		ReDim _IR_PlotSamples(FFT_SIZE - 1)
		For i As Integer = 0 To Math.Min(_IR_Samples.Length, FFT_SIZE) - 1
			' Centres the supplied IR, putting its sample SMin at index FFT_SIZE/2. Of an IR longer
			' than FFT_SIZE only the first FFT_SIZE samples fit.
			_IR_PlotSamples(CInt(FFT_SIZE / 2 - SMin + i)) = IR(i)
		Next

		' The plot buffer is fixed at FFT_SIZE samples, so the spectrum always has FFT_SIZE/2+1
		' bins whatever the IR length.
		IRComplex = FFT.FFT_Radix2(False, Utils.FFTShift(_IR_PlotSamples), FFT_SIZE)
		ReDim _IR_Magn(FFT_SIZE \ 2)
		ReDim _IR_MagnFreq(FFT_SIZE \ 2)
		For i As Integer = 0 To FFT_SIZE \ 2
			d = System.Math.Pow(IRComplex(i).R, 2) + System.Math.Pow(IRComplex(i).I, 2d)
			' Power in dB; the 1e-20 term keeps Log10 finite, so an empty bin reads -200 dB
			' instead of minus infinity.
			_IR_Magn(i) = 10d * System.Math.Log10(d + 1.0E-20)
			_IR_MagnFreq(i) = i * FreqRes
		Next


		UnwrapDat = Utils.Unwrap(Utils.Angle(IRComplex))
		ReDim _IR_GroupDelay(FFT_SIZE \ 2 - 1)
		ReDim _IR_GroupDelayFreq(FFT_SIZE \ 2 - 1)
		For i As Integer = 0 To FFT_SIZE \ 2 - 1
			' Group delay in ms is the negative phase step divided by 2π times the bin spacing
			' Fs/FFT_SIZE. Each value is placed at the upper bin of its pair, which gives
			' FFT_SIZE/2 values starting at one bin spacing.
			_IR_GroupDelay(i) = -FFT_SIZE * 1000 / (2d * System.Math.PI * Fs) * (UnwrapDat(i + 1) - UnwrapDat(i))
			_IR_GroupDelayFreq(i) = (i + 1) * FreqRes
		Next

		Return 0
	End Function

	Public ReadOnly Property ActivityProgress As Integer
		Get
			Return Progress
		End Get
	End Property

	Public ReadOnly Property MeasureStatus As Integer
		Get
			Return CInt(_MeasureStatus)
		End Get
	End Property

	Public ReadOnly Property MicTestStatus As Integer
		Get
			Return CInt(_MicTestStatus)
		End Get
	End Property

	Public ReadOnly Property RecPeakValue As Single
		Get
			Return PeakValue
		End Get
	End Property

	''' <summary>
	''' Runs on the driver's callback thread once per buffer. RecordedSampleCount, which the
	''' background task polls, counts single-channel samples because only one input channel is
	''' recorded.
	''' </summary>
	Private Sub Measure_AudioAvailable(ByVal sender As Object, ByVal e As AsioAudioAvailableEventArgs)
		Dim AudioSamples() As Single = e.GetAsInterleavedSamples()
		Dim SampleAbs As Single
		Dim Peak As Single = 0
		For i As Integer = 0 To AudioSamples.Length - 1
			SampleAbs = Math.Abs(AudioSamples(i))
			If SampleAbs > Peak Then Peak = SampleAbs
		Next
		' Exponential smoothing: with a stored 0.5 and a buffer peak of 1.0, the new value is
		' 0.8*0.5 + 0.2*1.0 = 0.6.
		PeakValue = CSng(0.8 * PeakValue + 0.2 * Peak)
		RecordedSampleCount += AudioSamples.Length
		RecWriter.WriteSamples(AudioSamples, 0, AudioSamples.Length)
	End Sub

	''' <summary>
	''' Same level tracking as Measure_AudioAvailable, but nothing is written to disk.
	''' </summary>
	Private Sub MicTest_AudioAvailable(ByVal sender As Object, ByVal e As AsioAudioAvailableEventArgs)
		Dim AudioSamples() As Single = e.GetAsInterleavedSamples()
		Dim SampleAbs As Single
		Dim Peak As Single = 0
		For i As Integer = 0 To AudioSamples.Length - 1
			SampleAbs = Math.Abs(AudioSamples(i))
			If SampleAbs > Peak Then Peak = SampleAbs
		Next
		PeakValue = CSng(0.8 * PeakValue + 0.2 * Peak)
		RecordedSampleCount += AudioSamples.Length
	End Sub

	''' <summary>
	''' Returns at once when no device is open, so every error path can call it, even when opening
	''' failed.
	''' </summary>
	Private Sub DeviceClose()
		If AsioDev Is Nothing Then Exit Sub
		AsioDev.Stop()
		AsioDev.Dispose()
		AsioDev = Nothing
	End Sub
	''' <summary>
	''' Polls every 100 ms. Once enough input has arrived, it closes the device and files, computes
	''' the IR, and only then reports COMPLETED, so the result arrays are filled before that status
	''' shows.
	''' </summary>
	Private Sub MeasureBackgroundTask()
		Do
			' Progress is the share of the target count, clamped to 0..100: 72000 of 144000
			' samples gives 50.
			Dim NewProgress As Integer = CInt(100.0F * RecordedSampleCount / (PlaybackTotSamples - 4 * SweepReader.WaveFormat.SampleRate))
			If NewProgress < 0 Then
				NewProgress = 0
			ElseIf NewProgress > 100 Then
				NewProgress = 100
			End If
			Progress = NewProgress
			' Closing RecWriter here finalises Rec.wav before IR_Compute reopens it.
			If RecordedSampleCount >= PlaybackTotSamples - 4 * SweepReader.WaveFormat.SampleRate Then
				DeviceClose()
				SweepReader.Close()
				RecWriter.Close()
				Progress = 0
				_MeasureStatus = eMeasureStatus.MEASURE_COMPUTING
				IR_Compute()
				_MeasureStatus = eMeasureStatus.MEASURE_COMPLETED
				PeakValue = 0.00001F
				Progress = 100
				System.IO.File.Delete("tmp.wav")
				Exit Do
			End If
			System.Threading.Thread.Sleep(100)
		Loop
	End Sub

	''' <summary>
	''' Resets the level and closes the device before reporting TEST_STOPPED; tmp.wav is left in
	''' place.
	''' </summary>
	Private Sub MicTestBackgroundTask()
		Do
			Dim NewProgress As Integer = CInt(100.0F * RecordedSampleCount / (PlaybackTotSamples - 4 * SweepReader.WaveFormat.SampleRate))
			If NewProgress < 0 Then
				NewProgress = 0
			ElseIf NewProgress > 100 Then
				NewProgress = 100
			End If
			Progress = NewProgress
			If RecordedSampleCount >= PlaybackTotSamples - 4 * SweepReader.WaveFormat.SampleRate Then
				PeakValue = 0.00001F
				Progress = 100
				DeviceClose()
				SweepReader.Close()
				_MicTestStatus = eMicTestStatus.TEST_STOPPED
				Exit Do
			End If
			System.Threading.Thread.Sleep(100)
		Loop
	End Sub

	''' <summary>
	''' Reads and deletes Rec.wav, deconvolves it with the inverse sweep, and cuts a window around
	''' the largest absolute sample. The window is placed in an FFT_SIZE buffer at the same position
	''' Import uses, and the plot, magnitude and group-delay arrays are then rebuilt from it.
	''' </summary>
	Private Sub IR_Compute()
		Dim RecReader As New WaveFileReader("Rec.wav")
		Dim RecSamples(CInt(RecReader.SampleCount - 1)) As Single
		Dim RecSampleProv As ISampleProvider = RecReader.ToSampleProvider()
		RecSampleProv.Read(RecSamples, 0, CInt(RecReader.SampleCount))
		RecReader.Close()
		System.IO.File.Delete("Rec.wav")

		' Both signals become Double because FFT_Filt works on Double arrays.
		Dim X1(InvSweepSamples.Length - 1) As Double
		Dim X2(RecSamples.Length - 1) As Double
		For i As Integer = 0 To InvSweepSamples.Length - 1
			X1(i) = InvSweepSamples(i)
		Next
		For i As Integer = 0 To RecSamples.Length - 1
			X2(i) = RecSamples(i)
		Next

		Progress = 10
		' The filtered result has exactly as many samples as the recording, and its absolute
		' maximum is taken as the direct-sound peak.
		Dim x() As Double = FFT_Filt(X1, X2)
		Dim Peak As Double = 0
		Dim PeakIndex As Integer = 0
		For i As Integer = 0 To x.Length - 1
			If System.Math.Abs(x(i)) > Peak Then
				Peak = System.Math.Abs(x(i))
				PeakIndex = i
			End If
		Next
		Dim MinFreq As Integer = 300
		Dim MaxFreq As Integer = 8000

		Dim BwMs As Integer = 5
		Dim FadeMs As Integer = 5
		' At 48 kHz both spans are 240 samples, so the window is 240 before the peak, the peak
		' itself and 240 after: 481 samples.
		Dim BwSamples As Integer = CInt(BwMs * Fs / 1000)
		Dim FadeSamples As Integer = CInt(FadeMs * Fs / 1000)
		Dim StartSample As Integer = PeakIndex - FadeSamples
		Dim Length As Integer = FadeSamples + BwSamples + 1
		If StartSample < 0 Then StartSample = 0
		Dim StopSample As Integer = PeakIndex + BwSamples
		' When the peak lies within 5 ms of the end, the post-peak span shrinks to the samples
		' that remain, and Length shrinks with it.
		If StopSample > x.Length - 1 Then
			StopSample = x.Length - 1
			BwSamples = StopSample - PeakIndex
			Length = FadeSamples + BwSamples + 1
		End If
		Dim tmpHr(FFT_SIZE - 1) As Double
		Dim Win() As Double = Window.TukeyWin(Length, 0.3)
		For i As Integer = 0 To Length - 1
			' The offset FFT_SIZE/2 - FadeSamples - 1 puts the peak (i = FadeSamples) at index
			' FFT_SIZE/2 - 1; at 48 kHz the copy fills 1807..2287.
			tmpHr(CInt(FFT_SIZE / 2 - FadeSamples + i - 1)) = x(StartSample + i) * Win(i)
		Next
		Dim FreqRes As Double = Fs / FFT_SIZE
		Dim nMinFreq As Integer = CInt(Math.Round(MinFreq / FreqRes))
		Dim nMaxFreq As Integer = CInt(Math.Round(MaxFreq / FreqRes))

		Dim Samples() As Complex.ComplexDouble = FFT.FFT_Radix2(False, tmpHr, FFT_SIZE)

		Dim Acc As Double = 0
		For i As Integer = nMinFreq To nMaxFreq
			Acc += Math.Sqrt(System.Math.Pow(Samples(i).R, 2) + System.Math.Pow(Samples(i).I, 2))
		Next

		' Scales so the mean magnitude over MinFreq..MaxFreq Hz is 1. At 48 kHz the bins run from
		' round(25.6)=26 to round(682.7)=683, 658 in all.
		Dim factor As Double = (nMaxFreq - nMinFreq + 1) / Acc

		For i As Integer = 0 To FFT_SIZE - 1
			tmpHr(i) *= factor
		Next

		ReDim _IR_Samples(Length - 1)
		For i As Integer = 0 To Length - 1
			' Reads the scaled window back from the same positions it was copied to, so
			' _IR_Samples carries the normalisation.
			_IR_Samples(i) = tmpHr(CInt(FFT_SIZE / 2 - FadeSamples + i - 1))
		Next
		_IR_PlotSamples = tmpHr

		ReDim _IR_PlotTime(FFT_SIZE - 1)
		For i As Integer = 0 To _IR_PlotTime.Length - 1
			_IR_PlotTime(i) = (i - FFT_SIZE / 2) * 1000 / Fs
		Next

		' From here on the arrays are built exactly as in Import, using the normalised buffer.
		Dim IRComplex() As Complex.ComplexDouble = FFT.FFT_Radix2(False, Utils.FFTShift(tmpHr), FFT_SIZE)
		ReDim _IR_Magn(FFT_SIZE \ 2)
		ReDim _IR_MagnFreq(FFT_SIZE \ 2)
		For i As Integer = 0 To FFT_SIZE \ 2
			Dim d As Double = System.Math.Pow(IRComplex(i).R, 2) + System.Math.Pow(IRComplex(i).I, 2)
			_IR_Magn(i) = 10d * System.Math.Log10(d + 1.0E-20)
			_IR_MagnFreq(i) = i * FreqRes
		Next

		Dim UnwrapDat() As Double = Utils.Unwrap(Utils.Angle(IRComplex))
		ReDim _IR_GroupDelay(FFT_SIZE \ 2 - 1)
		ReDim _IR_GroupDelayFreq(FFT_SIZE \ 2 - 1)
		For i As Integer = 0 To FFT_SIZE \ 2 - 1
			_IR_GroupDelay(i) = -FFT_SIZE * 1000 / (2d * System.Math.PI * Fs) * (UnwrapDat(i + 1) - UnwrapDat(i))
			_IR_GroupDelayFreq(i) = (i + 1) * FreqRes
		Next
	End Sub

	''' <summary>
	''' Fast convolution: both inputs are transformed at a shared length, multiplied bin by bin,
	''' transformed back, and the first x.Length real parts are kept. It also advances Progress
	''' during the computation.
	''' </summary>
	Public Function FFT_Filt(ByVal Filter() As Double, ByVal x() As Double) As Double()
		' The result is used as an exponent of 2. For the product of spectra to give linear rather
		' than circular convolution, FFTLen must be at least Filter.Length + x.Length - 1.
		Dim pow As Integer = Utils.NextPowerOfTwo(Filter.Length + x.Length - 1)
		Dim FFTLen As Integer = CInt(Math.Pow(2, pow))
		Dim FilterSpe() As Complex.ComplexDouble = FFT.FFT_Radix2(False, Filter, FFTLen)
		Progress = 40
		Dim xSpe() As Complex.ComplexDouble = FFT.FFT_Radix2(False, x, FFTLen)
		Progress = 70
		Dim CompProd(FFTLen - 1) As Complex.ComplexDouble
		For i As Integer = 0 To FFTLen - 1
			CompProd(i) = FilterSpe(i) * xSpe(i)
		Next
		Dim tmp() As Complex.ComplexDouble = FFT.FFT_Radix2(True, CompProd, FFTLen)
		Dim Samples(x.Length - 1) As Double
		For i As Integer = 0 To x.Length - 1
			Samples(i) = tmp(i).R
		Next
		Return Samples
	End Function

End Class
