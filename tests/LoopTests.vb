''' <summary>The loop, reset and stop, the help window and messages from other plug-ins.</summary>
Public Class LoopTests
    <Fact>
    Public Sub ResultsFollowFixtureOffsetAndMachineCoordinates()
        Dim rig As New Rig()
        rig.Surface(1, 12)
        rig.Mode(2, 1, 20)
        rig.Probe()
        ' A face at 12 on axis 1 gives 12 while the offsets are still zero.
        Assert.Equal("12.0000", rig.Field(2711))
        rig.UC.Setfield(True, 2, 133)
        rig.Plugin.Loop_event()
        ' After the loop, the 2 put into field 133 is taken off: 12 - 2 = 10.
        Assert.Equal("10.0000", rig.Field(2711))
        rig.UC.Setfield(True, -3, 139)
        rig.UC.SetFixture(2)
        rig.Plugin.Fixturechanged_event(55)
        ' Once fixture 2 is chosen and announced, its -3 in field 139 applies instead: 12 - (-3) =
        ' 15.
        Assert.Equal("15.0000", rig.Field(2711))
        rig.UC.SetLED(True, 62)
        rig.Plugin.Loop_event()
        ' With LED 62 lit, the loop shows the raw 12 again, whatever the offsets are.
        Assert.Equal("12.0000", rig.Field(2711))
    End Sub

    <Fact>
    Public Sub LoopTakesTypedFieldsToolChangesAndPlane()
        Dim rig As New Rig()
        rig.Type(2734, "5")
        ' Type runs the loop once, and that run copies the typed 5 into field 2708.
        Assert.Equal("5", rig.Field(2708))
        rig.UC.Gettooltabledata()(3).Dia = 6
        rig.UC.Setfield(True, 3, 897)
        rig.Plugin.Loop_event()
        ' Field 897 selects tool table entry 3, and the loop copies its diameter of 6 into field
        ' 2705.
        Assert.Equal("6", rig.Field(2705))
        rig.Press(874)
        rig.Type(2736, "2.5")
        ' After button 874, the value typed in field 2736 overrides the tool table diameter.
        Assert.Equal("2.5", rig.Field(2705))
        rig.Type(2747, "97")
        ' The out-of-range 97 is not kept, and the field reads 0.
        Assert.Equal("0", rig.Field(2747))
        rig.Type(2738, "1")
        rig.Type(2739, "5")
        rig.Press(880)
        rig.Type(2739, "6")
        ' Pin 5 on port 1 lets button 880 be chosen. After the pin is retyped as 6, button 878 is
        ' expected on instead.
        Assert.True(rig.UC.Getbuttonstate(878))
        rig.UC.Codesync("G18")
        rig.Plugin.Loop_event()
        ' The label in field 2735 follows the plane: after G18 it reads "Safe Y".
        Assert.Equal("Safe Y", rig.Field(2735))
    End Sub

    <Fact>
    Public Sub ResetEndsOffsetProbeAndStopAbortsAProbe()
        Dim rig As New Rig()
        rig.Press(886)
        ' Button 886 lights LED 311.
        Assert.True(rig.UC.GetLED(311))
        rig.UC.SetLED(True, 25)
        rig.Plugin.Resetchanged_event(True)
        ' A reset event ends the offset probe and turns LED 311 off.
        Assert.False(rig.UC.GetLED(311))
        ' Reset is cleared again, otherwise the next probe would be refused.
        rig.UC.SetLED(False, 25)
        rig.Mode(2, 1, 20)
        rig.Press(821)
        ' LED 24 coming on shows the probe has started moving, so the stop lands mid-probe.
        rig.WaitFor(Function() rig.UC.GetLED(24))
        rig.UC.StopMachine()
        ' The machine is stopped first and the plug-in told second, in the same order the host
        ' uses.
        rig.Plugin.Stoppressed_event()
        rig.WaitFor(Function() Not rig.UC.GetLED(310))
        Assert.EndsWith("Probe stopped!", rig.Status())
        ' An aborted probe never makes the return move to the start at X0.
        Assert.DoesNotContain("G00 X0.000000", rig.Code())
    End Sub
End Class
