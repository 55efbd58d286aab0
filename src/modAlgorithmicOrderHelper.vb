Namespace Global.CQGAlgorithmicOrderBuilder
Public Module modAlgorithmicOrderHelper
    Public Function GetAlgorithmicOrderNumberFormat() As String
        ' The backslash makes the underscore literal and 000 zero-pads, so 1 formats as _001.
        Return "\_000"
    End Function
End Module
End Namespace
