''' <summary>
''' The interface through which COM clients reach IFIR.
''' </summary>
Public Interface _IFIR

    ''' <summary>
    ''' The tests pass 4 target-curve filters and FLen 640, and expect FilterCoeff to hold 640
    ''' values. With any other Seed they expect InvFilterGen to return 0 and FilterCoeff to stay
    ''' Nothing.
    ''' </summary>
    Function Init(ByVal Seed As Integer, ByVal TargetCurveFilterNum As Integer, ByVal FLen As Integer) As Integer

    ReadOnly Property FilterCoeff() As Double()
    ReadOnly Property FilterMagn() As Double()
    ReadOnly Property FilterGroupDelay() As Double()
    ReadOnly Property IRxFIR() As Double()
    ''' <summary>
    ''' The tests expect 2049 dB values here, one per bin up to half of 4096 points.
    ''' </summary>
    ReadOnly Property IRxFIR_Magn() As Double()
    ReadOnly Property IRxFIR_GroupDelay() As Double()
    ReadOnly Property IRxFIR_PlotTime() As Double()
    ReadOnly Property PlotTime() As Double()
    ReadOnly Property PlotMagnFreq() As Double()
    ReadOnly Property PlotGroupDelayFreq() As Double()
    ReadOnly Property TargetCurve_Magn() As Double()

    ''' <summary>
    ''' The tests expect these to return 0 on success, and -1 for an index outside the filters or a
    ''' Type other than 0..2.
    ''' </summary>
    Function TargetCurve_PF_Init(ByVal Index As Integer, ByVal Type As Integer, ByVal Gain As Double, ByVal Freq As Double, ByVal Q As Double) As Integer
    Function TargetCurve_PF_Update(ByVal Index As Integer, ByVal Type As Integer, ByVal Gain As Double, ByVal Freq As Double, ByVal Q As Double) As Integer
    Function TargetCurve_PF_UpdateType(ByVal Index As Integer, ByVal Type As Integer) As Integer
    Function TargetCurve_PF_UpdateGain(ByVal Index As Integer, ByVal Gain As Double) As Integer
    Function TargetCurve_PF_UpdateFreq(ByVal Index As Integer, ByVal Freq As Double) As Integer
    Function TargetCurve_PF_UpdateQ(ByVal Index As Integer, ByVal Q As Double) As Integer
    Function TargetCurve_UpdateSmoothing(ByVal SmoothingType As Integer) As Integer

    ''' <summary>
    ''' The tests use 1 for a phase-only correction, and expect the value to stay 0 on an object
    ''' that was not initialised.
    ''' </summary>
    Property Mode() As Integer

    Function SmoothInvFilterGen(ByRef IR() As Double, ByVal Fs As Integer, ByVal Accuracy As Integer, ByVal UpperFreq As Integer, ByVal Latency As Double, ByVal SmoothType As Integer, ByVal SmoothWidth As Integer, ByVal SmoothThr As Double) As Integer
    ''' <summary>
    ''' The tests expect 1 when the filter had to be scaled down against clipping, and 0 otherwise.
    ''' </summary>
    Function InvFilterGen(ByRef IR() As Double, ByVal Fs As Integer, ByVal Accuracy As Integer, ByVal UpperFreq As Integer, ByVal Latency As Double) As Integer

End Interface
