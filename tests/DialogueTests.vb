''' <summary>
''' Each test starts ClickWhenShown before calling the dialogue function, because the dialogue
''' blocks the test thread until a button is pressed; the background task polls for the visible
''' form, records its caption, labels, buttons and icon, and clicks the named button. oSeen.Result
''' is read only after the dialogue call has returned, by which time that click has happened. Each
''' test checks both the DialogResult returned and what was recorded. The timeout test starts no
''' clicker, so nothing answers and only the timeout ends the dialogue.
''' </summary>
Public Class DialogueTests

    <Fact>
    Public Sub YesNo_ShowsTextAndQuestionIcon_AnswersTheButtonClicked()
        Dim oSeen = ClickWhenShown("No")
        Assert.Equal(DialogResult.No, YesNo("Continue?", "Heading", "Caption"))
        Assert.Equal("Caption", oSeen.Result.Caption)
        ' Labels are listed in control order, so the heading label comes before the message text.
        Assert.Equal({"Heading", "Continue?"}, oSeen.Result.Texts)
        Assert.Equal({"Yes", "No"}, oSeen.Result.Buttons)
        Assert.True(oSeen.Result.HasIcon)
        ' The dialogue's form is disposed by the time the call returns.
        Assert.True(oSeen.Result.Form.IsDisposed)
    End Sub

    <Fact>
    Public Sub YesNoCancel_OffersCancel()
        Dim oSeen = ClickWhenShown("Cancel")
        Assert.Equal(DialogResult.Cancel, YesNoCancel("Save?"))
        Assert.Equal({"Yes", "No", "Cancel"}, oSeen.Result.Buttons)
    End Sub

    <Fact>
    Public Sub NotYet_SaysSorryWithOK()
        Dim oSeen = ClickWhenShown("OK")
        Assert.Equal(DialogResult.OK, NotYet())
        Assert.Equal({"Sorry", "Not Yet Implemented"}, oSeen.Result.Texts)
        Assert.Equal({"OK"}, oSeen.Result.Buttons)
    End Sub

    <Fact>
    Public Sub ExceptionEMail_CustomTextReplacesTheFlagButtons()
        Dim oSeen = ClickWhenShown("Explain the Error")
        ' Ignore is not among the flags, yet its custom text gives a button that answers Ignore.
        Assert.Equal(DialogResult.Ignore, ExceptionEMail("It failed"))
        Assert.Equal({"Preview", "Explain the Error", "Do Not Send", "Send EMail"}, oSeen.Result.Buttons)
    End Sub

    <Fact>
    Public Sub WarningMsg_IsOKOnlyWithItsIcon()
        Dim oSeen = ClickWhenShown("OK")
        Assert.Equal(DialogResult.OK, WarningMsg("Careful"))
        Assert.Equal({"OK"}, oSeen.Result.Buttons)
        Assert.True(oSeen.Result.HasIcon)
    End Sub

    <Fact>
    Public Sub ErrorMsg_UsesTheSystemMessageBox()
        Dim oSeen = ClickWhenShown("OK")
        Assert.Equal(DialogResult.OK, ErrorMsg("Broken", "Heading"))
        Assert.Equal({"OK"}, oSeen.Result.Buttons)
    End Sub

    <Fact>
    Public Sub GenDialogue_TimesOutWithNone()
        Dim oMessage As New myDialogueMessage With {.MessageText = "Wait"}
        Dim oStarted = Date.Now
        ' No clicker is started, so DialogResult.None can come only from the timeout passed as the
        ' third argument.
        Assert.Equal(DialogResult.None, GenDialogue(oMessage, Nothing, 300))
        ' The 250 to 5000 ms range accepts a wait of about 300 ms with slack for scheduling, and
        ' fails a dialogue that never closes.
        Assert.InRange((Date.Now - oStarted).TotalMilliseconds, 250, 5000)
    End Sub

    <Fact>
    Public Sub GenDialogue_NoIconWithNoneAndExtraControls()
        Dim oMessage As New myDialogueMessage With {.MessageText = "Look", .Icon = DialogueIcon.None}
        ' A caller-supplied control must appear among the dialogue's labels, which the Contains
        ' check below looks for.
        oMessage.MessageObjects.Add(New Label With {.Text = "Extra"})
        Dim oSeen = ClickWhenShown("OK")
        Assert.Equal(DialogResult.OK, oMessage.GetDialogueAnswer())
        Assert.False(oSeen.Result.HasIcon)
        Assert.Contains("Extra", oSeen.Result.Texts)
        ' The caller's own controls outlive the dialogue.
        Assert.False(CType(oMessage.MessageObjects(0), Label).IsDisposed)
    End Sub

    <Fact>
    Public Sub ProgressMessage_OffersOnlyCancel()
        Dim oSeen = ClickWhenShown("Cancel")
        ' The progress message is answered through the same GetDialogueAnswer path as
        ' myDialogueMessage.
        Assert.Equal(DialogResult.Cancel, New myProgressMessage With {.MessageText = "Working"}.GetDialogueAnswer())
        Assert.Equal({"Cancel"}, oSeen.Result.Buttons)
    End Sub

End Class
