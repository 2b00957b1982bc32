Imports SeedMathLibv3
Imports Xunit

Public Class IRTests

    <Fact>
    Public Sub Import_GivesMagnitudeAndGroupDelay()
        Dim R As New IR()
        ' Import does its analysis only after Init with this seed; the second test shows that seed
        ' 1 leaves the object inert.
        R.Init(2101243189)
        Dim Samples(100) As Double
        Samples(60) = 1.0 ' 10 samples after the centre, 50
        R.Import(Samples, 48000)
        Assert.Same(Samples, R.IR_Samples)
        ' A 4096-point plot gives 4096/2+1 = 2049 bins, and the last bin, 2048, lies at half of
        ' 48000, so 24000 Hz.
        Assert.Equal(2049, R.IR_Magn.Length)
        Assert.Equal(4096, R.IR_PlotSamples.Length)
        ' The sample centre, 50, is placed at the plot centre, 2048, so the impulse at 60 lands at
        ' 2058.
        Assert.Equal(1.0, R.IR_PlotSamples(2058))
        Assert.Equal(24000.0, R.IR_MagnFreq(2048), 6)
        Assert.InRange(R.IR_Magn.Max(Function(m) Math.Abs(m)), 0, 0.000001)
        For Each Gd As Double In R.IR_GroupDelay
            ' A delay of 10 samples at 48000 Hz is 10*1000/48000, about 0.2083 ms, the same in
            ' every bin.
            Assert.Equal(10 * 1000 / 48000.0, Gd, 6)
        Next
        ' Of a response longer than the plot, the first 4096 samples are taken.
        Dim LongIR(8191) As Double
        LongIR(100) = 1.0
        R.Import(LongIR, 48000)
        ' The long response is not centred, so index 100 stays at 100.
        Assert.Equal(1.0, R.IR_PlotSamples(100))
        Assert.InRange(R.IR_Magn.Max(Function(m) Math.Abs(m)), 0, 0.000001)
    End Sub

    <Fact>
    Public Sub Init_WithAnotherSeed_LeavesIRInert()
        Dim R As New IR()
        R.Init(1)
        Dim Samples(100) As Double
        Assert.Equal(0, R.Import(Samples, 48000))
        Assert.Null(R.IR_Magn)
        Assert.Equal("", R.Measure(0, 0, 0, 48000, 100, "missing.wav", "missing.wav"))
    End Sub

    <Fact>
    Public Sub FFT_Filt_IsTheLinearConvolution()
        Dim R As New IR()
        ' Full convolution would give 1,3,3,3,2, but only as many points as the second argument
        ' are kept, so the trailing 2 is dropped.
        Assert.Equal(New Double() {1, 3, 3, 3}, R.FFT_Filt(New Double() {1, 2}, New Double() {1, 1, 1, 1}).Select(Function(v) Math.Round(v, 9)))
        ' 3 + 6 - 1 = 8 needs exactly 8 points; no wrap-around from the tail.
        Dim y() As Double = R.FFT_Filt(New Double() {0, 0, 1}, New Double() {1, 2, 3, 4, 5, 6})
        Assert.Equal(New Double() {0, 0, 1, 2, 3, 4}, y.Select(Function(v) Math.Round(v, 9)))
    End Sub

    <Fact>
    Public Sub GetAvailableAsioDrivers_ListsTheCard()
        ' The exact list means the test passes only where this one driver is installed.
        Assert.Equal(New String() {"Loopback ASIO"}, New IASIO().GetAvailableAsioDrivers())
    End Sub

End Class
