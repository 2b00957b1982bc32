' Builds an FIR correction filter that inverts a measured impulse response and shapes it with a
' target EQ curve, then produces plot data for the filter alone and for the response after
' filtering. InvFilterGen centres the IR in a 4096-point buffer and takes its spectrum. It
' flattens the band above UpperFreq, optionally smooths on a fractional-octave scale, and builds a
' regularized inverse. It then reshapes the band below _LowerFreq and stores the result in
' _TempCpxBuf. InvFilterUpdate applies the target curve to that stored spectrum, cuts _FLen taps,
' limits the peak and computes magnitude and group delay. Init must succeed and InvFilterGen must
' run before any TargetCurve_* update, because those updates rerun InvFilterUpdate on _TempCpxBuf
' and _TempIR.
Imports System.Runtime.InteropServices

<ClassInterface(ClassInterfaceType.None)>
Public Class IFIR
    Implements _IFIR

    '######################################################
    '###################### Constants #####################
    '######################################################

    Private Const FFT_SIZE As Integer = 4096

    '######################################################
    '#################### Private Members #################
    '######################################################

    Private _Seed As Integer = 0

    ' Filter data
    Private _FilterCoeff() As Double
    Private _FilterMagn() As Double
    Private _FilterGroupDelay() As Double
    ''' <summary>
    ''' Measured IR (as centred in _TempIR) convolved with the filter taps; 4096 samples, with index
    ''' 2048 at time zero on _IRxFIR_PlotTime.
    ''' </summary>
    Private _IRxFIR() As Double
    Private _IRxFIR_Magn() As Double
    Private _IRxFIR_GroupDelay() As Double
    Private _IRxFIR_PlotTime() As Double

    ' Plot data
    Private _PlotTime() As Double
    Private _PlotMagnFreq() As Double
    Private _PlotGroupDelayFreq() As Double
    Private _TargetCurve As EQFIR


    ''' <summary>
    ''' Tap count; 640 is the threshold that selects the lower-frequency formula and the latency
    ''' averaging width in InvFilterGen.
    ''' </summary>
    Private _FLen As Integer = 640 ' Filter length
    Private _Fs As Integer = 48000 ' Sampling rate
    Private _Accuracy As Integer = 10
    Private _LowerFreq As Integer = 300
    Private _UpperFreq As Integer = 16000
    ''' <summary>
    ''' Milliseconds; converted to samples with Fs / 1000.
    ''' </summary>
    Private _Latency As Double = 6.6
    ''' <summary>
    ''' These three are set only by SmoothInvFilterGen, so a later plain InvFilterGen call reuses
    ''' the last values.
    ''' </summary>
    Private _SmoothType As Integer = 0
    Private _SmoothThr As Double = 0.0
    Private _SmoothWidth As Integer = 0

    ''' <summary>
    ''' IR placed with its middle sample at index 2048; kept so InvFilterUpdate can convolve it with
    ''' new taps.
    ''' </summary>
    Private _TempIR() As Double
    ''' <summary>
    ''' Full inverse spectrum before the target curve is applied; InvFilterUpdate reads it, so
    ''' InvFilterGen must have run first.
    ''' </summary>
    Private _TempCpxBuf() As Complex.ComplexDouble

    ''' <summary>
    ''' 0 uses the measured magnitude and applies the target curve; any other value uses unit
    ''' magnitude (phase-only correction) and skips the target curve.
    ''' </summary>
    Private _Mode As Integer = 0

    '######################################################
    '###################### Constructor ###################
    '######################################################


    Public Sub New()

    End Sub

    ''' <summary>
    ''' Returns 0 on both paths; InvFilterGen later overwrites the target curve's sampling rate and
    ''' tap count, so the 48000 here is only an initial value.
    ''' </summary>
    Public Function Init(ByVal Seed As Integer, ByVal TargetCurveFilterNum As Integer, ByVal FLen As Integer) As Integer Implements _IFIR.Init

        ' Any other seed leaves _Seed at 0 and _TargetCurve unset, which makes InvFilterGen and
        ' the Mode setter do nothing.
        If Seed <> 1348266529 Then
            Return 0
        End If

        _Seed = Seed
        _Mode = 0
        _FLen = FLen

        _TargetCurve = New EQFIR
        _TargetCurve.Init(1543440128, 48000, FLen, 0, TargetCurveFilterNum)
        ' InvFilterUpdate reads EqResMagnLinear at bins 0 to 2048 of this 4096-point grid.
        _TargetCurve.NrFreqPoints = FFT_SIZE

        Return 0

    End Function

    '######################################################
    '#################### Public Properties ###############
    '######################################################


    Public ReadOnly Property FilterCoeff() As Double() Implements _IFIR.FilterCoeff
        Get
            Return _FilterCoeff
        End Get
    End Property

    Public ReadOnly Property FilterMagn() As Double() Implements _IFIR.FilterMagn
        Get
            Return _FilterMagn
        End Get
    End Property

    Public ReadOnly Property FilterGroupDelay() As Double() Implements _IFIR.FilterGroupDelay
        Get
            Return _FilterGroupDelay
        End Get
    End Property


    Public ReadOnly Property IRxFIR() As Double() Implements _IFIR.IRxFIR
        Get
            Return _IRxFIR
        End Get
    End Property

    Public ReadOnly Property IRxFIR_Magn() As Double() Implements _IFIR.IRxFIR_Magn
        Get
            Return _IRxFIR_Magn
        End Get
    End Property

    Public ReadOnly Property IRxFIR_GroupDelay() As Double() Implements _IFIR.IRxFIR_GroupDelay
        Get
            Return _IRxFIR_GroupDelay
        End Get
    End Property

    Public ReadOnly Property IRxFIR_PlotTime() As Double() Implements _IFIR.IRxFIR_PlotTime
        Get
            Return _IRxFIR_PlotTime
        End Get
    End Property

    Public ReadOnly Property PlotTime() As Double() Implements _IFIR.PlotTime
        Get
            Return _PlotTime
        End Get
    End Property

    Public ReadOnly Property PlotMagnFreq() As Double() Implements _IFIR.PlotMagnFreq
        Get
            Return _PlotMagnFreq
        End Get
    End Property

    Public ReadOnly Property PlotGroupDelayFreq() As Double() Implements _IFIR.PlotGroupDelayFreq
        Get
            Return _PlotGroupDelayFreq
        End Get
    End Property

    Public ReadOnly Property TargetCurve_Magn() As Double() Implements _IFIR.TargetCurve_Magn
        Get
            Return _TargetCurve.TargetResMagn
        End Get
    End Property

    Public Function TargetCurve_PF_Init(ByVal Index As Integer, ByVal Type As Integer, ByVal Gain As Double, ByVal Freq As Double, ByVal Q As Double) As Integer Implements _IFIR.TargetCurve_PF_Init
        Return _TargetCurve.PF_Init(Index, Type, Gain, Freq, Q)
    End Function

    Public Function TargetCurve_PF_Update(ByVal Index As Integer, ByVal Type As Integer, ByVal Gain As Double, ByVal Freq As Double, ByVal Q As Double) As Integer Implements _IFIR.TargetCurve_PF_Update
        ' Each update rebuilds the filter from the stored inverse spectrum; the EQFIR result is
        ' returned and InvFilterUpdate's clipping flag is dropped.
        Dim retVal As Integer = _TargetCurve.PF_Update(Index, Type, Gain, Freq, Q)
        InvFilterUpdate()
        Return retVal
    End Function

    Public Function TargetCurve_PF_UpdateType(ByVal Index As Integer, ByVal Type As Integer) As Integer Implements _IFIR.TargetCurve_PF_UpdateType
        Dim retVal As Integer = _TargetCurve.PF_UpdateType(Index, Type)
        InvFilterUpdate()
        Return retVal
    End Function

    Public Function TargetCurve_PF_UpdateGain(ByVal Index As Integer, ByVal Gain As Double) As Integer Implements _IFIR.TargetCurve_PF_UpdateGain
        Dim retVal As Integer = _TargetCurve.PF_UpdateGain(Index, Gain)
        InvFilterUpdate()
        Return retVal
    End Function

    Public Function TargetCurve_PF_UpdateFreq(ByVal Index As Integer, ByVal Freq As Double) As Integer Implements _IFIR.TargetCurve_PF_UpdateFreq
        Dim retVal As Integer = _TargetCurve.PF_UpdateFreq(Index, Freq)
        InvFilterUpdate()
        Return retVal
    End Function

    Public Function TargetCurve_PF_UpdateQ(ByVal Index As Integer, ByVal Q As Double) As Integer Implements _IFIR.TargetCurve_PF_UpdateQ
        Dim retVal As Integer = _TargetCurve.PF_UpdateQ(Index, Q)
        InvFilterUpdate()
        Return retVal
    End Function

    Public Function TargetCurve_UpdateSmoothing(ByVal SmoothingType As Integer) As Integer Implements _IFIR.TargetCurve_UpdateSmoothing

        ' Smoothing of the target curve itself, separate from _SmoothType used on the measured
        ' response.
        _TargetCurve.SmoothingType = SmoothingType
        InvFilterUpdate()

        Return 0

    End Function

    Public Property Mode() As Integer Implements _IFIR.Mode
        Get
            Return _Mode
        End Get
        Set(ByVal value As Integer)
            ' Mode changes are ignored until Init has accepted a seed.
            If _Seed = 0 Then
                Exit Property
            End If
            _Mode = value
        End Set
    End Property

    ''' <summary>
    ''' Stores the smoothing settings, then runs the normal generation, which reads them.
    ''' </summary>
    Public Function SmoothInvFilterGen(ByRef IR() As Double,
                       ByVal Fs As Integer,
                       ByVal Accuracy As Integer,
                       ByVal UpperFreq As Integer,
                       ByVal Latency As Double,
                       ByVal SmoothType As Integer,
                       ByVal SmoothWidth As Integer,
                       ByVal SmoothThr As Double) As Integer Implements _IFIR.SmoothInvFilterGen


        _SmoothType = SmoothType
        _SmoothWidth = SmoothWidth
        _SmoothThr = SmoothThr

        Return InvFilterGen(IR, Fs, Accuracy, UpperFreq, Latency)

    End Function

    ''' <summary>
    ''' Returns 1 if the taps were scaled down to limit their peak and 0 otherwise, and 0 without
    ''' doing anything if Init did not succeed. An IR of up to 4096 samples fits the centring step.
    ''' </summary>
    Public Function InvFilterGen(ByRef IR() As Double,
                       ByVal Fs As Integer,
                       ByVal Accuracy As Integer,
                       ByVal UpperFreq As Integer,
                       ByVal Latency As Double) As Integer Implements _IFIR.InvFilterGen

        If _Seed = 0 Then
            Return 0
        End If

        _Fs = Fs
        _Accuracy = Accuracy
        _Latency = Latency
        _TargetCurve.SamplingRate = Fs
        _TargetCurve.NrTaps = _FLen

        _UpperFreq = UpperFreq
        If _FLen <= 640 Then
            ' Example: Fs 48000 and Latency 6.6 give ceil(950.4) * 2 = 1902 and 192000 / 1902 ≈
            ' 101 Hz, clamped up to 300; with Latency 1 the result is 192000 / 288 ≈ 667 Hz.
            _LowerFreq = CInt(192000.0 / (Math.Ceiling(3 * Fs * Latency / 1000.0) * 2))
            If _LowerFreq < 300 Then
                _LowerFreq = 300
            End If
        Else
            _LowerFreq = CInt(140800.0 / (Math.Ceiling(3 * Fs * Latency / 1000.0) * 2))
            If _LowerFreq < 220 Then
                _LowerFreq = 220
            End If
        End If

        '---------------------------------------------------------
        ' Inv stage
        '---------------------------------------------------------
        ReDim _TempIR(FFT_SIZE - 1)

        ' For a 1000-sample IR, FirstSample is 500, so samples land at 1548 to 2547 and the middle
        ' sample sits at 2048.
        Dim FirstSample As Integer = CInt(Math.Ceiling(IR.Length / 2.0))

        For ii As Integer = 0 To IR.Length - 1
            _TempIR(2048 - FirstSample + ii) = IR(ii)
        Next

        ' FFTShift swaps the halves so the centred sample moves to index 0 before transforming;
        ' with 4096 points, bin k is k * Fs / 4096 Hz and bins 1 to 2047 mirror at 4096 - k.
        Dim IRSpec() As Complex.ComplexDouble = FFT.FFT_Radix2(False, Utils.FFTShift(_TempIR), FFT_SIZE)

        Dim Phase() As Double = Utils.Unwrap(Utils.Angle(IRSpec))
        Dim Magn() As Double

        ' Init the magn reponse 
        If _Mode = 0 Then
            Magn = Utils.Magn(IRSpec)
        Else
            ReDim Magn(FFT_SIZE - 1)
            For ii As Integer = 0 To 4095
                Magn(ii) = 1.0
            Next
        End If

        ' At 48000 Hz one bin is 11.72 Hz.
        Dim FreqStep As Double = _Fs / FFT_SIZE

        ' Calc lower correction freq.
        Dim kk0 As Integer = CInt(Math.Round(UpperFreq / FreqStep))

        ' Calc knee point indexes
        Dim Bandwidth As Double = 1.0 / 6.0
        ' kk0 is the bin of UpperFreq; kk1 and kk2 lie a sixth of an octave below and above it.
        ' Example at 48000 Hz and 16000 Hz: kk0 = 1365, kk1 = round(1366 * 0.8909) - 1 = 1216, kk2
        ' = round(1366 * 1.1225) - 1 = 1532.
        Dim kk1 As Integer = CInt(Math.Round((1 + kk0) * 2 ^ (-Bandwidth)) - 1)
        Dim kk2 As Integer = CInt(Math.Round((1 + kk0) * 2 ^ (+Bandwidth)) - 1)

        ' Keeps the transition band at or below the Nyquist bin.
        If kk2 > 2048 Then
            kk2 = 2048
        End If

        ' Estimate avarage ROC 
        Dim ROC_Avr As Double = 0
        Dim tmpVect() As Double
        ReDim tmpVect(kk2 - kk1 - 1)
        For kk As Integer = 0 To tmpVect.Length - 1
            ' Per-bin phase steps across the transition band; their mean is the slope used to
            ' extend the phase upward.
            tmpVect(kk) = Phase(kk1 + kk + 1) - Phase(kk1 + kk)
            ROC_Avr += tmpVect(kk)
        Next
        ROC_Avr = ROC_Avr / tmpVect.Length

        ' Create smootning window
        Dim HP_win() As Double
        ' Only the first half of this window is indexed, so the weight rises from 0 toward 1
        ' across kk1+1 to kk2.
        HP_win = Window.HanningWin(2 * (kk2 - kk1))

        For kk As Integer = kk1 + 1 To kk2
            ' Blends the measured phase step into the average slope and the magnitude toward 1.
            ' The mirror bin gets negated phase and equal magnitude so the inverse transform stays
            ' real.
            Phase(kk) = Phase(kk - 1) + (1 - HP_win(kk - kk1 - 1)) * tmpVect(kk - kk1 - 1) + HP_win(kk - kk1 - 1) * ROC_Avr
            Phase(FFT_SIZE - kk) = -Phase(kk)

            Magn(kk) = (1 - HP_win(kk - kk1 - 1)) * Magn(kk) + HP_win(kk - kk1 - 1)
            Magn(FFT_SIZE - kk) = Magn(kk)
        Next

        ' Above the transition the response is forced to unit magnitude with a straight phase, so
        ' the inverse applies no correction there.
        For kk As Integer = kk2 + 1 To 2047
            Phase(kk) = Phase(kk - 1) + ROC_Avr
            Phase(FFT_SIZE - kk) = -Phase(kk)

            Magn(kk) = 1.0
            Magn(FFT_SIZE - kk) = 1.0
        Next

        Magn(2048) = 1.0
        Phase(2048) = Phase(2047)

        ' Add a smooth section

        Dim SmoothingValue As Double = 1.0 / (6 - _SmoothWidth)
        ' Averaging width in octaves: _SmoothWidth 0 gives 1/6 octave, 3 gives 1/3 and 5 gives 1.
        ' With width 0, bin 100 averages bins round(100 / 1.0595) = 94 to round(100 * 1.0595) =
        ' 106, which is 13 bins.
        Dim UpperQ As Double = 2 ^ (SmoothingValue / 2)
        Dim LowerQ As Double = 1.0 / UpperQ
        Dim Low As Integer
        Dim Up As Integer

        Dim TempMagn() As Double
        ReDim TempMagn(2048)

        Dim TempPhase() As Double
        ReDim TempPhase(2048)

        If _Mode = 0 Then
            If _SmoothType > 0 Then
                If _SmoothType = 1 Then '  Smoothing only abserved frequencies
                    For i As Integer = 1 To 2048
                        ' Only bins more than _SmoothThr dB away from 0 dB are averaged. Results
                        ' go to TempMagn, so every average reads the unsmoothed values.
                        If (Math.Abs(20 * Math.Log10(Magn(i))) > _SmoothThr) Then
                            Low = CInt(Math.Round(i * LowerQ))
                            Up = CInt(Math.Round(i * UpperQ))

                            If Up > 2048 Then
                                Up = 2048
                            End If

                            Dim TempVal As Double = 0.0
                            For kk As Integer = Low To Up
                                TempVal = TempVal + Magn(kk)
                            Next

                            TempMagn(i) = TempVal / (Up - Low + 1)

                        Else
                            TempMagn(i) = Magn(i)
                        End If
                    Next

                    For i As Integer = 1 To 2047
                        Magn(i) = TempMagn(i)
                        Magn(FFT_SIZE - i) = TempMagn(i)
                    Next

                    Magn(2048) = TempMagn(2048)

                Else '  Smoothing even "unobserved" frequencies
                    ' Any type above 1 also averages the phase of every bin, with no threshold.
                    For i As Integer = 1 To 2048
                        If (Math.Abs(20 * Math.Log10(Magn(i))) > _SmoothThr) Then
                            Low = CInt(Math.Round(i * LowerQ))
                            Up = CInt(Math.Round(i * UpperQ))

                            If Up > 2048 Then
                                Up = 2048
                            End If

                            Dim TempVal As Double = 0.0
                            For kk As Integer = Low To Up
                                TempVal = TempVal + Magn(kk)
                            Next

                            TempMagn(i) = TempVal / (Up - Low + 1)
                        Else
                            TempMagn(i) = Magn(i)
                        End If
                    Next

                    ' Smooth Phase Diff
                    For i As Integer = 1 To 2048
                        Low = CInt(Math.Round(i * LowerQ))
                        Up = CInt(Math.Round(i * UpperQ))

                        If Up > 2048 Then
                            Up = 2048
                        End If

                        Dim TempVal As Double = 0.0
                        For kk As Integer = Low To Up
                            TempVal = TempVal + Phase(kk)
                        Next

                        TempPhase(i) = TempVal / (Up - Low + 1)
                    Next

                    For i As Integer = 1 To 2047
                        Magn(i) = TempMagn(i)
                        Magn(FFT_SIZE - i) = TempMagn(i)

                        Phase(i) = TempPhase(i)
                        Phase(FFT_SIZE - i) = -TempPhase(i)
                    Next

                    Magn(2048) = TempMagn(2048)
                    Phase(2048) = TempPhase(2048)

                End If
            End If
        Else ' _Mode = 1

            ' Only smoothing the phase
            If _SmoothType = 2 Then
                ' With unit magnitude only the phase can be smoothed, and only for type exactly 2.
                Dim TempVal As Double = 0.0
                For i As Integer = 1 To 2048
                    Low = CInt(Math.Round(i * LowerQ))
                    Up = CInt(Math.Round(i * UpperQ))

                    If Up > 2048 Then
                        Up = 2048
                    End If

                    TempVal = 0.0
                    For kk As Integer = Low To Up
                        TempVal = TempVal + Phase(kk)
                    Next

                    TempPhase(i) = TempVal / (Up - Low + 1)
                Next

                For i As Integer = 1 To 2047
                    Phase(i) = TempPhase(i)
                    Phase(FFT_SIZE - i) = -TempPhase(i)
                Next

                Phase(2048) = TempPhase(2048)

            End If
        End If


        Dim H() As Complex.ComplexDouble
        ReDim H(FFT_SIZE - 1)

        For ii As Integer = 0 To 4095
            ' Rebuilds the complex response from the edited magnitude and phase.
            H(ii) = New Complex.ComplexDouble(Magn(ii) * Math.Cos(Phase(ii)), Magn(ii) * Math.Sin(Phase(ii)))
        Next

        '---------------------------------------------------------
        ' Inverse filtering stage 
        ' Here we apply a fracdional smoothing function to avoid
        ' too noisy inverse response
        '---------------------------------------------------------

        Dim HInv() As Complex.ComplexDouble
        ReDim HInv(FFT_SIZE - 1)

        ' Regularization: Accuracy 10 gives Beta 0 and the exact inverse 1/H; Accuracy 1 gives
        ' 0.1. HInv = conj(H)(1 + Beta) / (|H|² + Beta) keeps unit gain where |H| = 1 and limits
        ' boost in dips. At |H| = 0.1 with Beta 0.1 the gain is 0.1 * 1.1 / 0.11 = 1.0, not 10.
        Dim Beta As Double = 0.1 * (10 - Accuracy) / 9
        Dim ReTmp As Double
        Dim ImTmp As Double
        Dim AbsTmp As Double
        For ii As Integer = 0 To 4095
            AbsTmp = H(ii).R * H(ii).R + H(ii).I * H(ii).I
            ReTmp = H(ii).R / (AbsTmp + Beta) * (1.0 + Beta)
            ImTmp = -H(ii).I / (AbsTmp + Beta) * (1.0 + Beta)

            HInv(ii) = New Complex.ComplexDouble(ReTmp, ImTmp)
        Next

        Dim HInvPhase() As Double = Utils.Unwrap(Utils.Angle(HInv))
        Dim HInvMagn() As Double = Utils.Magn(HInv)

        For ii As Integer = 0 To 4095
            ' Adding whole turns leaves the complex values unchanged; the turn count is removed
            ' again at FLbin below.
            HInvPhase(ii) += 6 * Math.PI
        Next

        '---------------------------------------------------------
        ' Create the filter. 
        '---------------------------------------------------------

        Dim LatencySpeedFact As Double
        ' Octave width of the band around _LowerFreq used for the low-frequency transition.
        If _FLen <= 640 Then
            LatencySpeedFact = 1.0
        Else
            LatencySpeedFact = 0.5
        End If

        ' Example at 300 Hz, 48000 Hz and factor 1: LF_MinF = round(212.1 / 11.72) = 18 and
        ' LF_MaxF = round(19 * 2) - 1 = 37.
        Dim LF_MinF As Integer = CInt(Math.Round((_LowerFreq * 2 ^ (-LatencySpeedFact / 2)) / FreqStep))
        Dim LF_MaxF As Integer = CInt(Math.Round((1 + LF_MinF) * 2 ^ LatencySpeedFact) - 1)

        Dim ROC As Double = 0.0

        For ii As Integer = LF_MinF To LF_MaxF
            ROC += HInvPhase(ii)
        Next

        ROC = ROC / (LF_MaxF - LF_MinF + 1)

        Dim FLbin As Integer = CInt(Math.Floor(_LowerFreq / FreqStep))
        ' k counts whole turns in the phase at FLbin. Subtracting k or k + 1 turns, by the sign of
        ' that phase, leaves it within half a turn of zero without changing any complex value.
        Dim k As Double = Math.Floor(Math.Abs(HInvPhase(FLbin)) / (2 * Math.PI))
        If (Math.Abs(HInvPhase(FLbin)) Mod (2 * Math.PI)) < Math.PI Then
            For ii As Integer = 0 To 4095
                HInvPhase(ii) = HInvPhase(ii) - Math.Sign(HInvPhase(FLbin)) * k * 2.0 * Math.PI
            Next
        Else
            For ii As Integer = 0 To 4095
                HInvPhase(ii) = HInvPhase(ii) - Math.Sign(HInvPhase(FLbin)) * (k + 1) * 2 * Math.PI
            Next
        End If

        Dim KneePointBin As Integer = FLbin - LF_MinF

        ' Below FLbin the phase becomes a straight line from 0 at DC to the value at FLbin, which
        ' is a pure delay, with mirrored bins negated.
        For ii As Integer = 1 To FLbin
            HInvPhase(ii) = ii / FLbin * HInvPhase(FLbin)
            HInvPhase(FFT_SIZE - ii) = -HInvPhase(ii)
        Next

        ' Below LF_MinF the inverse applies no gain change.
        For ii As Integer = 1 To LF_MinF
            HInvMagn(ii) = 1
            HInvMagn(FFT_SIZE - ii) = 1
        Next

        ' Linear crossfade from unit gain to the inverse magnitude. With LF_MinF 18 and FLbin 25
        ' the weight (ii - 18) / 7 reaches 1 at bin 25, so the inverse value is kept there.
        For ii As Integer = LF_MinF + 1 To FLbin
            HInvMagn(ii) = 1.0 - (ii - LF_MinF) / KneePointBin + ((ii - LF_MinF) / KneePointBin) * HInvMagn(ii)
            HInvMagn(FFT_SIZE - ii) = HInvMagn(ii)
        Next

        ' DC is forced to unity gain with zero phase.
        HInvMagn(0) = 1.0
        HInvPhase(0) = 0.0

        ReDim _TempCpxBuf(FFT_SIZE - 1)

        For ii As Integer = 0 To 4095
            ' Stored for InvFilterUpdate, which reapplies the target curve on each update without
            ' recomputing the inverse.
            _TempCpxBuf(ii) = New Complex.ComplexDouble(HInvMagn(ii) * Math.Cos(HInvPhase(ii)), HInvMagn(ii) * Math.Sin(HInvPhase(ii)))
        Next

        _PlotTime = New Double(_FLen - 1) {}
        For nn As Integer = 0 To _FLen - 1
            ' Tap times in milliseconds.
            _PlotTime(nn) = nn * 1000 / Fs
        Next

        _IRxFIR_PlotTime = New Double(FFT_SIZE - 1) {}
        For ii As Integer = 0 To 4095
            ' Milliseconds relative to index 2048, the centred time zero of _IRxFIR.
            _IRxFIR_PlotTime(ii) = (ii - 2048.0) * 1000.0 / Fs
        Next

        _PlotMagnFreq = New Double(2048) {}
        For ii As Integer = 0 To 2048
            ' Frequency in Hz of bins 0 to 2048.
            _PlotMagnFreq(ii) = ii * FreqStep
        Next

        _PlotGroupDelayFreq = New Double(2047) {}

        For ii As Integer = 0 To 2047
            ' Each group delay value comes from the difference of bins i and i+1, so it is plotted
            ' at the upper bin's frequency.
            _PlotGroupDelayFreq(ii) = (ii + 1) * FreqStep
        Next

        Return InvFilterUpdate()


    End Function

    '######################################################
    '#################### Private Methods  ################
    '######################################################

    Private Function InvFilterUpdate() As Integer

        ' Applies the target curve to _TempCpxBuf, takes it back to time, cuts _FLen taps and
        ' limits their peak. Then fills the magnitude and group delay of the filter and of the
        ' filtered IR. Returns 1 if taps were scaled down, else 0.
        Dim Clipping As Integer = 0

        ' Create the TargetCurve complex array
        Dim TargetResComplex() As Complex.ComplexDouble
        ReDim TargetResComplex(FFT_SIZE - 1)

        If _Mode = 0 Then
            For i As Integer = 0 To 2048
                ' A real gain per bin changes the magnitude only. Bins above 2048 read the curve
                ' at the mirrored index 4096 - i so the spectrum stays conjugate-symmetric and the
                ' inverse FFT real.
                TargetResComplex(i) = New Complex.ComplexDouble(_TempCpxBuf(i).R * _TargetCurve.EqResMagnLinear(i), _TempCpxBuf(i).I * _TargetCurve.EqResMagnLinear(i))
            Next

            For i As Integer = 2049 To 4095
                TargetResComplex(i) = New Complex.ComplexDouble(_TempCpxBuf(i).R * _TargetCurve.EqResMagnLinear(FFT_SIZE - i), _TempCpxBuf(i).I * _TargetCurve.EqResMagnLinear(FFT_SIZE - i))
            Next

        Else
            ' In phase-only mode the target curve is not applied.
            For i As Integer = 0 To 2048
                TargetResComplex(i) = _TempCpxBuf(i)
            Next

            For i As Integer = 2049 To 4095
                TargetResComplex(i) = _TempCpxBuf(i)
            Next
        End If


        ' Create the FIR complex array 
        Dim TargetResCpxBuf() As Complex.ComplexDouble
        Dim TargetIR() As Double

        ' Only the real part is kept; FFTShift moves time zero to index 2048.
        TargetResCpxBuf = FFT.FFT_Radix2(True, TargetResComplex, FFT_SIZE)

        ReDim TargetIR(FFT_SIZE - 1)

        For ii As Integer = 0 To 4095
            TargetIR(ii) = TargetResCpxBuf(ii).R
        Next

        TargetIR = Utils.FFTShift(TargetIR)

        ' Estimate the latency value in order to fit in the buffer
        Dim PreRinging As Double = 1000 * _FLen / (2 * _Fs)
        Dim RealPreRinging As Double = PreRinging - _Latency
        Dim NumberOfZeros As Integer = CInt(Math.Round(RealPreRinging * _Fs / 1000.0))

        ' Here, noe trunk and make  a manual min-phase 
        ' with a linear ramp

        Dim max As Double = 0.0

        ReDim _FilterCoeff(0 To _FLen - 1)

        For ii As Integer = 0 To _FLen - 1 ' -1 to start from 0
            _FilterCoeff(ii) = TargetIR(CInt((FFT_SIZE - _FLen) / 2 + NumberOfZeros + ii - 1))
            If Math.Abs(_FilterCoeff(ii)) > max Then
                max = Math.Abs(_FilterCoeff(ii))
            End If
        Next

        ' Anticlipping function
        If max > 4.0 Then

            ' Scales all taps proportionally so the largest magnitude is exactly 4.0.
            For ii As Integer = 0 To _FLen - 1
                _FilterCoeff(ii) = 4.0 * _FilterCoeff(ii) / max
            Next

            Clipping = 1

        End If


        ' Init FilterMagn 
        Dim FilterResCpxBuf() As Complex.ComplexDouble
        FilterResCpxBuf = FFT.FFT_Radix2(False, _FilterCoeff, FFT_SIZE)

        ReDim _FilterMagn(2048)

        For i As Integer = 0 To 2048
            ' Power in dB; the 1e-20 floor keeps the logarithm finite for zero bins (−200 dB).
            _FilterMagn(i) = 10.0 * Math.Log10(Math.Pow(FilterResCpxBuf(i).R, 2) + Math.Pow(FilterResCpxBuf(i).I, 2) + 1.0E-20)
        Next

        ' Init FilterGroupDelay 
        Dim FilterPhase() As Double = Utils.Unwrap(Utils.Angle(FilterResCpxBuf))

        ReDim _FilterGroupDelay(2047)

        For i As Integer = 0 To 2047
            ' Group delay in ms as minus the phase slope per bin. A pure delay of d samples has
            ' slope −2πd / 4096, which gives d * 1000 / Fs.
            _FilterGroupDelay(i) = -FFT_SIZE * 1000.0 / (2 * Math.PI * _Fs) * (FilterPhase(i + 1) - FilterPhase(i))
        Next

        '=====================================================================================
        ' IRxFIR 
        '=====================================================================================

        _IRxFIR = FFT_Filt(_FilterCoeff, _TempIR)
        ' The filtered IR is shifted so time zero moves to index 0, matching how the IR spectrum
        ' was formed in InvFilterGen.
        Dim IRSpec() As Complex.ComplexDouble
        IRSpec = FFT.FFT_Radix2(False, Utils.FFTShift(_IRxFIR), FFT_SIZE)

        ' Init _IRxFIR_Magn[] 
        ReDim _IRxFIR_Magn(2048)

        For i As Integer = 0 To 2048
            _IRxFIR_Magn(i) = 10.0 * Math.Log10(Math.Pow(IRSpec(i).R, 2) + Math.Pow(IRSpec(i).I, 2) + 1.0E-20)
        Next

        ' Init _IRxFIR_GroupDelay[]
        Dim IRxFIRPhase() As Double
        IRxFIRPhase = Utils.Unwrap(Utils.Angle(IRSpec))

        ReDim _IRxFIR_GroupDelay(2047)

        For i As Integer = 0 To 2047
            _IRxFIR_GroupDelay(i) = -FFT_SIZE * 1000.0 / (2 * Math.PI * _Fs) * (IRxFIRPhase(i + 1) - IRxFIRPhase(i))
        Next

        Return Clipping

    End Function

    ''' <summary>
    ''' Linear convolution through an FFT at least as long as the full result, so there is no
    ''' wrap-around; for 640 and 4096 samples that is 4735, giving 8192 points. Only the first
    ''' x.Length samples are returned, which keeps the output aligned with x and drops the tail.
    ''' </summary>
    Private Function FFT_Filt(ByVal Filter() As Double, ByVal x() As Double) As Double()
        Dim pow As Integer = Utils.NextPowerOfTwo(Filter.Length + x.Length - 1)
        Dim NFFT As Integer = CInt(Math.Pow(2.0, pow))

        Dim FilterSpec() As Complex.ComplexDouble = FFT.FFT_Radix2(False, Filter, NFFT)
        Dim Spectrum() As Complex.ComplexDouble = FFT.FFT_Radix2(False, x, NFFT)

        Dim SpectCpx() As Complex.ComplexDouble
        ReDim SpectCpx(NFFT - 1)

        For ii As Integer = 0 To NFFT - 1
            SpectCpx(ii) = FilterSpec(ii) * Spectrum(ii)
        Next

        Dim tmpCpxBuf() As Complex.ComplexDouble = FFT.FFT_Radix2(True, SpectCpx, NFFT)

        Dim out() As Double

        ReDim out(x.Length - 1)

        For ii As Integer = 0 To x.Length - 1
            out(ii) = tmpCpxBuf(ii).R
        Next

        Return out

    End Function

End Class
