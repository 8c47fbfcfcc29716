''' <summary>
''' The window behind GenDialogue: a button for each entry given to AddButtons, and an optional
''' timeout after which it closes itself.
''' </summary>
Public Class Dialogue

    ''' <summary>True when the dialogue closed itself because its time ran out.</summary>
    Public ReadOnly Property TimedOut As Boolean

    ''' <summary>
    ''' Adds a button for each entry, in the dictionary's order, its text from the value. The
    ''' key's flag 2^n gives DialogResult n+1, so OK gives OK and No gives No.
    ''' </summary>
    Public Sub AddButtons(ByVal Buttons As Dictionary(Of DialogueButtons, Object))
        For Each oEntry In Buttons
            Dim oButton As New Button With {.Text = CStr(oEntry.Value),
                                            .AutoSize = True,
                                            .DialogResult = CType(CInt(Math.Log(oEntry.Key, 2)) + 1, DialogResult)}
            pnlButtons.Controls.Add(oButton)
        Next
    End Sub

    Public Sub SetTimeout(ByVal MilliSeconds As Integer)
        tmrTimeout.Interval = MilliSeconds
        tmrTimeout.Enabled = True
    End Sub

    Private Sub tmrTimeout_Tick(sender As Object, e As EventArgs) Handles tmrTimeout.Tick
        tmrTimeout.Enabled = False
        _TimedOut = True
        Close()
    End Sub

End Class
