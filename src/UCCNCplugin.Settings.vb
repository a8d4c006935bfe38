' Loads, edits and saves the probe plugin's settings by moving values between three places: screen
' fields and buttons, the plugin's working variables, and the PSet settings objects.
' VarsFromFields reads the screen into the variables and VarsToFields writes them back.
' SettingsToClass and SettingsFromClass copy the shared probing parameters to and from one PSet
' slot, chosen by the current probe mode or by the general slot. SelectedChanged handles key group
' selections, and a mode change runs all four steps in a fixed order around SetProbeMode.
' SaveSettings takes a final reading of the screen and then writes everything through ProbeRWS.
Imports UCCNC

Partial Public Class UCCNCplugin

  ' Save all settings to the persistent storage
  Private Sub SaveSettings()
    Dim a As String
    Dim i As Integer

    ' Any exception is caught below, logged and shown in a message box. Keys written before the
    ' failure stay written and later keys are skipped.
    Try
      ' The screen is read first so that text typed since the last read reaches the variables.
      ' SettingsToClass then puts those values into the active PSet slot before the PSet objects
      ' are saved further down.
      VarsFromFields()
      SettingsToClass()

      ' save general plugin settings
      ProbeRWS.Write("Version", GetVerStr())
      ProbeRWS.Write("Mode", ProbeMode)

      ' Each probe mode is stored as one comma-separated record. Doubles are formatted with
      ' InvariantCulture, so the decimal separator is always a dot and never collides with the
      ' comma delimiter. Axis numbers are written through AxisName instead of as raw indexes.
      ProbeRWS.Write("Tool", ToolProbeMode.ToString & "," & AxisName(ToolAxis) & "," & ToolP.ToString(CultureInfo.InvariantCulture))
      ProbeRWS.Write("Simple", AxisName(SimpleAxis) & "," & SimpleP.ToString(CultureInfo.InvariantCulture))
      ProbeRWS.Write("Angle", AxisName(AnglePAxis) & "," & AngleP.ToString(CultureInfo.InvariantCulture) & "," & AxisName(AngleCAxis) & "," & AngleC.ToString(CultureInfo.InvariantCulture))
      ProbeRWS.Write("Pocket", AxisName(PocketAxis) & "," & PocketP.ToString(CultureInfo.InvariantCulture))
      ProbeRWS.Write("Outer", AxisName(OuterPAxis) & "," & OuterP.ToString(CultureInfo.InvariantCulture) & "," & AxisName(OuterCAxis) & "," & OuterC.ToString(CultureInfo.InvariantCulture))
      ProbeRWS.Write("InnerCorner", InnerCornerSelect.ToString & "," & AxisName(InnerCornerAxis1) & "," & InnerCornerP1.ToString(CultureInfo.InvariantCulture) & "," & AxisName(InnerCornerAxis2) & "," & InnerCornerP2.ToString(CultureInfo.InvariantCulture))
      ProbeRWS.Write("OuterCorner", OuterCornerSelect.ToString & "," & AxisName(OuterCornerAxis1) & "," & OuterCornerP1.ToString(CultureInfo.InvariantCulture) & "," & AxisName(OuterCornerAxis2) & "," & OuterCornerP2.ToString(CultureInfo.InvariantCulture))
      ProbeRWS.Write("RectInner", AxisName(RectInnerAxis1) & "," & RectInnerP1.ToString(CultureInfo.InvariantCulture) & "," & AxisName(RectInnerAxis2) & "," & RectInnerP2.ToString(CultureInfo.InvariantCulture))
      ProbeRWS.Write("CircleInner", AxisName(CircleInnerAxis1) & "," & CircleInnerP1.ToString(CultureInfo.InvariantCulture) & "," & AxisName(CircleInnerAxis2) & "," & CircleInnerP2.ToString(CultureInfo.InvariantCulture))
      ProbeRWS.Write("RectOuter", AxisName(RectOuterAxis1) & "," & RectOuterP1.ToString(CultureInfo.InvariantCulture) & "," & AxisName(RectOuterAxis2) & "," & RectOuterP2.ToString(CultureInfo.InvariantCulture) & "," & AxisName(RectOuterAxisC) & "," & RectOuterC.ToString(CultureInfo.InvariantCulture))
      ProbeRWS.Write("CircleOuter", AxisName(CircleOuterAxis1) & "," & CircleOuterP1.ToString(CultureInfo.InvariantCulture) & "," & AxisName(CircleOuterAxis2) & "," & CircleOuterP2.ToString(CultureInfo.InvariantCulture) & "," & AxisName(CircleOuterAxisC) & "," & CircleOuterC.ToString(CultureInfo.InvariantCulture))

      ' Asks PSet entries 0 to 11 to save themselves, so all twelve settings objects are saved,
      ' including those for modes other than the current one.
      For i = 0 To 11
        PSet(i).Save()
      Next

      ProbeRWS.Write("SafeX", pSafeX)
      ProbeRWS.Write("SafeY", pSafeY)
      ProbeRWS.Write("SafeZ", pSafeZ)
      ProbeRWS.Write("SafeXPositive", SafeXPositive)
      ProbeRWS.Write("SafeYPositive", SafeYPositive)
      ProbeRWS.Write("SafeZPositive", SafeZPositive)
      ProbeRWS.Write("SaveMobileProbePos", SaveMobileProbePos)
      ProbeRWS.Write("SaveWpReferences", SaveWpReferences)

      ProbeRWS.Write("OverrideProbeDia", OverrideProbeDia)
      ProbeRWS.Write("ProbeDiameterOvr", ProbeDiameterOvr)
      ProbeRWS.Write("LimitTraverseSpeed", LimitTraverseSpeed)
      ProbeRWS.Write("TraverseSpeedLimit", TraverseSpeedLimit)

      ' Blower record layout: mode, time in invariant format, then type. Port, pin and polarity
      ' are stored under their own keys.
      ProbeRWS.Write("Blower", BlowMode.ToString & "," & BlowTime.ToString(CultureInfo.InvariantCulture) & "," & BlowType.ToString)
      ProbeRWS.Write("BlowerPort", BlowPort)
      ProbeRWS.Write("BlowerPin", BlowPin)
      ProbeRWS.Write("BlowerActiveLow", BlowActiveLow)

      ProbeRWS.Write("SeparateSettingsPerMode", SeparateSettingsPerMode)

      ProbeRWS.Write("ReferenceToolNumber", ReferenceToolNumber)

      ' Mobile probe record: IsSaved, Plane, then six Move/Axis pairs for i = 1..6, then RefBase,
      ' WpReferenced and WpOffset, which is 17 fields in all. The string is always built, but it
      ' is written only when SaveMobileProbePos is on, so otherwise the stored key keeps its
      ' previous value.
      a = MobileProbeCoords.IsSaved.ToString & "," & MobileProbeCoords.Plane.ToString
      For i = 1 To 6
        a &= "," & MobileProbeCoords.Move(i).ToString & "," & MobileProbeCoords.Axis(i).ToString(CultureInfo.InvariantCulture)
      Next
      a &= "," & MobileRefBase.ToString(CultureInfo.InvariantCulture) & "," & MobileWpReferenced.ToString & "," & MobileWpOffset.ToString(CultureInfo.InvariantCulture)
      If SaveMobileProbePos Then ProbeRWS.Write("MobileProbePos", a)

      ' Fixed probe record has the same 17-field layout as the mobile one, but it is written every
      ' time with no option check.
      a = FixedProbeCoords.IsSaved.ToString & "," & FixedProbeCoords.Plane.ToString
      For i = 1 To 6
        a &= "," & FixedProbeCoords.Move(i).ToString & "," & FixedProbeCoords.Axis(i).ToString(CultureInfo.InvariantCulture)
      Next
      a &= "," & FixedRefBase.ToString(CultureInfo.InvariantCulture) & "," & FixedWpReferenced.ToString & "," & FixedWpOffset.ToString(CultureInfo.InvariantCulture)
      ProbeRWS.Write("FixedProbePos", a)

      ' Every value gets a leading comma and Mid(a, 2) removes the first one. For example, offsets
      ' 1.5,0,0,0,0,0 build ",1.5,0,0,0,0,0", which is stored as "1.5,0,0,0,0,0".
      a = ""
      For i = 1 To 6
        a &= "," & ProbeOffset.Axis(i).ToString(CultureInfo.InvariantCulture)
      Next
      ProbeRWS.Write("ProbeOffset", Mid(a, 2))

    Catch ex As Exception
      ' The message and stack trace go to DebugTry, and a message box shows the message with the
      ' method name as a prefix.
      DebugTry(ex.Message)
      DebugTry(ex.StackTrace)
      MsgBox("Probe (SaveSettings): " & ex.Message)
    End Try

  End Sub

  ' set state of control buttons and read stored settings
  Private Sub VarsToFields()
    Dim i As Integer

    ' Pushes the working variables onto the screen, which is the reverse of VarsFromFields. To
    ' show values loaded by SettingsFromClass, this must run after it.
    UC.Setfield(True, pGageHeight, GageHeightFld)
    UC.Setfield(True, pProbeDiameter, ProbeDiameterFld)
    UC.Setfield(True, pFineDistance, FineDistanceFld)
    UC.Setfield(True, pRetract, RetractFld)
    UC.Setfield(True, pFastFeed, FastFeedFld)
    UC.Setfield(True, pFineFeed, FineFeedFld)
    UC.Switchbutton(True, ZeroProbedAxis, ZeroProbedAxisBtn)
    UC.Switchbutton(True, ZeroOnAllOffsets, ZeroOnAllOffsetsBtn)
    UC.Switchbutton(True, SingleProbeMode, SingleProbeModeBtn)
    UC.Switchbutton(True, EnableRetract, EnableRetractBtn)
    UC.Switchbutton(True, PauseBeforeProbe, PauseBeforeProbeBtn)
    UC.Switchbutton(True, ManualProbeMode, ManualProbeModeBtn)
    UC.Switchbutton(True, Axis1CountGage, Axis1CountGageBtn)
    UC.Switchbutton(True, Axis1CountDia, Axis1CountDiaBtn)
    UC.Switchbutton(True, Axis2CountGage, Axis2CountGageBtn)
    UC.Switchbutton(True, Axis2CountDia, Axis2CountDiaBtn)
    UC.Switchbutton(True, OffsetProbe, OffsetProbeBtn)
    ' OffsetProbe drives both its toggle button and a separate LED.
    UC.SetLED(OffsetProbe, OffsetProbeLED)

    UC.Setfield(True, pSafeX, SafeXFld)
    UC.Setfield(True, pSafeY, SafeYFld)
    UC.Setfield(True, pSafeZ, SafeZFld)
    UC.Switchbutton(True, SafeXPositive, SafeXPositiveBtn)
    UC.Switchbutton(True, SafeYPositive, SafeYPositiveBtn)
    UC.Switchbutton(True, SafeZPositive, SafeZPositiveBtn)
    UC.Switchbutton(True, SaveMobileProbePos, SaveMobileProbePosBtn)
    UC.Switchbutton(True, SaveWpReferences, SaveWpReferencesBtn)
    UC.Switchbutton(True, OverrideProbeDia, OverrideProbeDiaBtn)
    UC.Setfield(True, ProbeDiameterOvr, OverrideProbeDiaFld)
    UC.Switchbutton(True, LimitTraverseSpeed, LimitTraverseSpeedBtn)
    UC.Setfield(True, TraverseSpeedLimit, TraverseSpeedLimitFld)

    ' Port and pin are integers, and they are passed to Setfield through CDbl. VarsFromFields
    ' reads them back with Getfieldint.
    UC.Setfield(True, CDbl(BlowPort), BlowPortFld)
    UC.Setfield(True, CDbl(BlowPin), BlowPinFld)
    UC.Switchbutton(True, BlowActiveLow, BlowActiveLowBtn)
    UC.Setfield(True, BlowTime, BlowTimeFld)

    UC.Switchbutton(True, SeparateSettingsPerMode, SeparateSettingsPerModeBtn)

    ' The six offset fields are taken to be consecutive numbers starting at ProbeOffsetFldBase: i
    ' = 1 maps to the base and i = 6 maps to the base + 5.
    For i = 1 To 6
      UC.Setfield(True, ProbeOffset.Axis(i), ProbeOffsetFldBase + i - 1)
    Next

    UC.Setfield(True, ReferenceToolNumber, ReferenceToolNumberFld)

    ' The three Axis fields are shared by all modes. Each mode shows its own remembered values,
    ' and slots the mode does not use show 0. An unknown mode shows 0 in all three.
    Select Case ProbeMode
      Case PMode.ToolProbe
        UC.Setfield(True, ToolP, Axis1PFld)
        UC.Setfield(True, 0, Axis2PFld)
        UC.Setfield(True, 0, Axis3CFld)
      Case PMode.SimpleProbe
        UC.Setfield(True, SimpleP, Axis1PFld)
        UC.Setfield(True, 0, Axis2PFld)
        UC.Setfield(True, 0, Axis3CFld)
      Case PMode.AngleProbe
        UC.Setfield(True, AngleP, Axis1PFld)
        UC.Setfield(True, 0, Axis2PFld)
        UC.Setfield(True, AngleC, Axis3CFld)
      Case PMode.PocketProbe
        UC.Setfield(True, PocketP, Axis1PFld)
        UC.Setfield(True, 0, Axis2PFld)
        UC.Setfield(True, 0, Axis3CFld)
      Case PMode.OuterProbe
        UC.Setfield(True, OuterP, Axis1PFld)
        UC.Setfield(True, 0, Axis2PFld)
        UC.Setfield(True, OuterC, Axis3CFld)
      Case PMode.InnerCornerProbe
        UC.Setfield(True, InnerCornerP1, Axis1PFld)
        UC.Setfield(True, InnerCornerP2, Axis2PFld)
        UC.Setfield(True, 0, Axis3CFld)
      Case PMode.OuterCornerProbe
        UC.Setfield(True, OuterCornerP1, Axis1PFld)
        UC.Setfield(True, OuterCornerP2, Axis2PFld)
        UC.Setfield(True, 0, Axis3CFld)
      Case PMode.RectInnerProbe
        UC.Setfield(True, RectInnerP1, Axis1PFld)
        UC.Setfield(True, RectInnerP2, Axis2PFld)
        UC.Setfield(True, 0, Axis3CFld)
      Case PMode.CircleInnerProbe
        UC.Setfield(True, CircleInnerP1, Axis1PFld)
        UC.Setfield(True, CircleInnerP2, Axis2PFld)
        UC.Setfield(True, 0, Axis3CFld)
      Case PMode.RectOuterProbe
        UC.Setfield(True, RectOuterP1, Axis1PFld)
        UC.Setfield(True, RectOuterP2, Axis2PFld)
        UC.Setfield(True, RectOuterC, Axis3CFld)
      Case PMode.CircleOuterProbe
        UC.Setfield(True, CircleOuterP1, Axis1PFld)
        UC.Setfield(True, CircleOuterP2, Axis2PFld)
        UC.Setfield(True, CircleOuterC, Axis3CFld)
      Case Else
        UC.Setfield(True, 0, Axis1PFld)
        UC.Setfield(True, 0, Axis2PFld)
        UC.Setfield(True, 0, Axis3CFld)
    End Select
    ' The axis selections are not stored in fields, so they are read back from the key groups,
    ' which SetProbeMode has already set.
    pAxis1 = GetSelected("Axis1")
    pAxis2 = GetSelected("Axis2")
    pAxisC = GetSelected("AxisC")
  End Sub

  ' read changes from the screen and set internal variables accordingly
  Private Sub VarsFromFields()
    Dim i As Integer

    ' Reads the screen into the working variables. This must run before SettingsToClass or a mode
    ' switch, or edits made on screen are lost.
    pGageHeight = UC.Getfielddouble(True, GageHeightFld)
    pProbeDiameter = UC.Getfielddouble(True, ProbeDiameterFld)
    pFineDistance = UC.Getfielddouble(True, FineDistanceFld)
    pRetract = UC.Getfielddouble(True, RetractFld)
    pFastFeed = UC.Getfielddouble(True, FastFeedFld)
    pFineFeed = UC.Getfielddouble(True, FineFeedFld)
    ZeroProbedAxis = UC.Getbuttonstate(ZeroProbedAxisBtn)
    ZeroOnAllOffsets = UC.Getbuttonstate(ZeroOnAllOffsetsBtn)
    SingleProbeMode = UC.Getbuttonstate(SingleProbeModeBtn)
    EnableRetract = UC.Getbuttonstate(EnableRetractBtn)
    PauseBeforeProbe = UC.Getbuttonstate(PauseBeforeProbeBtn)
    ManualProbeMode = UC.Getbuttonstate(ManualProbeModeBtn)
    Axis1CountGage = UC.Getbuttonstate(Axis1CountGageBtn)
    Axis1CountDia = UC.Getbuttonstate(Axis1CountDiaBtn)
    Axis2CountGage = UC.Getbuttonstate(Axis2CountGageBtn)
    Axis2CountDia = UC.Getbuttonstate(Axis2CountDiaBtn)
    ' Goes through SetOffsetProbe rather than assigning directly, as SettingsFromClass does too.
    SetOffsetProbe(UC.Getbuttonstate(OffsetProbeBtn))

    pSafeX = UC.Getfielddouble(True, SafeXFld)
    pSafeY = UC.Getfielddouble(True, SafeYFld)
    pSafeZ = UC.Getfielddouble(True, SafeZFld)
    SafeXPositive = UC.Getbuttonstate(SafeXPositiveBtn)
    SafeYPositive = UC.Getbuttonstate(SafeYPositiveBtn)
    SafeZPositive = UC.Getbuttonstate(SafeZPositiveBtn)
    SaveMobileProbePos = UC.Getbuttonstate(SaveMobileProbePosBtn)
    SaveWpReferences = UC.Getbuttonstate(SaveWpReferencesBtn)

    OverrideProbeDia = UC.Getbuttonstate(OverrideProbeDiaBtn)
    ProbeDiameterOvr = UC.Getfielddouble(True, OverrideProbeDiaFld)
    LimitTraverseSpeed = UC.Getbuttonstate(LimitTraverseSpeedBtn)
    TraverseSpeedLimit = UC.Getfielddouble(True, TraverseSpeedLimitFld)

    ' Integer fields are read with Getfieldint. SelectedChanged validates these two values when
    ' the blower output mode is chosen.
    BlowPort = UC.Getfieldint(True, BlowPortFld)
    BlowPin = UC.Getfieldint(True, BlowPinFld)
    BlowActiveLow = UC.Getbuttonstate(BlowActiveLowBtn)
    BlowTime = UC.Getfielddouble(True, BlowTimeFld)

    SeparateSettingsPerMode = UC.Getbuttonstate(SeparateSettingsPerModeBtn)

    For i = 1 To 6
      ProbeOffset.SetAxis(i, UC.Getfielddouble(True, ProbeOffsetFldBase + i - 1), False)
    Next

    ReferenceToolNumber = UC.Getfieldint(True, ReferenceToolNumberFld)

    ' The shared fields are always read into pAxis1P, pAxis2P and pAxisCC, whichever mode is
    ' active.
    pAxis1P = UC.Getfielddouble(True, Axis1PFld)
    pAxis2P = UC.Getfielddouble(True, Axis2PFld)
    pAxisCC = UC.Getfielddouble(True, Axis3CFld)

    ' Only the slots the current mode uses are copied into that mode's variables. The zeros shown
    ' in unused fields therefore never overwrite another mode's values. An unknown mode has no
    ' case here, so nothing is stored.
    Select Case ProbeMode
      Case PMode.ToolProbe : ToolP = pAxis1P
      Case PMode.SimpleProbe : SimpleP = pAxis1P
      Case PMode.AngleProbe : AngleP = pAxis1P : AngleC = pAxisCC
      Case PMode.PocketProbe : PocketP = pAxis1P
      Case PMode.OuterProbe : OuterP = pAxis1P : OuterC = pAxisCC
      Case PMode.InnerCornerProbe : InnerCornerP1 = pAxis1P : InnerCornerP2 = pAxis2P
      Case PMode.OuterCornerProbe : OuterCornerP1 = pAxis1P : OuterCornerP2 = pAxis2P
      Case PMode.RectInnerProbe : RectInnerP1 = pAxis1P : RectInnerP2 = pAxis2P
      Case PMode.CircleInnerProbe : CircleInnerP1 = pAxis1P : CircleInnerP2 = pAxis2P
      Case PMode.RectOuterProbe : RectOuterP1 = pAxis1P : RectOuterP2 = pAxis2P : RectOuterC = pAxisCC
      Case PMode.CircleOuterProbe : CircleOuterP1 = pAxis1P : CircleOuterP2 = pAxis2P : CircleOuterC = pAxisCC
    End Select

    pAxis1 = GetSelected("Axis1")
    pAxis2 = GetSelected("Axis2")
    pAxisC = GetSelected("AxisC")
  End Sub

  ' shared between the screen and internal settings objects
  Private Sub SelectedChanged(ByVal keygroup As cKeyGroup)
    ' Dispatches on the key group name. Names not listed change nothing, but they still reach
    ' ShowSettings at the end.
    Select Case keygroup.Name
      Case "MODE"
        ' The order matters here. ProbeMode still holds the old mode, so the screen is read and
        ' stored into the old mode's PSet slot. Only then does the mode change, after which the
        ' new mode's slot is loaded and shown. Calling SetProbeMode earlier would store the old
        ' mode's edits under the new mode.
        VarsFromFields()
        SettingsToClass()
        SetProbeMode(keygroup.Selected)
        SettingsFromClass()
        VarsToFields()
      Case "AXIS1"
        ' The chosen primary axis is remembered both as the current pAxis1 and in the current
        ' mode's own axis variable. SetProbeMode restores it from there when the mode is chosen
        ' again.
        pAxis1 = keygroup.Selected
        Select Case ProbeMode
          Case PMode.ToolProbe : ToolAxis = keygroup.Selected
          Case PMode.SimpleProbe : SimpleAxis = keygroup.Selected
          Case PMode.AngleProbe : AnglePAxis = keygroup.Selected
          Case PMode.PocketProbe : PocketAxis = keygroup.Selected
          Case PMode.OuterProbe : OuterPAxis = keygroup.Selected
          Case PMode.InnerCornerProbe : InnerCornerAxis1 = keygroup.Selected
          Case PMode.OuterCornerProbe : OuterCornerAxis1 = keygroup.Selected
          Case PMode.RectInnerProbe : RectInnerAxis1 = keygroup.Selected
          Case PMode.CircleInnerProbe : CircleInnerAxis1 = keygroup.Selected
          Case PMode.RectOuterProbe : RectOuterAxis1 = keygroup.Selected
          Case PMode.CircleOuterProbe : CircleOuterAxis1 = keygroup.Selected
        End Select
      Case "AXIS2"
        ' Only two-axis modes keep a second axis. For other modes the selection sets pAxis2 but is
        ' not remembered per mode.
        pAxis2 = keygroup.Selected
        Select Case ProbeMode
          Case PMode.InnerCornerProbe : InnerCornerAxis2 = keygroup.Selected
          Case PMode.OuterCornerProbe : OuterCornerAxis2 = keygroup.Selected
          Case PMode.RectInnerProbe : RectInnerAxis2 = keygroup.Selected
          Case PMode.CircleInnerProbe : CircleInnerAxis2 = keygroup.Selected
          Case PMode.RectOuterProbe : RectOuterAxis2 = keygroup.Selected
          Case PMode.CircleOuterProbe : CircleOuterAxis2 = keygroup.Selected
        End Select
      Case "AXISC"
        ' Only modes with a C axis remember this selection: angle, outer, rect outer and circle
        ' outer.
        pAxisC = keygroup.Selected
        Select Case ProbeMode
          Case PMode.AngleProbe : AngleCAxis = keygroup.Selected
          Case PMode.OuterProbe : OuterCAxis = keygroup.Selected
          Case PMode.RectOuterProbe : RectOuterAxisC = keygroup.Selected
          Case PMode.CircleOuterProbe : CircleOuterAxisC = keygroup.Selected
        End Select
      Case "TOOLPROBEMODE"
        ToolProbeMode = keygroup.Selected
      Case "INNERCORNER"
        InnerCornerSelect = keygroup.Selected
      Case "OUTERCORNER"
        OuterCornerSelect = keygroup.Selected
      Case "BLOWMODE"
        ' The output choice is only accepted when UC.IsValidPortPin passes for the current
        ' BlowPort and BlowPin values. Those are the values last read from the fields, not any
        ' text typed since.
        If keygroup.Selected = BlowModes.BlowWithOutput Then
          If UC.IsValidPortPin(BlowPort, BlowPin, True) Then
            BlowMode = keygroup.Selected
            ' When it is accepted, SetBlowerOutput is called with False.
            SetBlowerOutput(False)
          Else
            ' When the check fails, the key group goes back to its previous selection and BlowMode
            ' keeps its old value.
            SetSelected(keygroup.OldSelected)
          End If
        Else
          ' All other blow modes are accepted without a port or pin check.
          BlowMode = keygroup.Selected
        End If
      Case "BLOWTYPE"
        BlowType = keygroup.Selected
    End Select
    ' Called after every handled or unhandled group name.
    ShowSettings()
  End Sub

  ' apply settings tha are relevant to the new probe mode
  Private Sub SetProbeMode(ByVal newprobemode As Integer)
    ' The first Select enables only the axis key groups the mode uses. The second loads each group
    ' with the mode's remembered axis, or 0 for an unused group. The same mode groupings occur in
    ' both, and any mode not listed gets all three groups disabled and set to 0.
    ProbeMode = newprobemode

    Select Case ProbeMode
      Case PMode.ToolProbe
        DisableGroup("Axis1")
        DisableGroup("Axis2")
        DisableGroup("AxisC")
      Case PMode.SimpleProbe, PMode.PocketProbe
        EnableGroup("Axis1")
        DisableGroup("Axis2")
        DisableGroup("AxisC")
      Case PMode.AngleProbe, PMode.OuterProbe
        EnableGroup("Axis1")
        DisableGroup("Axis2")
        EnableGroup("AxisC")
      Case PMode.InnerCornerProbe, PMode.OuterCornerProbe, PMode.RectInnerProbe, PMode.CircleInnerProbe
        EnableGroup("Axis1")
        EnableGroup("Axis2")
        DisableGroup("AxisC")
      Case PMode.RectOuterProbe, PMode.CircleOuterProbe
        EnableGroup("Axis1")
        EnableGroup("Axis2")
        EnableGroup("AxisC")
      Case Else
        DisableGroup("Axis1")
        DisableGroup("Axis2")
        DisableGroup("AxisC")
    End Select

    Select Case ProbeMode
      Case PMode.ToolProbe
        ' Tool probe does not restore a remembered axis. Its axis is worked out from the active
        ' plane each time the mode is entered, and that overwrites ToolAxis.
        ToolAxis = 3 - LastModals.Plane ' valid default choice
        SetSelected("Axis1", ToolAxis)
        SetSelected("Axis2", 0)
        SetSelected("AxisC", 0)
      Case PMode.SimpleProbe
        SetSelected("Axis1", SimpleAxis)
        SetSelected("Axis2", 0)
        SetSelected("AxisC", 0)
      Case PMode.AngleProbe
        SetSelected("Axis1", AnglePAxis)
        SetSelected("Axis2", 0)
        SetSelected("AxisC", AngleCAxis)
      Case PMode.PocketProbe
        SetSelected("Axis1", PocketAxis)
        SetSelected("Axis2", 0)
        SetSelected("AxisC", 0)
      Case PMode.OuterProbe
        SetSelected("Axis1", OuterPAxis)
        SetSelected("Axis2", 0)
        SetSelected("AxisC", OuterCAxis)
      Case PMode.InnerCornerProbe
        SetSelected("Axis1", InnerCornerAxis1)
        SetSelected("Axis2", InnerCornerAxis2)
        SetSelected("AxisC", 0)
      Case PMode.OuterCornerProbe
        SetSelected("Axis1", OuterCornerAxis1)
        SetSelected("Axis2", OuterCornerAxis2)
        SetSelected("AxisC", 0)
      Case PMode.RectInnerProbe
        SetSelected("Axis1", RectInnerAxis1)
        SetSelected("Axis2", RectInnerAxis2)
        SetSelected("AxisC", 0)
      Case PMode.CircleInnerProbe
        SetSelected("Axis1", CircleInnerAxis1)
        SetSelected("Axis2", CircleInnerAxis2)
        SetSelected("AxisC", 0)
      Case PMode.RectOuterProbe
        SetSelected("Axis1", RectOuterAxis1)
        SetSelected("Axis2", RectOuterAxis2)
        SetSelected("AxisC", RectOuterAxisC)
      Case PMode.CircleOuterProbe
        SetSelected("Axis1", CircleOuterAxis1)
        SetSelected("Axis2", CircleOuterAxis2)
        SetSelected("AxisC", CircleOuterAxisC)
      Case Else
        SetSelected("Axis1", 0)
        SetSelected("Axis2", 0)
        SetSelected("AxisC", 0)
    End Select
  End Sub

  ' convert and save settings from globals to settings objects 
  Private Sub SettingsToClass()
    ' With SeparateSettingsPerMode off, every mode reads and writes the same PSet(PMode.General)
    ' slot. With it on, each mode has its own slot indexed by ProbeMode. Toggling the option
    ' therefore changes which slot later calls use. IIf returns Object, which is converted to
    ' Integer here.
    Dim smode As Integer = IIf(SeparateSettingsPerMode, ProbeMode, PMode.General)
    ' Copies the shared probing parameters from the working variables into the chosen slot. Axis
    ' choices and per-mode P/C values live in their own variables instead, and SaveSettings writes
    ' those separately.
    With PSet(smode)
      .GageHeight = pGageHeight
      .FineDistance = pFineDistance
      .Retract = pRetract
      .FastFeed = pFastFeed
      .FineFeed = pFineFeed
      .ZeroProbedAxis = ZeroProbedAxis
      .ZeroOnAllOffsets = ZeroOnAllOffsets
      .SingleProbeMode = SingleProbeMode
      .EnableRetract = EnableRetract
      .PauseBeforeProbe = PauseBeforeProbe
      .ManualProbeMode = ManualProbeMode

      .Axis1CountGage = Axis1CountGage
      .Axis1CountDia = Axis1CountDia
      .Axis2CountGage = Axis2CountGage
      .Axis2CountDia = Axis2CountDia

      .OffsetProbe = OffsetProbe
    End With
  End Sub

  ' convert and read settings from settings objects and save them to globals
  Private Sub SettingsFromClass()
    ' Uses the same slot choice as SettingsToClass, so a value stored for a mode comes back when
    ' that mode is loaded. The loaded values reach the screen only when VarsToFields runs next.
    Dim smode As Integer = IIf(SeparateSettingsPerMode, ProbeMode, PMode.General)
    With PSet(smode)
      pGageHeight = .GageHeight
      pFineDistance = .FineDistance
      pRetract = .Retract
      pFastFeed = .FastFeed
      pFineFeed = .FineFeed
      ZeroProbedAxis = .ZeroProbedAxis
      ZeroOnAllOffsets = .ZeroOnAllOffsets
      SingleProbeMode = .SingleProbeMode
      EnableRetract = .EnableRetract
      PauseBeforeProbe = .PauseBeforeProbe
      ManualProbeMode = .ManualProbeMode

      Axis1CountGage = .Axis1CountGage
      Axis1CountDia = .Axis1CountDia
      Axis2CountGage = .Axis2CountGage
      Axis2CountDia = .Axis2CountDia

      ' Goes through SetOffsetProbe, as VarsFromFields does, rather than assigning OffsetProbe
      ' directly.
      SetOffsetProbe(.OffsetProbe)
    End With
  End Sub

End Class
