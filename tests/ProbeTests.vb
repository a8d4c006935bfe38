''' <summary>The probe modes, on workpiece faces in machine coordinates (axes 1..6 = X..C).</summary>
Public Class ProbeTests
    Private Function Results(ByVal rig As Rig, ParamArray fields As Integer()) As String()
        ' The field texts come back in the order the numbers were passed.
        Return fields.Select(Function(f) rig.Field(f)).ToArray()
    End Function

    <Fact>
    Public Sub SimpleProbeZeroesTheProbedAxis()
        Dim rig As New Rig()
        rig.Surface(1, 12)
        rig.Mode(2, 1, 20)
        rig.Press(851)
        rig.Probe()
        Assert.Contains("Probed successfully.", rig.Status())
        ' Zeroing writes the touched position, 12, as fixture 1's X offset.
        Assert.Contains("G10 L2 P1 X12.000000", rig.Code())
        Assert.Equal("0.0000", rig.Field(2711))
        ' After zeroing, the result reads 0 and field 97 holds -12.
        Assert.Equal(-12.0, rig.UC.Getfielddouble(True, 97))
    End Sub

    <Fact>
    Public Sub ZeroOnAllOffsetsWithProbeOffset()
        Dim rig As New Rig()
        rig.Surface(2, -8)
        rig.Mode(2, 2, -20)
        rig.Press(851)
        rig.Press(852)
        rig.Press(886)
        rig.Type(2742, "1.5")
        rig.Probe()
        For fixture = 1 To 6
            ' With zero-all on, the touch at -8 less the 1.5 probe offset, -9.5, is written into Y
            ' for each of the six fixtures.
            Assert.Contains("G10 L2 P" & fixture & " Y-9.500000", rig.Code())
        Next
        ' 133 + 6 * 5 + 1 steps six fields per fixture past fixture 1 to fixture 6, and one more
        ' to Y.
        Assert.Equal(-9.5, rig.UC.Getfielddouble(True, 133 + 6 * 5 + 1))
    End Sub

    <Fact>
    Public Sub AngleFromATiltedFace()
        Dim rig As New Rig()
        rig.Surface(1, 12, 2, 0.1)
        rig.Mode(3, 1, 20, axisC:=2, c:=10)
        rig.Probe()
        Assert.Contains("Angle probed successfully.", rig.Status())
        ' The face tilts by 0.1 along axis 2, so the angle is atan(0.1) = 5.7106 degrees.
        Assert.Equal("5.7106", rig.Field(2715))
        ' After the angle probe, the machine is back at X0 Y0.
        Assert.Equal({0.0, 0.0}, {rig.UC.Getfielddouble(True, 871), rig.UC.Getfielddouble(True, 872)})
    End Sub

    <Fact>
    Public Sub PocketGivesBothWallsSizeAndCentre()
        Dim rig As New Rig()
        rig.Surface(1, 40)
        rig.Surface(1, -10)
        rig.Mode(4, 1, 50)
        rig.Probe()
        ' The walls at 40 and -10 give a size of 40 - (-10) = 50 and a centre of (40 + (-10)) / 2
        ' = 15.
        Assert.Equal({"40.0000", "-10.0000", "50.0000", "15.0000"}, Results(rig, 2711, 2712, 2713, 2714))
        ' The probe ends over the centre, at X = 15.
        Assert.Equal(15.0, rig.UC.Getfielddouble(True, 871))
    End Sub

    <Fact>
    Public Sub OuterOverTheWorkpiece()
        Dim rig As New Rig()
        rig.Surface(1, 30)
        rig.Surface(1, -20)
        ' Axis C is 3 with c = -10, so the probe steps down in Z to get over the workpiece.
        rig.Mode(5, 1, 50, axisC:=3, c:=-10)
        rig.Probe()
        Assert.Contains("Outer probed successfully.", rig.Status())
        Assert.Equal({"30.0000", "-20.0000", "50.0000", "5.0000"}, Results(rig, 2711, 2712, 2713, 2714))
        ' The probe ends over the centre at (30 + (-20)) / 2 = 5, with Z back at 0.
        Assert.Equal({5.0, 0.0}, {rig.UC.Getfielddouble(True, 871), rig.UC.Getfielddouble(True, 873)})
    End Sub

    <Fact>
    Public Sub InnerCornerProbesBothWalls()
        Dim rig As New Rig()
        rig.Surface(1, -5)
        rig.Surface(2, -7)
        rig.Mode(6, 1, 20, 2, 20)
        rig.Press(813)
        ' Button 813 picks the corner. Without a pick, RuleTests shows the probe is refused.
        rig.Probe()
        Assert.Contains("Inner corner probed successfully.", rig.Status())
        ' Field 2711 holds the Axis1 result and field 2716 the first Axis2 result.
        Assert.Equal({"-5.0000", "-7.0000"}, Results(rig, 2711, 2716))
    End Sub

    <Fact>
    Public Sub OuterCornerGoesAroundTheCorner()
        Dim rig As New Rig()
        rig.Surface(1, 5)
        rig.Surface(2, 7)
        rig.Mode(7, 1, 20, 2, 20)
        rig.Press(817)
        rig.Probe()
        Assert.Contains("Outer corner probed successfully.", rig.Status())
        Assert.Equal({"5.0000", "7.0000"}, Results(rig, 2711, 2716))
        ' After the X touch, the probe moves out to P1 = 20 before probing Y, so it goes around
        ' the corner.
        Assert.Contains("G00 X20.000000|G31 Y20.000000", rig.Code())
    End Sub

    <Theory>
    <InlineData(8, "Rectangle probed successfully.")>
    <InlineData(9, "Circle probed successfully.")>
    Public Sub InnerRectangleAndCircle(ByVal mode As Integer, ByVal done As String)
        Dim rig As New Rig()
        For Each face In {40, -10}
            rig.Surface(1, face)
            ' Y gets faces at half the X values: 20 and -5.
            rig.Surface(2, face / 2)
        Next
        rig.Mode(mode, 1, 50, 2, 50)
        rig.Probe()
        Assert.Contains(done, rig.Status())
        ' Fields 2711 to 2714 hold X's two walls, size and centre. Fields 2716 to 2719 hold the
        ' same for Y: size 20 - (-5) = 25, centre 7.5.
        Assert.Equal({"40.0000", "-10.0000", "50.0000", "15.0000", "20.0000", "-5.0000", "25.0000", "7.5000"}, Results(rig, 2711, 2712, 2713, 2714, 2716, 2717, 2718, 2719))
        ' Both modes end over the centre, at (15, 7.5).
        Assert.Equal({15.0, 7.5}, {rig.UC.Getfielddouble(True, 871), rig.UC.Getfielddouble(True, 872)})
    End Sub

    <Theory>
    <InlineData(10, "Rectangle outer probed successfully.")>
    <InlineData(11, "Circle outer probed successfully.")>
    Public Sub OuterRectangleAndCircle(ByVal mode As Integer, ByVal done As String)
        Dim rig As New Rig()
        For Each face In {30, -20}
            rig.Surface(1, face)
            ' The Y faces are the X faces plus 2: 32 and -18.
            rig.Surface(2, face + 2)
        Next
        rig.Mode(mode, 1, 50, 2, 50, 3, -10)
        rig.Probe()
        Assert.Contains(done, rig.Status())
        ' Y's size stays 50 and its centre moves to (32 + (-18)) / 2 = 7.
        Assert.Equal({"30.0000", "-20.0000", "50.0000", "5.0000", "32.0000", "-18.0000", "50.0000", "7.0000"}, Results(rig, 2711, 2712, 2713, 2714, 2716, 2717, 2718, 2719))
    End Sub
End Class
