''' <summary>
''' Integer-backed codes shared by the payment classes: authorisation states 1–3 plus Error 9, and
''' log kinds 1–4 plus Error 9 and Exception 10.
''' </summary>
Public Module CommonEnumsAndConstants

    Public Enum enumAuthorisationStatus As Integer
        Idle = 1
        Processing = 2
        Authorised = 3
        [Error] = 9
    End Enum

    Public Enum enumLogType As Integer
        Message = 1
        Warning = 2
        Informational = 3
        Success = 4
        [Error] = 9
        Exception = 10
    End Enum

End Module
