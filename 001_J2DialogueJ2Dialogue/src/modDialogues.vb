' Builds and shows a custom modal dialogue from a myDialogueMessage, and offers shorthand
' functions for common layouts. Every shorthand except ErrorMsg fills a message object and passes
' it to GenDialogue. GenDialogue moves the call onto the desktop form's thread when needed, fills
' the Dialogue form's labels, icon and buttons, picks an owner window and returns the user's
' answer. The shared oApp field decides both the thread hand-off and the default owner. ErrorMsg
' uses the standard message box instead, so GenDialogue can report its own failures without
' calling itself again.
Imports NORVORA

<CLSCompliant(True)>
Public Module modDialogues

    ''' <summary>
    ''' Application object used for its desktop form; while it is Nothing, GenDialogue never moves
    ''' to another thread and shows dialogues unowned and TopMost.
    ''' </summary>
    Friend oApp As NORVORA.ioApp = Nothing

    ''' <summary>
    ''' Selects one of the icon bitmaps in GetDialogueIcon; None leaves the icon box empty.
    ''' </summary>
    Public Enum DialogueIcon

        None = 0
        Critical = 1
        Info = 2
        Question = 3
        Warning = 4
        Security = 5

    End Enum

    ''' <summary>
    ''' Delegate to support recursive cross thread call to method GenDialogue
    ''' </summary>
    ''' <param name="DialogueMessage">The myDialogueMessage object as parameter to the method</param>
    ''' <returns>Returns the user's answer to a dialogue</returns>
    Public Delegate Function GenDialogueDelegate(ByVal DialogueMessage As myDialogueMessage) As System.Windows.Forms.DialogResult

    ''' <summary>
    ''' Each value is a distinct power of two, so buttons combine with Or; for example Yes Or No is
    ''' 32 + 64 = 96.
    ''' </summary>
    <Flags, CLSCompliant(True)>
    Public Enum DialogueButtons

        None = 0
        OK = 1
        Cancel = 2
        Abort = 4
        Retry = 8
        Ignore = 16
        Yes = 32
        No = 64

    End Enum

    ''' <summary>
    ''' Maps an icon choice to a resource bitmap; None gives Nothing, and any value outside the enum
    ''' falls back to the critical icon.
    ''' </summary>
    Private Function GetDialogueIcon(ByVal enuIcon As DialogueIcon) As Bitmap
        Select Case enuIcon
            Case DialogueIcon.Critical : Return My.Resources.DialogueCritical
            Case DialogueIcon.Info : Return My.Resources.DialogueInfo
            Case DialogueIcon.Question : Return My.Resources.DialogueQuestion
            Case DialogueIcon.Warning : Return My.Resources.DialogueWarning
            Case DialogueIcon.Security : Return My.Resources.DialogueSecurity
            Case DialogueIcon.None : Return Nothing
            Case Else : Return My.Resources.DialogueCritical
        End Select
    End Function

    ''' <summary>
    ''' Shows the dialogue with no explicit parent and no timeout.
    ''' </summary>
    Public Function GenDialogue(ByVal DialogueMessage As myDialogueMessage) As System.Windows.Forms.DialogResult
        Return GenDialogue(DialogueMessage, Nothing)
    End Function

    ''' <summary>
    ''' Returns the button result, or DialogResult.None when the session is not interactive, the
    ''' dialogue timed out or it failed before an answer was set.
    ''' </summary>
    Public Function GenDialogue(ByVal DialogueMessage As myDialogueMessage, ByVal oParentForm As Windows.Forms.Form, Optional ByVal TimeoutMilliSeconds As Decimal? = Nothing) As System.Windows.Forms.DialogResult
        Dim ans As System.Windows.Forms.DialogResult = System.Windows.Forms.DialogResult.None
        ' A service or other non-interactive process cannot show a form, so it leaves at once with
        ' the default None.
        If Environment.UserInteractive = False Then

            Exit Function

        ElseIf (oApp IsNot Nothing AndAlso oApp.AppDesktop IsNot Nothing) _
               AndAlso oApp.AppDesktop.InvokeRequired = True Then

            ' The delegate binds to the one-argument overload, so the call runs again on the
            ' desktop's UI thread and reaches the Else branch there with no parent form.
            Dim del As New GenDialogueDelegate(AddressOf GenDialogue)
            ' Invoke returns the answer boxed as Object, so it is unboxed through Integer before
            ' it is cast back to DialogResult.
            ans = CType(CInt(oApp.AppDesktop.Invoke(del, New Object() {DialogueMessage})), System.Windows.Forms.DialogResult)

        Else

            Try

                Using oDialogue As New Dialogue

                    If TimeoutMilliSeconds.HasValue Then
                        ' Zero or negative timeouts are ignored and the dialogue waits for the
                        ' user; a value too large for Integer throws in CInt and is handled by the
                        ' general Catch.
                        If TimeoutMilliSeconds > 0 Then oDialogue.SetTimeout(CInt(TimeoutMilliSeconds.Value))
                    End If

                    ' Only Nothing falls back to the assembly name; an empty string gives an empty
                    ' caption.
                    oDialogue.Text = If(DialogueMessage.WindowHeader Is Nothing,
                                        My.Application.Info.AssemblyName,
                                        DialogueMessage.WindowHeader)

                    ' An empty heading hides its label instead of leaving a blank line.
                    If DialogueMessage.HeadingText.IsNullOrEmpty Then
                        oDialogue.lblDialogue0.Visible = False
                    Else
                        oDialogue.lblDialogue0.Text = DialogueMessage.HeadingText
                        oDialogue.lblDialogue0.Font = DialogueMessage.HeadingFont
                        oDialogue.lblDialogue0.ForeColor = DialogueMessage.HeadingColour
                    End If

                    ' The message label follows the same rule as the heading.
                    If DialogueMessage.MessageText.IsNullOrEmpty Then
                        oDialogue.lblDialogue1.Visible = False
                    Else
                        oDialogue.lblDialogue1.Text = DialogueMessage.MessageText
                        oDialogue.lblDialogue1.Font = DialogueMessage.MessageFont
                        oDialogue.lblDialogue1.ForeColor = DialogueMessage.MessageColour
                    End If

                    ' Each extra object is cast to Control; anything else throws
                    ' InvalidCastException and ends in the general Catch.
                    For Each oMsgObject In DialogueMessage.MessageObjects

                        oDialogue.FlowLayoutPanel1.Controls.Add(CType(oMsgObject, System.Windows.Forms.Control))

                    Next

                    oDialogue.icoDialogue.Image = GetDialogueIcon(DialogueMessage.Icon)

                    ' A message with no buttons and no captions would leave the user no way to
                    ' answer, so OK is forced; this change stays on the caller's object.
                    If DialogueMessage.Buttons = 0 AndAlso
                        DialogueMessage.ButtonsCustomText.Count = 0 Then

                        DialogueMessage.Buttons = DialogueButtons.OK

                    End If

                    ' Custom captions take priority: once the dictionary has entries, the Buttons
                    ' flags are not checked here and the dictionary alone is passed to AddButtons.
                    If DialogueMessage.ButtonsCustomText.Count = 0 Then

                        ' Each flag set in Buttons gets its default caption. For YesNoCancel,
                        ' Buttons is 2 + 32 + 64 = 98, giving Yes, No and Cancel entries. They are
                        ' added to the caller's dictionary, so showing the same message again
                        ' skips this block.
                        If Binary.FlagTest(CInt(DialogueMessage.Buttons), CInt(DialogueButtons.Yes)) = True Then DialogueMessage.ButtonsCustomText.Add(DialogueButtons.Yes, "Yes")
                        If Binary.FlagTest(CInt(DialogueMessage.Buttons), CInt(DialogueButtons.No)) = True Then DialogueMessage.ButtonsCustomText.Add(DialogueButtons.No, "No")
                        If Binary.FlagTest(CInt(DialogueMessage.Buttons), CInt(DialogueButtons.Cancel)) = True Then DialogueMessage.ButtonsCustomText.Add(DialogueButtons.Cancel, "Cancel")
                        If Binary.FlagTest(CInt(DialogueMessage.Buttons), CInt(DialogueButtons.OK)) = True Then DialogueMessage.ButtonsCustomText.Add(DialogueButtons.OK, "OK")
                        If Binary.FlagTest(CInt(DialogueMessage.Buttons), CInt(DialogueButtons.Abort)) = True Then DialogueMessage.ButtonsCustomText.Add(DialogueButtons.Abort, "Abort")
                        If Binary.FlagTest(CInt(DialogueMessage.Buttons), CInt(DialogueButtons.Ignore)) = True Then DialogueMessage.ButtonsCustomText.Add(DialogueButtons.Ignore, "Ignore")
                        If Binary.FlagTest(CInt(DialogueMessage.Buttons), CInt(DialogueButtons.Retry)) = True Then DialogueMessage.ButtonsCustomText.Add(DialogueButtons.Retry, "Retry")

                    End If

                    oDialogue.AddButtons(DialogueMessage.ButtonsCustomText)

                    ' Owner order: the explicit parent, then the desktop's active MDI child, then
                    ' the desktop itself; with neither, the dialogue is made TopMost so it is not
                    ' hidden behind other windows.
                    If oParentForm IsNot Nothing Then
                        ans = oDialogue.ShowDialog(oParentForm)
                    ElseIf (oApp IsNot Nothing AndAlso oApp.AppDesktop IsNot Nothing) Then
                        If oApp.AppDesktop.ActiveMdiChild IsNot Nothing Then
                            ans = oDialogue.ShowDialog(oApp.AppDesktop.ActiveMdiChild)
                        Else
                            ans = oDialogue.ShowDialog(oApp.AppDesktop)
                        End If
                    Else
                        oDialogue.TopMost = True
                        ans = oDialogue.ShowDialog()
                    End If

                    ' A timeout replaces whatever result the form produced, so callers see None
                    ' rather than a button answer.
                    If oDialogue.TimedOut Then ans = DialogResult.None

                    ' The caller's MessageObjects are taken out before the dialogue is disposed,
                    ' so they stay usable and the same message can be shown again.
                    oDialogue.FlowLayoutPanel1.Controls.Clear()

                End Using

            Catch Ex As NORVORA.J2Errors.myAppException
                ' ErrorMsg goes straight to Interaction.MsgBox, so reporting an application error
                ' does not enter GenDialogue again.
                ErrorMsg(Ex.Message)

            Catch ex As Exception
                ' Unexpected errors are logged first, then announced in a generic box, then shown
                ' in detail; the returned answer is whatever ans held, normally None.
                J2Logs.modLog.LogError(ex)

                ' Qualified with Interaction because this module's own MsgBox would otherwise be
                ' chosen and route back into GenDialogue.
                Interaction.MsgBox(String.Format("Application {0} captured an exception while" & vbNewLine &
                                                 "displaying a dialogue and waiting for a user answer!",
                                                 My.Application.Info.AssemblyName))

                ErrorMsg(ex.Message)

            End Try

        End If

        Return ans

    End Function

    ''' <summary>
    ''' A wrapper for calls to GenDialogue for a standard Yes-No dialogue
    ''' </summary>
    ''' <param name="DialogueText">The dialogue text without the heading</param>
    ''' <param name="HeadingText">Optional dialogue heading text</param>
    ''' <param name="WindowCaption">Optional dialogue window caption text</param>
    ''' <returns>Returns the user's answer to a dialogue</returns>
    Public Function YesNo(ByVal DialogueText As String,
                          Optional ByVal HeadingText As String = "",
                          Optional ByVal WindowCaption As String = Nothing,
                          Optional ByVal IconType As DialogueIcon = DialogueIcon.Question) As System.Windows.Forms.DialogResult

        ' Buttons 96 (Yes Or No) with no custom text, so GenDialogue supplies the Yes and No
        ' captions.
        Return GenDialogue(New myDialogueMessage() With {.HeadingText = HeadingText,
                                                         .MessageText = DialogueText,
                                                         .Buttons = DialogueButtons.Yes Or DialogueButtons.No,
                                                         .Icon = IconType,
                                                         .WindowHeader = WindowCaption})

    End Function

    ''' <summary>
    ''' A wrapper for calls to GenDialogue for a standard Yes-No-Cancel dialogue
    ''' </summary>
    ''' <param name="DialogueText">The dialogue text without the heading</param>
    ''' <param name="HeadingText">Optional dialogue heading text</param>
    ''' <param name="WindowCaption">Optional dialogue window caption text</param>
    ''' <returns>Returns the user's answer to a dialogue</returns>
    Public Function YesNoCancel(ByVal DialogueText As String,
                                Optional ByVal HeadingText As String = "",
                                Optional ByVal WindowCaption As String = Nothing,
                                Optional ByVal IconType As DialogueIcon = DialogueIcon.Question) As System.Windows.Forms.DialogResult

        ' Same as YesNo plus Cancel, that is Buttons 98.
        Return GenDialogue(New myDialogueMessage() With {.HeadingText = HeadingText,
                                                         .MessageText = DialogueText,
                                                         .Buttons = DialogueButtons.Cancel Or DialogueButtons.Yes Or DialogueButtons.No,
                                                         .Icon = IconType,
                                                         .WindowHeader = WindowCaption})

    End Function

    ''' <summary>
    ''' No WindowHeader is set, so the caption becomes the assembly name.
    ''' </summary>
    Public Function NotYet() As System.Windows.Forms.DialogResult
        Return GenDialogue(New myDialogueMessage() With {.HeadingText = "Sorry",
                                                         .MessageText = "Not Yet Implemented",
                                                         .Buttons = DialogueButtons.OK,
                                                         .Icon = DialogueIcon.Warning})

    End Function

    ''' <summary>
    ''' The custom dictionary is not empty, so its four captions, Ignore included, are what
    ''' AddButtons receives, even though Ignore is not set in Buttons.
    ''' </summary>
    Public Function ExceptionEMail(ByVal DialogueText As String,
                                   Optional ByVal HeadingText As String = "",
                                   Optional ByVal WindowCaption As String = Nothing,
                                   Optional ByVal IconType As DialogueIcon = DialogueIcon.Critical) As System.Windows.Forms.DialogResult

        Return GenDialogue(New myDialogueMessage() With {.HeadingText = HeadingText,
                                                         .MessageText = DialogueText,
                                                         .Buttons = DialogueButtons.OK Or DialogueButtons.Cancel Or DialogueButtons.Retry,
                                                          .ButtonsCustomText = New Dictionary(Of DialogueButtons, Object) From {{DialogueButtons.Retry, "Preview"},
                                                                                                                               {DialogueButtons.Ignore, "Explain the Error"},
                                                                                                                               {DialogueButtons.Cancel, "Do Not Send"},
                                                                                                                               {DialogueButtons.OK, "Send EMail"}},
                                                          .Icon = IconType,
                                                          .WindowHeader = WindowCaption})
    End Function

    ''' <summary>
    ''' Single OK button dialogue; WarningMsg, InfoMsg and SecurityMsg are this call with a
    ''' different default icon.
    ''' </summary>
    Public Function MsgBox(ByVal DialogueText As String, Optional ByVal HeadingText As String = "", Optional ByVal WindowCaption As String = Nothing, Optional ByVal IconType As DialogueIcon = DialogueIcon.Info) As System.Windows.Forms.DialogResult
        Return GenDialogue(New myDialogueMessage() With {.HeadingText = HeadingText,
                                                         .MessageText = DialogueText,
                                                         .Buttons = DialogueButtons.OK,
                                                         .Icon = IconType,
                                                         .WindowHeader = WindowCaption})

    End Function

    ''' <summary>
    ''' Uses the standard message box rather than the custom Dialogue form, which is why the
    ''' exception handlers in GenDialogue call it.
    ''' </summary>
    Public Function ErrorMsg(ByVal DialogueText As String,
                             Optional ByVal HeadingText As String = "",
                             Optional ByVal WindowCaption As String = Nothing,
                             Optional ByVal IconType As DialogueIcon = DialogueIcon.Critical) As System.Windows.Forms.DialogResult

        ' A heading is joined to the text with a blank line between; a Nothing caption becomes an
        ' empty string. MsgBoxResult and DialogResult share integer values, so the cast maps OK to
        ' OK.
        Return CType(Interaction.MsgBox(If(HeadingText.IsNullOrEmpty, "", HeadingText & vbNewLine & vbNewLine) & DialogueText,
                                        MsgBoxStyle.Critical,
                                        If(WindowCaption, "")), DialogResult)

    End Function

    Public Function WarningMsg(ByVal DialogueText As String,
                               Optional ByVal HeadingText As String = "",
                               Optional ByVal WindowCaption As String = Nothing,
                               Optional ByVal IconType As DialogueIcon = DialogueIcon.Warning) As System.Windows.Forms.DialogResult

        ' Same OK-only dialogue as MsgBox, with the warning icon by default.
        Return MsgBox(DialogueText, HeadingText, WindowCaption, IconType)

    End Function

    Public Function InfoMsg(ByVal DialogueText As String,
                            Optional ByVal HeadingText As String = "",
                            Optional ByVal WindowCaption As String = Nothing,
                            Optional ByVal IconType As DialogueIcon = DialogueIcon.Info) As System.Windows.Forms.DialogResult

        ' Identical to MsgBox apart from the name; both default to the info icon.
        Return MsgBox(DialogueText, HeadingText, WindowCaption, IconType)

    End Function

    ''' <summary>
    ''' Same OK-only dialogue as MsgBox, with the security icon by default.
    ''' </summary>
    Public Function SecurityMsg(ByVal DialogueText As String,
                                Optional ByVal HeadingText As String = "",
                                Optional ByVal WindowCaption As String = Nothing,
                                Optional ByVal IconType As DialogueIcon = DialogueIcon.Security) As System.Windows.Forms.DialogResult

        Return MsgBox(DialogueText, HeadingText, WindowCaption, IconType)

    End Function

End Module

''' <summary>
''' Carries everything GenDialogue reads; GenDialogue may change Buttons and ButtonsCustomText, so
''' one instance shown twice keeps the captions set the first time.
''' </summary>
<CLSCompliant(True)>
Public Class myDialogueMessage

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Nothing means the assembly name is used as the caption.
    ''' </summary>
    Public WindowHeader As String = Nothing

    Public HeadingText As String = ""
    ''' <summary>
    ''' A new 11-point font in the system dialogue font family is created for every message.
    ''' </summary>
    Public HeadingFont As Font = New Font(System.Drawing.SystemFonts.DialogFont.FontFamily, 11, FontStyle.Regular, GraphicsUnit.Point)
    Public HeadingColour As Color = Color.FromKnownColor(KnownColor.Blue)

    Public MessageText As String = ""
    Public MessageFont As Font = System.Drawing.SystemFonts.MessageBoxFont
    Public MessageColour As Color = Color.FromKnownColor(KnownColor.WindowText)
    ''' <summary>
    ''' Items must be Windows Forms controls; GenDialogue adds them to the dialogue's panel and
    ''' removes them before disposing it.
    ''' </summary>
    Public MessageObjects As New List(Of Object)

    ''' <summary>
    ''' Defaults to OK; the fallback in GenDialogue only applies when a caller sets this to None.
    ''' </summary>
    Public Buttons As DialogueButtons = DialogueButtons.OK
    ''' <summary>
    ''' Maps a button to the caption shown on it; when empty, GenDialogue fills it from Buttons.
    ''' </summary>
    Public ButtonsCustomText As New Dictionary(Of DialogueButtons, Object)

    ''' <summary>
    ''' Defaults to no icon.
    ''' </summary>
    Public Icon As DialogueIcon = DialogueIcon.None

    ''' <summary>
    ''' Shows this message with no parent form and no timeout.
    ''' </summary>
    Public Function GetDialogueAnswer() As System.Windows.Forms.DialogResult

        Return modDialogues.GenDialogue(Me)

    End Function

End Class

''' <summary>
''' A message whose default button set is Cancel alone.
''' </summary>
<CLSCompliant(True)>
Public Class myProgressMessage
    Inherits myDialogueMessage

    Public CancelButtonEnabled As Boolean = True

    Public Sub New()
        ' Runs after the base field initializers, replacing their OK default with Cancel.
        Buttons = DialogueButtons.Cancel

    End Sub

End Class
