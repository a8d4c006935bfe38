' Runs the plugin's probing sequences: the tool-probe buttons that save, visit and reference
' mobile and fixed probe positions, a tool-probe wrapper, and the edge, pocket, outer-width,
' corner and angle finders. Every finder is built on NormalProbe or FastProbe, which leave the
' gage-corrected touch position in LastProbeMachCorr; callers read that field right after the
' probe call returns, before the next probe overwrites it. Moves are queued as G-code lists and
' sent through CodeListSync or CodeSync, and each sequence stops at the first failed step and
' returns False. Shared state includes Results, the LastProbeMach array, the saved mobile and
' fixed coordinate sets, and the reference bases and workpiece offsets derived from them.
Imports Plugininterface

Partial Public Class UCCNCplugin

    ''' <summary>
    ''' Moves to the saved mobile probe position, shifted by the active tool's mobile offset when
    ''' one exists, and returns SafeMoveTo's result. No step returns early, so the button pressed
    ''' here is released on every path.
    ''' </summary>
    Private Function GotoMobileProbePosition() As Boolean
        ' clear button and take it up!
        UC.Switchbutton(True, True, GotoProbePosBtn)

        ' check whether we have the right tool active,
        ' before deciding where to move
        Dim i As Integer = UC.Getfieldint(True, _ActiveToolNumber)
        ' Polls the controller's active tool field every 10 ms until it equals LastTool. The
        ' offset decision below is therefore made for the tool the plugin has recorded.
        Do While LastTool <> i
            Threading.Thread.Sleep(10)
            i = UC.Getfieldint(True, _ActiveToolNumber)
        Loop

        Dim Success As Boolean = False
        Dim ProbeMCPos As New AllAxes(Me)
        If CurrentToolHasOffset = True Then
            ' calculate the real inner probe pos for current tool
            DebugInfo("Offset for tool " & LastTool.ToString & ": " & MobileToolOffset.ToString(True))
            ' Each of the six axes gets the saved probe coordinate plus the tool offset and keeps
            ' the saved Move flag. For example, a probe value of -80.0 with a tool offset of 12.5
            ' gives -67.5.
            For axis As Integer = 1 To 6
                ProbeMCPos.SetAxis(axis, MobileProbeCoords.Axis(axis) + MobileToolOffset.Axis(axis), MobileProbeCoords.Move(axis))
            Next
            DebugInfo("  Probe tool in " & LastTool.ToString & ": " & ProbeMCPos.ToString(True))
            ' The composed position is flagged as saved, matching the stored coordinate set it was
            ' built from.
            ProbeMCPos.IsSaved = True
            Success = SafeMoveTo(ProbeMCPos)
        Else
            ' move without offset
            Success = SafeMoveTo(MobileProbeCoords)
        End If

        ' release button again
        UC.Switchbutton(True, False, GotoProbePosBtn)
        Return Success
    End Function

    ''' <summary>
    ''' Dispatches the tool-probe buttons. Every action except the axis-enable toggles runs only
    ''' while ProbeMode is ToolProbe. Saving and going to a position also require the matching
    ''' mobile or fixed sub-mode and no active reset.
    ''' </summary>
    Private Sub MobileAndFixedProbeButtons(ByVal Buttonnumber As Integer)
        Dim ActiveState As Boolean

        Select Case Buttonnumber

            Case SetAsMobileProbePosBtn
                If ProbeMode = PMode.ToolProbe And ToolProbeMode = TPMode.Mobile Then
                    If IsResetActive() Then Return

                    UC.Switchbutton(True, True, SetAsMobileProbePosBtn)
                    SetAsMobileProbePos()
                    UC.Switchbutton(True, False, SetAsMobileProbePosBtn)
                End If

            Case SetAsFixedProbePosBtn
                If ProbeMode = PMode.ToolProbe And ToolProbeMode = TPMode.Fixed Then
                    If IsResetActive() Then Return

                    UC.Switchbutton(True, True, SetAsFixedProbePosBtn)
                    SetAsFixedProbePos()
                    UC.Switchbutton(True, False, SetAsFixedProbePosBtn)
                End If

            Case GotoProbePosBtn
                If ProbeMode = PMode.ToolProbe Then
                    If ToolProbeMode = TPMode.Mobile Then ' Mobile probe mode selected
                        If IsResetActive() Then Return
                        ' Going to a position also requires all axes to be referenced and a saved
                        ' position; an unsaved position only produces a status message.
                        If Not CheckAllReferenced() Then Return
                        If MobileProbeCoords.IsSaved Then
                            GotoMobileProbePosition()
                        Else
                            DebugInfoStat("Mobile probe position is not set!")
                        End If

                    ElseIf ToolProbeMode = TPMode.Fixed Then ' Fixed probe mode selected
                        If IsResetActive() Then Return
                        If Not CheckAllReferenced() Then Return
                        If FixedProbeCoords.IsSaved Then
                            UC.Switchbutton(True, True, GotoProbePosBtn)
                            SafeMoveTo(FixedProbeCoords)
                            UC.Switchbutton(True, False, GotoProbePosBtn)
                        Else
                            DebugInfoStat("Fixed probe position is not set!")
                        End If
                    End If
                End If

            ' The reference buttons do not check the sub-mode here, because ReferenceAsWorkpiece
            ' branches on ToolProbeMode itself.
            Case RefCurrentAsWpBtn
                If ProbeMode = PMode.ToolProbe Then
                    UC.Switchbutton(True, True, RefCurrentAsWpBtn)
                    ReferenceAsWorkpiece(True)
                    UC.Switchbutton(True, False, RefCurrentAsWpBtn)
                End If

            Case RefProbeAsWpBtn
                If ProbeMode = PMode.ToolProbe Then
                    UC.Switchbutton(True, True, RefProbeAsWpBtn)
                    ReferenceAsWorkpiece(False)
                    UC.Switchbutton(True, False, RefProbeAsWpBtn)
                End If

            Case MobileProbePosAEnaBtn, MobileProbePosBEnaBtn, MobileProbePosCEnaBtn, _
                FixedProbePosAEnaBtn, FixedProbePosBEnaBtn, FixedProbePosCEnaBtn
                ' The new state is the inverse of the button's current state. Switching an axis on
                ' is refused when the MSettings entry for that axis (4, 5 or 6) is false, while
                ' switching it off always succeeds.
                ActiveState = Not UC.Getbuttonstate(Buttonnumber)
                Select Case Buttonnumber
                    Case MobileProbePosAEnaBtn
                        If ActiveState And Not MSettings(4) Then ActiveState = False
                        MobileProbeCoords.Move(4) = ActiveState
                    Case MobileProbePosBEnaBtn
                        If ActiveState And Not MSettings(5) Then ActiveState = False
                        MobileProbeCoords.Move(5) = ActiveState
                    Case MobileProbePosCEnaBtn
                        If ActiveState And Not MSettings(6) Then ActiveState = False
                        MobileProbeCoords.Move(6) = ActiveState
                    Case FixedProbePosAEnaBtn
                        If ActiveState And Not MSettings(4) Then ActiveState = False
                        FixedProbeCoords.Move(4) = ActiveState
                    Case FixedProbePosBEnaBtn
                        If ActiveState And Not MSettings(5) Then ActiveState = False
                        FixedProbeCoords.Move(5) = ActiveState
                    Case FixedProbePosCEnaBtn
                        If ActiveState And Not MSettings(6) Then ActiveState = False
                        FixedProbeCoords.Move(6) = ActiveState
                End Select
                ' Both displays are redrawn, which sets the buttons back from the Move flags, so a
                ' refused toggle shows up unpressed again.
                ShowMobileProbePos()
                ShowFixedProbePos()
        End Select
    End Sub

    ''' <summary>
    ''' Stores the current machine position as the mobile probe position after confirmation. Saving
    ''' is refused while the current tool has a mobile offset, since GotoMobileProbePosition adds
    ''' that offset on top of the stored position. Saving also clears MobileWpReferenced, because
    ''' any earlier workpiece reference was measured against the old position.
    ''' </summary>
    Private Sub SetAsMobileProbePos()
        If Not CheckAllReferenced() Then Return

        If CurrentToolHasOffset = True Then
            DebugInfoStat("Cannot save position when tool has mobile probe offset")
            Return
        End If

        If Confirm("Save current as mobile probe position?") Then
            MobileProbeCoords.SaveCurrentMach()
            MobileWpReferenced = False
            ShowMobileProbePos()
            DebugInfoStat("Mobile probe position saved")
        End If
    End Sub

    ''' <summary>
    ''' Saves the fixed probe position and immediately probes the tool there to set FixedRefBase.
    ''' IsSaved is held False from saving until the probe succeeds, so a cancelled or failed probe
    ''' leaves the coordinates stored but rejected by the goto and reference buttons.
    ''' </summary>
    Private Sub SetAsFixedProbePos()
        If Not CheckAllReferenced() Then Return

        If Confirm("Save current as fixed probe position and start probing?") Then
            FixedProbeCoords.SaveCurrentMach()
            ' The plane is stored with the position, and fixed referencing in ReferenceAsWorkpiece
            ' is refused on any other plane.
            FixedProbeCoords.Plane = LastModals.Plane
            FixedProbeCoords.IsSaved = False
            FixedWpReferenced = False
            ShowFixedProbePos()

            If Not CheckSystemState(New Modals(Me)) Then Return
            If Not ToolProbe(False) Then Return
            ' LastProbeMachCorr still holds the corrected touch from ToolProbe(False), and that
            ' touch becomes the fixed reference base.
            FixedRefBase = LastProbeMachCorr
            FixedProbeCoords.IsSaved = True
            DebugInfoStat("Fixed probe position saved")
            DebugInfo("FixedRefBase=" & FixedRefBase.ToString("F6"))
        End If
    End Sub

    Private Sub ShowMobileProbePos()
        For x As Integer = 1 To 6
            ' Axes 1 to 6 go to fields MobileProbePosFldBase through MobileProbePosFldBase + 5;
            ' only axes 4 to 6 have enable buttons.
            UC.Setfieldtext(True, Results.FD(MobileProbeCoords.Axis(x)), MobileProbePosFldBase + x - 1)
        Next
        UC.Switchbutton(True, MobileProbeCoords.Move(4), MobileProbePosAEnaBtn)
        UC.Switchbutton(True, MobileProbeCoords.Move(5), MobileProbePosBEnaBtn)
        UC.Switchbutton(True, MobileProbeCoords.Move(6), MobileProbePosCEnaBtn)
        UC.SetLED(MobileWpReferenced, MobileWpReferencedLED)
    End Sub

    Private Sub ShowFixedProbePos()
        For x As Integer = 1 To 6
            UC.Setfieldtext(True, Results.FD(FixedProbeCoords.Axis(x)), FixedProbePosFldBase + x - 1)
        Next
        UC.Switchbutton(True, FixedProbeCoords.Move(4), FixedProbePosAEnaBtn)
        UC.Switchbutton(True, FixedProbeCoords.Move(5), FixedProbePosBEnaBtn)
        UC.Switchbutton(True, FixedProbeCoords.Move(6), FixedProbePosCEnaBtn)
        UC.SetLED(FixedWpReferenced, FixedWpReferencedLED)
    End Sub

    ''' <summary>
    ''' Computes the workpiece offset relative to the tool probe on the axis normal to the active
    ''' plane. With current True, the workpiece value is the present position; otherwise it comes
    ''' from probing. In mobile mode the machine then probes the tool at the mobile position and
    ''' returns to the start. In fixed mode the offset is taken against the FixedRefBase stored when
    ''' the position was saved.
    ''' </summary>
    Private Sub ReferenceAsWorkpiece(ByVal current As Boolean)
        Dim WorkAxis As Integer
        ' The measured axis is index 3 - Plane throughout, so Plane 0 selects axis 3 and Plane 2
        ' selects axis 1.
        WorkAxis = LastModals.Plane

        Dim CurrentPos As New AllAxes(Me)
        CurrentPos.SaveCurrentMach()
        DebugInfo("Start from " & CurrentPos.ToString())

        DebugInfo("Reference " & IIf(current = True, "current", "probe"))
        If ToolProbeMode = TPMode.Mobile Then 'Mobile probe mode selected
            If IsResetActive() Then Return
            If Not CheckAllReferenced() Then Return
            If Not MobileProbeCoords.IsSaved Then
                DebugInfoStat("Mobile probe position is not set!")
                Return
            End If

            VarsFromFields()

            Dim StartPos As New AllAxes(Me)
            StartPos.SaveCurrentMach()

            ' invalidate current result
            MobileWpReferenced = False
            ' The cleared LED is shown before any move, so every early return below leaves the
            ' mobile reference visibly invalid.
            ShowMobileProbePos()

            If Not CheckSystemState(New Modals(Me)) Then Return

            Dim CurrentWpMachPos As Double
            If current Then
                ' The workpiece value is the start position on the measured axis, shifted by minus
                ' the gage height when Axis1CountGage is set. For example, a start of -50.0 with a
                ' gage of 10.0 gives -60.0.
                CurrentWpMachPos = StartPos.Axis(3 - WorkAxis)
                Dim WpGageOffset As Double = IIf(Axis1CountGage, -pGageHeight, 0)
                DebugInfo(AxisName(3 - WorkAxis) & " current mach: " & CurrentWpMachPos.ToString("F6") & " corr: " & WpGageOffset.ToString("F6"))
                CurrentWpMachPos += WpGageOffset
            Else
                ' Read the probes one by one and record reference value
                If Not ToolProbe(True) Then Return
                ' The workpiece touch from ToolProbe(True) is copied here, before the probe at the
                ' mobile position overwrites LastProbeMachCorr.
                CurrentWpMachPos = LastProbeMachCorr
            End If

            If Not Confirm("The machine will probe in mobile probe position to reference the workpiece", MessageBoxButtons.OKCancel) Then Return
            ' The optional aux macro is called with E5, E6, E7 and E8 between the steps, and any
            ' failure aborts with the reference left invalid.
            If _doAuxMacro Then
                If Not CodeSync(_AuxMacro & " E5") Then Return
            End If

            If Not GotoMobileProbePosition() Then Return

            If _doAuxMacro Then
                If Not CodeSync(_AuxMacro & " E6") Then Return
            End If

            ' The tool is probed at the mobile probe position with gage correction disabled.
            If Not ToolProbe(False) Then Return

            If _doAuxMacro Then
                If Not CodeSync(_AuxMacro & " E7") Then Return
            End If

            ' Return into original work position
            If Not SafeMoveTo(StartPos) Then Return

            If _doAuxMacro Then
                If Not CodeSync(_AuxMacro & " E8") Then Return
            End If

            MobileProbeCoords.Plane = WorkAxis
            ' The touch measured at the mobile probe is read here, after the return move, as the
            ' mobile reference base.
            MobileRefBase = LastProbeMachCorr

            ' For example, a workpiece value of -60.0 and a reference base of -75.0 give an offset
            ' of 15.0.
            MobileWpOffset = CurrentWpMachPos - MobileRefBase
            MobileWpReferenced = True
            ' Zero the probed position
            DebugInfo("MobileRefBase=" & MobileRefBase.ToString("F6"))
            ' The axis is zeroed at the workpiece value, not at the probe reading.
            If ZeroProbedAxis Then ZeroAxis(3 - WorkAxis, CurrentWpMachPos)
            ShowMobileProbePos()
            DebugInfo("MobileWpOffset=" & MobileWpOffset.ToString("F6"))
        ElseIf ToolProbeMode = TPMode.Fixed Then 'Fixed probe mode selected
            If IsResetActive() Then Return
            If Not CheckAllReferenced() Then Return
            If Not FixedProbeCoords.IsSaved Then
                DebugInfoStat("Fixed probe position is not set!")
                Return
            End If
            ' A fixed probe position saved on one plane measures a different axis, so it is
            ' rejected on any other plane.
            If FixedProbeCoords.Plane <> WorkAxis Then
                DebugInfoStat("Fixed probe position is invalid on this plane!")
                Return
            End If
            If current Then
                ' No probing is done here: for example, a machine coordinate of -40.0 against a
                ' FixedRefBase of -70.0 gives an offset of 30.0.
                FixedWpOffset = GetMachCoord(3 - WorkAxis) - FixedRefBase
                FixedWpReferenced = True
            Else
                ' Read the probes one by one and record reference value
                FixedWpReferenced = False
                ShowFixedProbePos()
                ' The flag takes ToolProbe's result directly, so the offset changes only on
                ' success; on failure the old offset stays, but the LED shows the workpiece as
                ' unreferenced.
                FixedWpReferenced = ToolProbe(True)
                If FixedWpReferenced Then
                    FixedWpOffset = LastProbeMachCorr - FixedRefBase
                End If
            End If
            ShowFixedProbePos()
            DebugInfo("FixedWpOffset=" & FixedWpOffset.ToString("F6"))
        End If
        DebugInfoStat("Workpiece referenced successfully.")
    End Sub

    ''' <summary>
    ''' Runs ToolProbeExec with temporary settings and stores its result in ToolProbeResult. The
    ''' gage and diameter flags are restored whether the probe succeeds or fails. Afterwards the
    ''' captured modal state and feed rate are sent back, and a failure triggers the cycle stop
    ''' button.
    ''' </summary>
    Private Sub ToolProbeThread(ByVal EnableGage As Boolean)
        Dim CurrentFeed As Double = UC.getcurrentfeedrate()
        Dim CurrentModals As New Modals(Me)
        VarsFromFields()
        DebugInfo(DebugParams())
        ' Switches to absolute distance and units-per-minute feed for the probe moves. If this
        ' fails, the method returns before any flag is changed.
        If Not CodeSync("G90 G94") Then Return
        Dim backupAxis1CountGage As Boolean = Axis1CountGage : Dim backupAxis1CountDia As Boolean = Axis1CountDia
        ' Gage correction stays on only if both the user setting and EnableGage allow it, and
        ' diameter correction is always off while tool probing. The buttons mirror these temporary
        ' values.
        Axis1CountGage = Axis1CountGage And EnableGage : UC.Switchbutton(True, Axis1CountGage, Axis1CountGageBtn)
        Axis1CountDia = False : UC.Switchbutton(True, Axis1CountDia, Axis1CountDiaBtn)

        ' Löschen der Anzeige und Ergebnis-Datenbank
        Results.Clear()
        ClearLastProbeMachArray()

        Dim CurrentPos As New AllAxes(Me)
        CurrentPos.SaveCurrentMach()
        DebugInfo("Start from " & CurrentPos.ToString())
        ToolProbeResult = ToolProbeExec()
        Axis1CountGage = backupAxis1CountGage : UC.Switchbutton(True, Axis1CountGage, Axis1CountGageBtn)
        Axis1CountDia = backupAxis1CountDia : UC.Switchbutton(True, Axis1CountDia, Axis1CountDiaBtn)

        ' Restores the motion, distance and feed modes captured at entry; for example, a captured
        ' feed of 500 is sent as F500.0000.
        CodeSync(CurrentModals.MotionMode & " " & CurrentModals.DistMode & " " & CurrentModals.FeedModeStr & " F" & CurrentFeed.ToString("F4"))
        If Not ToolProbeResult Then UC.Callbutton(_CycleStopBtn)
    End Sub

    ''' <summary>
    ''' Sets IsToolProbe, probes once along axis 1 in the positive direction and rapids back to the
    ''' starting work coordinate. Callers read LastProbeMachCorr after this returns to get that
    ''' touch.
    ''' </summary>
    Private Function ToolProbeExec() As Boolean
        Dim CurrentWpPos1 As Double = GetWorkCoord(pAxis1)
        Dim GCode As New List(Of String)

        IsToolProbe = True

        ' Z-Messung
        If Not NormalProbe(1, 1, True) Then Return False

        GCode.Clear()
        ' M213 is queued only while the safe probe LED is off; NormalProbe queues M214 before G31
        ' when it is on.
        If Not UC.GetLED(_SafeProbeModeLED) Then GCode.Add("M213") ' Origin offset deactivated
        GCode.Add(G00str(pAxis1, CurrentWpPos1))
        If Not CodeListSync(GCode) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Probes a single edge along axis 1 in the positive direction, returns to the start, then
    ''' records the touch and optionally zeroes the axis at it.
    ''' </summary>
    Private Function FindSimple() As Boolean
        Dim CurrentWpPos As Double
        CurrentWpPos = GetWorkCoord(pAxis1)
        Dim GCode As New List(Of String)

        If Not NormalProbe(1, 1, True) Then Return False

        GCode.Clear()
        If UC.GetLED(_SafeProbeModeLED) = False Then GCode.Add("M213")
        GCode.Add(G00str(pAxis1, CurrentWpPos))
        If Not CodeListSync(GCode) Then Return False

        SetLastProbeMachArrayAxis(pAxis1, LastProbeMachCorr)
        If ZeroProbedAxis Then ZeroAxis(pAxis1, LastProbeMachCorr)
        Return True
    End Function

    Private Function NormalFindPocket(ByVal AxisNo As Integer) As Boolean
        Return FindPocket(AxisNo, False)
    End Function

    Private Function FastFindPocket(ByVal AxisNo As Integer) As Boolean
        Return FindPocket(AxisNo, True)
    End Function

    ''' <summary>
    ''' Centers on a pocket along one axis. It probes in the positive direction, returns to the
    ''' start, probes in the negative direction, then rapids to the midpoint of the two touches and
    ''' records it.
    ''' </summary>
    Private Function FindPocket(ByVal AxisNo As Integer, ByVal DoFastProbe As Boolean) As Boolean
        ' AxisNo 1 selects pAxis1; any other value selects pAxis2.
        Dim pAxis As Integer = IIf(AxisNo = 1, pAxis1, pAxis2)
        Dim CurrentWpPos As Double
        Dim CurrentWpMachPos1 As Double, CurrentWpMachPos2 As Double, MachPos As Double
        CurrentWpPos = GetWorkCoord(pAxis)
        Dim GCode As New List(Of String)

        ' Only this axis's results are cleared, so a pocket found earlier on the other axis stays
        ' in Results.
        Results.Clear(AxisNo)

        If DoFastProbe Then
            If Not FastProbe(AxisNo, 1, True) Then Return False
        Else
            If Not NormalProbe(AxisNo, 1, True) Then Return False
        End If
        CurrentWpMachPos1 = LastProbeMachCorr

        ' Pullback & 2nd Value
        GCode.Clear()
        If Not UC.GetLED(_SafeProbeModeLED) Then GCode.Add("M213") ' Origin offset deactivated
        GCode.Add(G00str(pAxis, CurrentWpPos))
        If Not CodeListSync(GCode) Then Return False


        ' Sampling 2
        If DoFastProbe Then
            If Not FastProbe(AxisNo, 2, False) Then Return False
        Else
            If Not NormalProbe(AxisNo, 2, False) Then Return False
        End If
        CurrentWpMachPos2 = LastProbeMachCorr

        ' The midpoint of the two touches: for example, touches at 40.0 and 10.0 give 10 + 30/2 =
        ' 25.0.
        MachPos = CurrentWpMachPos2 + (CurrentWpMachPos1 - CurrentWpMachPos2) / 2

        GCode.Clear()
        If Not UC.GetLED(_SafeProbeModeLED) Then GCode.Add("M213") ' Origin offset deactivated
        ' The center is a machine coordinate, so it is reached with the G53 helper rather than
        ' G00str, which the other moves use with work coordinates.
        GCode.Add(G00G53str(pAxis, MachPos))
        If Not CodeListSync(GCode) Then Return False

        SetLastProbeMachArrayAxis(pAxis, MachPos)
        If ZeroProbedAxis Then
            ZeroAxis(pAxis, MachPos)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Probes two walls of an inner corner from the current point, one axis after the other, each
    ''' in its own direction. Each axis is returned to its start before the next step, and both
    ''' touches are recorded.
    ''' </summary>
    Private Function FindInnerCorner(ByVal AxisNo1 As Integer, ByVal DoPositive1 As Boolean, ByVal AxisNo2 As Integer, ByVal DoPositive2 As Boolean) As Boolean
        'AxisNo = 1 X / AxisNo = 2 Y
        Dim pAxis1 As Integer = IIf(AxisNo1 = 1, Me.pAxis1, Me.pAxis2)
        Dim pAxis2 As Integer = IIf(AxisNo2 = 1, Me.pAxis1, Me.pAxis2)
        Dim CurrentWpPos1 As Double, CurrentWpPos2 As Double, CurrentWpMachPos1 As Double, CurrentWpMachPos2 As Double
        CurrentWpPos1 = GetWorkCoord(pAxis1)
        CurrentWpPos2 = GetWorkCoord(pAxis2)
        CurrentWpMachPos1 = Nothing
        CurrentWpMachPos2 = Nothing
        Dim GCode As New List(Of String)

        ' The second wall is probed only after the first axis is back at its start, so both probes
        ' leave from the original point.
        If Not NormalProbe(AxisNo1, 1, DoPositive1) Then Return False
        CurrentWpMachPos1 = LastProbeMachCorr

        GCode.Clear()
        If Not UC.GetLED(_SafeProbeModeLED) Then GCode.Add("M213") ' Origin offset deactivated
        GCode.Add(G00str(pAxis1, CurrentWpPos1))
        If Not CodeListSync(GCode) Then Return False

        If Not NormalProbe(AxisNo2, 1, DoPositive2) Then Return False
        CurrentWpMachPos2 = LastProbeMachCorr

        GCode.Clear()
        If Not UC.GetLED(_SafeProbeModeLED) Then GCode.Add("M213") ' Origin offset deactivated
        GCode.Add(G00str(pAxis2, CurrentWpPos2))
        If Not CodeListSync(GCode) Then Return False

        SetLastProbeMachArrayAxis(pAxis1, CurrentWpMachPos1)
        SetLastProbeMachArrayAxis(pAxis2, CurrentWpMachPos2)

        If ZeroProbedAxis Then
            ' VB's And evaluates both operands, so both axes are always zeroed; the result is
            ' False if either call fails.
            Return ZeroAxis(pAxis1, CurrentWpMachPos1) And ZeroAxis(pAxis2, CurrentWpMachPos2)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Probes an outer corner. Each edge is approached from a point offset along the other axis by
    ''' that axis's probe distance, in that axis's probe direction. For example, starting at 0,0
    ''' with DoPositive1 True and pAxis1P = 10, it rapids axis 1 to 10 and probes along axis 2. It
    ''' then returns to the start, offsets axis 2 and probes along axis 1.
    ''' </summary>
    Private Function FindOuterCorner(ByVal AxisNo1 As Integer, ByVal DoPositive1 As Boolean, ByVal AxisNo2 As Integer, ByVal DoPositive2 As Boolean) As Boolean
        Dim pAxis1, pAxis2 As Integer
        Dim pAxis1P, pAxis2P As Double
        If AxisNo1 = 1 Then
            pAxis1 = Me.pAxis1
            pAxis1P = Me.pAxis1P
        Else
            pAxis1 = Me.pAxis2
            pAxis1P = Me.pAxis2P
        End If
        If AxisNo2 = 1 Then
            pAxis2 = Me.pAxis1
            pAxis2P = Me.pAxis1P
        Else
            pAxis2 = Me.pAxis2
            pAxis2P = Me.pAxis2P
        End If

        Dim CurrentWpPos1 As Double, CurrentWpPos2 As Double, CurrentWpMachPos1 As Double, CurrentWpMachPos2 As Double, MachPos As Double
        CurrentWpPos1 = GetWorkCoord(pAxis1)
        CurrentWpPos2 = GetWorkCoord(pAxis2)
        CurrentWpMachPos1 = Nothing
        CurrentWpMachPos2 = Nothing
        Dim GCode As New List(Of String)

        ' Despite its name, MachPos holds a work coordinate here: the start position plus or minus
        ' the probe distance.
        MachPos = CurrentWpPos1 + IIf(DoPositive1, pAxis1P, -pAxis1P)
        GCode.Clear()
        If Not UC.GetLED(_SafeProbeModeLED) Then GCode.Add("M213") ' Origin offset deactivated
        GCode.Add(G00str(pAxis1, MachPos))
        If Not CodeListSync(GCode) Then Return False

        If Not NormalProbe(AxisNo2, 1, DoPositive2) Then Return False
        CurrentWpMachPos2 = LastProbeMachCorr

        GCode.Clear()
        If Not UC.GetLED(_SafeProbeModeLED) Then GCode.Add("M213") ' Origin offset deactivated
        ' Axis 2 is returned first, then axis 1, and only then is axis 2 offset for the second
        ' probe.
        GCode.Add(G00str(pAxis2, CurrentWpPos2))
        GCode.Add(G00str(pAxis1, CurrentWpPos1))
        MachPos = CurrentWpPos2 + IIf(DoPositive2, pAxis2P, -pAxis2P)
        GCode.Add(G00str(pAxis2, MachPos))
        If Not CodeListSync(GCode) Then Return False

        If Not NormalProbe(AxisNo1, 1, DoPositive1) Then Return False
        CurrentWpMachPos1 = LastProbeMachCorr

        GCode.Clear()
        If Not UC.GetLED(_SafeProbeModeLED) Then GCode.Add("M213") ' Origin offset deactivated
        ' After the second probe, axis 1 returns before axis 2, undoing the moves in reverse
        ' order.
        GCode.Add(G00str(pAxis1, CurrentWpPos1))
        GCode.Add(G00str(pAxis2, CurrentWpPos2))
        If Not CodeListSync(GCode) Then Return False

        SetLastProbeMachArrayAxis(pAxis1, CurrentWpMachPos1)
        SetLastProbeMachArrayAxis(pAxis2, CurrentWpMachPos2)

        If ZeroProbedAxis Then
            Return ZeroAxis(pAxis1, CurrentWpMachPos1) And ZeroAxis(pAxis2, CurrentWpMachPos2)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Measures an edge's angle from two probes along axis 1, taken pAxisCC apart along pAxisC. The
    ''' result is stored in Results, and the machine finishes at the start point.
    ''' </summary>
    Private Function FindAngle() As Boolean
        Dim Angle As Double
        Dim CurrentWpPos As Double, CurrentWpPos2 As Double, CurrentWpMachPos As Double, CurrentWpMachPos2 As Double, MachPos As Double
        CurrentWpPos = GetWorkCoord(pAxis1)
        CurrentWpPos2 = GetWorkCoord(pAxisC)
        Dim GCode As New List(Of String)


        'Sampling 1
        If Not NormalProbe(1, 1, True) Then Return False
        CurrentWpMachPos = LastProbeMachCorr

        GCode.Clear()
        If Not UC.GetLED(_SafeProbeModeLED) Then GCode.Add("M213") ' Origin offset deactivated
        GCode.Add(G00str(pAxis1, CurrentWpPos))
        ' The second sample starts from the same axis 1 position, shifted by pAxisCC along pAxisC.
        MachPos = CurrentWpPos2 + pAxisCC
        GCode.Add(G00str(pAxisC, MachPos))
        If Not CodeListSync(GCode) Then Return False

        'Sampling 2
        If Not NormalProbe(1, 2, True) Then Return False
        CurrentWpMachPos2 = LastProbeMachCorr

        ' The angle is the arctangent of the touch difference over the spacing, in degrees; for
        ' example, a difference of 1.0 over 50.0 gives about 1.146°. A pAxisCC of zero makes the
        ' quotient infinite or NaN.
        Angle = System.Math.Atan((CurrentWpMachPos2 - CurrentWpMachPos) / pAxisCC) * 180 / Math.PI
        Results.SetAngle(Angle)

        'Move back
        GCode.Clear()
        If Not UC.GetLED(_SafeProbeModeLED) Then GCode.Add("M213") ' Origin offset deactivated
        GCode.Add(G00str(pAxis1, CurrentWpPos))
        GCode.Add(G00str(pAxisC, CurrentWpPos2))
        If Not CodeListSync(GCode) Then Return False

        Return True
    End Function

    Private Function NormalFindOuter(ByVal AxisNo As Integer) As Boolean
        Return FindOuter(AxisNo, False)
    End Function

    Private Function FastFindOuter(ByVal AxisNo As Integer) As Boolean
        Return FindOuter(AxisNo, True)
    End Function

    ''' <summary>
    ''' Centers on an outer feature along one axis. It moves past the far side by the probe
    ''' distance, steps out along pAxisC, and probes back in the negative direction. It then repeats
    ''' from the near side in the positive direction and rapids to the midpoint of the two touches.
    ''' </summary>
    Private Function FindOuter(ByVal AxisNo As Integer, ByVal DoFastProbe As Boolean) As Boolean
        Dim CurrentWpMachPos, CurrentWpMachPos2, CurrentWpPos, CurrentWpPos2, MachPos, CenterPos As Double
        Dim pAxis As Integer
        Dim pAxisP As Double
        If AxisNo = 1 Then
            pAxis = pAxis1
            pAxisP = pAxis1P
        Else
            pAxis = pAxis2
            pAxisP = pAxis2P
        End If

        CurrentWpPos = GetWorkCoord(pAxis)
        CurrentWpPos2 = GetWorkCoord(pAxisC)
        MachPos = Nothing
        Dim GCode As New List(Of String)

        Results.Clear(AxisNo)

        'Sample 1
        GCode.Clear()
        If Not UC.GetLED(_SafeProbeModeLED) Then GCode.Add("M213") ' Origin offset deactivated
        ' Moves along the probed axis first, then along pAxisC.
        MachPos = CurrentWpPos + pAxisP
        GCode.Add(G00str(pAxis, MachPos))
        MachPos = CurrentWpPos2 + pAxisCC
        GCode.Add(G00str(pAxisC, MachPos))
        If Not CodeListSync(GCode) Then Return False

        'Probing
        If DoFastProbe Then
            If Not FastProbe(AxisNo, 1, False) Then Return False
        Else
            If Not NormalProbe(AxisNo, 1, False) Then Return False
        End If
        ' The far-side touch from this first probe is kept in CurrentWpMachPos2.
        CurrentWpMachPos2 = LastProbeMachCorr

        '+++++++++++Pull back+++++++++++++
        GCode.Clear()
        If Not UC.GetLED(_SafeProbeModeLED) Then GCode.Add("M213") ' Origin offset deactivated
        ' pAxisC is returned to its start before the traverse along pAxis to the other side, then
        ' stepped out again.
        MachPos = CurrentWpPos2
        GCode.Add(G00str(pAxisC, MachPos))
        MachPos = CurrentWpPos - pAxisP
        GCode.Add(G00str(pAxis, MachPos))
        MachPos = CurrentWpPos2 + pAxisCC
        GCode.Add(G00str(pAxisC, MachPos))
        If Not CodeListSync(GCode) Then Return False


        'Probing 2
        If DoFastProbe Then
            If Not FastProbe(AxisNo, 2, True) Then Return False
        Else
            If Not NormalProbe(AxisNo, 2, True) Then Return False
        End If
        CurrentWpMachPos = LastProbeMachCorr

        ' For example, a near-side touch at 10.0 and a far-side touch at 70.0 give 10 + 60/2 =
        ' 40.0.
        CenterPos = CurrentWpMachPos + (CurrentWpMachPos2 - CurrentWpMachPos) / 2
        GCode.Clear()
        If Not UC.GetLED(_SafeProbeModeLED) Then GCode.Add("M213") ' Origin offset deactivated
        MachPos = CurrentWpPos2
        ' pAxisC is returned before the move to the center, which uses machine coordinates.
        GCode.Add(G00str(pAxisC, MachPos))
        GCode.Add(G00G53str(pAxis, CenterPos))
        If Not CodeListSync(GCode) Then Return False

        SetLastProbeMachArrayAxis(pAxis, CenterPos)

        If ZeroProbedAxis Then
            ZeroAxis(pAxis, CenterPos)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Performs one probe along the chosen axis: a fast G31, a back-off, then a fine G31, or only
    ''' the fine G31 in SingleProbeMode. It ends pulled back toward the start. The gage-corrected
    ''' touch is left in LastProbeMachCorr and in Results under AxisNo and ProbeNo, and
    ''' LastProbeSuccess is set only after the fine touch. Manual probe mode delegates entirely to
    ''' ManualProbe.
    ''' </summary>
    Private Function NormalProbe(ByVal AxisNo As Integer, ByVal ProbeNo As Integer, ByVal MovePositive As Boolean) As Boolean
        If ManualProbeMode Then Return ManualProbe(AxisNo, ProbeNo, MovePositive)

        Dim pAxis As Integer
        Dim pAxisP As Double
        Dim GCode As New List(Of String)
        Dim MoveVal As Double
        Dim MoveP As Boolean

        Dim GageCorr As Double
        If AxisNo = 1 Then
            pAxis = pAxis1
            pAxisP = pAxis1P
            ' The correction adds the gage height and the probe radius when enabled; for example,
            ' a gage of 10 and a diameter of 4 give 12.
            GageCorr = IIf(Axis1CountGage, pGageHeight, 0) + IIf(Axis1CountDia, (pProbeDiameter / 2), 0)
        Else
            pAxis = pAxis2
            pAxisP = pAxis2P
            GageCorr = IIf(Axis2CountGage, pGageHeight, 0) + IIf(Axis2CountDia, (pProbeDiameter / 2), 0)
        End If
        If MovePositive = False Then pAxisP = -pAxisP

        ' The direction follows the sign of the distance after negation, so a negative stored
        ' distance with MovePositive True probes in the negative direction.
        MoveP = pAxisP >= 0 'True = MoveMode Plus / False = Move Minus
        ' The correction points along the direction of travel: 12 becomes -12 for a negative move.
        If Not MoveP Then GageCorr = -GageCorr
        Dim AxisName As String
        AxisName = Me.AxisName(pAxis)
        Dim CurrentWpPos As Double
        CurrentWpPos = GetWorkCoord(pAxis)

        Dim ProbeMacPos1, ProbeMacPos2, Movereal As Double

        'Zustände initialisieren
        ProbeMacPos2 = Nothing
        ProbeMacPos1 = Nothing
        MoveVal = Nothing
        Movereal = Nothing

        'Startposition berechnen
        ProbeMacPos2 = CurrentWpPos + pAxisP
        ' The G31 target computed above is the start work position plus the signed distance; for
        ' example, a start of 5 with a distance of -20 gives -15. In SingleProbeMode this whole
        ' distance is covered at the fine feed.
        LastProbeAxis = pAxis
        LastProbeSuccess = False

        If CheckPause() = False Then
            DebugInfoStat("Probe stopped!") : DebugInfo("---- Probe stopped! ----")
            Return False
        End If

        If Blower() = False Then
            DebugInfoStat("Probe stopped!") : DebugInfo("---- Probe stopped! ----")
            Return False
        End If

        DebugInfo("StartWork: " & AxisName & ": " & CurrentWpPos.ToString("F6"))

        'Bewegung oder Einzelprobe?

        If Not SingleProbeMode Then

            CheckProbe()

            If (IsMacroStopped()) Then
                DebugInfoStat("Probe stopped!") : DebugInfo("---- Probe stopped! ----")
                Return False
            End If

            '****************************
            'Fast-Probe
            '****************************
            GCode.Clear()
            ' M214 is queued before G31 only while the safe probe LED is on, and the optional post
            ' command follows G31.
            If UC.GetLED(_SafeProbeModeLED) = True Then GCode.Add("M214")
            GCode.Add("G31 " & AxisName & ProbeMacPos2.ToString("F6") & " F" & pFastFeed.ToString("F4"))
            If _doG31post Then GCode.Add(_G31post)

            If Not CodeListSync(GCode) Then Return False

            'Probed OK?
            If Not ProbedOK() Then
                ' A G31 that did not touch ends the probe with False, with no back-off.
                DebugInfoStat("Probe did not touch!") : DebugInfo("---- Probe did not touch: " & AxisName & "=" & GetWorkCoord(pAxis).ToString("F6") & " ---- ") : Return False
            End If

            ' The index is offset by the axis, so pAxis 3 reads 5063. The value is compared with
            ' CurrentWpPos and used as a G00 target, so it is treated in the same frame as the
            ' start position.
            ProbeMacPos1 = UC.Getvar(5061 + pAxis - 1)
            ' The fast touch is recorded; on success the fine touch later overwrites it in both
            ' LastProbeMachCorr and Results.
            LastProbeMachCorr = GetMachFromProbe(pAxis) + GageCorr
            Results.SetAxisMach(AxisNo, ProbeNo, LastProbeMachCorr)

            DebugInfo(AxisName & " fast probe: " & ProbeMacPos1.ToString("F6") & " corr: " & GageCorr.ToString("F6"))

            '****************************
            'Prepare slow probe
            '****************************
            GCode.Clear()

            If MoveP Then
                'Positiv
                MoveVal = ProbeMacPos1 - pFineDistance
                ' Backs off by the fine distance but never past the start; for example, from a
                ' start of 0 with a touch at 12.0 and a fine distance of 2, it moves to 10.0,
                ' while a touch at 1.0 is clamped to 0.
                If MoveVal < CurrentWpPos Then MoveVal = CurrentWpPos
            Else
                'Negativ
                MoveVal = ProbeMacPos1 + pFineDistance
                If MoveVal > CurrentWpPos Then MoveVal = CurrentWpPos
            End If
            GCode.Add(G00str(pAxis, MoveVal))

            ' When retract is enabled and longer than the fine distance, the probe rapids further
            ' back to the touch minus pRetract (clamped to the start) and then feeds back to the
            ' back-off point at the fast feed. This is skipped when clamping makes the two points
            ' equal.
            If EnableRetract And pRetract > pFineDistance Then
                If MoveP Then
                    'Positiv
                    Movereal = ProbeMacPos1 - pRetract
                    If Movereal < CurrentWpPos Then Movereal = CurrentWpPos
                Else
                    'Negativ
                    Movereal = ProbeMacPos1 + pRetract
                    If Movereal > CurrentWpPos Then Movereal = CurrentWpPos
                End If

                If Movereal <> MoveVal Then
                    GCode.Add("M213")
                    GCode.Add(G00str(pAxis, Movereal))
                    GCode.Add("G01 " & AxisName & MoveVal.ToString("F6") & " F" & pFastFeed.ToString("F4"))
                End If
            End If

            ' The fine target lies one fine distance past the fast touch; for example, a touch at
            ' 12 with a fine distance of 2 gives 16, so the fine probe travels from 10 to 16.
            ProbeMacPos2 = ProbeMacPos1 + IIf(MoveP, pFineDistance, -pFineDistance) * 2

            'Commands to controller
            If Not CodeListSync(GCode) Then Return False
        End If

        '****************************
        'Slow-Probe
        '****************************
        'Check Probe
        CheckProbe()

        'Kill movement if stopped
        If IsMacroStopped() Then
            DebugInfoStat("Probe stopped!") : DebugInfo("---- Probe stopped! ----")
            Return False
        End If

        GCode.Clear()
        If UC.GetLED(_SafeProbeModeLED) Then GCode.Add("M214")
        GCode.Add("G31 " & AxisName & ProbeMacPos2.ToString("F6") & " F" & pFineFeed.ToString("F4"))
        If _doG31post Then GCode.Add(_G31post)
        If Not CodeListSync(GCode) Then Return False

        'Probed OK?
        If Not ProbedOK() Then
            DebugInfoStat("Probe did not touch!") : DebugInfo("---- Probe did not touch: " & AxisName & "=" & GetWorkCoord(pAxis).ToString("F6") & " ---- ") : Return False
        End If

        ' The fine touch is read from the same variable as the fast one, and LastProbeSuccess is
        ' set before the pull-back move.
        ProbeMacPos1 = UC.Getvar(5061 + pAxis - 1)
        LastProbeMachCorr = GetMachFromProbe(pAxis) + GageCorr
        Results.SetAxisMach(AxisNo, ProbeNo, LastProbeMachCorr)
        LastProbeSuccess = True

        DebugInfo(AxisName & " fine probe: " & ProbeMacPos1.ToString("F6") & " corr: " & GageCorr.ToString("F6"))

        '****************************
        'Pull-Back
        '****************************
        If MoveP Then
            'Positiv
            MoveVal = ProbeMacPos1 - pFineDistance
            ' The pull-back uses the same clamp as the back-off, so the probe never ends beyond
            ' its start position.
            If MoveVal < CurrentWpPos Then MoveVal = CurrentWpPos
        Else
            'Negativ
            MoveVal = ProbeMacPos1 + pFineDistance
            If MoveVal > CurrentWpPos Then MoveVal = CurrentWpPos
        End If

        If Not CodeSync(G00str(pAxis, MoveVal)) Then Return False

        Return True

    End Function

End Class
