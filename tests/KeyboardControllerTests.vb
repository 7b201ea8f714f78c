''' <summary>
''' Runs under Xvfb with LD_LIBRARY_PATH holding the user32 stand-in. Received keys are injected into
''' the X display and arrive at a TextBox on a form the controller is attached to, so both directions
''' go through real key events. With no window manager X focus follows the pointer, which is
''' therefore placed on the TextBox.
''' </summary>
Public Class KeyboardControllerTests

    Private Shared Sub WithAttachedForm(body As Action(Of KeyboardController, TextBox, List(Of String)))
        UiThread.Run(Sub(host)
                         Using form As New Form With {.StartPosition = FormStartPosition.Manual, .Location = New System.Drawing.Point(50, 50)},
                               box As New TextBox With {.Width = 200},
                               controller As New KeyboardController()
                             Dim messages As New List(Of String)()
                             form.Controls.Add(box)
                             form.Show()
                             controller.AttachToForm(form)
                             AddHandler controller.KeyboardMessageReady, Sub(message) messages.Add(message)
                             Cursor.Position = box.PointToScreen(New System.Drawing.Point(5, 5))
                             box.Focus()
                             ' Lets the shown form, the focus change and the pointer move be
                             ' processed before body injects any key.
                             Pump()
                             body(controller, box, messages)
                         End Using
                         host.Close()
                     End Sub)
    End Sub

    Private Shared Sub Pump()
        ' The condition never holds, so this just keeps the message loop running for the whole 300
        ' ms.
        UiThread.WaitFor(Function() False, 300)
    End Sub

    <Fact>
    Public Sub ReceivedKeysTypeIntoTheFocusedControlAndItsKeysBecomeMessages()
        WithAttachedForm(
            Sub(controller, box, messages)
                ' Code 65 pressed and released types a lower-case a, and the injected events are
                ' also seen by the attached form, so the same two lines come back as outgoing
                ' messages.
                controller.ProcessRemoteMessage("MOUSE|KEY|DOWN|65")
                controller.ProcessRemoteMessage("MOUSE|KEY|UP|65")
                Pump()
                Assert.Equal("a", box.Text)
                Assert.Equal({"MOUSE|KEY|DOWN|65", "MOUSE|KEY|UP|65"}, messages)
            End Sub)
    End Sub

    <Fact>
    Public Sub HeldKeysAreReleasedOnBothSides()
        WithAttachedForm(
            Sub(controller, box, messages)
                controller.ProcessRemoteMessage("MOUSE|KEY|DOWN|16")
                Pump()
                ' Drops the echo of the key-16 press, leaving only what ReleaseLocalKeys sends for
                ' the key still held.
                messages.Clear()
                controller.ReleaseLocalKeys()
                Assert.Equal({"MOUSE|KEY|UP|16"}, messages)
                ' Key 16 stays down on the injected side until this call; the box must then
                ' receive a plain lower-case b from code 66.
                controller.ReleaseRemoteKeys()
                controller.ProcessRemoteMessage("MOUSE|KEY|DOWN|66")
                controller.ProcessRemoteMessage("MOUSE|KEY|UP|66")
                Pump()
                Assert.Equal("b", box.Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub MalformedLinesAreIgnored()
        WithAttachedForm(
            Sub(controller, box, messages)
                ' A code that is not a number, a missing code, an unknown action, code 300 and a
                ' line without the MOUSE prefix: none may type or echo anything.
                For Each line As String In {"MOUSE|KEY|DOWN|x", "MOUSE|KEY|DOWN", "MOUSE|KEY|PRESS|67", "MOUSE|KEY|DOWN|300", "KEY|DOWN|67|0"}
                    controller.ProcessRemoteMessage(line)
                Next
                Pump()
                Assert.Equal("", box.Text)
                Assert.Empty(messages)
            End Sub)
    End Sub

End Class
