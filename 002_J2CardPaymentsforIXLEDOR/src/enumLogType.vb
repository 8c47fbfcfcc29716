''' <summary>
''' Ranks log entries by severity; Error uses 9, the same value as the authorisation Error.
''' </summary>
Public Enum enumLogType
    Message = 1
    Warning = 2
    [Error] = 9
End Enum
