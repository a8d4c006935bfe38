' Drives the motion controller (UC) for probing. It builds G-code strings, runs them
' synchronously, reads positions and offsets from controller fields and variables, and writes new
' zero offsets with G10 L2. FastProbe and ManualProbe store results in Results and in the shared
' LastProbeAxis, LastProbeSuccess and LastProbeMachCorr, which SetG43TLO later checks before
' saving a tool offset. Every move goes through CodeSync or CodeListSync, which wait for motion to
' stop and then report a macro stop as False, so callers give up at the first False. Operator
' waits go through Pause, which blocks until the shared Paused flag turns false or the macro
' stops.
Imports System.Threading
Imports System.Windows.Forms

Partial Public Class UCCNCplugin


    ' Settings

#Region "Probing"
    ''' <summary>
    ''' Probes one of the two configured axes (AxisNo 1 uses pAxis1/pAxis1P, any other value uses
    ''' pAxis2/pAxis2P) with a G31 at pFastFeed toward Start plus the signed distance. It stores the
    ''' corrected machine position of the touch under AxisNo and ProbeNo, then backs off for a fine
    ''' probe. It returns False if the operator cancels, the macro stops, or the probe never
    ''' touches.
    ''' </summary>
    Private Function FastProbe(ByVal AxisNo As Integer, ByVal ProbeNo As Integer, ByVal MovePositive As Boolean) As Boolean
        ' Manual mode takes the whole job and the same arguments, so no G31 is sent.
        If ManualProbeMode Then Return ManualProbe(AxisNo, ProbeNo, MovePositive)

        ' Move to touch probe
        Dim Axis As Integer
        Dim Distance, Result As Double
        Dim Corr, FineTraverse As Double
        Dim sAxis As String
        Dim IsPositive As Boolean
        Dim CodeList As List(Of String)
        Dim Target, Start As Double
        If AxisNo = 1 Then
            Axis = pAxis1
            Distance = pAxis1P
            ' The correction adds the gage height and the probe radius when the axis flags ask for
            ' them. Example: gage 5 and diameter 4 with both flags set give Corr = 5 + 2 = 7.
            Corr = IIf(Axis1CountGage, pGageHeight, 0) + _
                    IIf(Axis1CountDia, pProbeDiameter / 2, 0)
        Else
            Axis = pAxis2
            Distance = pAxis2P
            Corr = IIf(Axis2CountGage, pGageHeight, 0) + _
                    IIf(Axis2CountDia, pProbeDiameter / 2, 0)
        End If
        ' The direction comes from the sign after this flip. A negative configured distance with
        ' MovePositive True therefore still probes in the negative direction.
        If Not MovePositive Then Distance = -Distance
        IsPositive = Distance >= 0
        ' The correction takes the sign of the travel, so adding it moves the recorded point
        ' further along the probing direction. Example: Corr 7 moving negative becomes -7.
        If Not IsPositive Then Corr = -Corr

        sAxis = AxisName(Axis)
        ' Start is the work coordinate in the current fixture, so Target and the G31 word are in
        ' work coordinates too.
        Start = GetWorkCoord(Axis)
        Target = 0
        Result = 0
        FineTraverse = 0
        CodeList = New List(Of String)

        Target = Start + Distance
        ' These are set before any early return, so a cancelled probe still leaves LastProbeAxis
        ' updated with LastProbeSuccess False.
        LastProbeAxis = Axis
        LastProbeSuccess = False
        If Not CheckPause() Then
            DebugInfoStat("Probe stopped!")
            DebugInfo("---- Probe stopped! ----")
            Return False
        End If
        ' CheckProbe may block while the probe input is already active. The stop check after it
        ' catches a cycle stop issued during that wait.
        CheckProbe()
        If IsMacroStopped() Then
            DebugInfoStat("Probe stopped!")
            DebugInfo("---- Probe stopped! ----")
            Return False
        End If
        DebugInfo("StartWork: " & sAxis & ": " & Start.ToString("F6"))
        CodeList.Clear()
        ' M214 is emitted ahead of the G31 only while _SafeProbeModeLED is lit.
        If UC.GetLED(_SafeProbeModeLED) Then
            CodeList.Add("M214")
        End If
        ' Example: axis Z, Target -10 and pFastFeed 200 give "G31 Z-10.000000 F200.0000".
        CodeList.Add("G31 " & sAxis & Target.ToString("F6") & " F" & pFastFeed.ToString("F4"))
        If _doG31post Then CodeList.Add(_G31post)
        If Not CodeListSync(CodeList) Then Return False

        ' ProbedOK needs both the probed-OK LED lit and #5060 equal to 0.
        If Not ProbedOK() Then
            DebugInfoStat("Probe did not touch!")
            DebugInfo("---- Probe did not touch: " & sAxis & "=" & GetWorkCoord(Axis).ToString("F6") & " ---- ")
            Return False
        End If

        ' The trigger position is read from variable #5061 + Axis - 1, so Z (axis 3) reads #5063.
        Result = UC.Getvar(5061 + Axis - 1)
        ' GetMachFromProbe turns the trigger value into a machine position by adding the current
        ' offsets; Corr is added on top.
        LastProbeMachCorr = GetMachFromProbe(Axis) + Corr
        Results.SetAxisMach(AxisNo, ProbeNo, LastProbeMachCorr)
        DebugInfo(sAxis & " fast probe: " & Result.ToString("F6") & " corr: " & Corr.ToString("F6")) 'DEBUG
        ' Back off pFineDistance from the trigger point, but never past the start position.
        ' Example moving positive from Start 0 with fine distance 2: a trigger at 5 backs off to 3,
        ' and a trigger at 1 would give -1 and is clamped to 0.
        If IsPositive Then
            ' Stepping back toward Start by pFineDistance leaves room for a slower probe to
            ' approach the surface again.
            FineTraverse = Result - pFineDistance
            If FineTraverse < Start Then FineTraverse = Start
        Else
            FineTraverse = Result + pFineDistance
            If FineTraverse > Start Then FineTraverse = Start
        End If
        If Not CodeSync(G00str(Axis, FineTraverse)) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Same setup and bookkeeping as FastProbe, but the operator jogs the probe into contact. After
    ''' confirmation, the touch is read from the live machine coordinate instead of the probe
    ''' variable, and LastProbeSuccess is set True.
    ''' </summary>
    Private Function ManualProbe(ByVal AxisNo As Integer, ByVal ProbeNo As Integer, ByVal MovePositive As Boolean) As Boolean
        ' Pause before probing
        Dim Axis As Integer
        Dim Distance, Result As Double
        Dim Corr, FineTraverse As Double
        Dim sAxis As String
        Dim IsPositive As Boolean
        Dim CodeList As List(Of String)
        Dim msg As String
        Dim Target, Start As Double
        If AxisNo = 1 Then
            Axis = pAxis1
            Distance = pAxis1P
            Corr = IIf(Axis1CountGage, pGageHeight, 0) + _
                    IIf(Axis1CountDia, pProbeDiameter / 2, 0)
        Else
            Axis = pAxis2
            Distance = pAxis2P
            Corr = IIf(Axis2CountGage, pGageHeight, 0) + _
                    IIf(Axis2CountDia, pProbeDiameter / 2, 0)
        End If
        If Not MovePositive Then Distance = -Distance
        IsPositive = Distance >= 0
        If Not IsPositive Then Corr = -Corr

        sAxis = AxisName(Axis)
        Start = GetWorkCoord(Axis)
        Target = 0
        Result = 0
        FineTraverse = 0
        CodeList = New List(Of String)

        Target = Start + Distance
        LastProbeAxis = Axis
        LastProbeSuccess = False
        If Not CheckPause() Then
            DebugInfoStat("Probe stopped!")
            DebugInfo("---- Probe stopped! ----")
            Return False
        End If
        CheckProbe()
        If IsMacroStopped Then
            DebugInfoStat("Probe stopped!")
            DebugInfo("---- Probe stopped! ----")
            Return False
        End If
        CodeList.Clear()

        If UC.GetLED(_SafeProbeModeLED) Then
            CodeList.Add("M214")
        End If
        ' When the safe probe LED is off the list is empty, but the call still waits for motion to
        ' stop and checks for a macro stop.
        If Not CodeListSync(CodeList) Then Return False

        msg = "Touch " & sAxis & " in " & IIf(IsPositive, "positive", "negative") & " direction! ** Do NOT change any settings! **"
        DebugInfoStat("")
        DebugInfoStat("Press START PROBING to confirm or CYCLE STOP to cancel")
        DebugInfoStat(msg)
        ' The GUI and jogging are re-enabled only for the wait so the operator can move the axis
        ' by hand. They are disabled again once Pause returns True.
        UC.DisableGUI(False)
        UC.Disablejog(False)
        If Not Pause(msg) Then Return False
        UC.Disablejog(True)
        UC.DisableGUI(True)

        ' Here Result is a work coordinate, in the same frame as Start, so the back-off clamp
        ' below compares like with like.
        Result = GetWorkCoord(Axis)
        LastProbeMachCorr = GetMachCoord(Axis) + Corr
        Results.SetAxisMach(AxisNo, ProbeNo, LastProbeMachCorr)
        LastProbeSuccess = True
        DebugInfo(sAxis & " manual probe: " & Result.ToString("F6") & " corr: " & Corr.ToString("F6")) 'DEBUG

        If IsPositive Then
            FineTraverse = Result - pFineDistance
            If FineTraverse < Start Then FineTraverse = Start
        Else
            FineTraverse = Result + pFineDistance
            If FineTraverse > Start Then FineTraverse = Start
        End If
        If Not CodeSync(G00str(Axis, FineTraverse)) Then Return False
        Return True
    End Function
#End Region

    ''' <summary>
    ''' Runs on its own thread so the caller is not blocked while the axes move. Copying the culture
    ''' keeps the decimal separator that ToString("F6") writes into the G-code the same as on the
    ''' calling thread.
    ''' </summary>
    Private Sub GotoRef()
        Dim RefThread As New Thread(AddressOf GotoRefThread)
        RefThread.CurrentCulture = Thread.CurrentThread.CurrentCulture
        RefThread.Start()
    End Sub
    ''' <summary>
    ''' Returns with nothing done when reset is active or an active axis is not homed; these returns
    ''' come before the button is lit. The emulator gets one G53 rapid per axis in home-sequence
    ''' order. Otherwise all six home offsets go to SafeMoveTo as one target. Exceptions are only
    ''' logged, and the button is switched off afterwards.
    ''' </summary>
    Private Sub GotoRefThread()
        Try
            Dim h As Integer = 0
            Dim o As Double = 0
            Dim CodeList As New List(Of String)
            DebugInfo("Start")

            If IsResetActive() Then Return
            If Not CheckAllReferenced() Then Return

            UC.Switchbutton(True, True, GotoRefBtn)
            If _emulator Then
                ' HomeSequence holds axis numbers in move order, and entries of 0 or less are
                ' skipped. Example: {3,1,2,0,0,0} moves Z, then X, then Y.
                For i = 0 To 5
                    h = MSettings.HomeSequence(i)
                    If h > 0 Then
                        o = MSettings.AxisHomeOffset(h)
                        CodeList.Add("G00 G53 " & AxisName(h) & o.ToString("F6"))
                    End If
                Next
                If CodeList.Count > 0 Then
                    CodeListSync(CodeList)
                End If
            Else
                Dim mt As New AllAxes(Me)
                For Axis As Integer = 1 To 6
                    mt.SetAxis(Axis, MSettings.AxisHomeOffset(Axis), MSettings.AxisActive(Axis))
                Next
                mt.IsSaved = True
                SafeMoveTo(mt)
            End If
        Catch ex As Exception
            DebugTry(ex.Message)
            DebugTry(ex.StackTrace)
        End Try
        UC.Switchbutton(True, False, GotoRefBtn)
    End Sub
#Region "Code"
    ''' <summary>
    ''' The overload without silent still shows the "Probe stopped!" status on a stop.
    ''' </summary>
    Private Function CodeSync(ByVal code As String) As Boolean
        Return CodeSync(code, False)
    End Function
    ''' <summary>
    ''' Sends one block and polls IsMoving every 5 ms until motion ends. A macro stop during or
    ''' before the move gives False. An empty string works as a pure wait for motion to finish, as
    ''' Confirm uses it.
    ''' </summary>
    Private Function CodeSync(ByVal code As String, ByVal silent As Boolean) As Boolean
        DebugCodeSync(code)
        UC.Codesync(code)
        While IsMoving()
            Thread.Sleep(5)
        End While
        If IsMacroStopped() Then
            DebugInfo("---- CodeSync stopped! ----", 1)
            If Not silent Then DebugInfoStat("Probe stopped!")
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' List version of CodeSync. It always shows the stop status and has no silent option.
    ''' </summary>
    Private Function CodeListSync(ByVal codelist As List(Of String)) As Boolean
        DebugCodeListSync(codelist)
        UC.Codelist(codelist)
        While IsMoving()
            Thread.Sleep(5)
        End While
        If IsMacroStopped() Then
            DebugInfo("---- CodeListSync stopped! ----", 1)
            DebugInfoStat("Probe stopped!")
            Return False
        End If
        Return True
    End Function
#End Region

#Region "Get Coords"
    ''' <summary>
    ''' Returns 0 while the machine-coordinates LED is lit, otherwise the fixture from the current
    ''' modal state; both branches overwrite the initial -1.
    ''' </summary>
    Friend Function GetDisplayFixture() As Integer
        Dim fixture As Integer = -1
        If UC.GetLED(_MachineCoordsLED) Then
            fixture = 0
        Else
            Dim CurrentModals As New Modals(Me)
            fixture = CurrentModals.Fixture
        End If
        Return fixture
    End Function

    ''' <summary>
    ''' Machine position of the last probe trigger: the probe variable plus the current fixture's
    ''' work offset, G92, and the tool offsets (X only when IsOffsetX, Z always for axis 3). An
    ''' out-of-range FixtureNo gives 0 with a status message. Work offset fields come six per
    ''' fixture, so fixture 2, axis Z reads _WorkOffsetFields + 6 + 2.
    ''' </summary>
    Private Function GetMachFromProbe(ByVal Axis As Integer) As Double
        If FixtureNo < 1 Or FixtureNo > MaxFixtureNo Then
            DebugInfoStat("Invalid fixture number: " & FixtureNo.ToString)
            Return 0
        End If
        Dim G92, ToolOffsetX, ToolOffset, WorkOffset, MachOffset As Double
        G92 = UC.Getfielddouble(True, _G92OffsetFields + Axis - 1)
        ToolOffsetX = 0 'Axis 1
        ToolOffset = 0  'Axis 3
        If Axis = 1 And IsOffsetX Then ToolOffsetX = UC.Getfielddouble(True, _ToolOffsetXField)
        If Axis = 3 Then ToolOffset = UC.Getfielddouble(True, _ToolOffsetZField)
        WorkOffset = UC.Getfielddouble(True, _WorkOffsetFields + 6 * (FixtureNo - 1) + Axis - 1)
        MachOffset = UC.Getvar(5061 + Axis - 1)
        Return MachOffset + WorkOffset + G92 + ToolOffsetX + ToolOffset
    End Function
    ''' <summary>
    ''' Reads the work coordinate field for the current fixture, six fields per fixture. Fixture 1,
    ''' axis X is _WorkCoords + 0.
    ''' </summary>
    Friend Function GetWorkCoord(ByVal Axis As Integer) As Double
        If FixtureNo < 1 Or FixtureNo > MaxFixtureNo Then
            DebugInfoStat("Invalid fixture number: " & FixtureNo.ToString)
            Return 0
        End If
        Return UC.Getfielddouble(True, _WorkCoords + 6 * (FixtureNo - 1) + Axis - 1)
    End Function
    Friend Function GetMachCoord(ByVal Axis As Integer) As Double
        Return UC.Getfielddouble(True, _MachCoordFields + Axis - 1)
    End Function
    ''' <summary>
    ''' Sets the work offset that makes machine position Mach read as zero in the fixture. G92, the
    ''' tool offsets and, if enabled, the probe offset are subtracted first. Example: axis Z with
    ''' Mach -100, G92 0, Z tool offset 5 and no probe offset gives NewW -105 and "G10 L2 P1
    ''' Z-105.000000" for fixture 1. Results.Update runs whether or not the send succeeded.
    ''' </summary>
    Private Function ZeroAxis(ByVal Axis As Integer, ByVal Mach As Double) As Boolean
        If FixtureNo < 1 Or FixtureNo > MaxFixtureNo Then
            DebugInfoStat("Invalid fixture number: " & FixtureNo.ToString)
            Return False
        End If
        Dim CodeList As New List(Of String)
        Dim AName As String
        Dim NewW, G92, ToolOffsetX, ToolOffset, Offset As Double
        AName = AxisName(Axis)
        G92 = UC.Getfielddouble(True, _G92OffsetFields + Axis - 1)
        ToolOffsetX = 0
        ToolOffset = 0
        If Axis = 1 And IsOffsetX Then ToolOffsetX = UC.Getfielddouble(True, _ToolOffsetXField)
        If Axis = 3 Then ToolOffset = UC.Getfielddouble(True, _ToolOffsetZField)
        Offset = 0
        If OffsetProbe Then
            Offset = ProbeOffset.Axis(Axis)
            DebugInfo("Probe offset: " & AxisName(Axis) & ProbeOffset.Axis(Axis).ToString("F6"))
        End If
        NewW = Mach - G92 - ToolOffsetX - ToolOffset - Offset
        ' With ZeroOnAllOffsets set, the same value is written to every fixture from 1 to
        ' MaxFixtureNo.
        If ZeroOnAllOffsets Then
            For ifix As Integer = 1 To MaxFixtureNo
                CodeList.Add("G10 L2 P" & ifix.ToString & " " & AName & NewW.ToString("F6"))
            Next
        Else
            CodeList.Add("G10 L2 P" & FixtureNo.ToString & " " & AName & NewW.ToString("F6"))
        End If
        ZeroAxis = CodeListSync(CodeList)
        Results.Update()
    End Function

    ''' <summary>
    ''' Returns the negated sum of the fixture's work offset, G92 and tool offsets, using the same
    ''' field layout as GetMachFromProbe. It does not range-check Fixture, so callers must pass 1 to
    ''' MaxFixtureNo.
    ''' </summary>
    Friend Function GetOffset(ByVal Fixture As Integer, ByVal Axis As Integer) As Double
        Dim G92, ToolOffset, ToolOffsetX, WorkOffset As Double
        G92 = UC.Getfielddouble(True, _G92OffsetFields + Axis - 1)
        ToolOffsetX = 0
        ToolOffset = 0
        If Axis = 1 And IsOffsetX Then ToolOffsetX = UC.Getfielddouble(True, _ToolOffsetXField)
        If Axis = 3 Then ToolOffset = UC.Getfielddouble(True, _ToolOffsetZField)
        WorkOffset = UC.Getfielddouble(True, _WorkOffsetFields + 6 * (Fixture - 1) + Axis - 1)
        Return -WorkOffset - G92 - ToolOffset - ToolOffsetX
    End Function
#End Region

    ''' <summary>
    ''' A stop is detected by checking IsMacroStopped again here, not from CodeSync's return value.
    ''' </summary>
    Private Function GotoMach(ByVal Axis As Integer, ByVal Coord As Double) As Boolean
        ' Moves Axis to Machine Coordinate using the traverse speed
        CodeSync(G00G53str(Axis, Coord))
        If IsMacroStopped() Then
            DebugInfoStat("Probe stopped!")
            DebugInfo("---- GotoMach stopped! ----")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Moves to a target in machine coordinates in three steps. If any other axis has to move, the
    ''' safety axis of the current plane is first brought to pSafeXYZ when it sits on the unsafe
    ''' side. Then the other active, flagged, changed axes move together. The safety axis goes to
    ''' its target last. Success also needs every axis to end within two steps of the target, and
    ''' the outcome is kept in the shared SafeMoveToResult.
    ''' </summary>
    Private Function SafeMoveTo(ByVal moveto As AllAxes) As Boolean
        Dim Cmd As New List(Of String)
        Dim m As Modals
        Dim G53Moves As String
        Dim mt As New AllAxes(Me)
        Dim plane As Integer
        Dim v As Boolean()
        G53Moves = ""
        m = New Modals(Me)
        plane = m.Plane
        ' The plane value indexes both this array and the safety axis 3 - plane. Plane 0 pairs Z
        ' with SafeZPositive, 1 pairs Y with SafeYPositive, and 2 pairs X with SafeXPositive.
        v = {SafeZPositive, SafeYPositive, SafeXPositive}
        mt.SaveCurrentMach()
        DebugInfo("Start from " & mt.ToString)
        DebugInfo("   Move to " & moveto.ToString)
        DebugInfo("Safe " & AxisName(3 - plane) & " is " & pSafeXYZ.ToString("F6") & IIf(v(plane), " positive", " negative"))
        With moveto
            Cmd.Clear()
            If Not UC.GetLED(_SafeProbeModeLED) Then
                Cmd.Add("M213")
            End If
            ' The safety axis is left out here because it gets its own final move.
            For Axis As Integer = 1 To 6
                If Not Axis = 3 - plane _
                And MSettings.AxisActive(Axis) _
                And .Move(Axis) _
                And Not .Axis(Axis) = mt.Axis(Axis) Then
                    G53Moves = G53Moves & " " & AxisName(Axis) & .Axis(Axis).ToString("F6")
                End If
            Next
            ' The lift to the safe height happens only when other axes travel. A move of the
            ' safety axis alone goes straight to its target.
            If G53Moves <> "" Then
                If v(plane) Then
                    ' On a positive safe side the axis is lifted only if it is below pSafeXYZ.
                    ' Example: pSafeXYZ -5 with Z at -50 adds "G00 G53 Z-5.000000", while Z at -2
                    ' needs no lift.
                    If mt.Axis(3 - plane) < pSafeXYZ Then
                        Cmd.Add(G00G53str(3 - plane, pSafeXYZ))
                    End If
                Else
                    If mt.Axis(3 - plane) > pSafeXYZ Then
                        Cmd.Add(G00G53str(3 - plane, pSafeXYZ))
                    End If
                End If
                ' The emulator gets one single-axis move per axis. Real hardware gets one combined
                ' block, a G1 at TraverseSpeedLimit when traverse speed is limited.
                If _emulator Then
                    For Axis As Integer = 1 To 6
                        If Not Axis = 3 - plane _
                        And MSettings.AxisActive(Axis) _
                        And .Move(Axis) _
                        And Not .Axis(Axis) = mt.Axis(Axis) Then
                            Cmd.Add(G00G53str(Axis, .Axis(Axis)))
                        End If
                    Next
                Else
                    If LimitTraverseSpeed Then
                        Cmd.Add("G1 G53" & G53Moves & " F" & TraverseSpeedLimit.ToString("F4"))
                    Else
                        Cmd.Add("G0 G53" & G53Moves)
                    End If
                End If
            End If
            ' Added every time, even when .Move is false for the safety axis.
            Cmd.Add(G00G53str(3 - plane, .Axis(3 - plane)))
            If Not UC.GetLED(_SafeProbeModeLED) Then
                Cmd.Add("M214")
            End If
        End With
        SafeMoveToResult = CodeListSync(Cmd)
        If SafeMoveToResult Then
            mt.SaveCurrentMach()
            mt.Plane = moveto.Plane
            moveto.IsSaved = True
            ' The tolerance is two steps per active axis; at 1000 steps per unit that is 0.002.
            ' Inactive axes get 0.
            Dim stol As New AllAxes(Me)
            For Axis As Integer = 1 To 6
                If MSettings.AxisActive(Axis) Then
                    stol.SetAxis(Axis, 2 / MSettings.AxisStepsPerUnit(Axis), True)
                Else
                    stol.SetAxis(Axis, 0, True)
                End If
            Next
            SafeMoveToResult = mt.EqualsTo(moveto, stol)
            If Not SafeMoveToResult Then DebugInfoStat("Could not move to new position")
        End If
        Return SafeMoveToResult
    End Function

#Region "GCode"
    ''' <summary>
    ''' The G00/G00G53 helpers all end in Traverse, which switches to a G01 with a feed when
    ''' traverse speed is limited.
    ''' </summary>
    Private Function G00str(ByVal Axis As Integer, ByVal coord As Double) As String
        Return Traverse(Axis, coord, False)
    End Function
    Private Function G00str(ByVal sAxis As String, ByVal coord As Double) As String
        Return Traverse(sAxis, coord, False)
    End Function
    Private Function G00G53str(ByVal Axis As Integer, ByVal coord As Double) As String
        Return Traverse(Axis, coord, True)
    End Function
    Private Function G00G53str(ByVal sAxis As String, ByVal coord As Double) As String
        Return Traverse(sAxis, coord, True)
    End Function
    Private Function Traverse(ByVal Axis As Integer, ByVal coord As Double, ByVal isG53 As Boolean) As String
        Return Traverse(AxisName(Axis), coord, isG53)
    End Function
    ''' <summary>
    ''' Example for Z at -5 with G53: "G01 G53 Z-5.000000 F1000.0000" with a limit of 1000, else
    ''' "G00 G53 Z-5.000000".
    ''' </summary>
    Private Function Traverse(ByVal sAxis As String, ByVal coord As Double, ByVal isG53 As Boolean) As String
        Dim cmd = ""
        If LimitTraverseSpeed Then
            cmd = "G01 "
            If isG53 Then
                cmd = cmd & "G53 "
            End If
            Return cmd & sAxis & coord.ToString("F6") & " F" & TraverseSpeedLimit.ToString("F4")
        End If
        cmd = "G00 "
        If isG53 Then
            cmd = cmd & "G53 "
        End If
        Return cmd & sAxis & coord.ToString("F6")

    End Function
#End Region

    ''' <summary>
    ''' Polls every 100 ms while the probe input is active and gives up when the macro stops.
    ''' Callers must check for a stop afterwards, since nothing is returned.
    ''' </summary>
    Private Sub CheckProbe()
        If UC.GetLED(_ProbeLED) Then
            DebugInfoStat("Probe input is active, cannot probe!")
            While UC.GetLED(_ProbeLED) And Not IsMacroStopped()
                Thread.Sleep(100)
            End While
        End If
    End Sub

    ''' <summary>
    ''' Returns True at once unless PauseBeforeProbe is set. Otherwise it returns the OK/Cancel
    ''' dialog result or the result of Pause, depending on UseMessages.
    ''' </summary>
    Private Function CheckPause() As Boolean
        If PauseBeforeProbe Then
            If UseMessages Then
                UC.SetLED(True, ProbePausedLED)
                Dim Result = ShowDialog("Press OK to continue", "Probing", _
                                        MessageBoxButtons.OKCancel, "*") = DialogResult.OK
                UC.SetLED(False, ProbePausedLED)
                Return Result
            Else
                DebugInfoStat("")
                DebugInfoStat("Press START PROBING to confirm or CYCLE STOP to cancel")
                DebugInfoStat(PauseStatusText)
                Return Pause(PauseStatusText)
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Does nothing if the blower button is already on or reset is active. Setting IsToolProbe
    ''' makes Blower run even when BlowType does not cover all probes.
    ''' </summary>
    Private Sub StartBlower()
        If UC.Getbuttonstate(BlowerBtn) Then Return
        If IsResetActive() Then Return
        IsToolProbe = True
        Blower()
    End Sub
    Private Function Blower() As Boolean
        Dim CodeList As New List(Of String)
        ' The "> NoBlow" test relies on NoBlow having the lowest value among the blow modes.
        Dim DoBlow As Boolean = BlowMode > BlowModes.NoBlow And _
                                    (IsToolProbe Or _
                                       BlowType = BlowTypes.AllProbes)
        Dim Result As Boolean = True
        If DoBlow Then
            Dim TimeLeft As Double
            Dim M7OnDelay = MSettings.FloodM7OnDelay
            Dim M8OnDelay = MSettings.MistM8OnDelay

            ' The coolant on-delay is taken off the blow time. Example: BlowTime 3 and M7OnDelay 1
            ' give "G04 P2.0000"; when the delay is at least BlowTime, no dwell is sent.
            TimeLeft = BlowTime
            CodeList.Clear()
            UC.Switchbutton(True, True, BlowerBtn)
            Select Case BlowMode
                Case BlowModes.BlowWithM7
                    TimeLeft = TimeLeft - M7OnDelay
                    CodeList.Add("M07")
                    If TimeLeft > 0 Then CodeList.Add("G04 P" & TimeLeft.ToString("F4"))
                    CodeList.Add("M09")
                    Result = CodeListSync(CodeList)
                Case BlowModes.BlowWithM8
                    TimeLeft = TimeLeft - M8OnDelay
                    CodeList.Add("M08")
                    If TimeLeft > 0 Then CodeList.Add("G04 P" & TimeLeft.ToString("F4"))
                    CodeList.Add("M09")
                    Result = CodeListSync(CodeList)
                Case BlowModes.BlowWithOutput
                    ' The output is switched off after the dwell whatever the dwell's result.
                    SetBlowerOutput(True)
                    If TimeLeft > 0 Then
                        CodeList.Add("G04 P" & TimeLeft.ToString("F4"))
                        Result = CodeListSync(CodeList)
                    End If
                    SetBlowerOutput(False)
            End Select
            UC.Switchbutton(True, False, BlowerBtn)
        End If
        DebugInfo("Blower finished " & IIf(Result, "successfully", "with errors"))
        ' Cleared on every call, so a forced blow from StartBlower never carries over to the next
        ' probe.
        IsToolProbe = False
        Return Result
    End Function

    ''' <summary>
    ''' BlowActiveLow swaps clear and set, so a low pin means on.
    ''' </summary>
    Private Sub SetBlowerOutput(ByVal IsOn As Boolean)
        If IsOn Then
            If BlowActiveLow Then
                UC.Clroutpin(BlowPort, BlowPin)
            Else
                UC.Setoutpin(BlowPort, BlowPin)
            End If
        Else
            If BlowActiveLow Then
                UC.Setoutpin(BlowPort, BlowPin)
            Else
                UC.Clroutpin(BlowPort, BlowPin)
            End If
        End If
    End Sub

    Private Function Confirm(ByVal msg As String) As Boolean
        Return Confirm(msg, MessageBoxButtons.YesNo)
    End Function
    ''' <summary>
    ''' In dialog mode the expected answer is OK for OKCancel and Yes for any other buttons, and a
    ''' negative answer presses cycle stop. Otherwise it first waits silently for motion to end,
    ''' then pauses with jog, GUI and keys disabled, re-enables them and refreshes the settings
    ''' display.
    ''' </summary>
    Private Function Confirm(ByVal msg As String, ByVal buttons As System.Windows.Forms.MessageBoxButtons) As Boolean
        Dim Result = False
        If UseMessages Then
            UC.SetLED(True, ProbePausedLED)
            DebugInfo(msg)
            Dim RL As DialogResult = DialogResult.Yes
            If buttons = MessageBoxButtons.OKCancel Then RL = DialogResult.OK
            Result = (ShowDialog(msg, "Probing", _
                                buttons, "*") = RL)
            DebugInfo("Result: " & IIf(Result, "Yes/OK", "No/Cancel"))
            If Not Result Then _
                UC.Callbutton(_CycleStopBtn)
            UC.SetLED(False, ProbePausedLED)
            Return Result
        End If
        Result = False
        If Not CodeSync("", True) Then Return False
        DebugInfoStat("")
        DebugInfoStat("Press START PROBING to confirm or CYCLE STOP to cancel")
        DebugInfoStat(msg)

        UC.Disablejog(True)
        UC.DisableGUI(True)
        KeysEnabled = False
        Result = Pause(msg)
        DebugInfo("Result: " & IIf(Result, "Yes/OK", "No/Cancel"))
        KeysEnabled = True
        UC.Disablejog(False)
        UC.DisableGUI(False)
        ShowSettings()
        Return Result
    End Function
    ''' <summary>
    ''' Saves the status field, shows the message and lights the paused LED, then polls every 20 ms.
    ''' The loop ends when Paused turns false or the macro stops. The status text is restored in
    ''' both cases, and the result is False whenever the macro is stopped at the end.
    ''' </summary>
    Private Function Pause(ByVal pausemsg As String) As Boolean
        Dim previoustext As String
        PauseText = pausemsg
        previoustext = UC.Getfield(True, StatusFld)
        UC.Setfieldtext(True, PauseText, StatusFld)
        PauseTextFlashCnt = 0
        UC.SetLED(True, ProbePausedLED)
        Paused = True
        While Paused And Not IsMacroStopped()
            Thread.Sleep(20)
        End While
        Paused = False
        UC.SetLED(False, ProbePausedLED)
        UC.Setfieldtext(True, previoustext, StatusFld)
        Return Not IsMacroStopped()
    End Function


#Region "Helper Functions"
    Private Function CheckAllReferenced() As Boolean
        If AllReferenced() Then Return True
        DebugInfoStat("The machine was not yet homed!")
        Return False
    End Function
    ''' <summary>
    ''' Inactive axes are ignored, so with no active axes the result is True.
    ''' </summary>
    Private Function AllReferenced() As Boolean
        ' Check if all Axes referenced
        Dim a As Boolean = True
        For Axis As Integer = 1 To 6
            If MSettings.AxisActive(Axis) Then
                a = a And
                    CheckRef(Axis)
            End If
        Next
        Return a
    End Function
    Private Function CheckRef(ByVal Axis As Integer) As Boolean
        ' The homed LEDs are numbered consecutively from _XHomedLED in axis order.
        Return UC.GetLED(_XHomedLED + Axis - 1)
    End Function
    Friend Function AxisFromName(ByVal sAxis As String) As Integer
        ' Returns 1 to 6 for X to C, and 0 for a name not found in XYZABC, the empty name of no
        ' axis included.
        Return If(sAxis = "", 0, InStr("XYZABC", sAxis))
    End Function
    ''' <summary>
    ''' Returns "" for numbers outside 1 to 6, which callers then place in G-code as an empty axis
    ''' word.
    ''' </summary>
    Private Function AxisName(ByVal Axis As Integer) As String
        If Axis < 1 Or Axis > 6 Then Return ""
        Return Mid("XYZABC", Axis, 1)
    End Function


    Private Function IsResetActive() As Boolean
        Return IsResetActive(True)
    End Function
    Private Function IsResetActive(ByVal displaymsg As Boolean) As Boolean
        Return UC.Isresetactive(displaymsg)
    End Function
    Private Function ProbedOK() As Boolean
        Dim ok As Boolean = UC.GetLED(_ProbedOKLED)
        Dim v5060 As Integer = UC.Getvar(5060)
        ' The combined test is True unless the LED is lit and #5060 is 0, so only that pairing
        ' counts as a touch.
        If Not ok = (v5060 = 0) Or Not v5060 = 0 Or Not ok Then
            DebugInfo("ProbedOKLED: " & ok.ToString)
            DebugInfo("#5060: " & v5060.ToString)
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Returns the value before incrementing the ByRef argument; with int = 4 it returns 4 and
    ''' leaves int at 5.
    ''' </summary>
    Friend Function PostInc(ByRef int As Integer) As Integer
        PostInc = int
        int = int + 1
    End Function
    Private Sub SetIsProbeRunning(ByVal state As Boolean)
        IsProbeRunning = state
        UC.SetLED(state, ProbeInProgressLED)
    End Sub
    ''' <summary>
    ''' Each of the six entries gets Nothing, the default value of the array's element type.
    ''' </summary>
    Private Sub ClearLastProbeMachArray()
        For i As Integer = 0 To 5
            LastProbeMachArray(i) = Nothing
        Next
    End Sub
    Private Sub SetLastProbeMachArrayAxis(ByVal Axis As Integer, ByVal value As Double)
        ' Axis is 1-based, and the array index is Axis - 1.
        LastProbeMachArray(Axis - 1) = value
    End Sub

#End Region

    ''' <summary>
    ''' Needs a reference tool and a successful last probe on Z. If the last tool is the reference
    ''' tool, it offers to overwrite ReferenceProbeMach and persist it. Otherwise the tool offset is
    ''' the last corrected probe minus the reference. Example: reference -50 and last -45 give a T
    ''' offset of 5. It returns True only when the user answers Yes.
    ''' </summary>
    Private Function SetG43TLO() As Boolean
        Dim msg As String
        If ReferenceToolNumber < 0 Then
            DebugInfoStat("No reference tool")
            Return False
        End If
        If Not LastProbeSuccess Then
            DebugInfoStat("Last probe was not successful")
            Return False
        End If
        If Not LastProbeAxis = 3 Then
            DebugInfoStat("Last probe was not in Z axis")
            Return False
        End If
        If LastTool = ReferenceToolNumber Then
            msg = "Overwrite reference?[nl](Change " & ReferenceProbeMach.ToString("F6") & " to " & LastProbeMachCorr.ToString("F6") & "?)"
            If ShowDialog(msg, "Probing", MessageBoxButtons.YesNo, "*") = DialogResult.Yes Then
                ReferenceProbeMach = LastProbeMachCorr
                ProbeRWS.Write("ReferenceProbeMach", ReferenceProbeMach)
                DebugInfoStat("Reference saved (" & ReferenceProbeMach.ToString("F6") & ")")
                Return True
            End If
        Else
            'G43
            Dim newTLO As Double
            Dim idx As Integer
            If LastTool = 0 Then
                DebugInfoStat("Cannot set T0 offset")
                Return False
            End If
            newTLO = LastProbeMachCorr - ReferenceProbeMach
            ' Tools 1 to 20 use field 195 + tool, and higher tools use 900 + tool.
            idx = IIf(LastTool < 21, 195, 900) + LastTool
            msg = "Save last probe result as T" & LastTool.ToString & " offset?[nl](Change " & UC.Getfielddouble(True, idx).ToString("F6") & " to " & newTLO.ToString("F6") & "?)"
            If ShowDialog(msg, "Probing", MessageBoxButtons.YesNo, "*") = DialogResult.Yes Then
                UC.Setfield(True, newTLO, idx)
                UC.Validatefield(True, idx)
                DebugInfoStat("T" & LastTool.ToString & " offset is set to " & newTLO.ToString("F6"))
                Return True
            End If
        End If
        Return False
    End Function

End Class
