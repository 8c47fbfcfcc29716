' Supplies the default ILogToEventViewer: every property starts preset, and any delegate can be
' swapped after construction to redirect that kind of log entry.
Imports NORVORA

''' <summary>
''' Default logger. Each delegate calls NORVORA.J2Logs.modLog with 0 as the second argument.
''' </summary>
Public Class LogToEventViewer
    Implements ILogToEventViewer

    ''' <summary>
    ''' Only a preset value; none of the delegates below pass it, so changing it alone does not
    ''' change their calls.
    ''' </summary>
    Public Property EventViewerSource As String = "Trust X-Pay" Implements ILogToEventViewer.EventViewerSource

    Public Property LogErrorToEventViewer As Action(Of Exception) = Sub(ex) NORVORA.J2Logs.modLog.WriteErrorToEventLog(ex, 0) Implements ILogToEventViewer.LogErrorToEventViewer

    Public Property LogInfoToEventViewer As Action(Of String) = Sub(msg) NORVORA.J2Logs.modLog.WriteInfoToEventLog(msg, 0) Implements ILogToEventViewer.LogInfoToEventViewer

    Public Property LogWarningToEventViewer As Action(Of String) = Sub(msg) NORVORA.J2Logs.modLog.WriteWarningToEventLog(msg, 0) Implements ILogToEventViewer.LogWarningToEventViewer
End Class
