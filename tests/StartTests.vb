''' <summary>Start, settings in the profile, the screen's buttons and the host's settings buttons.</summary>
Public Class StartTests
    <Fact>
    Public Sub InitEnablesThePluginAndShowsSavedSettings()
        Dim rig As New Rig(setup:=Sub(uc)
                                      uc.Writekey("Probing", "Mode", "4")
                                      uc.Writekey("Probing", "Pocket", "Y,25")
                                      uc.Writekey("Probing", "GageHeight", "7.5")
                                  End Sub)
        Assert.Equal(True, rig.Msg("IsPluginEnabled"))
        Assert.True(rig.UC.Getbuttonstate(804))
        Assert.True(rig.UC.Getbuttonstate(823))
        Assert.Equal({"25", "7.5"}, {rig.Field(2701), rig.Field(2704)})
        ' Mode 4 with Axis1 Y gives this description.
        Assert.Equal("Find center in Y", rig.Field(2700))
        Dim properties = rig.Plugin.Getproperties_event(New Plugininterface.Entry.Pluginproperties)
        Assert.Equal("Probing", properties.pluginname)
        ' The version in the host's properties is the one GetVersion answers.
        Assert.Equal(rig.Msg("GetVersion"), properties.pluginversion)
    End Sub

    <Fact>
    Public Sub AnOlderHostLeavesItDisabled()
        Dim rig As New Rig(version:="1.2111")
        Assert.Equal(False, rig.Msg("IsPluginEnabled"))
        ' 1.2111 is below the 1.2112 needed, so the plug-in stays disabled and says why.
        Assert.Contains("1.2112 or later", rig.Status())
        rig.Press(804)
        ' While disabled, button presses change nothing.
        Assert.False(rig.UC.Getbuttonstate(804))
    End Sub

    <Fact>
    Public Sub SettingsAreSavedAndReadBackAtTheNextStart()
        Dim rig As New Rig()
        rig.Mode(4, 1, 25)
        rig.Type(2704, "7.5")
        rig.Press(885)
        Assert.Equal("7.5", rig.UC.Readkey("Probing", "GageHeight", ""))
        ' Button 885 saves each mode's list as the axis letter followed by P1.
        Assert.Equal("X,25", rig.UC.Readkey("Probing", "Pocket", ""))
        rig.Press(802)
        rig.Type(2701, "3")
        rig.Press(853)
        ' These later changes are not saved with 885. Only Shutdown_event writes them before the
        ' restart reads the same profile.
        rig.Plugin.Shutdown_event()
        Dim restarted As New Rig(rig.Profile)
        Assert.True(restarted.UC.Getbuttonstate(802))
        Assert.True(restarted.UC.Getbuttonstate(853))
        Assert.Equal({"3", "7.5"}, {restarted.Field(2701), restarted.Field(2704)})
        ' Simple was saved with no axis, so none of Axis1's buttons, 822 to 827, is on after the
        ' restart.
        Assert.False(Enumerable.Range(822, 6).Any(Function(b) restarted.UC.Getbuttonstate(b)))
        restarted.Press(804)
        Assert.Equal("25", restarted.Field(2701))
        ' Switching back to Pocket restores the saved "X,25", with X on button 822.
        Assert.True(restarted.UC.Getbuttonstate(822))
    End Sub

    <Fact>
    Public Sub SettingsAreKeptWhereTheCultureWritesDecimalCommas()
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' Under de-DE, a culture-bound parse would read "1.2111" as 12111, yet the plug-in
            ' must still count it as too old.
            Assert.Equal(False, New Rig(version:="1.2111").Msg("IsPluginEnabled"))
            Dim rig As New Rig()
            rig.Press(876)
            rig.Mode(2, 1, 0)
            rig.Type(2701, "2.5")
            rig.Type(2706, "1.5")
            rig.Press(885)
            ' The saved Version key must read as 1 under de-DE as well.
            Assert.Equal(1.0, Double.Parse(rig.UC.Readkey("Probing", "Version", "")))
            Dim restarted As New Rig(rig.Profile)
            restarted.Press(802)
            ' Values typed with a point in de-DE come back unchanged after the restart.
            Assert.Equal({"2.5", "1.5"}, {restarted.Field(2701), restarted.Field(2706)})
        Finally
            ' The thread's culture is restored in Finally, so a failed assertion cannot leave
            ' de-DE set for other tests.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub ModesChooseTheirAxisGroupsAndChoices()
        Dim rig As New Rig()
        rig.Press(806)
        ' Mode 6 lights only LED 304 of the three.
        Assert.Equal({False, False, True}, {rig.UC.GetLED(302), rig.UC.GetLED(303), rig.UC.GetLED(304)})
        rig.Press(822)
        rig.Press(829)
        rig.Press(815)
        Assert.Equal("Probe +X, move back, probe +Y, move back", rig.Field(2700))
        rig.Press(834)
        ' Pressing axis C's X button (833 + 1) does not stay on in mode 6.
        Assert.False(rig.UC.Getbuttonstate(834))
        rig.Press(801)
        Assert.Equal({True, True, True}, {rig.UC.GetLED(302), rig.UC.GetLED(303), rig.UC.GetLED(304)})
        ' Mode 1 lights all three LEDs, with button 840 on by default.
        Assert.True(rig.UC.Getbuttonstate(840))
        rig.Press(841)
        ' 840 and 841 exclude each other, and 841 switches the description to the mobile probe.
        Assert.Equal({False, True}, {rig.UC.Getbuttonstate(840), rig.UC.Getbuttonstate(841)})
        Assert.Equal("Reference workpiece or probe tool in Z using mobile probe, move back", rig.Field(2700))
    End Sub

    <Fact>
    Public Sub SeparateSettingsPerModeKeepEachModesValues()
        Dim rig As New Rig()
        rig.Press(876)
        rig.Press(802)
        rig.Type(2706, "3")
        rig.Press(804)
        ' With button 876 on, each mode has its own value. Mode 4 starts at 0 while mode 2 holds
        ' 3.
        Assert.Equal("0", rig.Field(2706))
        rig.Type(2706, "7")
        rig.Press(802)
        Assert.Equal("3", rig.Field(2706))
        rig.Press(876)
        ' Switching 876 off again shows the shared value, which is still 0.
        Assert.Equal("0", rig.Field(2706))
    End Sub

    <Fact>
    Public Sub QuickJumpAndTheHostsSettingsButtons()
        Dim rig As New Rig()
        rig.Press(800)
        ' The quick jump button 800 selects mode 1 through button 801.
        Assert.True(rig.UC.Getbuttonstate(801))
        Assert.Equal("Probe tool in Z using touch probe, move back", rig.Field(2700))
        rig.UC.Setfield(True, 2, 195)
        rig.UC.Switchbutton(True, True, 168)
        rig.Press(168)
        ' Field 195 now holds 2, where Rig set 4. While button 168 stays on, field 2720 still
        ' shows four decimals.
        Assert.Equal("0.0000", rig.Field(2720))
        Threading.Thread.Sleep(500)
        rig.UC.Switchbutton(True, False, 168)
        ' Only after 168 is switched off does field 2720 follow field 195 and show two decimals.
        rig.WaitFor(Function() rig.Field(2720) = "0.00")
    End Sub
End Class
