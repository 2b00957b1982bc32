''' <summary>
''' Computes forward and inverse discrete Fourier transforms of power-of-two length. Both overloads
''' copy their input into a fresh complex array of N points, truncating or zero-padding it.
''' Transform then reorders that array into bit-reversed order and runs butterfly passes of doubling
''' length on it in place. The inverse flips the exponent sign and scales by 1/N at the end.
''' </summary>
Public Module FFT

    ''' <summary>
    ''' N-point transform of x, zero-padded to N (a power of two). The inverse uses the positive
    ''' exponent and divides by N, so it undoes the forward transform.
    ''' </summary>
    Public Function FFT_Radix2(ByVal Inverse As Boolean, ByVal x() As Double, ByVal N As Integer) As Complex.ComplexDouble()
        Dim Cpx(N - 1) As Complex.ComplexDouble
        ' Input longer than N is cut; for example, 1001 values into 4096 points leaves the rest
        ' zero.
        For ii As Integer = 0 To Math.Min(x.Length, N) - 1
            Cpx(ii) = New Complex.ComplexDouble(x(ii), 0.0)
        Next
        Return Transform(Inverse, Cpx)
    End Function

    Public Function FFT_Radix2(ByVal Inverse As Boolean, ByVal x() As Complex.ComplexDouble, ByVal N As Integer) As Complex.ComplexDouble()
        Dim Cpx(N - 1) As Complex.ComplexDouble
        Array.Copy(x, Cpx, Math.Min(x.Length, N))
        Return Transform(Inverse, Cpx)
    End Function

    ' In-place iterative Cooley-Tukey on a copy the caller no longer shares.
    Private Function Transform(ByVal Inverse As Boolean, ByVal X() As Complex.ComplexDouble) As Complex.ComplexDouble()
        ' N must be a power of two for the permutation and the passes to reach every index.
        Dim N As Integer = X.Length

        ' Bit-reversal permutation
        Dim j As Integer = 0
        ' j counts in bit-reversed order by adding 1 at the top bit and carrying downward. For N =
        ' 8, ii 1, 2, 3 give j 4, 2, 6.
        For ii As Integer = 1 To N - 1
            Dim bit As Integer = N >> 1
            While (j And bit) <> 0
                j = j Xor bit
                bit >>= 1
            End While
            j = j Or bit
            ' Swapping only when ii < j exchanges each pair once instead of twice.
            If ii < j Then
                Dim tmp As Complex.ComplexDouble = X(ii)
                X(ii) = X(j)
                X(j) = tmp
            End If
        Next

        Dim Sign As Double = If(Inverse, 1.0, -1.0)
        Dim Len As Integer = 2
        While Len <= N
            ' This is the twiddle step for this pass: -2π/Len forward and +2π/Len inverse.
            Dim Ang As Double = Sign * 2.0 * Math.PI / Len
            For kk As Integer = 0 To Len \ 2 - 1
                Dim W As New Complex.ComplexDouble(Math.Cos(Ang * kk), Math.Sin(Ang * kk))
                For start As Integer = 0 To N - 1 Step Len
                    Dim a As Complex.ComplexDouble = X(start + kk)
                    Dim b As Complex.ComplexDouble = X(start + kk + Len \ 2) * W
                    X(start + kk) = New Complex.ComplexDouble(a.R + b.R, a.I + b.I)
                    X(start + kk + Len \ 2) = New Complex.ComplexDouble(a.R - b.R, a.I - b.I)
                Next
            Next
            Len <<= 1
        End While

        If Inverse Then
            For ii As Integer = 0 To N - 1
                X(ii) = New Complex.ComplexDouble(X(ii).R / N, X(ii).I / N)
            Next
        End If

        ' Returns the same array it was given, which is the fresh copy made by FFT_Radix2.
        Return X
    End Function

End Module
