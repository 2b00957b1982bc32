''' <summary>
''' The interface through which COM clients reach IR.
''' </summary>
Public Interface _IR

    Function Import(ByRef IR() As Double, ByVal SamplingRate As Integer) As Integer

End Interface
