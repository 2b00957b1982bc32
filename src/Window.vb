Public Module Window

    ''' <summary>
    ''' 0.5*(1 - cos(2*pi*n/(N-1))) for n = 0..N-1: starts and ends at 0.
    ''' </summary>
    Public Function HanningWin(ByVal N As Integer) As Double()
        Dim w(N - 1) As Double
        For nn As Integer = 0 To N - 1
            w(nn) = 0.5 * (1.0 - Math.Cos(2.0 * Math.PI * nn / (N - 1)))
        Next
        Return w
    End Function

    ''' <summary>
    ''' Tapered cosine: a half-cosine rise over the first R/2 of the length, 1 in the middle and
    ''' the mirrored fall over the last R/2.
    ''' </summary>
    Public Function TukeyWin(ByVal N As Integer, ByVal R As Double) As Double()
        Dim w(N - 1) As Double
        For nn As Integer = 0 To N - 1
            Dim x As Double = nn / (N - 1)
            If x < R / 2 Then
                w(nn) = 0.5 * (1.0 + Math.Cos(2.0 * Math.PI / R * (x - R / 2)))
            ElseIf x > 1 - R / 2 Then
                w(nn) = 0.5 * (1.0 + Math.Cos(2.0 * Math.PI / R * (x - 1 + R / 2)))
            Else
                w(nn) = 1.0
            End If
        Next
        Return w
    End Function

End Module
