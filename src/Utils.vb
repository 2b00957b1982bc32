Public Module Utils

    ''' <summary>
    ''' Swaps the two halves, so index N/2 moves to 0.
    ''' </summary>
    Public Function FFTShift(ByVal x() As Double) As Double()
        Dim N As Integer = x.Length
        Dim y(N - 1) As Double
        For ii As Integer = 0 To N - 1
            y(ii) = x((ii + N \ 2) Mod N)
        Next
        Return y
    End Function

    ''' <summary>
    ''' Where neighbouring phases jump by more than pi, adds the multiple of 2*pi that removes
    ''' the jump to that value and all after it.
    ''' </summary>
    Public Function Unwrap(ByVal Phase() As Double) As Double()
        Dim y(Phase.Length - 1) As Double
        Dim Offset As Double = 0.0
        For ii As Integer = 0 To Phase.Length - 1
            If ii > 0 Then
                Dim d As Double = Phase(ii) - Phase(ii - 1)
                If Math.Abs(d) > Math.PI Then
                    Offset -= 2.0 * Math.PI * Math.Round(d / (2.0 * Math.PI))
                End If
            End If
            y(ii) = Phase(ii) + Offset
        Next
        Return y
    End Function

    Public Function Angle(ByVal x() As Complex.ComplexDouble) As Double()
        Dim y(x.Length - 1) As Double
        For ii As Integer = 0 To x.Length - 1
            y(ii) = Math.Atan2(x(ii).I, x(ii).R)
        Next
        Return y
    End Function

    Public Function Magn(ByVal x() As Complex.ComplexDouble) As Double()
        Dim y(x.Length - 1) As Double
        For ii As Integer = 0 To x.Length - 1
            y(ii) = Math.Sqrt(x(ii).R * x(ii).R + x(ii).I * x(ii).I)
        Next
        Return y
    End Function

    ''' <summary>
    ''' The exponent p of the smallest 2^p not below n, e.g. 4735 gives 13.
    ''' </summary>
    Public Function NextPowerOfTwo(ByVal n As Integer) As Integer
        Dim p As Integer = 0
        While (1L << p) < n
            p += 1
        End While
        Return p
    End Function

End Module
