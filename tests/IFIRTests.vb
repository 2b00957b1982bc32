Imports SeedMathLibv3
Imports Xunit

Public Class IFIRTests

    Private Const SEED As Integer = 1348266529
    ''' <summary>
    ''' 85 × 48000 / 4096 ≈ 996.1 Hz, which is the bin nearest 1 kHz.
    ''' </summary>
    Private Const BIN_1K As Integer = 85 ' 1000 Hz at 48000 Hz and 4096 bins

    ' An impulse with two echoes, centred in 1001 samples.
    Private Shared Function EchoIR() As Double()
        ' The direct sound is at 500, followed by a half-level echo 5 samples later and an
        ' inverted echo at 0.3 level 20 samples later.
        Dim IR(1000) As Double
        IR(500) = 1.0
        IR(505) = 0.5
        IR(520) = -0.3
        Return IR
    End Function

    ''' <summary>
    ''' Mode must be set before the design, because InvFilterGen reads it. The arguments are
    ''' Accuracy 10, an upper limit of 16 kHz and a latency of 6.6 ms.
    ''' </summary>
    Private Shared Function Designed(Optional ByVal Mode As Integer = 0) As IFIR
        Dim F As New IFIR()
        F.Init(SEED, 4, 640)
        F.Mode = Mode
        F.InvFilterGen(EchoIR(), 48000, 10, 16000, 6.6)
        Return F
    End Function

    ''' <summary>
    ''' Returns the largest absolute dB value between Lo and Hi Hz, or 0 if no bin falls in that
    ''' range.
    ''' </summary>
    Private Shared Function MaxDev(ByVal Magn() As Double, ByVal Freq() As Double, ByVal Lo As Double, ByVal Hi As Double) As Double
        Dim m As Double = 0
        For k As Integer = 0 To Freq.Length - 1
            If Freq(k) >= Lo And Freq(k) <= Hi Then m = Math.Max(m, Math.Abs(Magn(k)))
        Next
        Return m
    End Function

    <Fact>
    Public Sub InvFilterGen_FlattensTheCorrectedResponse()
        Dim F As IFIR = Designed()
        Assert.Equal(640, F.FilterCoeff.Length)
        ' 4096 / 2 + 1 = 2049 bins.
        Assert.Equal(2049, F.IRxFIR_Magn.Length)
        ' The corrected response must stay within ±0.5 dB from 350 Hz to 15 kHz.
        Assert.InRange(MaxDev(F.IRxFIR_Magn, F.PlotMagnFreq, 350, 15000), 0, 0.5)
        ' The echoes are removed, the latency stays: 6.6 ms group delay through the band.
        Assert.InRange(F.IRxFIR_GroupDelay(BIN_1K), 6.5, 6.7)
    End Sub

    <Fact>
    Public Sub Init_WithAnotherSeed_LeavesIFIRInert()
        Dim F As New IFIR()
        F.Init(SEED + 1, 4, 640)
        ' Without the accepted seed, the design returns 0 and the Mode write below is ignored.
        Assert.Equal(0, F.InvFilterGen(EchoIR(), 48000, 10, 16000, 6.6))
        Assert.Null(F.FilterCoeff)
        F.Mode = 1
        Assert.Equal(0, F.Mode)
    End Sub

    <Fact>
    Public Sub InvFilterGen_ScalesAgainstClipping()
        ' A lone impulse of 0.1 asks for a gain of 10. The test expects the clipping flag and
        ' coefficients scaled so the largest is 4.0 in absolute value.
        Dim IR(100) As Double
        IR(50) = 0.1
        Dim F As New IFIR()
        F.Init(SEED, 4, 640)
        Assert.Equal(1, F.InvFilterGen(IR, 48000, 10, 16000, 6.6))
        Assert.Equal(4.0, F.FilterCoeff.Max(Function(c) Math.Abs(c)), 6)
        ' The echo response needs no scaling, so the flag stays 0.
        Assert.Equal(0, Designed().InvFilterGen(EchoIR(), 48000, 10, 16000, 6.6))
    End Sub

    <Fact>
    Public Sub Mode1_CorrectsPhaseOnly()
        Dim F As IFIR = Designed(1)
        ' In Mode 1 the filter's magnitude must stay within 0.1 dB of flat up to 20 kHz.
        Assert.InRange(MaxDev(F.FilterMagn, F.PlotMagnFreq, 0, 20000), 0, 0.1)
        Assert.InRange(F.IRxFIR_GroupDelay(BIN_1K), 6.5, 6.7)
    End Sub

    <Fact>
    Public Sub SmoothInvFilterGen_SmoothsTheCorrection()
        Dim Plain() As Double = Designed().FilterMagn
        For SmoothType As Integer = 1 To 2
            Dim F As New IFIR()
            F.Init(SEED, 4, 640)
            F.SmoothInvFilterGen(EchoIR(), 48000, 10, 16000, 6.6, SmoothType, 3, 1.0)
            Assert.Equal(640, F.FilterCoeff.Length)
            ' Each smoothing type must move the magnitude by more than 3 dB in at least one bin,
            ' compared with the unsmoothed design.
            Assert.True(Enumerable.Range(0, 2049).Max(Function(k) Math.Abs(F.FilterMagn(k) - Plain(k))) > 3)
        Next
    End Sub

    <Fact>
    Public Sub TargetCurve_PeakingFilter_RaisesTargetAndCorrection()
        Dim F As IFIR = Designed()
        Assert.Equal(0, F.TargetCurve_PF_Update(0, 0, 6.0, 1000.0, 1.0))
        ' Bin 85 lies about 4 Hz below the 1 kHz centre, so the target is just under 6 dB. Bin
        ' 1000, about 11.7 kHz, stays near 0 dB.
        Assert.InRange(F.TargetCurve_Magn(BIN_1K), 5.9, 6.0)
        Assert.InRange(F.IRxFIR_Magn(BIN_1K), 5.5, 6.5)
        Assert.InRange(F.IRxFIR_Magn(1000), -0.5, 0.5)
        ' Each single edit rebuilds too.
        Assert.Equal(0, F.TargetCurve_PF_UpdateGain(0, -6.0))
        Assert.InRange(F.IRxFIR_Magn(BIN_1K), -6.5, -5.5)
    End Sub

    <Fact>
    Public Sub TargetCurve_Shelves_ActOnTheirOwnSide()
        Dim F As IFIR = Designed()
        F.TargetCurve_PF_Update(0, 1, -6.0, 1000.0, 0.7)
        ' Bin 17 is about 199 Hz and bin 853 about 9996 Hz.
        Assert.InRange(F.TargetCurve_Magn(17), -6.1, -5.5) ' 200 Hz
        Assert.InRange(F.TargetCurve_Magn(853), -0.2, 0.0) ' 10 kHz
        F.TargetCurve_PF_UpdateType(0, 2)
        Assert.InRange(F.TargetCurve_Magn(17), -0.2, 0.0)
        Assert.InRange(F.TargetCurve_Magn(853), -6.1, -5.5)
        Assert.InRange(F.IRxFIR_Magn(853), -6.5, -5.5)
    End Sub

    <Fact>
    Public Sub TargetCurve_RefusesUnknownFilterOrType()
        Dim F As IFIR = Designed()
        ' With 4 filters, valid indices are 0..3. Type 3 and index -1 are also refused, and the
        ' target must stay flat, so refused edits change nothing.
        Assert.Equal(-1, F.TargetCurve_PF_Update(4, 0, 6.0, 1000.0, 1.0))
        Assert.Equal(-1, F.TargetCurve_PF_UpdateType(0, 3))
        Assert.Equal(-1, F.TargetCurve_PF_UpdateQ(-1, 2.0))
        Assert.InRange(F.TargetCurve_Magn.Max(Function(m) Math.Abs(m)), 0, 0.000001)
    End Sub

    <Fact>
    Public Sub TargetCurve_Smoothing_LowersANarrowPeak()
        Dim F As IFIR = Designed()
        F.TargetCurve_PF_Init(1, 0, 6.0, 1000.0, 20.0)
        ' Setting the same frequency again must still rebuild without changing the result.
        F.TargetCurve_PF_UpdateFreq(1, 1000.0)
        Dim Sharp As Double = F.IRxFIR_Magn(BIN_1K)
        F.TargetCurve_UpdateSmoothing(1)
        ' Smoothing must lower the corrected narrow peak by more than 1 dB, while the target curve
        ' itself keeps 5.5 to 6 dB.
        Assert.True(F.IRxFIR_Magn(BIN_1K) < Sharp - 1)
        Assert.InRange(F.TargetCurve_Magn(BIN_1K), 5.5, 6.0)
    End Sub

End Class
