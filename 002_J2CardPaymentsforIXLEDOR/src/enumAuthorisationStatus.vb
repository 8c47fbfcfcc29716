''' <summary>
''' Names the stages of a card authorisation, starting from Idle; Error is numbered 9, not 4.
''' </summary>
Public Enum enumAuthorisationStatus
    Idle = 1
    Processing = 2
    Authorised = 3
    [Error] = 9
End Enum
