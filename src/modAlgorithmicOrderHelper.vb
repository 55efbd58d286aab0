Namespace Global.CQGAlgorithmicOrderBuilder
Public Module modAlgorithmicOrderHelper
    Public Const GetAlgorithmicOrderNumberFormat As String = "\_000"
End Module
End Namespace
