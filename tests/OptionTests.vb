''' <summary>Probe options, the blower and go to reference.</summary>
Public Class OptionTests
    <Fact>
    Public Sub GageAndDiameterCountInTheResult()
        Dim rig As New Rig()
        rig.Surface(1, 12)
        rig.Mode(2, 1, 20)
        rig.Type(2704, "10")
        rig.Type(2705, "4")
        rig.Press(859)
        rig.Press(860)
        rig.Probe()
        ' With buttons 859 and 860 on, the gage height of 10 and half the 4 mm diameter are added
        ' to the face: 12 + 10 + 2 = 24.
        Assert.Equal("24.0000", rig.Field(2711))
    End Sub

    <Fact>
    Public Sub SingleProbeModeProbesOnceAtTheFineFeed()
        Dim rig As New Rig()
        rig.Surface(1, 12)
        rig.Mode(2, 1, 20)
        rig.Press(853)
        rig.Probe()
        ' Single mode makes exactly one G31 touch.
        Assert.Single(rig.UC.Code.Where(Function(line) line.StartsWith("G31")))
        ' That one touch runs toward P1 = 20 at the fine feed of 50 that Mode typed into field
        ' 2710.
        Assert.Contains("G31 X20.000000 F50.0000", rig.Code())
        Assert.Equal("12.0000", rig.Field(2711))
    End Sub

    <Fact>
    Public Sub RetractBacksOffFurtherBeforeTheFineProbe()
        Dim rig As New Rig()
        rig.Surface(1, 12)
        rig.Mode(2, 1, 20)
        rig.Type(2707, "5")
        rig.Press(854)
        rig.Probe()
        ' After the first touch at 12, the probe backs off to 11 (the 1 in field 2706) and then
        ' retracts further to 7 (12 - 5 from field 2707). It comes back to 11 at the 500 feed from
        ' field 2709 before the fine probe.
        Assert.Contains("G00 X11.000000|M213|G00 X7.000000|G01 X11.000000 F500.0000", rig.Code())
    End Sub

    <Fact>
    Public Sub PauseBeforeProbeGoesOnWithStartAndStopsWithStop()
        Dim rig As New Rig()
        rig.Surface(1, 12)
        rig.Mode(2, 1, 20)
        rig.Press(855)
        rig.Press(821)
        ' Button 855 makes the first start pause with LED 301 lit, and a second press of 821 lets
        ' the probe go on.
        rig.Confirm()
        rig.WaitFor(Function() Not rig.UC.GetLED(310))
        Assert.Contains("Probed successfully.", rig.Status())
        rig.Press(821)
        ' On the next run, the test waits for the pause before stopping.
        rig.WaitFor(Function() rig.UC.GetLED(301))
        rig.UC.StopMachine()
        rig.Plugin.Stoppressed_event()
        rig.WaitFor(Function() Not rig.UC.GetLED(310))
        ' A stop given during the pause aborts the probe, with the same message as a stop during a
        ' move.
        Assert.EndsWith("Probe stopped!", rig.Status())
    End Sub

    <Fact>
    Public Sub ManualProbeTakesTheJoggedPosition()
        Dim rig As New Rig()
        rig.Mode(2, 1, 20)
        rig.Press(856)
        rig.Press(821)
        rig.WaitFor(Function() rig.UC.GetLED(301))
        ' The GUI stays enabled during a manual probe, so the operator can jog.
        Assert.False(rig.UC.IsGUIdisabled())
        rig.UC.Codesync("G53 G0 X8")
        rig.Confirm()
        rig.WaitFor(Function() Not rig.UC.GetLED(310))
        ' The Codesync move to machine X8 stands for the jog. On Confirm, that position becomes
        ' the result without any G31.
        Assert.Equal("8.0000", rig.Field(2711))
        Assert.DoesNotContain("G31", rig.Code())
    End Sub

    <Fact>
    Public Sub TraverseSpeedLimitAndG31PostMacro()
        Dim rig As New Rig()
        rig.Surface(1, 12)
        rig.Mode(2, 1, 20)
        rig.Type(2737, "300")
        rig.Press(875)
        rig.Msg("EnableG31Post:on")
        rig.Msg("SetG31Post:M31")
        rig.Probe()
        ' Button 875 with 300 in field 2737 turns the traverse to 11 into a G01 at F300 in place
        ' of G00.
        Assert.Contains("G01 X11.000000 F300.0000", rig.Code())
        ' The post macro set by message runs straight after the coarse G31 at feed 500.
        Assert.Contains("G31 X20.000000 F500.0000|M31|", rig.Code())
    End Sub

    <Fact>
    Public Sub BlowerWithCoolantAndOutputPin()
        Dim rig As New Rig(setup:=Sub(uc)
                                     uc.Setfield(True, 0.1, 187)
                                     uc.Setfield(True, 0.3, 188)
                                 End Sub)
        rig.Type(2740, "0.25")
        rig.Press(878)
        rig.Press(884)
        ' Blowing with button 878 wraps a dwell between M07 and M09.
        Assert.Contains("M07|G04 P0.1500|M09", rig.Code())
        rig.Press(879)
        rig.Press(884)
        ' With button 879, M08 is followed directly by M09.
        Assert.EndsWith("M08|M09", rig.Code())
        rig.Press(880)
        ' Without a port and pin, button 880 cannot be chosen and 879 stays selected.
        Assert.True(rig.UC.Getbuttonstate(879))
        rig.Type(2738, "1")
        rig.Type(2739, "5")
        rig.Press(880)
        Assert.True(rig.UC.Getbuttonstate(880))
        rig.Press(881)
        ' Button 881 switches the typed output pin, port 1 pin 5, on.
        Assert.True(rig.UC.Getoutpin(1, 5))
        Dim t = rig.Press(884, 100)
        rig.WaitFor(Function() Not rig.UC.Getoutpin(1, 5))
        ' The blow drops the pin and then raises it again, so the test waits for both edges before
        ' joining the press thread.
        rig.WaitFor(Function() rig.UC.Getoutpin(1, 5))
        t.Join()
        ' The pin blow dwells for the 0.25 typed into field 2740.
        Assert.EndsWith("G04 P0.2500", rig.Code())
    End Sub

    <Fact>
    Public Sub BlowTypeChoosesWhichProbesBlow()
        Dim rig As New Rig()
        rig.Surface(1, 12)
        rig.Mode(2, 1, 20)
        rig.Press(878)
        rig.Probe()
        ' With only 878 chosen, a simple probe does not blow.
        Assert.DoesNotContain("M07", rig.Code())
        rig.Press(883)
        rig.Probe()
        ' After button 883, the same probe issues M07.
        Assert.Contains("M07", rig.Code())
    End Sub

    <Fact>
    Public Sub GotoReferenceMovesHomeSafely()
        Dim rig As New Rig(setup:=Sub(uc)
                                     uc.Setfield(True, -5, 7)
                                     uc.Setfield(True, 3, 22)
                                     uc.Setfield(True, 10, 37)
                                 End Sub)
        ' Buttons 869, 870 and 871 are all on at start.
        Assert.True(Enumerable.Range(869, 3).All(Function(b) rig.UC.Getbuttonstate(b)))
        rig.Type(2734, "5")
        rig.UC.Codesync("G53 G0 X40 Y40 Z-20")
        rig.Press(858)
        rig.WaitFor(Function() rig.UC.Getfielddouble(True, 873) = 10 AndAlso Not rig.UC.Getbuttonstate(858))
        ' The normal order is: Z up to the safe height of 5 from field 2734, then X and Y together
        ' to -5 and 3 from fields 7 and 22, then Z to 10 from field 37.
        Assert.Contains("G00 G53 Z5.000000|G0 G53 X-5.000000 Y3.000000|G00 G53 Z10.000000", rig.Code())
        rig.Msg("Emulator:on")
        rig.UC.Codesync("G53 G0 X40 Y40 Z-20")
        rig.Press(858)
        rig.WaitFor(Function() rig.UC.Getfielddouble(True, 872) = 3 AndAlso Not rig.UC.Getbuttonstate(858))
        ' In emulator mode, Z goes to 10 first, then X and Y move one at a time. That is why the
        ' wait watches Y in field 872.
        Assert.EndsWith("G00 G53 Z10.000000|G00 G53 X-5.000000|G00 G53 Y3.000000", rig.Code())
    End Sub
End Class
