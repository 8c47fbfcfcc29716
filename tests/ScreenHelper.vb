' The dialogues, the card server's menu among them, share one screen, so no two tests run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>What a test saw of a dialogue before it clicked one of its buttons.</summary>
Public Class SeenDialogue
    Public Caption As String
    Public Texts As New List(Of String)
    Public Buttons As New List(Of String)
    Public HasIcon As Boolean
    Public Form As Form
End Class

''' <summary>Plays the cashier: waits for the dialogue to show, notes it and clicks a button.</summary>
Public Module ScreenHelper

    Private Function AllControls(oParent As Control) As IEnumerable(Of Control)
        Return oParent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    Public Function ClickWhenShown(sButton As String) As Task(Of SeenDialogue)
        Return Task.Run(Function()
                            Dim oSeen As New SeenDialogue
                            Do
                                Dim oForm As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.IsHandleCreated AndAlso f.Visible)
                                If oForm IsNot Nothing Then
                                    oForm.Invoke(Sub()
                                                     Dim oControls = AllControls(oForm).Where(Function(c) c.Visible).ToList
                                                     oSeen.Form = oForm
                                                     oSeen.Caption = oForm.Text
                                                     oSeen.Texts = oControls.OfType(Of Label).Select(Function(l) l.Text).ToList
                                                     oSeen.Buttons = oControls.OfType(Of Button).Select(Function(b) b.Text).ToList
                                                     oSeen.HasIcon = oControls.OfType(Of PictureBox).Any(Function(p) p.Image IsNot Nothing)
                                                     oControls.OfType(Of Button).First(Function(b) b.Text = sButton).PerformClick()
                                                 End Sub)
                                    Return oSeen
                                End If
                                Thread.Sleep(50)
                            Loop
                        End Function)
    End Function

End Module

''' <summary>Plays the cashier at the keyboard: holds or lets go Left Ctrl + Shift through the X test extension.</summary>
Public Module KeyboardHelper

    <Runtime.InteropServices.DllImport("libX11.so.6")>
    Private Function XOpenDisplay(name As IntPtr) As IntPtr
    End Function

    <Runtime.InteropServices.DllImport("libX11.so.6")>
    Private Function XKeysymToKeycode(display As IntPtr, keysym As IntPtr) As Byte
    End Function

    <Runtime.InteropServices.DllImport("libX11.so.6")>
    Private Function XFlush(display As IntPtr) As Integer
    End Function

    <Runtime.InteropServices.DllImport("libXtst.so.6")>
    Private Function XTestFakeKeyEvent(display As IntPtr, keycode As UInteger, isPress As Boolean, delay As IntPtr) As Integer
    End Function

    Public Sub HoldCancelKeys(isDown As Boolean)
        Dim oDisplay As IntPtr = XOpenDisplay(IntPtr.Zero)
        For Each iKeysym In {&HFFE3, &HFFE1}
            XTestFakeKeyEvent(oDisplay, XKeysymToKeycode(oDisplay, New IntPtr(iKeysym)), isDown, IntPtr.Zero)
        Next
        XFlush(oDisplay)
    End Sub

    ''' <summary>Holds the keys a little after the call starts waiting, and lets them go when it has ended.</summary>
    Public Function CancelWhileWaiting(oCall As Func(Of Boolean)) As Boolean
        Dim oRun As Task(Of Boolean) = Task.Run(oCall)
        Thread.Sleep(700)
        HoldCancelKeys(True)
        Try
            Assert.True(oRun.Wait(10000), "The call went on waiting.")
            Return oRun.Result
        Finally
            HoldCancelKeys(False)
        End Try
    End Function

End Module
