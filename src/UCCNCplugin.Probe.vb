' Runs the probing cycles: builds a status line describing the selected probe sequence, starts the
' probe on a worker thread, validates machine state and parameters, dispatches to the routine for
' the chosen mode and restores the modal state afterwards. StartProbe spawns
' StartProbeThreadFrame, which locks jog, GUI, probe radius and plugin keys, runs StartProbeThread
' inside a Try, then releases the locks, restores safe-probe mode and rewrites the status line.
' ToolProbe runs a nested tool probe on a second thread and blocks until it ends, reading the
' shared ToolProbeResult field. The tool-length routines save the machine position, move to a
' stored probe position, probe, return and record the corrected value.
#Region "Imports"

Imports System.Windows.Forms
Imports System.Drawing
Imports System.Threading
Imports UCCNC
Imports Plugininterface



#End Region ' Imports

Partial Public Class UCCNCplugin

#Region "Probe"

    ''' <summary>
    ''' Writes a plain-text description of what the current mode and axis choices will do into the
    ''' status field. It is called again at the end of every probe frame so the field shows the
    ''' setup once more after the run's messages. A leading "! " marks axis choices that
    ''' CheckParameters rejects. The text only reflects the fields and never moves the machine.
    ''' </summary>
    Private Sub ShowSettings()
        Dim Axis1Name, Axis2Name, AxisCName As String
        Dim FullMsg As String = ""
        Axis1Name = AxisName(pAxis1)
        Axis2Name = AxisName(pAxis2)
        AxisCName = AxisName(pAxisC)
        ' Modes not listed here leave FullMsg empty, so the status field is cleared.
        Select Case ProbeMode
            Case PMode.ToolProbe
                Select Case ToolProbeMode
                    Case TPMode.Touch
                        FullMsg = "Probe tool in " & Axis1Name & " using touch probe, move back"
                    Case TPMode.Mobile
                        FullMsg = "Reference workpiece or probe tool in " & Axis1Name & " using mobile probe, move back"
                    Case TPMode.Fixed
                        FullMsg = "Reference workpiece in " & Axis1Name & ", move back"
                End Select
            Case PMode.SimpleProbe
                FullMsg = "Probe " & Axis1Name & ", move back"
            Case PMode.AngleProbe
                FullMsg = "Probe " & Axis1Name & ", move back" & ", move C in " & AxisCName & ", probe " & Axis1Name & ", move back"
                ' Angle and outer probes need the clearance axis to differ from Axis1, so equal
                ' choices are flagged before the user starts.
                If pAxis1 = pAxisC Then FullMsg = "! " & FullMsg
            Case PMode.PocketProbe
                FullMsg = "Find center in " & Axis1Name
            Case PMode.OuterProbe
                FullMsg = "Find outer center in " & Axis1Name
                If pAxis1 = pAxisC Then FullMsg = "! " & FullMsg
            Case PMode.InnerCornerProbe
                ' The corner number selects the order and signs of the two probes. For example, 3
                ' gives "+Axis1 then +Axis2". This ordering matches the arguments passed in
                ' ProbeInnerCorner.
                Select Case InnerCornerSelect
                    Case 1
                        FullMsg = "Probe -" & Axis1Name & ", move back, probe -" & Axis2Name & ", move back"
                    Case 2
                        FullMsg = "Probe -" & Axis2Name & ", move back, probe +" & Axis1Name & ", move back"
                    Case 3
                        FullMsg = "Probe +" & Axis1Name & ", move back, probe +" & Axis2Name & ", move back"
                    Case 4
                        FullMsg = "Probe +" & Axis2Name & ", move back, probe -" & Axis1Name & ", move back"
                End Select
                ' Corners need two distinct axes. Equal choices only get the "!" warning here and
                ' are refused in CheckParameters.
                If pAxis1 = pAxis2 Then FullMsg = "! " & FullMsg
            Case PMode.OuterCornerProbe
                ' Each corner text names the move first and then the probe on the other axis. The
                ' signs match the axis/sign pairs passed to FindOuterCorner in ProbeOuterCorner.
                Select Case OuterCornerSelect
                    Case 1
                        FullMsg = "Move P1 in " & Axis1Name & ", probe +" & Axis2Name & " move back, move P2 in " & Axis2Name & ", probe +" & Axis1Name & ", move back"
                    Case 2
                        FullMsg = "Move P2 in " & Axis2Name & ", probe -" & Axis1Name & " move back, move -P1 in " & Axis1Name & ", probe +" & Axis2Name & ", move back"
                    Case 3
                        FullMsg = "Move -P1 in " & Axis1Name & ", probe -" & Axis2Name & " move back, move -P2 in " & Axis2Name & ", probe -" & Axis1Name & ", move back"
                    Case 4
                        FullMsg = "Move -P2 in " & Axis2Name & ", probe +" & Axis1Name & " move back, move P1 in " & Axis1Name & ", probe -" & Axis2Name & ", move back"
                End Select
                If pAxis1 = pAxis2 Then FullMsg = "! " & FullMsg
            Case PMode.RectInnerProbe
                FullMsg = "Find center in " & Axis1Name & ", find center in " & Axis2Name
                If pAxis1 = pAxis2 Then FullMsg = "! " & FullMsg
            Case PMode.CircleInnerProbe
                ' Circle modes start with a quick pass on Axis2 and then do full passes on Axis1
                ' and Axis2. This is the same sequence ProbeCircleInner and ProbeCircleOuter run.
                FullMsg = "Quick find center in " & Axis2Name & ", find center in " & Axis1Name & ", find center in " & Axis2Name
                If pAxis1 = pAxis2 Then FullMsg = "! " & FullMsg
            Case PMode.RectOuterProbe
                FullMsg = "Find outer center in " & Axis1Name & ", find outer center in " & Axis2Name
                If pAxis1 = pAxis2 Then FullMsg = "! " & FullMsg
            Case PMode.CircleOuterProbe
                FullMsg = "Quick find outer center in " & Axis2Name & ", find outer center in " & Axis1Name & ", find outer center in " & Axis2Name
                ' For the outer rectangle and circle modes the prefix only tests Axis1 against
                ' Axis2; the clearance axis is checked in CheckParameters.
                If pAxis1 = pAxis2 Then FullMsg = "! " & FullMsg
        End Select
        UC.Setfieldtext(True, FullMsg, StatusFld)
    End Sub 'ShowSettings

    ''' <summary>
    ''' Starts the probe on its own thread so the caller returns at once while the cycle runs.
    ''' </summary>
    Private Sub StartProbe()
        Dim th As Thread
        th = New Thread(AddressOf StartProbeThreadFrame)
        ' The worker is given the caller's culture so that numbers formatted with ToString,
        ' including the F word sent back as G-code, use the same decimal separator as the UI
        ' thread.
        th.CurrentCulture = Thread.CurrentThread.CurrentCulture
        th.Start()
    End Sub 'StartProbe


    ''' <summary>
    ''' Wraps the whole probe run. It captures safe-probe mode and probe-radius compensation,
    ''' disables jog, GUI, probe radius and plugin keys, and runs StartProbeThread. It then
    ''' re-enables everything and restores safe-probe mode. The Try block ensures an exception
    ''' inside the probe still reaches the unlock steps below.
    ''' </summary>
    Private Sub StartProbeThreadFrame()
        Dim probeRadiusComp As Boolean
        Dim safeProbeMode As Boolean

        SetIsProbeRunning(True)
        DebugInfo("")
        DebugInfo("======== Probe thread started ========")

        safeProbeMode = UC.GetLED(_SafeProbeModeLED)
        ' Radius compensation counts as on when LED 262 is off. This captured value decides
        ' whether Disableproberadius is released again at the end.
        probeRadiusComp = Not UC.GetLED(262)
        DebugInfo("SafeProbeMode is " & IIf(safeProbeMode, "ON", "OFF"))
        DebugInfo("ProbeRadiusComp is " & IIf(probeRadiusComp, "ON", "OFF"))

        DebugInfo("ManualProbeMode is " & IIf(ManualProbeMode, "ON", "OFF"))
        DebugInfo("OffsetProbe is " & IIf(OffsetProbe, ProbeOffset.ToStringNZ, "OFF"))

        UC.Disablejog(True)
        UC.DisableGUI(True)
        ' Probe radius is disabled for the run whatever its state. It is re-enabled below only if
        ' it was on before, so a user setting of off survives the probe.
        UC.Disableproberadius(True)
        KeysEnabled = False
        Try
            StartProbeThread()
        Catch ex As Exception
            DebugTry(ex.Message)
            DebugTry(ex.StackTrace)
            ' Exceptions are logged, and shown in a message box only in debug mode. Execution then
            ' continues so the machine is always unlocked.
            If _debug Then MsgBox(ex.Message & vbCrLf & ex.StackTrace)
        End Try
        KeysEnabled = True
        If probeRadiusComp Then UC.Disableproberadius(False)
        If probeRadiusComp Then DebugInfo("ProbeRadiusComp -> ON")
        UC.Disablejog(False)
        UC.DisableGUI(False)

        ' Safe-probe mode is restored by pressing the matching on or off button according to the
        ' LED state captured at the start.
        If safeProbeMode Then
            UC.Callbutton(_SafeProbeModeOnButton)
            DebugInfo("SafeProbeMode -> ON")
        Else
            UC.Callbutton(_SafeProbeModeOffButton)
            DebugInfo("SafeProbeMode -> OFF")
        End If

        DebugInfo("======== Probe thread finished ========")
        DebugInfo("")
        ' Turns off the start button that StartProbeThread lit before dispatching.
        UC.Switchbutton(True, False, StartProbeBtn)
        SetIsProbeRunning(False)

        ShowSettings()
    End Sub 'StartProbeThreadFrame


    ''' <summary>
    ''' Runs a tool probe on a separate thread and waits for it, polling every 50 ms. The calling
    ''' thread blocks until the probe ends. The result is read from the shared ToolProbeResult
    ''' field. That field is reset to False first, so unless the worker sets it, including when it
    ''' throws, the call returns False.
    ''' </summary>
    Private Function ToolProbe(ByVal EnableGage As Boolean) As Boolean
        Dim th As Thread
        th = New Thread(Sub() ToolProbeThreadFrame(EnableGage))
        th.CurrentCulture = Thread.CurrentThread.CurrentCulture
        ToolProbeResult = False
        th.Start()
        While th.IsAlive
            Thread.Sleep(50)
        End While
        Return ToolProbeResult
    End Function 'ToolProbe

    ''' <summary>
    ''' Same lock/run/unlock frame as StartProbeThreadFrame, but safe to run nested inside a probe
    ''' already in progress. Jog, GUI and keys are re-enabled only when no probe was running before
    ''' it started.
    ''' </summary>
    Private Sub ToolProbeThreadFrame(ByVal EnableGage As Boolean)
        Dim probeRadiusComp As Boolean
        Dim safeProbeMode As Boolean
        Dim ThreadRunning As Boolean

        ' The previous running flag is kept and restored at the end, so a nested tool probe does
        ' not clear the flag of the outer probe, nor unlock jog, GUI and keys while it runs.
        ThreadRunning = IsProbeRunning
        SetIsProbeRunning(True)
        DebugInfo("")
        DebugInfo("======== Tool probe thread started ========")

        safeProbeMode = UC.GetLED(_SafeProbeModeLED)
        probeRadiusComp = Not UC.GetLED(262)
        DebugInfo("SafeProbeMode is " & IIf(safeProbeMode, "ON", "OFF"))
        DebugInfo("ProbeRadiusComp is " & IIf(probeRadiusComp, "ON", "OFF"))

        DebugInfo("ManualProbeMode is " & IIf(ManualProbeMode, "ON", "OFF"))
        DebugInfo("OffsetProbe is " & IIf(OffsetProbe, ProbeOffset.ToStringNZ, "OFF"))

        UC.Disablejog(True)
        UC.DisableGUI(True)
        UC.Disableproberadius(True)
        KeysEnabled = False
        Try
            ToolProbeThread(EnableGage)
        Catch ex As Exception
            DebugTry(ex.Message)
            DebugTry(ex.StackTrace)
            If _debug Then MsgBox(ex.Message & vbCrLf & ex.StackTrace)
        End Try
        If Not ThreadRunning Then KeysEnabled = True
        ' Probe radius and safe-probe mode are restored unconditionally even when nested, because
        ' both were captured at the start of this frame.
        If probeRadiusComp Then UC.Disableproberadius(False)
        If probeRadiusComp Then DebugInfo("ProbeRadiusComp -> ON")
        If Not ThreadRunning Then UC.Disablejog(False)
        If Not ThreadRunning Then UC.DisableGUI(False)

        If safeProbeMode Then
            UC.Callbutton(_SafeProbeModeOnButton)
            DebugInfo("SafeProbeMode -> ON")
        Else
            UC.Callbutton(_SafeProbeModeOffButton)
            DebugInfo("SafeProbeMode -> OFF")
        End If

        DebugInfo("======== Tool probe thread finished ========")
        DebugInfo("")
        ' Restores the running flag captured at the start, so an outer probe stays marked as
        ' running.
        SetIsProbeRunning(ThreadRunning)

        ShowSettings()
    End Sub 'ToolProbeThreadFrame


    ' All parameters must be set from fields
    Private Sub StartProbeThread()
        Dim ProbeFeedRate As Double
        Dim NotRefMsg As String = ""
        Dim CurrentModals As Modals
        ProbeFeedRate = UC.getcurrentfeedrate()
        CurrentModals = New Modals(Me)

        VarsFromFields()
        DebugInfo(DebugParams())
        ' System-state and parameter failures press cycle stop. The messages explaining the
        ' refusal come from the check functions.
        If Not CheckSystemState(CurrentModals) Then
            UC.Callbutton(_CycleStopBtn)
            Exit Sub
        End If
        If Not CheckParameters() Then
            UC.Callbutton(_CycleStopBtn)
            Exit Sub
        End If
        If Not CodeSync("G90 G94") Then
            Exit Sub
        End If

        ' Tool probing refuses to run unless every axis is homed. Other modes only warn about
        ' unhomed axes and continue.
        If ProbeMode = PMode.ToolProbe Then 'All axes should be homed for a tool probe
            If Not CheckAllReferenced() Then
                UC.Callbutton(_CycleStopBtn)
                Exit Sub
            End If
        End If

        If Not CheckRef(pAxis1) Then
            NotRefMsg = AxisName(pAxis1)
        End If
        ' Axis2 and the clearance axis are checked only when their group is enabled and an axis is
        ' selected (index > 0). Names are joined with ", ". For example, unhomed Axis1 and AxisC
        ' give "X, Z" when those are their names.
        If IsGroupEnabled("Axis2") And pAxis2 > 0 Then
            If Not CheckRef(pAxis2) Then
                NotRefMsg &= IIf(NotRefMsg = "", "", ", ") & AxisName(pAxis2)
            End If
        End If
        If IsGroupEnabled("AxisC") And pAxisC > 0 Then
            If Not CheckRef(pAxisC) Then
                NotRefMsg &= IIf(NotRefMsg = "", "", ", ") & AxisName(pAxisC)
            End If
        End If

        If NotRefMsg <> "" Then DebugInfoStat("Warning! " & NotRefMsg & " not homed!")

        UC.Switchbutton(True, True, StartProbeBtn)

        ' Clears stored results and the last-probe machine array so values from an earlier run
        ' cannot be read as results of this one.
        Results.Clear()
        ClearLastProbeMachArray()

        ' Res starts as False, so any mode without a case here ends with cycle stop;
        ' CheckParameters already rejects unselected modes.
        Dim Res As Boolean = False
        Select Case ProbeMode
            Case PMode.ToolProbe
                Res = ProbeTool()
            Case PMode.SimpleProbe
                Res = ProbeSimple()
            Case PMode.AngleProbe
                Res = ProbeAngle()
            Case PMode.PocketProbe
                Res = ProbePocket()
            Case PMode.OuterProbe
                Res = ProbeOuter()
            Case PMode.InnerCornerProbe
                Res = ProbeInnerCorner()
            Case PMode.OuterCornerProbe
                Res = ProbeOuterCorner()
            Case PMode.RectInnerProbe
                Res = ProbeRectInner()
            Case PMode.CircleInnerProbe
                Res = ProbeCircleInner()
            Case PMode.RectOuterProbe
                Res = ProbeRectOuter()
            Case PMode.CircleOuterProbe
                Res = ProbeCircleOuter()
        End Select

        ' Restores motion mode, distance mode, feed mode and feed rate as captured at entry. This
        ' runs whether the probe succeeded or failed.
        CodeSync(CurrentModals.MotionMode & " " & CurrentModals.DistMode & " " & CurrentModals.FeedModeStr & " F" & ProbeFeedRate.ToString("F4"))
        If Not Res Then
            UC.Callbutton(_CycleStopBtn)
        End If
    End Sub 'StartProbeThread

    ''' <summary>
    ''' Returns False with a status message on the first invalid setting. The first Select checks
    ''' that the axes each mode needs are selected and distinct. The second checks the distances.
    ''' Corners require P1 and P2 to be positive, while other modes only reject zero. For example,
    ''' P1 = -5 passes a simple probe but fails an inner or outer corner.
    ''' </summary>
    Private Function CheckParameters() As Boolean
        Select Case ProbeMode
            Case PMode.ToolProbe, PMode.SimpleProbe, PMode.PocketProbe
                ' Only ToolProbe also needs a tool probe mode; SimpleProbe and PocketProbe need
                ' just Axis1.
                If ProbeMode = PMode.ToolProbe And ToolProbeMode = TPMode.None Then
                    DebugInfoStat("Tool probe mode not selected!")
                    Return False
                End If
                If pAxis1 = 0 Then
                    DebugInfoStat("Axis1 not selected!")
                    Return False
                End If
            Case PMode.AngleProbe, PMode.OuterProbe
                If pAxis1 = 0 Or pAxisC = 0 Then
                    DebugInfoStat("Axis1 or Clearance axis not selected!")
                    Return False
                End If
                If pAxis1 = pAxisC Then
                    DebugInfoStat("Axis1 and Clearance axis must be the different!")
                    Return False
                End If
            Case PMode.InnerCornerProbe, PMode.OuterCornerProbe, PMode.RectInnerProbe, PMode.CircleInnerProbe
                ' The corner number is checked only for the matching corner mode; rectangle and
                ' circle modes ignore both corner fields.
                If ProbeMode = PMode.InnerCornerProbe And InnerCornerSelect = 0 Then
                    DebugInfoStat("Corner not selected!")
                    Return False
                End If
                If ProbeMode = PMode.OuterCornerProbe And OuterCornerSelect = 0 Then
                    DebugInfoStat("Corner not selected!")
                    Return False
                End If
                If pAxis1 = 0 Or pAxis2 = 0 Then
                    DebugInfoStat("Axis1 or Axis2 not selected!")
                    Return False
                End If
                If pAxis1 = pAxis2 Then
                    DebugInfoStat("Axis1 and Axis2 must be the different!")
                    Return False
                End If
            Case PMode.RectOuterProbe, PMode.CircleOuterProbe
                If pAxis1 = 0 Or pAxis2 = 0 Or pAxisC = 0 Then
                    DebugInfoStat("Axis1, Axis2 or Clearance axis not selected!")
                    Return False
                End If
                If pAxis1 = pAxisC Or pAxis2 = pAxisC Or pAxis1 = pAxis2 Then
                    DebugInfoStat("Axis1, Axis2 and Clearance axis must be the different!")
                    Return False
                End If
            ' An unselected or unknown mode fails here. The second Select therefore never sees it.
            Case Else
                DebugInfoStat("Probe mode not selected!")
                Return False
        End Select

        Select Case ProbeMode
            Case PMode.ToolProbe, PMode.SimpleProbe, PMode.PocketProbe
                If pAxis1P = 0.0 Then
                    DebugInfoStat("P1 must not be zero!")
                    Return False
                End If
            Case PMode.AngleProbe, PMode.OuterProbe
                If pAxis1P = 0.0 Or pAxisCC = 0.0 Then
                    DebugInfoStat("P1 and C must not be zero!")
                    Return False
                End If
            Case PMode.InnerCornerProbe, PMode.OuterCornerProbe
                If pAxis1P <= 0.0 Or pAxis2P <= 0.0 Then
                    DebugInfoStat("P1 and P2 must be positive!")
                    Return False
                End If
            Case PMode.RectInnerProbe, PMode.CircleInnerProbe
                If pAxis1P = 0.0 Or pAxis2P = 0.0 Then
                    DebugInfoStat("P1 and P2 must not be zero!")
                    Return False
                End If
            Case PMode.RectOuterProbe, PMode.CircleOuterProbe
                If pAxis1P = 0.0 Or pAxis2P = 0.0 Or pAxisCC = 0.0 Then
                    DebugInfoStat("P1, P2 and C must not be zero!")
                    Return False
                End If
        End Select

        Return True
    End Function 'CheckParameters

    ''' <summary>
    ''' Checks run in order: reset, whether code can be executed, and demo mode; the first failure
    ''' returns False at once. Modal problems are then collected so every warning is shown before
    ''' the run is refused. A tool length offset set for a different tool only warns. Sending G0
    ''' here changes the motion mode, which StartProbeThread restores afterwards from its earlier
    ''' snapshot.
    ''' </summary>
    Private Function CheckSystemState(ByVal CurrentModals As Modals) As Boolean
        Dim Errors As Boolean = False

        If IsResetActive() Then Return False                'Reset active and processed

        ' Both an empty CodeSync and a one-line G0 CodeListSync must succeed before the machine is
        ' considered ready to accept code.
        If Not CodeSync("", True) Then
            DebugInfo("CodeSync cannot start")
            Return False
        End If

        Dim Commands As New List(Of String)
        Commands.Add("G0")

        If Not CodeListSync(Commands) Then
            DebugInfo("CodeListSync cannot start")
            Return False
        End If

        If UC.GetLED(_DemoModeLED) Then                     'Demo mode is ON
            DebugInfoStat("Cannot probe in DEMO mode!")
            Return False
        End If

        If CurrentModals.CRComp <> 0 Then
            DebugInfoStat("Warning! Radius compensation is active!")
            Errors = True
        End If

        If CurrentModals.Scale <> 0 Then
            DebugInfoStat("Warning! Scale is active!")
            Errors = True
        End If

        ' The selected fixture must equal the active modal fixture and lie within 1..MaxFixtureNo.
        ' Either mismatch counts as an error.
        If FixtureNo <> CurrentModals.Fixture Then
            DebugInfoStat("Fixture number problem! FixtureNo: " & FixtureNo.ToString & ", CurrentModals.Fixture: " & CurrentModals.Fixture.ToString)
            Errors = True
        End If

        If FixtureNo < 1 Or FixtureNo > MaxFixtureNo Then
            DebugInfoStat("Invalid fixture number: " & FixtureNo.ToString)
            Errors = True
        End If

        If CurrentModals.Rotate <> 0 Then
            DebugInfoStat("Warning! Rotate is active!")
            Errors = True
        End If

        If Errors Then
            DebugInfoStat("Cannot run probe!")
            Return False
        End If

        ' Only TLOffset values 1 and 2 are compared with LastTool. This check never blocks the
        ' run.
        If (CurrentModals.TLOffset = 1 Or CurrentModals.TLOffset = 2) AndAlso (LastTool <> CurrentModals.TLOToolNum) Then
            DebugInfoStat("Warning! Tool length offset is set, but not to the current tool!")
        End If
        Return True
    End Function


    ''' <summary>
    ''' Builds a multi-line log of the run's settings: mode line, current status text, P distances,
    ''' numeric options, flag abbreviations, traverse limit, and starting work coordinates. Groups
    ''' that are disabled are left out.
    ''' </summary>
    Private Function DebugParams() As String
        Dim msg1, msg2, msg3, msg4, msg5, msg6 As String
        Dim PM As PMode
        msg1 = ""
        msg2 = ""
        msg3 = ""
        msg4 = ""
        msg5 = ""
        msg6 = ""
        PM = CType(ProbeMode, PMode)
        msg1 &= "ProbeMode is " & PM.ToString
        Select Case ProbeMode
            Case PMode.ToolProbe
                msg1 &= ", ToolProbeMode is " & ToolProbeMode.ToString
            Case PMode.InnerCornerProbe
                msg1 &= ", Corner is " & InnerCornerSelect.ToString
            Case PMode.OuterCornerProbe
                msg1 &= ", Corner is " & OuterCornerSelect.ToString
        End Select
        msg1 &= vbCrLf

        msg1 &= UC.Getfield(True, StatusFld) & vbCrLf

        msg2 &= "P1: " & AxisName(pAxis1) & pAxis1P.ToString("F6")
        If IsGroupEnabled("Axis2") Then
            msg2 &= ", P2: " & AxisName(pAxis2) & pAxis2P.ToString("F6")
        End If
        If IsGroupEnabled("AxisC") Then
            msg2 &= ", C: " & AxisName(pAxisC) & pAxisCC.ToString("F6")
        End If
        msg2 &= vbCrLf

        If Axis1CountGage Or Axis2CountGage Then
            msg3 &= ", Gage: " & pGageHeight.ToString("F6")
        End If
        If Axis1CountDia Or Axis2CountDia Then
            msg3 &= ", Dia: " & pProbeDiameter.ToString("F6") & IIf(OverrideProbeDia, " OVR", "")
        End If
        msg3 &= ", FD: " & pFineDistance.ToString("F6")
        If EnableRetract Then
            msg3 &= ", R: " & pRetract.ToString("F6")
        End If
        msg3 &= ", Safe: " & pSafeXYZ.ToString("F6")
        msg3 &= ", Fast: " & pFastFeed.ToString("F6")
        msg3 &= ", Fine: " & pFineFeed.ToString("F6")
        ' Every item appended to msg3 starts with ", ", and FD is always present. Mid(…, 3)
        ' therefore strips the leading separator. For example, ", FD: 1.000000, Safe: …" becomes
        ' "FD: 1.000000, Safe: …".
        msg3 = Mid(msg3, 3) & vbCrLf

        If ZeroProbedAxis Then msg4 &= ", ZPA"
        If ZeroOnAllOffsets Then msg4 &= ", ZOAO"
        If SingleProbeMode Then msg4 &= ", SPM"
        If EnableRetract Then msg4 &= ", ER"
        If PauseBeforeProbe Then msg4 &= ", PBP"
        If ManualProbeMode Then msg4 &= ", MPM"
        If Axis1CountGage Then msg4 &= ", A1CG"
        If Axis1CountDia Then msg4 &= ", A1CD"
        If Axis2CountGage Then msg4 &= ", A2CG"
        If Axis2CountDia Then msg4 &= ", A2CD"
        If OffsetProbe Then msg4 &= ", OP: " & ProbeOffset.ToStringNZ
        ' The flag and limit lines are trimmed the same way only when non-empty; otherwise they
        ' add no line at all. For example, ZPA and ER alone give "ZPA, ER".
        If msg4 <> "" Then msg4 = Mid(msg4, 3) & vbCrLf
        If LimitTraverseSpeed Then msg5 &= ", Tr. speed limit: " & TraverseSpeedLimit.ToString("F6")
        If msg5 <> "" Then msg5 = Mid(msg5, 3) & vbCrLf

        msg6 &= "Starting from: " & AxisName(pAxis1) & GetWorkCoord(pAxis1).ToString("F6")
        If IsGroupEnabled("Axis2") Then
            msg6 &= ", " & AxisName(pAxis2) & GetWorkCoord(pAxis2).ToString("F6")
        End If
        If IsGroupEnabled("AxisC") Then
            msg6 &= ", " & AxisName(pAxisC) & GetWorkCoord(pAxisC).ToString("F6")
        End If
        msg6 &= vbCrLf

        Return msg1 & msg2 & msg3 & msg4 & msg5 & msg6
    End Function

    ''' <summary>
    ''' Dispatches on ToolProbeMode. A None mode leaves Res False, though CheckParameters rejects it
    ''' earlier.
    ''' </summary>
    Private Function ProbeTool() As Boolean
        Dim Res As Boolean = False

        Select Case ToolProbeMode
            Case TPMode.Touch
                ' For a touch probe the Axis1 diameter option and its button are turned off during
                ' the probe and restored afterwards. The restore runs whether the probe succeeded
                ' or failed.
                Dim backupCount1diameter As Boolean
                backupCount1diameter = Axis1CountDia
                Axis1CountDia = False
                UC.Switchbutton(True, Axis1CountDia, Axis1CountDiaBtn)
                Res = TouchProbeTool()
                Axis1CountDia = backupCount1diameter
                UC.Switchbutton(True, Axis1CountDia, Axis1CountDiaBtn)
            Case TPMode.Mobile
                Res = MobileProbeTool()
            Case TPMode.Fixed
                Res = FixedProbeTool()
        End Select
        If Res Then DebugInfoStat("Tool probed successfully.")
        Return Res
    End Function


    Private Function ProbeSimple() As Boolean
        Dim Res As Boolean
        Res = FindSimple()
        If Res Then DebugInfoStat("Probed successfully.")
        Return Res
    End Function


    Private Function ProbeAngle() As Boolean
        Dim Res As Boolean
        Res = FindAngle()
        If Res Then DebugInfoStat("Angle probed successfully.")
        Return Res
    End Function


    Private Function ProbePocket() As Boolean
        Dim Res As Boolean
        ' A single pocket or outer probe runs only on Axis1 (index 1).
        Res = NormalFindPocket(1)
        If Res Then DebugInfoStat("Pocket probed successfully.")
        Return Res
    End Function


    Private Function ProbeOuter() As Boolean
        Dim Res As Boolean
        Res = NormalFindOuter(1)
        If Res Then DebugInfoStat("Outer probed successfully.")
        Return Res
    End Function

    ''' <summary>
    ''' Each corner maps to two (axis, sign) pairs in the order the probes run; True is the +
    ''' direction. Corner 2, for example, probes -Axis2 and then +Axis1, matching the ShowSettings
    ''' text.
    ''' </summary>
    Private Function ProbeInnerCorner() As Boolean
        Dim Res As Boolean = False
        Select Case InnerCornerSelect
            Case 1
                Res = FindInnerCorner(1, False, 2, False)
            Case 2
                Res = FindInnerCorner(2, False, 1, True)
            Case 3
                Res = FindInnerCorner(1, True, 2, True)
            Case 4
                Res = FindInnerCorner(2, True, 1, False)
        End Select
        If Res Then DebugInfoStat("Inner corner probed successfully.")
        Return Res
    End Function

    ''' <summary>
    ''' Each pair names an axis and the sign of its move, in the order shown by ShowSettings. Corner
    ''' 1, for example, moves +P1 on Axis1 first and then +P2 on Axis2.
    ''' </summary>
    Private Function ProbeOuterCorner() As Boolean
        Dim Res As Boolean = False
        Select Case OuterCornerSelect
            Case 1
                Res = FindOuterCorner(1, True, 2, True)
            Case 2
                Res = FindOuterCorner(2, True, 1, False)
            Case 3
                Res = FindOuterCorner(1, False, 2, False)
            Case 4
                Res = FindOuterCorner(2, False, 1, True)
        End Select
        If Res Then DebugInfoStat("Outer corner probed successfully.")
        Return Res
    End Function

    ''' <summary>
    ''' Each later step runs only if the earlier one succeeded, so the first failure stops the
    ''' sequence.
    ''' </summary>
    Private Function ProbeRectInner() As Boolean
        Dim Res As Boolean = False
        Res = NormalFindPocket(1)
        If Res Then Res = NormalFindPocket(2)
        If Res Then DebugInfoStat("Rectangle probed successfully.")
        Return Res
    End Function


    Private Function ProbeCircleInner() As Boolean
        Dim Res As Boolean = False
        ' The quick pass on Axis2 comes before the full Axis1 and Axis2 passes.
        Res = FastFindPocket(2)
        If Res Then Res = NormalFindPocket(1)
        If Res Then Res = NormalFindPocket(2)
        If Res Then DebugInfoStat("Circle probed successfully.")
        Return Res
    End Function


    Private Function ProbeRectOuter() As Boolean
        Dim Res As Boolean = False
        Res = NormalFindOuter(1)
        If Res Then Res = NormalFindOuter(2)
        If Res Then DebugInfoStat("Rectangle outer probed successfully.")
        Return Res
    End Function

    Private Function ProbeCircleOuter() As Boolean
        Dim Res As Boolean = False
        ' Same order as the inner circle, using the outer-center routines.
        Res = FastFindOuter(2)
        If Res Then Res = NormalFindOuter(1)
        If Res Then Res = NormalFindOuter(2)
        If Res Then DebugInfoStat("Circle outer probed successfully.")
        Return Res
    End Function

#End Region ' Probe

#Region "Tooling"
    ''' <summary>
    ''' Saves the machine position, optionally moves to the stored workpiece probe position, probes
    ''' Axis1 and returns to the saved position. It then records LastProbeMachCorr for Axis1 and
    ''' zeroes it when ZeroProbedAxis is set. Any failing step returns False at once, leaving the
    ''' machine where that step stopped.
    ''' </summary>
    Private Function TouchProbeTool() As Boolean
        Dim CurrentMach As New AllAxes(Me)
        CurrentMach.SaveCurrentMach()
        ' The stored position is used only when it has been saved and its toggle button is on.
        If TouchProbeWpCoords.IsSaved And ProbeInWpProbePos Then
            If Not SafeMoveTo(TouchProbeWpCoords) Then Return False
        End If
        IsToolProbe = True
        If Not NormalProbe(1, 1, True) Then Return False
        If Not SafeMoveTo(CurrentMach) Then Return False
        SetLastProbeMachArrayAxis(pAxis1, LastProbeMachCorr)
        If ZeroProbedAxis Then ZeroAxis(pAxis1, LastProbeMachCorr)
        Return True
    End Function

    ''' <summary>
    ''' Handles the touch-probe buttons and ignores them in every other tool probe mode. Saving and
    ''' moving to the workpiece position also require ToolProbe mode and no active reset.
    ''' </summary>
    Private Sub TouchProbeButtons(ByVal Buttonnumber As Integer)
        If ToolProbeMode <> TPMode.Touch Then Exit Sub
        Select Case Buttonnumber
            Case SetAsWpProbePosBtn
                If ProbeMode = PMode.ToolProbe Then
                    If IsResetActive() Then Exit Sub
                    If Confirm("Save current as workpiece probe position?") Then
                        TouchProbeWpCoords.SaveCurrentMach()
                        DebugInfoStat("Workpiece probe position saved")
                    End If
                End If
            Case ProbeInWpProbePosBtn
                Dim newProbeInWpPos As Boolean
                ' The new toggle state is the inverse of the current button state. It is forced
                ' back to off when no workpiece position has been saved.
                newProbeInWpPos = Not UC.Getbuttonstate(Buttonnumber)
                If newProbeInWpPos And Not TouchProbeWpCoords.IsSaved Then
                    newProbeInWpPos = False
                    DebugInfoStat("Workpiece probe position is not set!")
                End If
                ProbeInWpProbePos = newProbeInWpPos
                UC.Switchbutton(True, newProbeInWpPos, Buttonnumber)
            Case GotoWpProbePosBtn
                If ProbeMode = PMode.ToolProbe Then
                    If IsResetActive() Then Exit Sub
                    If TouchProbeWpCoords.IsSaved Then
                        ' The button is lit only while the move runs.
                        UC.Switchbutton(True, True, GotoWpProbePosBtn)
                        SafeMoveTo(TouchProbeWpCoords)
                        UC.Switchbutton(True, False, GotoWpProbePosBtn)
                    Else
                        DebugInfoStat("Workpiece probe position is not set!")
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Requires a saved mobile probe position on the current plane and a workpiece referenced to
    ''' it. Each stage is bracketed by aux-macro calls E1 to E4 when enabled, and any failing step
    ''' returns False. ToolProbe blocks this probe thread while the nested probe runs.
    ''' </summary>
    Private Function MobileProbeTool() As Boolean
        Dim CurrentMach As AllAxes
        Dim CurrentPlane As Integer = LastModals.Plane
        If Not MobileProbeCoords.IsSaved Then
            DebugInfoStat("Mobile probe position is not set!")
            Return False
        End If
        If MobileProbeCoords.Plane <> CurrentPlane Then
            DebugInfoStat("Mobile probe position is invalid on this plane!")
            Return False
        End If
        If Not MobileWpReferenced Then
            DebugInfoStat("Workpiece not referenced to mobile probe!")
            Return False
        End If
        CurrentMach = New AllAxes(Me)
        CurrentMach.SaveCurrentMach()
        If _doAuxMacro AndAlso Not CodeSync(_AuxMacro & " E1") Then
            Return False
        End If
        If Not GotoMobileProbePosition() Then
            Return False
        End If
        If _doAuxMacro AndAlso Not CodeSync(_AuxMacro & " E2") Then
            Return False
        End If
        If Not ToolProbe(False) Then
            Return False
        End If
        If _doAuxMacro AndAlso Not CodeSync(_AuxMacro & " E3") Then
            Return False
        End If
        If Not SafeMoveTo(CurrentMach) Then Return False
        If _doAuxMacro AndAlso Not CodeSync(_AuxMacro & " E4") Then
            Return False
        End If
        ' The value is written to axis index 3 minus the plane value, so plane 2 gives axis 1. The
        ' mobile workpiece offset is added to the probed correction.
        SetLastProbeMachArrayAxis(3 - CurrentPlane, LastProbeMachCorr + MobileWpOffset)
        If ZeroProbedAxis Then ZeroAxis(3 - CurrentPlane, LastProbeMachCorr + MobileWpOffset)
        Return True
    End Function

    ''' <summary>
    ''' Same flow as MobileProbeTool without the aux-macro hooks, using the fixed probe position and
    ''' FixedWpOffset.
    ''' </summary>
    Private Function FixedProbeTool() As Boolean
        Dim CurrentMach As AllAxes
        Dim CurrentPlane As Integer = LastModals.Plane
        If Not FixedProbeCoords.IsSaved Then
            DebugInfoStat("Fixed probe position is not set!")
            Return False
        End If
        If FixedProbeCoords.Plane <> CurrentPlane Then
            DebugInfoStat("Fixed probe position is invalid on this plane!")
            Return False
        End If
        If Not FixedWpReferenced Then
            DebugInfoStat("Workpiece not referenced to fixed probe!")
            Return False
        End If
        CurrentMach = New AllAxes(Me)
        CurrentMach.SaveCurrentMach()
        If Not SafeMoveTo(FixedProbeCoords) Then Return False
        If Not ToolProbe(False) Then Return False
        If Not SafeMoveTo(CurrentMach) Then Return False
        SetLastProbeMachArrayAxis(3 - CurrentPlane, LastProbeMachCorr + FixedWpOffset)
        If ZeroProbedAxis Then ZeroAxis(3 - CurrentPlane, LastProbeMachCorr + FixedWpOffset)
        Return True
    End Function


#End Region ' Tooling

End Class
