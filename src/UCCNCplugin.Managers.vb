' Handles debug logging, assigns numeric IDs to the plugin's buttons, LEDs and fields, and polls
' machine state to react to changes. ManageLoop runs the managers in a fixed order on each call.
' Each manager compares a fresh reading with a stored Last* value and acts only when the two
' differ, then stores the new value so the same change is not handled twice. Button presses go
' through ManageButtons, which is gated by KeysEnabled and IsAllowed and then either toggles a
' flag with its button or hands off to a helper. SetInterfaceIDs must run before any ID is
' compared, because the dispatch and the polling read the IDs it assigns.
Imports System.Math
Imports Plugininterface.Datatypes

Partial Public Class UCCNCplugin

#Region " ====================================================================  Debug info "

  ''' <summary>
  ''' StackFrame(1 + skip) names the method that called this one, and each extra skip moves one
  ''' frame further out, so a wrapper can report its own caller. Every line gets a header built from
  ''' _debugname and that method name. The text goes to the file only when _debugtofile is set and
  ''' to the console only when _debug is set. SplitLines runs in both cases, so the internal log is
  ''' filled either way.
  ''' </summary>
  Friend Sub DebugInfo(ByVal str As String, ByVal skip As Integer)

    Dim fn As String
    fn = New System.Diagnostics.StackFrame(1 + skip).GetMethod().Name
    Dim hdr$ = "<" & _debugname & "> [" & fn & "] "

    ' SplitLines leaves no CrLf after the last line, so one is added here to keep each file entry
    ' on its own line.
    Dim line$ = SplitLines(hdr, str) + vbCrLf    ' added 150304 For fixing no-newline in log file

    If _debugtofile Then IO.File.AppendAllText(_debugfile, line)
    If _debug Then WriteLines(hdr, str)

  End Sub

  ''' <summary>
  ''' Frame 2 skips this method and its direct caller, so the header names the method one level
  ''' further up the call chain.
  ''' </summary>
  Friend Sub DebugCodeSync(ByVal str As String)

    Dim fn As String
    fn = New System.Diagnostics.StackFrame(2).GetMethod().Name
    Dim hdr$ = "<" & _debugname & "> [" & fn & "] "

    ' Passing the marker and the quoted code through SplitLines separately makes them two
    ' internal-log entries, and each part ends with CrLf in the file.
    Dim line$ = SplitLines(hdr, "CodeSync") + vbCrLf + SplitLines(hdr, "  '" + str + "'") + vbCrLf

    If _debugtofile Then IO.File.AppendAllText(_debugfile, line)
    If _debug Then WriteLines(hdr, "CodeSync") : WriteLines(hdr, "  '" & str & "'")

  End Sub

  Friend Sub DebugCodeListSync(ByVal codelist As List(Of String))

    Dim fn As String
    ' Uses the same frame depth as DebugCodeSync, so the header names the caller of the method
    ' that called this one.
    fn = New System.Diagnostics.StackFrame(2).GetMethod().Name
    Dim hdr$ = "<" & _debugname & "> [" & fn & "] "

    ' An empty list still writes the CodeListSync marker line, followed by no code lines.
    Dim ln$ = SplitLines(hdr, "CodeListSync") + vbCrLf
    For Each pg As String In codelist
      ln += SplitLines(hdr, "  '" + pg + "'") + vbCrLf
    Next
    If _debugtofile Then IO.File.AppendAllText(_debugfile, ln)

    If _debug Then
      WriteLines(hdr, "CodeListSync")
      For Each code As String In codelist
        WriteLines(hdr, "  '" & code & "'")
      Next
    End If

  End Sub

  ''' <summary>
  ''' Writes each CrLf-separated segment of str to the console with the header in front. One
  ''' trailing CrLf is stripped first so no empty header line is printed. For example, "a" &amp;
  ''' vbCrLf &amp; "b" &amp; vbCrLf prints "hdr a" and then "hdr b".
  ''' </summary>
  Private Sub WriteLines(ByVal header As String, ByVal str As String)

    If str.Length > 1 AndAlso Right(str, 2) = vbCrLf Then str = Left(str, str.Length - 2)

    ' InStr is 1-based, so Left(index - 1) takes the text before the CrLf and Mid(index + 2)
    ' resumes after both CrLf characters.
    Dim index% = InStr(str, vbCrLf)

    While index > 0
      Console.WriteLine(header & Left(str, index - 1))
      str = Mid(str, index + 2)
      index = InStr(str, vbCrLf)
    End While
    Console.WriteLine(header & str)

  End Sub

  ''' <summary>
  ''' Splits the text the same way as WriteLines but returns it as one string with the header in
  ''' front of every line. Each line is also recorded as its own internal-log entry without a CrLf.
  ''' </summary>
  Private Function SplitLines(ByVal header As String, ByVal str As String) As String

    If str.Length > 1 AndAlso Right(str, 2) = vbCrLf Then str = Left(str, str.Length - 2)

    Dim index As Integer
    Dim sh As String = "" ' return string with headers

    index = InStr(str, vbCrLf)

    While index > 0
      AppendToInternalLog(header & Left(str, index - 1))
      ' Left(str, index + 1) keeps the CrLf. For "a" & vbCrLf & "b", index is 2, so "a" & vbCrLf
      ' is appended here, and the final "b" gets its header after the loop.
      sh += header & Left(str, index + 1) ' CrLf is included (for written lines)
      str = Mid(str, index + 2)
      index = InStr(str, vbCrLf)
    End While
    AppendToInternalLog(header & str)
    sh += header & str                    ' CrLf is NOT included for the last line

    Return sh

  End Function

  ''' <summary>
  ''' The stamp has seven fractional-second digits and ends in a space. Entries that share the same
  ''' stamp get a counter that starts at 00 and counts up (00, 01, 02), so their order stays
  ''' visible. X2 pads to at least two hex digits and widens past 255. The counter returns to 0 when
  ''' the stamp changes.
  ''' </summary>
  Private Sub AppendToInternalLog(ByVal str As String)

    Dim t As String = Date.Now.ToString("yyyyMMddHHmmssfffffff ")
    If t = InternalLogLastStamp Then
      InternalLogSameStampCount += 1
    Else
      InternalLogSameStampCount = 0
    End If
    _internal_log.Add(t & InternalLogSameStampCount.ToString("X2") & " " & str)
    InternalLogLastStamp = t

  End Sub

#End Region

#Region " ==============================================================  Control IDs "

  ''' <summary>
  ''' Hands out consecutive IDs from three separate bases, one each for buttons, LEDs and fields.
  ''' Each PostInc(ID) takes the next number in turn. Inserting or reordering a line shifts every
  ''' later ID in that series, so anything that relies on a fixed ID for a control would change with
  ''' it.
  ''' </summary>
  Private Sub SetInterfaceIDs()            ' Assign ID's for each setting

    Dim ID% = BtnBase          ' Button ID
    Dim LID% = LEDBase         ' LED ID
    Dim FID% = FldBase         ' Field ID

    QuickJumpBtn = PostInc(ID)
    ' The base is read without advancing ID, and then 12 IDs are reserved. With a base of 1000,
    ' for example, QuickJumpBtn is 1000, the mode block is 1001 to 1012, and
    ' InnerCornerSelectBtnBase is 1013.
    ModeBtnBase = ID
    ID += 12
    InnerCornerSelectBtnBase = ID : ID += 4
    OuterCornerSelectBtnBase = ID : ID += 4
    StartProbeBtn = PostInc(ID)
    Axis1BtnBase = ID : ID += 6
    Axis2BtnBase = ID : ID += 6
    AxisCBtnBase = ID : ID += 6
    ToolProbeModeBtnBase = ID : ID += 3
    SetAsWpProbePosBtn = PostInc(ID)
    ProbeInWpProbePosBtn = PostInc(ID)
    GotoWpProbePosBtn = PostInc(ID)
    SetAsMobileProbePosBtn = PostInc(ID)
    SetAsFixedProbePosBtn = PostInc(ID)
    GotoProbePosBtn = PostInc(ID)
    RefCurrentAsWpBtn = PostInc(ID)
    RefProbeAsWpBtn = PostInc(ID)
    ZeroProbedAxisBtn = PostInc(ID)
    ZeroOnAllOffsetsBtn = PostInc(ID)
    SingleProbeModeBtn = PostInc(ID)
    EnableRetractBtn = PostInc(ID)
    PauseBeforeProbeBtn = PostInc(ID)
    ManualProbeModeBtn = PostInc(ID)
    InfoBtn = PostInc(ID)
    GotoRefBtn = PostInc(ID)
    Axis1CountGageBtn = PostInc(ID)
    Axis1CountDiaBtn = PostInc(ID)
    Axis2CountGageBtn = PostInc(ID)
    Axis2CountDiaBtn = PostInc(ID)
    MobileProbePosAEnaBtn = PostInc(ID)
    MobileProbePosBEnaBtn = PostInc(ID)
    MobileProbePosCEnaBtn = PostInc(ID)
    FixedProbePosAEnaBtn = PostInc(ID)
    FixedProbePosBEnaBtn = PostInc(ID)
    FixedProbePosCEnaBtn = PostInc(ID)
    SafeXPositiveBtn = PostInc(ID)
    SafeYPositiveBtn = PostInc(ID)
    SafeZPositiveBtn = PostInc(ID)
    SaveMobileProbePosBtn = PostInc(ID)
    SaveWpReferencesBtn = PostInc(ID)
    OverrideProbeDiaBtn = PostInc(ID)
    LimitTraverseSpeedBtn = PostInc(ID)
    SeparateSettingsPerModeBtn = PostInc(ID)
    ' The base equals the next ID handed out, so BlowOffBtn shares its value and the four
    ' blow-mode buttons form a group counted from it. BlowTypeBtnBase works the same way with
    ' BlowToolProbesBtn.
    BlowModeBtnBase = ID
    BlowOffBtn = PostInc(ID)
    BlowM7Btn = PostInc(ID)
    BlowM8Btn = PostInc(ID)
    BlowPortPinBtn = PostInc(ID)
    BlowActiveLowBtn = PostInc(ID)
    BlowTypeBtnBase = ID
    BlowToolProbesBtn = PostInc(ID)
    BlowAllProbesBtn = PostInc(ID)
    BlowerBtn = PostInc(ID)
    SaveProbeSettingsBtn = PostInc(ID)
    OffsetProbeBtn = PostInc(ID)                 ' Move to offset probing pos
    SaveAsG43ToolOffsetBtn = PostInc(ID)         ' Save probing offset as G43 tool offset
    MoveToProbeOffsetBtn = PostInc(ID)
    ' Holds the last button ID actually assigned. ManageButtons uses the range BtnBase to LastBtn
    ' to decide whether to look up a debug name.
    LastBtn = ID - 1

    ProbeErrorLED = PostInc(LID)
    ProbePausedLED = PostInc(LID)
    Axis1DisableLED = PostInc(LID)
    Axis2DisableLED = PostInc(LID)
    AxisCDisableLED = PostInc(LID)
    TouchProbeWpCoordsSavedLED = PostInc(LID)
    MobileProbeCoordsSavedLED = PostInc(LID)
    FixedProbeCoordsSavedLED = PostInc(LID)
    MobileWpReferencedLED = PostInc(LID)
    FixedWpReferencedLED = PostInc(LID)
    ProbeInProgressLED = PostInc(LID)
    OffsetProbeLED = PostInc(LID)
    CurrentToolHasOffsetLED = PostInc(LID)
    LastLED = LID - 1

    StatusFld = PostInc(FID)
    Axis1PFld = PostInc(FID)
    Axis2PFld = PostInc(FID)
    Axis3CFld = PostInc(FID)
    GageHeightFld = PostInc(FID)
    ProbeDiameterFld = PostInc(FID)
    FineDistanceFld = PostInc(FID)
    RetractFld = PostInc(FID)
    SafeXYZFld = PostInc(FID)
    FastFeedFld = PostInc(FID)
    FineFeedFld = PostInc(FID)
    ResultsPos1PFld = PostInc(FID)
    ResultsPos1NFld = PostInc(FID)
    ResultsSize1Fld = PostInc(FID)
    ResultsCenter1Fld = PostInc(FID)
    ResultsAngleFld = PostInc(FID)
    ResultsPos2PFld = PostInc(FID)
    ResultsPos2NFld = PostInc(FID)
    ResultsSize2Fld = PostInc(FID)
    ResultsCenter2Fld = PostInc(FID)
    ' Each of these field bases reserves a block of six IDs.
    MobileProbePosFldBase = FID : FID += 6
    FixedProbePosFldBase = FID : FID += 6
    SafeXFld = PostInc(FID)
    SafeYFld = PostInc(FID)
    SafeZFld = PostInc(FID)
    SafeXYZLabelFld = PostInc(FID)
    OverrideProbeDiaFld = PostInc(FID)
    TraverseSpeedLimitFld = PostInc(FID)
    BlowPortFld = PostInc(FID)
    BlowPinFld = PostInc(FID)
    BlowTimeFld = PostInc(FID)
    ProbeOffsetFldBase = FID : FID += 6
    ReferenceToolNumberFld = PostInc(FID)
    LastFld = FID - 1

  End Sub

#End Region

#Region " =================================================  Managers started from ManageLoop "

  ''' <summary>
  ''' Managers run in this order on each call, and ManageResetAndStop is skipped while
  ''' IsResetAndStopEvent is true.
  ''' </summary>
  Private Sub ManageLoop()

    If Not IsResetAndStopEvent Then ManageResetAndStop()
    ManageTabs()  ' Jump to Probe tab if not already there and probing starts
    ManageLEDs()
    ManageOffsets()
    ManageFieldChanges()

  End Sub

  ''' <summary>
  ''' Detects edges by comparing with the stored states. A Reset change is reported in both
  ''' directions, while a macro stop is reported only when it becomes true.
  ''' </summary>
  Private Sub ManageResetAndStop()

    Dim state As Boolean
    ' --------------------------------------------------------------------------- Reset
    state = UC.GetLED(_ResetLED)
    If state <> LastResetState Then
      LastResetState = state
      ResetChangedEvent(state)
    End If

    ' --------------------------------------------------------------------------- Macro stop
    state = IsMacroStopped()
    If state <> LastStopState Then
      LastStopState = state
      If state Then StopPressedEvent()
    End If

  End Sub

  Private Sub ResetChangedEvent(ByVal NewResetState As Boolean)
    ' When Reset becomes active, offset-probe mode is switched off together with its button and
    ' LED.
    If NewResetState AndAlso OffsetProbe Then SetOffsetProbe(False)
  End Sub

  Private Sub StopPressedEvent()

  End Sub

  ''' <summary>
  ''' The TabLEDBase LED is read as the "on Probe tab" state. While paused, the known screensets are
  ''' forced to that tab and goprobetab is set, so the rising edge below still fires. Other
  ''' screenset names get no layer changes. Exceptions are written through DebugTry and swallowed,
  ''' so ManageLoop keeps running.
  ''' </summary>
  Private Sub ManageTabs()

    Try
      Dim goprobetab As Boolean
      goprobetab = UC.GetLED(TabLEDBase)
      If Paused And Not goprobetab Then
        ' If paused and not jumping to Probe tab, set goprobetab accordingly
        Select Case ScreensetName.ToUpper
          Case "DEFAULTSCREENSET", "DEFAULTSCREENSETW"   ' UCCNC 1.0112 and earier
            UC.selectlayer(True, 5)
            UC.selectlayer(True, TabBase)
            goprobetab = True
          Case "DEFAULT2019", "DEFAULT2019W"
            UC.selectlayer(True, TabBase)
            goprobetab = True
        End Select
      End If

      ' The stored value follows both edges, but a button group is selected only when the tab is
      ' entered. The user can therefore change groups while staying on the tab. For example,
      ' ProbeMode 4 selects layer 28 in the default screenset but layer 27 in DEFAULT2019.
      If LastProbeTabLED <> goprobetab Then
        LastProbeTabLED = goprobetab
        If LastProbeTabLED Then
          ' Jumped to Probe tab
          Select Case ScreensetName.ToUpper
            Case "DEFAULTSCREENSET", "DEFAULTSCREENSETW"   ' UCCNC 1.0112 and earier
              Select Case ProbeMode
                Case 1, 2, 3
                  If Not UC.GetLED(188) Then UC.selectlayer(True, 27) ' Axis1ButtonGroup
                Case 4, 5, 6, 7
                  If Not UC.GetLED(189) Then UC.selectlayer(True, 28) ' OuterCornerButtonGroup
                Case 8, 9, 10, 11
                  If Not UC.GetLED(190) Then UC.selectlayer(True, 29) ' ToolProbeButtonGroup1
              End Select
            Case "DEFAULT2019", "DEFAULT2019W"
              Select Case ProbeMode
                Case 1, 2, 3, 4, 5
                  If Not UC.GetLED(188) Then UC.selectlayer(True, 27) ' Axis1ButtonGroup
                Case 6, 7, 8, 9, 10, 11
                  If Not UC.GetLED(189) Then UC.selectlayer(True, 28) ' OuterCornerButtonGroup
              End Select
          End Select
        End If
      End If
    Catch ex As Exception
      DebugTry(ex.Message)
      DebugTry(ex.StackTrace)
    End Try


  End Sub

  ''' <summary>
  ''' A change of the machine-coordinates LED refreshes the results. ProbeErrorLED is cleared when
  ''' probing starts and set to the inverse of ProbedOK when probing ends.
  ''' </summary>
  Private Sub ManageLEDs()

    Dim probing As Boolean
    probing = UC.GetLED(_ProbingLED)
    Dim MachLED As Boolean
    MachLED = UC.GetLED(_MachineCoordsLED)
    If MachLED <> LastMachLED Then
      LastMachLED = MachLED
      Results.Update()
    End If

    If probing <> LastProbing Then
      LastProbing = probing
      If probing Then
        UC.SetLED(False, ProbeErrorLED) ' Probing started => no previous error
      Else
        UC.SetLED(Not UC.GetLED(_ProbedOKLED), ProbeErrorLED)
      End If
    End If

    ' PauseTextFlashCnt counts calls while paused. At 5 the text is shown, and at 17 it is cleared
    ' and the count restarts. The text is therefore visible for calls 5 to 16 (12 calls) and blank
    ' for 5 calls.
    If IsProbeRunning And Paused Then
      PauseTextFlashCnt = PauseTextFlashCnt + 1
      If PauseTextFlashCnt = 5 Then
        UC.Setfieldtext(True, PauseText, StatusFld)
      ElseIf PauseTextFlashCnt = 17 Then
        UC.Setfieldtext(True, "", StatusFld)
        PauseTextFlashCnt = 0
      End If
    End If

  End Sub

#End Region

#Region " ==================================================================  Offsets "

  ''' <summary>
  ''' Packs 43 values into one array: 36 consecutive work-offset fields at indices 0 to 35, six G92
  ''' fields at 36 to 41, and the tool Z offset at 42. LastOffsets needs at least 43 entries. The
  ''' loop does not stop at the first difference, so every changed entry is stored. Only one
  ''' Results.Update runs per call, however many values changed.
  ''' </summary>
  Private Sub ManageOffsets()

    Dim offsets(42) As Double
    Dim offsetchanged As Boolean = False

    ' Get the current work offset values
    For i = 0 To 35
      offsets(i) = UC.Getfielddouble(True, _WorkOffsetFields + i)
    Next
    For i = 0 To 5
      offsets(36 + i) = UC.Getfielddouble(True, _G92OffsetFields + i)
    Next
    offsets(42) = UC.Getfielddouble(True, _ToolOffsetZField)

    ' Check if any of the work offset fields were changed
    For i = 0 To 42
      If offsets(i) <> LastOffsets(i) Then
        offsetchanged = True
        LastOffsets(i) = offsets(i)
      End If
    Next
    If offsetchanged Then Results.Update()

  End Sub

#End Region

#Region "  Settings change"

  Private Sub ManageFieldChanges()

    ' Check modals
    Dim modals As String
    modals = UC.Getfield(True, _ActiveModalsField)
    ' Modals are compared only while cycle start is off and keys are enabled. Because
    ' LastModalsText is not updated meanwhile, a change made during a run is picked up once these
    ' conditions hold again.
    If Not UC.GetLED(_CyclestartLED) And KeysEnabled Then
      ' Cyclestart LED is off (ie. Not running)  !APPL
      If modals <> LastModalsText Then
        LastModalsText = modals
        ModalsChanged()
      End If
    End If

    ' Check tool number
    Dim tn%
    tn = UC.Getfieldint(True, _ActiveToolNumber)
    ' ToolChanged sets LastTool itself, so this comparison stops firing once the new tool has been
    ' handled.
    If LastTool <> tn Then ToolChanged(tn)

    Dim x#, dt#
    Dim safechanged As Boolean = False
    ' Safe coords can be changed by the user via a field !APPL
    If UC.Getfielddouble(True, SafeZFld) <> pSafeZ Then pSafeZ = UC.Getfielddouble(True, SafeZFld) : safechanged = True
    If UC.Getfielddouble(True, SafeYFld) <> pSafeY Then pSafeY = UC.Getfielddouble(True, SafeYFld) : safechanged = True
    If UC.Getfielddouble(True, SafeXFld) <> pSafeX Then pSafeX = UC.Getfielddouble(True, SafeXFld) : safechanged = True
    ' A change to any of the three safe fields refreshes the combined safe field for the current
    ' plane.
    If safechanged Then ShowPlaneData(LastModals.Plane) : DebugInfo("FieldChanged: 'SafeX, SafeY, SafeZ'")

    ' Probe dia override can be changed by the user via a field
    Dim overridedia# = UC.Getfielddouble(True, OverrideProbeDiaFld)
    ' ManageToolDiameter is called with the tool read in this call, so the probe diameter field
    ' follows the new override value.
    If ProbeDiameterOvr <> overridedia Then
      ProbeDiameterOvr = overridedia
      ManageToolDiameter(tn)
    End If

    ' Traverse speed limit can be changed by the user via a field
    dt = UC.Getfielddouble(True, TraverseSpeedLimitFld)
    If TraverseSpeedLimit <> dt Then
      TraverseSpeedLimit = dt
    End If

    ' Blow port and pin can be changed by the user
    Dim bp%, bpn%
    bp = UC.Getfieldint(True, BlowPortFld)
    bpn = UC.Getfieldint(True, BlowPinFld)
    ' A change to either the port or the pin counts. If blowing used the output, the mode falls
    ' back to M7 and the mode buttons are updated to match.
    If bp <> BlowPort Or bpn <> BlowPin Then
      BlowPort = bp : BlowPin = bpn
      If BlowMode = BlowModes.BlowWithOutput Then BlowMode = BlowModes.BlowWithM7 : SetSelected("BlowMode", BlowMode)
    End If

    ' Blow time can be changed by the user via a field
    dt = UC.Getfielddouble(True, BlowTimeFld)
    If dt <> BlowTime Then
      BlowTime = dt
    End If

    ' Reference tool number can be changed by the user via a field
    x = UC.Getfielddouble(True, ReferenceToolNumberFld)
    If ReferenceToolNumber <> x Then
      ' Only whole numbers from 0 to 96 are accepted. Any other value, such as 12.5 or 97, becomes
      ' 0 and is written back to the field before being stored.
      If (x < 0 Or x > 96) Or x <> Int(x) Then
        x = 0
        UC.Setfieldtext(True, x.ToString, ReferenceToolNumberFld)
      End If
      ReferenceToolNumber = CInt(x)
      ReferenceToolNumberChanged(ReferenceToolNumber)
    End If

  End Sub

  ''' <summary>
  ''' Builds a fresh Modals snapshot and compares only the plane. LastModals is replaced on every
  ''' call, so the next comparison uses this snapshot.
  ''' </summary>
  Private Sub ModalsChanged()

    Dim NewModals As New Modals(Me)           ' Get the current modal properties

    With NewModals

      If .Plane <> LastModals.Plane Then           ' G17/18/19
        DebugInfo("Plane: " & LastModals.PlaneStr & " -> " & .PlaneStr)
        ShowPlaneData(.Plane)
      End If

    End With

    LastModals = NewModals

  End Sub

  ''' <summary>
  ''' Clears the offset state first, then copies axes 1 to 6 from the first list entry whose Tool
  ''' matches, together with MobileProbeCoords.Move. The LED shows whether such an entry was found.
  ''' LastTool is set last, after the diameter has been updated.
  ''' </summary>
  Private Sub ToolChanged(ByVal NewTool%)

    DebugInfo("Tool changed to T" & NewTool.ToString)
    CurrentToolHasOffset = False ' Assume not (appr. only in the search-second loop it can become true) 
    MobileToolOffset.Invalidate()


    For i = 0 To MobileToolOffsetList.Count - 1          ' Get Mobile tool offset from list
      If MobileToolOffsetList(i).Tool = NewTool Then
        For j = 1 To 6
          MobileToolOffset.SetAxis(j, MobileToolOffsetList(i).Offset(j), MobileProbeCoords.Move(j))
        Next
        MobileToolOffset.IsSaved = True
        CurrentToolHasOffset = True
        DebugInfo("Mobile probe offset for tool T" & NewTool.ToString & ": " & MobileToolOffset.ToString(True))
        Exit For
      End If
    Next

    UC.SetLED(CurrentToolHasOffset, CurrentToolHasOffsetLED)

    ManageToolDiameter(NewTool) ' !APPL
    LastTool = NewTool

  End Sub

  ''' <summary>
  ''' When the override is active, the diameter comes from the override field. Otherwise it is read
  ''' from the tool table for tools 1 to 96. Tool 0 or an out-of-range tool leaves the diameter at
  ''' 0, which is still written to ProbeDiameterFld.
  ''' </summary>
  Private Sub ManageToolDiameter(ByVal CheckTool As Integer)

    ' Proceed according to override state
    Dim dia# = 0
    If OverrideProbeDia Then
      dia = UC.Getfielddouble(True, OverrideProbeDiaFld) ' Override is active
      DebugInfo("Tool diameter override: " & dia.ToString("F6"))
    Else
      Dim tooltable() As Tooltablestruct = UC.Gettooltabledata() ' Override is not active, try use tool table data
      ' The tool table is indexed directly by tool number, so this relies on it holding an entry
      ' at CheckTool.
      If CheckTool > 0 And CheckTool <= 96 Then
        dia = tooltable(CheckTool).Dia
        DebugInfo("Diameter in tool table: " & dia.ToString("F6"))
      End If
    End If
    UC.Setfield(True, dia, ProbeDiameterFld) ' Set the tool diameter used for probing

  End Sub

  Private Sub ReferenceToolNumberChanged(ByVal newreftoolnumber As Integer)
    DebugInfo("Reference tool changed to T" + newreftoolnumber.ToString)
  End Sub

  Private Sub FieldChanged(ByVal labelnumber As Integer, ByVal text As String)

  End Sub

  ''' <summary>
  ''' Plane 0, 1 and 2 label the field "Safe Z", "Safe Y" and "Safe X" and take that field's value.
  ''' ToolAxis is 3 - plane, so it is 3, 2 and 1 respectively. For any other plane value, pSafeXYZ
  ''' keeps its previous value.
  ''' </summary>
  Private Sub ShowPlaneData(ByVal plane As Integer)
    ' Safe height is in Z in case XY plane
    UC.Setfieldtext(True, "Safe " & Mid("ZYX", plane + 1, 1), SafeXYZLabelFld)
    Select Case plane
      Case 0            ' XY - Horizontal plane
        pSafeXYZ = UC.Getfielddouble(True, SafeZFld)
      Case 1            ' XZ - Vertical plane
        pSafeXYZ = UC.Getfielddouble(True, SafeYFld)
      Case 2            ' YZ - Vertical plane
        pSafeXYZ = UC.Getfielddouble(True, SafeXFld)
    End Select

    UC.Setfield(True, pSafeXYZ, SafeXYZFld)

    ToolAxis = 3 - plane
    If ProbeMode = PMode.ToolProbe Then SetSelected("Axis1", ToolAxis)
  End Sub

#End Region

#Region " =============================================================  Manage Buttons "

  ''' <summary>
  ''' Button IDs in the plugin range are looked up by a linear search of ButtonNames for the debug
  ''' line, and unmatched IDs show as "?" followed by the number. While keys are disabled, only the
  ''' unpause and info-lookup paths run. Everything else also requires IsAllowed.
  ''' </summary>
  Private Sub ManageButtons(ByVal Buttonnumber As Integer, ByVal OnScreen As Boolean)

    ' Debug info for buttons that are mapped
    If Buttonnumber >= BtnBase And Buttonnumber <= LastBtn Then
      Dim nm$ = "?" + Buttonnumber.ToString
      For i As Integer = 0 To ButtonNames.Count - 1
        If ButtonNames.Item(i).functioncode = Buttonnumber Then
          nm$ = ButtonNames.Item(i).functionname
          Exit For
        End If
      Next

      If OnScreen Then DebugInfo(nm & " pressed") Else DebugInfo(nm & " called")
    End If

    Dim state As Boolean

    If Not KeysEnabled Then
      ' ----------------------------------------------------------------  Decisions made when keys (or buttons on screen) are disabled
      If Buttonnumber = StartProbeBtn And Paused Then Paused = False
      If InfoMode Then GetButtonInfo(Buttonnumber) ' Buttons will not change state
      Return
    End If

    ' ----------------------------------------------------------------  Now manage all legal buttons that are call by user
    If Not IsAllowed() Then Exit Sub

    Select Case Buttonnumber

      Case QuickJumpBtn
        SetSelected(ModeBtnBase)
        Select Case ScreensetName.ToUpper
          Case "DEFAULTSCREENSET", "DEFAULTSCREENSETW"   ' UCCNC 1.0112 and earier
            UC.selectlayer(True, 5)
            UC.selectlayer(True, TabBase)
            UC.selectlayer(True, 27) ' Axis1ButtonGroup
          Case "DEFAULT2019", "DEFAULT2019W"
            UC.selectlayer(True, TabBase)
            UC.selectlayer(True, 27) ' Axis1ButtonGroup
        End Select

      Case _ApplySettingsBtn, _SaveSettingsBtn
        ' Runs on its own STA thread with this thread's culture, so the button-release wait in
        ' ApplyOrSaveThread does not block this handler. The lambda captures Buttonnumber.
        Dim t As New Threading.Thread(Sub() ApplyOrSaveThread(Buttonnumber))
        t.CurrentCulture = System.Threading.Thread.CurrentThread.CurrentCulture
        t.SetApartmentState(Threading.ApartmentState.STA)
        t.Start()

      Case SaveProbeSettingsBtn
        SaveSettings()
        DebugInfoStat("Probe settings saved")

      Case BlowerBtn
        StartBlower()

      Case GotoRefBtn
        GotoRef()

      Case SetAsWpProbePosBtn, ProbeInWpProbePosBtn, GotoWpProbePosBtn
        TouchProbeButtons(Buttonnumber)

      Case SetAsMobileProbePosBtn, SetAsFixedProbePosBtn, GotoProbePosBtn,
           RefCurrentAsWpBtn, RefProbeAsWpBtn
        MobileAndFixedProbeButtons(Buttonnumber)

      Case SaveAsG43ToolOffsetBtn
        ' Only the circle probe modes allow this. The button is shown as on for the duration of
        ' SetG43TLO.
        If ProbeMode = PMode.CircleInnerProbe Or ProbeMode = PMode.CircleOuterProbe Then
          UC.Switchbutton(True, True, SaveAsG43ToolOffsetBtn)
          SetG43TLO()
          UC.Switchbutton(True, False, SaveAsG43ToolOffsetBtn)
        End If

      ' The new state is the inverse of the current button state. The flag is set first and the
      ' button is switched afterwards.
      Case ZeroProbedAxisBtn, ZeroOnAllOffsetsBtn, SingleProbeModeBtn,
           EnableRetractBtn, PauseBeforeProbeBtn, ManualProbeModeBtn, InfoBtn
        ' These buttons are 'push on push off'
        ' Get states and switch the buttons
        state = Not UC.Getbuttonstate(Buttonnumber)
        Select Case Buttonnumber
          Case ZeroProbedAxisBtn : ZeroProbedAxis = state
          Case ZeroOnAllOffsetsBtn : ZeroOnAllOffsets = state
          Case SingleProbeModeBtn : SingleProbeMode = state
          Case EnableRetractBtn : EnableRetract = state
          Case PauseBeforeProbeBtn : PauseBeforeProbe = state
          Case ManualProbeModeBtn : ManualProbeMode = state
          Case InfoBtn
            ' With Reset active, switching info mode on disables keys, so later presses take the
            ' GetButtonInfo path. Without Reset, the button stays off and InfoButton runs instead.
            If _myinfoenabled Then
              If UC.GetLED(_ResetLED) Then
                If state Then KeysEnabled = False
              Else
                state = False ' This will require setting Reset before press of info button 161020
                InfoButton()
              End If
              InfoMode = state
            Else
              state = False
              ShowInfo()
            End If
        End Select
        UC.Switchbutton(True, state, Buttonnumber)

      Case Axis1CountGageBtn, Axis1CountDiaBtn, Axis2CountGageBtn, Axis2CountDiaBtn
        ' These buttons are 'push on push off' but it must go on sametime
        state = Not UC.Getbuttonstate(Buttonnumber)
        ' The button is switched before the flag is set.
        UC.Switchbutton(True, state, Buttonnumber)
        Select Case Buttonnumber
          Case Axis1CountGageBtn : Axis1CountGage = state
          Case Axis1CountDiaBtn : Axis1CountDia = state
          Case Axis2CountGageBtn : Axis2CountGage = state
          Case Axis2CountDiaBtn : Axis2CountDia = state
        End Select

      Case SafeXPositiveBtn, SafeYPositiveBtn, SafeZPositiveBtn
        ' These buttons are 'push on push off'
        state = Not UC.Getbuttonstate(Buttonnumber)
        Select Case Buttonnumber
          Case SafeXPositiveBtn : SafeXPositive = state
          Case SafeYPositiveBtn : SafeYPositive = state
          Case SafeZPositiveBtn : SafeZPositive = state
        End Select
        UC.Switchbutton(True, state, Buttonnumber)

      Case SaveMobileProbePosBtn, SaveWpReferencesBtn, OverrideProbeDiaBtn,
           LimitTraverseSpeedBtn, SeparateSettingsPerModeBtn
        ' These buttons are 'push on push off'
        ' Get states and switch the buttons
        state = Not UC.Getbuttonstate(Buttonnumber)
        Select Case Buttonnumber
          Case SaveMobileProbePosBtn : SaveMobileProbePos = state
          Case SaveWpReferencesBtn : SaveWpReferences = state
          Case OverrideProbeDiaBtn : OverrideProbeDia = state : ManageToolDiameter(LastTool)
          Case LimitTraverseSpeedBtn : LimitTraverseSpeed = state
          Case SeparateSettingsPerModeBtn
            ' Unsaved field values are pushed into the settings class before switching. After the
            ' switch, the settings are read back into the fields so they show the set for the new
            ' state.
            VarsFromFields() : SettingsToClass() ' Save any unsaved typed text !170804 SPSPM
            SeparateSettingsPerMode = state
            SettingsFromClass() : VarsToFields() ' Handles when SPM buttons resets
        End Select
        UC.Switchbutton(True, state, Buttonnumber)

      Case BlowActiveLowBtn
        state = Not UC.Getbuttonstate(Buttonnumber)
        Select Case Buttonnumber
          ' When blowing uses the output, the output is switched off again after the polarity
          ' changes.
          Case BlowActiveLowBtn : BlowActiveLow = state : If BlowMode = BlowModes.BlowWithOutput Then SetBlowerOutput(False)
        End Select
        UC.Switchbutton(True, state, Buttonnumber)

      Case MobileProbePosAEnaBtn, MobileProbePosBEnaBtn, MobileProbePosCEnaBtn,
           FixedProbePosAEnaBtn, FixedProbePosBEnaBtn, FixedProbePosCEnaBtn
        MobileAndFixedProbeButtons(Buttonnumber)

      Case StartProbeBtn
        StartProbe()

      Case OffsetProbeBtn
        ' Move to offset probing pos on, off
        If IsResetActive() Then Exit Sub
        state = Not UC.Getbuttonstate(Buttonnumber)
        SetOffsetProbe(state)

      Case Else
        ' Every other ID, such as the mode, corner or axis group buttons, goes to SetSelected.
        SetSelected(Buttonnumber)

    End Select

  End Sub

  ''' <summary>
  ''' Polls every 5 ms, first for the button to go down and then for it to be released. After that
  ''' it reloads MSettings and refreshes the decimals, probe positions and results.
  ''' </summary>
  Private Sub ApplyOrSaveThread(ByVal buttonnumber As Integer)
    Do Until UC.Getbuttonstate(buttonnumber) : Threading.Thread.Sleep(5) : Loop
    Do While UC.Getbuttonstate(buttonnumber) : Threading.Thread.Sleep(5) : Loop   ' Wait for button release
    MSettings.Load()
    Results.Decimals = MSettings.DisplayDecimals
    ShowMobileProbePos()
    ShowFixedProbePos()
    Results.Update()
  End Sub

#End Region

  Private Sub FixtureChangedEvent(ByVal fixturenumber As Integer)
    DebugInfo("Fixture changed to G" & fixturenumber.ToString)
    ' Converts a G-code fixture number to a 1-based index. For example, G54 becomes 1 and G56
    ' becomes 3.
    FixtureNo = fixturenumber - 54 + 1
    Results.Update()
  End Sub

  Private Function IsAllowed() As Boolean
    ' Blocks button handling while a fill dialog is shown, the GUI is disabled, or a probe is
    ' running.
    Return Not (UC.Isfillshown() Or UC.IsGUIdisabled() Or IsProbeRunning)
  End Function

  Private Sub ManageFields(ByVal labelnumber As Integer)
    ' This function will be called whenever a numeric field changes
  End Sub

#Region " =======================================================  Offset 'push on push off'"

  Private Sub SetOffsetProbe(ByVal state As Boolean)
    ' The requested state is dropped while Reset is active, and the button and LED are set from
    ' the same resulting value.
    OffsetProbe = state And Not IsResetActive(False)
    UC.Switchbutton(True, OffsetProbe, OffsetProbeBtn)
    UC.SetLED(OffsetProbe, OffsetProbeLED)
  End Sub

#End Region

  ''' <summary>
  ''' Builds a comma list of consecutive IDs and passes it to the single-string overload. For
  ''' example, grp "A", start 10 and count 3 give "A,10,11,12", and a count of 0 gives just "A".
  ''' </summary>
  Private Sub AddGroup(ByVal grp As String, ByVal start As Integer, ByVal count As Integer)
    Dim s$ = grp
    For i = 1 To count
      s += "," + (start + i - 1).ToString
    Next
    AddGroup(s)
  End Sub

End Class
