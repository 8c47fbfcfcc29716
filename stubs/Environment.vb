' Stand-in for one member of System.Environment, compiled into J2Dialogue (see README).
' Mono answers UserInteractive False on Linux even on an X display, so GenDialogue would show
' nothing. Here a set DISPLAY counts as interactive; elsewhere the framework answers.
Friend Class Environment

    Public Shared ReadOnly Property UserInteractive As Boolean
        Get
            Return Not String.IsNullOrEmpty(System.Environment.GetEnvironmentVariable("DISPLAY")) OrElse System.Environment.UserInteractive
        End Get
    End Property

End Class
