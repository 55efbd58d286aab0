Namespace Global.CQGAlgorithmicOrderBuilder
Public Module modConstantsAndEnums
    Public Const UENamePrefix As String = "AO"

    ''' <summary>
    ''' ProcessMessage prints the member name as written, e.g. llInfo.
    ''' </summary>
    Public Enum eLogLevel
        llInfo
        llError
    End Enum

    Public Enum eMessageAccessibilityLevel
        malAll
    End Enum
End Module
End Namespace
