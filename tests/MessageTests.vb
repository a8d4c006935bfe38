''' <summary>Text commands from other plug-ins.</summary>
Public Class MessageTests
    <Fact>
    Public Sub DebugBugReportAndReset()
        Dim rig As New Rig()
        ' Debug is off by default, and GetDebug reports it as Boolean False.
        Assert.Equal(False, rig.Msg("GetDebug"))
        Assert.Null(rig.Msg("Debug:maybe"))
        ' An argument that is neither on nor off, and an unknown command, both answer Nothing
        ' rather than False.
        Assert.Null(rig.Msg("NoSuchCommand"))
        ' A space after the colon is accepted.
        Assert.Equal(True, rig.Msg("Debug: on"))
        Assert.Equal(True, rig.Msg("GetDebug"))
        ' The bug report is a List(Of String). One of its lines names the debug state and the same
        ' version that GetVersion returns.
        Assert.Contains(CType(rig.Msg("GetBugReport"), List(Of String)), Function(line) line.EndsWith("Debug ON, version " & rig.Msg("GetVersion")))
        rig.UC.Writekey("Probing", "Mode", "4")
        rig.Msg("ResetProbingPlugin")
        ' ResetProbingPlugin reads the profile again, so the Mode 4 written just before selects
        ' button 804 (800 + 4).
        Assert.True(rig.UC.Getbuttonstate(804))
        Assert.Equal(True, rig.Msg("IsPluginEnabled"))
    End Sub

    <Fact>
    Public Sub MachineCommandsNeedDebug()
        Dim rig As New Rig()
        For Each message In {"SetTCP:X1", "SetMPP:X1", "SetFPP:X1", "MoveToTCP", "SaveCurrentPos", "MoveToSavedPos", "MoveTo:X1", "Code:G0 X1"}
            Assert.Equal(False, rig.Msg(message))
        Next
        ' Refused commands run no G-code at all.
        Assert.Empty(rig.UC.Code)
        rig.Msg("Debug:on")
        Assert.Equal(True, rig.Msg("SetTCP:X10 Y20 Z0 S"))
        Assert.Equal(True, rig.Msg("MoveToTCP"))
        ' Fields 871 and 872 hold the machine X and Y the emulated move reached.
        Assert.Equal({10.0, 20.0}, {rig.UC.Getfielddouble(True, 871), rig.UC.Getfielddouble(True, 872)})
        Assert.Equal(True, rig.Msg("SaveCurrentPos"))
        Assert.Equal(True, rig.Msg("MoveTo:X-5 Y5 Z0"))
        Assert.Equal(-5.0, rig.UC.Getfielddouble(True, 871))
        Assert.Equal(True, rig.Msg("MoveToSavedPos"))
        Assert.Equal(10.0, rig.UC.Getfielddouble(True, 871))
        ' A saved position is used up by one return to it: a second MoveToSavedPos answers
        ' Nothing.
        Assert.Null(rig.Msg("MoveToSavedPos"))
        Assert.Equal(True, rig.Msg("Code:G0 X1"))
        Assert.Equal(1.0, rig.UC.Getfielddouble(True, 871))
        Assert.Equal(True, rig.Msg("SetMPP:X100 Y0 Z-10 S"))
        ' Lower-case axis letters and the trailing s are accepted too.
        Assert.Equal(True, rig.Msg("SetFPP:x50 y-2.5 z3 s"))
        ' LED 306 lights for the MPP point and LED 307 for the FPP point.
        Assert.Equal({True, True}, {rig.UC.GetLED(306), rig.UC.GetLED(307)})
    End Sub
End Class
