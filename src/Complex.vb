''' <summary>
''' Holds a minimal complex type of two Doubles, with only a constructor and multiplication, for the
''' FFT and the spectra built on it.
''' </summary>
Public Module Complex

    Public Structure ComplexDouble
        Public R As Double
        Public I As Double

        Public Sub New(ByVal R As Double, ByVal I As Double)
            Me.R = R
            Me.I = I
        End Sub

        Public Shared Operator *(ByVal a As ComplexDouble, ByVal b As ComplexDouble) As ComplexDouble
            Return New ComplexDouble(a.R * b.R - a.I * b.I, a.R * b.I + a.I * b.R)
        End Operator
    End Structure

End Module
