Imports NAudio.Wave

''' <summary>
''' The ASIO drivers installed on this machine.
''' </summary>
Public Class IASIO

    Public Function GetAvailableAsioDrivers() As String()
        Return AsioOut.GetDriverNames()
    End Function

End Class
