''' <summary>
''' The target curve: parametric second-order filters (0 peaking, 1 low shelf, 2 high shelf)
''' whose combined magnitude the correction aims at.
''' </summary>
Public Class EQFIR

    ''' <summary>
    ''' One section of the target curve. Gain is in dB, Freq in Hz and Type is 0, 1 or 2; any other
    ''' Type falls to the peaking case in Coefficients.
    ''' </summary>
    Private Structure ParamFilter
        Public Type As Integer
        Public Gain As Double
        Public Freq As Double
        Public Q As Double
    End Structure

    ''' <summary>
    ''' Stays 0 unless Init got the one accepted seed. Compute returns at once while it is 0, so
    ''' setters and filter edits before that only store values.
    ''' </summary>
    Private _Seed As Integer = 0
    ''' <summary>
    ''' Starts empty, so PF_Update refuses every index until Init sizes it.
    ''' </summary>
    Private _Filters() As ParamFilter = New ParamFilter() {}
    Private _SamplingRate As Integer
    Private _NrTaps As Integer
    ''' <summary>
    ''' Init leaves this at 0. Set it before any edit that runs Compute; it is the FFT size, and
    ''' FFT_Radix2 needs a power of two.
    ''' </summary>
    Private _NrFreqPoints As Integer
    Private _SmoothingType As Integer
    Private _TargetResMagn() As Double
    Private _EqResMagnLinear() As Double

    ''' <summary>
    ''' Only this one Seed sets the curve up, with NrFilters flat filters. Returns 0 either way.
    ''' </summary>
    Public Function Init(ByVal Seed As Integer, ByVal SamplingRate As Integer, ByVal NrTaps As Integer, ByVal SmoothingType As Integer, ByVal NrFilters As Integer) As Integer
        ' For any other seed, nothing is stored and _Seed stays 0, which leaves the object inert.
        If Seed <> 1543440128 Then
            Return 0
        End If

        _Seed = Seed
        _SamplingRate = SamplingRate
        _NrTaps = NrTaps
        _SmoothingType = SmoothingType
        ' NrFilters 0 gives an empty array, so the curve is flat and every PF_ call returns -1.
        ReDim _Filters(NrFilters - 1)
        For ii As Integer = 0 To NrFilters - 1
            ' Gain stays 0, so A = 1 in Coefficients. The peaking numerator then equals the
            ' denominator, and each filter adds exactly 0 dB.
            _Filters(ii).Freq = 1000.0
            _Filters(ii).Q = 1.0
        Next

        ' Init does not run Compute, so both curves stay Nothing until a setter or a filter edit
        ' runs it.
        Return 0
    End Function

    Public Property SamplingRate() As Integer
        Get
            Return _SamplingRate
        End Get
        Set(ByVal value As Integer)
            ' Each setter stores its value and then rebuilds, so changing several settings runs
            ' Compute once per change.
            _SamplingRate = value
            Compute()
        End Set
    End Property

    Public Property NrTaps() As Integer
        Get
            Return _NrTaps
        End Get
        Set(ByVal value As Integer)
            _NrTaps = value
            Compute()
        End Set
    End Property

    Public Property NrFreqPoints() As Integer
        Get
            Return _NrFreqPoints
        End Get
        Set(ByVal value As Integer)
            _NrFreqPoints = value
            Compute()
        End Set
    End Property

    Public Property SmoothingType() As Integer
        Get
            Return _SmoothingType
        End Get
        Set(ByVal value As Integer)
            _SmoothingType = value
            Compute()
        End Set
    End Property

    ''' <summary>
    ''' dB magnitude of all filters together at bins 0..NrFreqPoints/2.
    ''' </summary>
    Public ReadOnly Property TargetResMagn() As Double()
        Get
            Return _TargetResMagn
        End Get
    End Property

    ''' <summary>
    ''' Linear magnitude at bins 0..NrFreqPoints/2 of the curve as a FIR of NrTaps taps
    ''' realises it.
    ''' </summary>
    Public ReadOnly Property EqResMagnLinear() As Double()
        Get
            Return _EqResMagnLinear
        End Get
    End Property

    Public Function PF_Init(ByVal Index As Integer, ByVal Type As Integer, ByVal Gain As Double, ByVal Freq As Double, ByVal Q As Double) As Integer
        Return PF_Update(Index, Type, Gain, Freq, Q)
    End Function

    ''' <summary>
    ''' Returns 0, or -1 with nothing changed when Index or Type is out of range.
    ''' </summary>
    Public Function PF_Update(ByVal Index As Integer, ByVal Type As Integer, ByVal Gain As Double, ByVal Freq As Double, ByVal Q As Double) As Integer
        ' Both indices and Type are checked before any field is written, so a refused call leaves
        ' the curves unchanged.
        If Index < 0 Or Index >= _Filters.Length Or Type < 0 Or Type > 2 Then
            Return -1
        End If
        _Filters(Index).Type = Type
        _Filters(Index).Gain = Gain
        _Filters(Index).Freq = Freq
        _Filters(Index).Q = Q
        Compute()
        Return 0
    End Function

    Public Function PF_UpdateType(ByVal Index As Integer, ByVal Type As Integer) As Integer
        ' The helpers check Index here because they read _Filters(Index) before PF_Update can
        ' check it. Type is still checked by PF_Update.
        If Index < 0 Or Index >= _Filters.Length Then
            Return -1
        End If
        Return PF_Update(Index, Type, _Filters(Index).Gain, _Filters(Index).Freq, _Filters(Index).Q)
    End Function

    Public Function PF_UpdateGain(ByVal Index As Integer, ByVal Gain As Double) As Integer
        If Index < 0 Or Index >= _Filters.Length Then
            Return -1
        End If
        Return PF_Update(Index, _Filters(Index).Type, Gain, _Filters(Index).Freq, _Filters(Index).Q)
    End Function

    Public Function PF_UpdateFreq(ByVal Index As Integer, ByVal Freq As Double) As Integer
        If Index < 0 Or Index >= _Filters.Length Then
            Return -1
        End If
        Return PF_Update(Index, _Filters(Index).Type, _Filters(Index).Gain, Freq, _Filters(Index).Q)
    End Function

    Public Function PF_UpdateQ(ByVal Index As Integer, ByVal Q As Double) As Integer
        If Index < 0 Or Index >= _Filters.Length Then
            Return -1
        End If
        Return PF_Update(Index, _Filters(Index).Type, _Filters(Index).Gain, _Filters(Index).Freq, Q)
    End Function

    ' Rebuilds both curves from the filters and the current settings.
    Private Sub Compute()
        If _Seed = 0 Then
            Exit Sub
        End If

        ' With 4096 points, NHalf is 2048, so each curve holds bins 0..2048, which is 2049 values.
        Dim NHalf As Integer = _NrFreqPoints \ 2
        ' ReDim zeroes the array, so the += below sums each filter's dB. This multiplies their
        ' linear magnitudes.
        ReDim _TargetResMagn(NHalf)
        For Each F As ParamFilter In _Filters
            Dim c() As Double = Coefficients(F)
            For kk As Integer = 0 To NHalf
                ' Gives bin kk in radians per sample. For example, bin 85 of 4096 at 48000 Hz is
                ' 85 × 11.72 ≈ 996 Hz.
                Dim w As Double = 2.0 * Math.PI * kk / _NrFreqPoints
                ' This evaluates b0 + b1·e^-jw + b2·e^-2jw, using e^-jw = cos w - j sin w. The
                ' denominator below is evaluated the same way with the a coefficients.
                Dim NumR As Double = c(0) + c(1) * Math.Cos(w) + c(2) * Math.Cos(2 * w)
                Dim NumI As Double = -c(1) * Math.Sin(w) - c(2) * Math.Sin(2 * w)
                Dim DenR As Double = c(3) + c(4) * Math.Cos(w) + c(5) * Math.Cos(2 * w)
                Dim DenI As Double = -c(4) * Math.Sin(w) - c(5) * Math.Sin(2 * w)
                ' 10·log10 of |N|²/|D|² equals 20·log10 |H|, so no square root is needed.
                _TargetResMagn(kk) += 10.0 * Math.Log10((NumR * NumR + NumI * NumI) / (DenR * DenR + DenI * DenI))
            Next
        Next

        ' Zero-phase impulse response of the curve, time zero at index 0.
        Dim Spec(_NrFreqPoints - 1) As Complex.ComplexDouble
        For kk As Integer = 0 To NHalf
            Spec(kk) = New Complex.ComplexDouble(10.0 ^ (_TargetResMagn(kk) / 20.0), 0.0)
            ' Mirrors each bin to N-kk, which makes the spectrum real and even, so the inverse
            ' transform is real. Bins 0 and NHalf map onto themselves.
            Spec((_NrFreqPoints - kk) Mod _NrFreqPoints) = Spec(kk)
        Next
        Dim h() As Complex.ComplexDouble = FFT.FFT_Radix2(True, Spec, _NrFreqPoints)

        ' Keep NrTaps taps around time zero, weighted by the smoothing window.
        Dim Win() As Double = Nothing
        ' Any nonzero smoothing type selects the Hanning window; 0 keeps a rectangular cut.
        If _SmoothingType <> 0 Then
            Win = Window.HanningWin(_NrTaps)
        End If
        Dim Taps(_NrFreqPoints - 1) As Double
        For nn As Integer = 0 To _NrTaps - 1
            ' Wraps the taps around index 0. With NrTaps 640 and 4096 points, nn 0 goes to index
            ' 3776, nn 320 to 0 and nn 639 to 319. This covers -320..319 samples, with the
            ' window's middle at time zero.
            Dim idx As Integer = (nn - _NrTaps \ 2 + _NrFreqPoints) Mod _NrFreqPoints
            Taps(idx) = h(idx).R * If(Win Is Nothing, 1.0, Win(nn))
        Next

        ' The forward transform of the cut, windowed response shows what a NrTaps-long FIR
        ' actually achieves. Only bins 0..NHalf are kept.
        _EqResMagnLinear = Utils.Magn(FFT.FFT_Radix2(False, Taps, _NrFreqPoints))
        ReDim Preserve _EqResMagnLinear(NHalf)
    End Sub

    ' Second-order audio-EQ sections: b0, b1, b2, a0, a1, a2.
    Private Function Coefficients(ByVal F As ParamFilter) As Double()
        ' A is the square root of the linear gain; for example, Gain 6 dB gives A ≈ 1.413. A
        ' peaking section reaches A², which is Gain dB, at w0.
        Dim A As Double = 10.0 ^ (F.Gain / 40.0)
        Dim w0 As Double = 2.0 * Math.PI * F.Freq / _SamplingRate
        Dim cw As Double = Math.Cos(w0)
        ' A larger Q gives a smaller alpha and a narrower bandwidth.
        Dim alpha As Double = Math.Sin(w0) / (2.0 * F.Q)
        Dim sa As Double = 2.0 * Math.Sqrt(A) * alpha

        Select Case F.Type
            ' The low shelf has A² (Gain dB) at DC and 0 dB at Nyquist; the high shelf below is
            ' the reverse.
            Case 1 ' low shelf
                Return New Double() {A * ((A + 1) - (A - 1) * cw + sa), 2 * A * ((A - 1) - (A + 1) * cw), A * ((A + 1) - (A - 1) * cw - sa),
                                     (A + 1) + (A - 1) * cw + sa, -2 * ((A - 1) + (A + 1) * cw), (A + 1) + (A - 1) * cw - sa}
            Case 2 ' high shelf
                Return New Double() {A * ((A + 1) + (A - 1) * cw + sa), -2 * A * ((A - 1) + (A + 1) * cw), A * ((A + 1) + (A - 1) * cw - sa),
                                     (A + 1) - (A - 1) * cw + sa, 2 * ((A - 1) - (A + 1) * cw), (A + 1) - (A - 1) * cw - sa}
            Case Else ' peaking
                Return New Double() {1 + alpha * A, -2 * cw, 1 - alpha * A, 1 + alpha / A, -2 * cw, 1 - alpha / A}
        End Select
    End Function

End Class
