''' <summary>
''' NotApplicable (99) is returned when no transaction exists. TrustXPay only produces
''' Accepted or NotApplicable.
''' </summary>
Public Enum enumAEVIResponse As Integer
    Accepted = 1
    Rejected = 2
    NotApplicable = 99
End Enum

Public Enum enumAcquireMessageType As Integer
    NotSetYet = 0
    Sent = 1
    Received = 2
End Enum

Public Enum enumGPEMessageType As Integer
    NotSetYet = 0
    Sent = 1
    Received = 2
End Enum

''' <summary>
''' HSBC_GPE returns NotApplicable (99) when no transaction exists; otherwise it returns the
''' message's own value.
''' </summary>
Public Enum enumResponse As Integer
    Accepted = 1
    Rejected = 2
    NotApplicable = 99
End Enum
