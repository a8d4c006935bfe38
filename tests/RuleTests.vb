''' <summary>Refusals, a missed touch, and the parsing of modals, coordinates and settings.</summary>
Public Class RuleTests
    <Theory>
    <InlineData("reset", "Reset is active!")>
    <InlineData("homed", "The machine was not yet homed!")>
    <InlineData("axis", "Axis1 not selected!")>
    <InlineData("mode", "Probe mode not selected!")>
    <InlineData("corner", "Corner not selected!")>
    <InlineData("zero", "P1 must not be zero!")>
    <InlineData("negative", "P1 and P2 must be positive!")>
    <InlineData("demo", "Cannot probe in DEMO mode!")>
    <InlineData("fixture", "Fixture number problem! FixtureNo: 1, CurrentModals.Fixture: 2")>
    <InlineData("G41", "Warning! Radius compensation is active!")>
    <InlineData("G51", "Warning! Scale is active!")>
    <InlineData("G68", "Warning! Rotate is active!")>
    Public Sub ProbeIsRefused(ByVal cause As String, ByVal message As String)
        Dim rig As New Rig()
        rig.Surface(1, 12)
        ' Passing 0 as Axis1 skips the axis button press, which leaves Axis1 unset for the "axis"
        ' case.
        rig.Mode(2, If(cause = "axis", 0, 1), 20)
        Select Case cause
            Case "reset" : rig.UC.SetLED(True, 25)
            ' Rig lit LEDs 56 to 58 as homed for the three axes. Clearing 58 leaves the third one
            ' unhomed.
            Case "homed" : rig.Mode(1, 0, -20) : rig.UC.SetLED(False, 58)
            Case "axis"
            Case "mode" : rig.Press(812)
            ' Corner mode 6 is chosen here without a corner button.
            Case "corner" : rig.Mode(6, 1, 20, 2, 20)
            Case "zero" : rig.Type(2701, "0")
            ' With a corner picked, only the negative P1 is left to refuse.
            Case "negative" : rig.Mode(6, 1, -20, 2, 20) : rig.Press(813)
            Case "demo" : rig.UC.SetLED(True, 218)
            Case "fixture" : rig.UC.SetFixture(2)
            ' The modal text in field 877 swaps its cancelling code for the active one. For "G41",
            ' |G40 (41 - 1) becomes |G41. For "G68", |G69 becomes |G68, since 68 - 1 would not
            ' match.
            Case Else : rig.UC.Setfieldtext(True, rig.Field(877).Replace("|G" & If(cause = "G68", 69, CInt(cause.Substring(1)) - 1), "|" & cause), 877)
        End Select
        rig.Probe()
        Assert.Contains(message, rig.Status())
        Assert.DoesNotContain("G31", rig.Code())
        ' A refused probe leaves the result field empty.
        Assert.Equal("", rig.Field(2711))
    End Sub

    <Fact>
    Public Sub AProbeThatDoesNotTouchFails()
        Dim rig As New Rig()
        rig.Mode(2, 1, 20)
        rig.Probe()
        ' With no surface, the G31 finds nothing, and the status ends with the failure.
        Assert.EndsWith("Probe did not touch!", rig.Status())
        ' The failed probe stops at P1, X = 20, with no result.
        Assert.Equal(20.0, rig.UC.Getfielddouble(True, 871))
        Assert.Equal("", rig.Field(2711))
    End Sub

    <Fact>
    Public Sub ModalsGivePlaneToolOffsetAndWhatIsRestored()
        Dim rig As New Rig()
        rig.Surface(2, -20)
        rig.UC.Codesync("G1 G18 F250")
        ' G43H5 replaces G49 in the modal text, so a length offset is active that does not match
        ' the current tool.
        rig.UC.Setfieldtext(True, rig.Field(877).Replace("G49", "G43H5") & "|G5", 877)
        rig.Mode(1, 0, -30)
        ' With the G18 plane, mode 1 with no Axis1 probes the tool in Y.
        Assert.Equal("Probe tool in Y using touch probe, move back", rig.Field(2700))
        rig.Probe()
        Assert.Contains("Warning! Tool length offset is set, but not to the current tool!", rig.Status())
        Assert.Contains("Tool probed successfully.", rig.Status())
        ' The G1, G94 and F250 that were active before the probe are restored at the end.
        Assert.EndsWith("G1 G90 G94 F250.0000", rig.Code())
    End Sub

    <Fact>
    Public Sub CoordinatesAreSavedOnlyFromAWholeLine()
        Dim rig As New Rig()
        rig.Msg("Debug:on")
        Assert.Equal(False, rig.Msg("SetMPP:X10 Q5 S"))
        ' An unknown letter, or a letter with no number, rejects the whole line and leaves LED 306
        ' off.
        Assert.Equal(False, rig.Msg("SetMPP:X1 Y S"))
        Assert.False(rig.UC.GetLED(306))
        Assert.Equal(True, rig.Msg("SetMPP:X10 S"))
        Assert.True(rig.UC.GetLED(306))
        ' The S may come first, and a decimal comma is read like a point, so X1,5 gives 1.5.
        Assert.Equal(True, rig.Msg("SetTCP:S X1,5 Y2.5"))
        rig.Msg("MoveToTCP")
        Assert.Equal({1.5, 2.5}, {rig.UC.Getfielddouble(True, 871), rig.UC.Getfielddouble(True, 872)})
    End Sub

    <Fact>
    Public Sub AMoveThatDoesNotArriveFails()
        Dim rig As New Rig()
        rig.Msg("Debug:on")
        Assert.Equal(False, rig.Msg("MoveTo:X10 Y0 Z0 A5"))
        Assert.Contains("Could not move to new position", rig.Status())
        ' X reaches 10, but the call still fails and reports it, because the A5 part of the target
        ' is not reached.
        Assert.Equal(10.0, rig.UC.Getfielddouble(True, 871))
    End Sub

    <Fact>
    Public Sub SavedListsOfTheWrongLengthAreIgnored()
        Dim rig As New Rig(setup:=Sub(uc)
                                      uc.Writekey("Probing", "Simple", "Y,5,9")
                                      uc.Writekey("Probing", "Pocket", "Y,25")
                                      uc.Writekey("Probing", "Set_PocketProbe", "1,2,3")
                                  End Sub)
        ' "Y,5,9" has one entry too many, so Simple keeps its defaults: P1 = 0 and the Y button
        ' 823 is off.
        rig.Press(802)
        Assert.Equal("0", rig.Field(2701))
        Assert.False(rig.UC.Getbuttonstate(823))
        rig.Press(804)
        Assert.Equal("25", rig.Field(2701))
        ' "Y,25" has the right length and sets Y with P1 = 25.
        Assert.True(rig.UC.Getbuttonstate(823))
        rig.Press(876)
        ' The three-entry per-mode list is ignored, so field 2706 reads 0 after separate settings
        ' are switched on.
        Assert.Equal("0", rig.Field(2706))
    End Sub
End Class
