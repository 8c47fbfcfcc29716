''' <summary>
''' The protocol logs through these injected delegates, so the event log writer can be replaced
''' without changing the protocol code.
''' </summary>
Public Interface ILogToEventViewer

    ''' <summary>Name of the source that will be used while logging to the Event Viewer.</summary>
    Property EventViewerSource As String

    ''' <summary>Expected to call for example 'j2.J2Logs.WriteErrorToEventLog(ex,1)'</summary>
    Property LogErrorToEventViewer As Action(Of Exception)

    ''' <summary>Expected to call for example 'j2.J2Logs.WriteInfoToEventLog(strMessage,1)'</summary>
    Property LogInfoToEventViewer As Action(Of String)

    ''' <summary>Expected to call for example 'j2.J2Logs.WriteWarningToEventLog(strMessage,1)'</summary>
    Property LogWarningToEventViewer As Action(Of String)

End Interface
