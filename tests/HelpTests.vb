''' <summary>The help window and info mode.</summary>
Public Class HelpTests
    ''' <summary>Waits for the open help window, reads its text from the section in view, and closes it.</summary>
    Private Function ShownHelp(ByVal rig As Rig) As String
        Dim help As Form = Nothing
        rig.WaitFor(Function()
                        ' The Visible check passes over help windows that are closed or hidden,
                        ' and the wait lasts until the window is actually shown.
                        help = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Text = "Probing help" And f.Visible)
                        Return help IsNot Nothing
                    End Function)
        ' Only the text from the TextBox's SelectionStart onward is read, which is the section the
        ' window opened at. The read goes through Invoke because the controls belong to the
        ' window's own thread.
        Dim shown = CStr(help.Invoke(Function() help.Controls(0).Text.Substring(CType(help.Controls(0), TextBox).SelectionStart)))
        help.Invoke(Sub() help.Close())
        ' Waiting until no form is visible keeps a later lookup in the same run from finding this
        ' closing window.
        rig.WaitFor(Function() Not Application.OpenForms.Cast(Of Form).Any(Function(f) f.Visible))
        Return shown
    End Function

    <Fact>
    Public Sub InfoButtonOpensTheHelp()
        Dim rig As New Rig()
        rig.Press(857)
        Assert.StartsWith(vbCrLf & "Probing", ShownHelp(rig))
        ' Opening the help directly must leave the info button switched off.
        Assert.False(rig.UC.Getbuttonstate(857))
    End Sub

    <Fact>
    Public Sub InfoModeOpensTheHelpOfTheNextButton()
        Dim rig As New Rig()
        rig.Msg("MyInfoEnabled:on")
        ' With reset active, pressing the info button latches info mode. The next test shows the
        ' confirm-and-move that happens without reset.
        rig.UC.SetLED(True, 25)
        rig.Press(857)
        Assert.True(rig.UC.Getbuttonstate(857))
        rig.Press(821)
        Assert.StartsWith("Start probing", ShownHelp(rig))
        Assert.False(rig.UC.Getbuttonstate(857))
        ' The help for button 821 is shown instead, so no probing move is issued.
        Assert.DoesNotContain("G31", rig.Code())
    End Sub

    <Fact>
    Public Sub InfoWithoutResetMovesToTheEmulationPoint()
        Dim rig As New Rig()
        rig.Msg("MyInfoEnabled:on")
        ' A short 300 ms join leaves the press thread waiting for the pause, which Confirm answers
        ' before the thread is joined.
        Dim t = rig.Press(857, 300)
        rig.Confirm()
        t.Join()
        Assert.Contains("Buttons: 800..888, 89", rig.Status())
        Assert.EndsWith("M1020", rig.Code())
    End Sub
End Class
