' Maintains groups of mutually exclusive screen buttons and runs the plugin's startup and
' parameter reload. Each cKeyGroup in KeyGroups holds button numbers. Selecting a button turns it
' on and turns the others in its group off, records its 1-based position in Selected and the last
' button turned off in OldSelected, then calls SelectedChanged. KeysEnabled is cleared around
' selections the code makes itself, so the permission and disabled-group checks apply only to
' other selections. InitAndLoad checks the host version, builds settings objects and groups, then
' calls ResetProbingPlugin, which applies defaults, loads stored values and pushes selections to
' the buttons before restarting the loop.
Imports System.Collections.Generic
Imports System.Threading
Imports System.Windows.Forms
Imports UCCNC
Imports Plugininterface


Partial Public Class UCCNCplugin




	''' <summary>
	''' Parses "name,btn,btn,...": field 0 is the name, stored trimmed and upper-cased, and the rest
	''' are button numbers. For "Mode,101,102,103" with 102 already on, Buttons is {101,102,103} and
	''' 102 is selected; with none on, 101 is selected. If several are on, the last one wins.
	''' </summary>
	Private Sub AddGroup(ByVal grp As String)
		Try
			Dim arr() As String = grp.Split(","c)
			Dim cgrp As New cKeyGroup()
			Dim fbtn As Integer
			Dim newbtn As Integer
			Dim i As Integer

			' The first button is the default selection, replaced below by any button already lit;
			' with fewer than two fields this indexing throws and the group is never added.
			fbtn = Convert.ToInt32(arr(1))	'get the first button number
			cgrp.Buttons = New List(Of Integer)()
			' With KeysEnabled off, the SetSelected call below skips the IsAllowed and
			' disabled-group checks.
			KeysEnabled = False
			For i = 0 To UBound(arr)
				If i = 0 Then
					cgrp.Name = arr(i).Trim().ToUpper()
					cgrp.Selected = 0
				Else
					newbtn = Convert.ToInt32(arr(i))
					cgrp.Buttons.Add(newbtn)
					If UC.Getbuttonstate(newbtn) Then
						fbtn = newbtn
					End If
				End If
			Next
			' The group must be in KeyGroups before SetSelected, because SetSelected finds the
			' group by scanning that list.
			KeyGroups.Add(cgrp)
			SetSelected(fbtn)
			KeysEnabled = True
		Catch ex As Exception
			DebugTry(ex.Message)
			DebugTry(ex.StackTrace)
		End Try
	End Sub

	''' <summary>
	''' Group names are stored upper-case, so callers may pass any case. An LED number of 0 means no
	''' LED; EnableGroup and DisableGroup skip it.
	''' </summary>
	Private Sub SetGroupDisableLED(ByVal setgroup As String, ByVal LED As Integer)
		For Each cgrp As cKeyGroup In KeyGroups
			If (cgrp.Name = setgroup.ToUpper()) Then
				cgrp.DisableLED = LED
			End If
		Next
	End Sub

	''' <summary>
	''' Clears the disable LED and the Disabled flag on every group with this name; the loop does
	''' not stop at the first match.
	''' </summary>
	Private Sub EnableGroup(ByVal setgroup As String)
		For Each cgrp As cKeyGroup In KeyGroups
			If (cgrp.Name = setgroup.ToUpper()) Then
				If (cgrp.DisableLED <> 0) Then
					UC.SetLED(False, cgrp.DisableLED)
				End If
				cgrp.Disabled = False
			End If
		Next
	End Sub

	''' <summary>
	''' The disable LED is switched on while the group is disabled, so it shows the blocked state.
	''' </summary>
	Private Sub DisableGroup(ByVal setgroup As String)
		For Each cgrp As cKeyGroup In KeyGroups
			If (cgrp.Name = setgroup.ToUpper()) Then
				If (cgrp.DisableLED <> 0) Then
					UC.SetLED(True, cgrp.DisableLED)
				End If
				cgrp.Disabled = True
			End If
		Next
	End Sub

	''' <summary>
	''' An unknown name gives False, the same answer as a disabled group.
	''' </summary>
	Private Function IsGroupEnabled(ByVal setgroup As String) As Boolean
		For Each cgrp As cKeyGroup In KeyGroups
			If (cgrp.Name = setgroup.ToUpper()) Then
				Return Not cgrp.Disabled
			End If
		Next
		Return False
	End Function

	''' <summary>
	''' newselected is a 1-based position in the group; 0 turns every button off without calling
	''' SelectedChanged.
	''' </summary>
	Private Sub SetSelected(ByVal setgroup As String, ByVal newselected As Integer)
		For Each cgrp As cKeyGroup In KeyGroups
			If (cgrp.Name = setgroup.ToUpper()) Then
				KeysEnabled = False
				' Any nonzero value counts as True. For example, 2 selects Buttons(1) through the
				' button-number overload. Values above the button count throw from the list
				' indexer.
				If (newselected) Then
					SetSelected(cgrp.Buttons(newselected - 1))
				Else
					' After the loop, OldSelected holds the last lit button that was turned off,
					' or -1 if none was lit.
					cgrp.OldSelected = -1
					For Each i As Integer In cgrp.Buttons
						If (UC.Getbuttonstate(i)) Then
							UC.Switchbutton(True, False, i)
							cgrp.OldSelected = i
						End If
					Next
					cgrp.Selected = 0
				End If
				KeysEnabled = True
				' Only the first group with this name is handled.
				Return
			End If
		Next
	End Sub

	''' <summary>
	''' Finds the first group that contains the button and makes it the only lit button there. A
	''' button in no group changes nothing.
	''' </summary>
	Private Sub SetSelected(ByVal Buttonnumber As Integer)
		Try
			Dim Found As Boolean = False
			Dim i As Integer = 0
			For Each cgrp As cKeyGroup In KeyGroups
				For Each n As Integer In cgrp.Buttons
					If (n = Buttonnumber) Then
						Found = True
						Exit For
					End If
				Next

				If (Found) Then

					' A selection made while KeysEnabled is on, such as a user's button press, is
					' ignored when IsAllowed refuses it. Selections made in code set KeysEnabled
					' off first, so they bypass this check.
					If (KeysEnabled = True AndAlso IsAllowed() = False) Then
						Return
					End If
					' A disabled group ignores such selections but still accepts those made in
					' code.
					If (KeysEnabled And cgrp.Disabled) Then
						Return
					End If

					' For Buttons {101,102,103} with 101 lit, selecting 103 turns 101 off
					' (OldSelected=101), turns 103 on and sets Selected=3.
					cgrp.OldSelected = -1
					For Each n As Integer In cgrp.Buttons
						i = i + 1
						If (n = Buttonnumber) Then
							' The button is switched only if it is not already on, so reselecting
							' the current button leaves its state alone.
							If (UC.Getbuttonstate(n) = False) Then
								UC.Switchbutton(True, True, n)
							End If
							cgrp.Selected = i
						Else
							If (UC.Getbuttonstate(n)) Then
								UC.Switchbutton(True, False, n)
								cgrp.OldSelected = n
							End If
						End If
					Next
					' SelectedChanged runs after the button states and Selected are final.
					SelectedChanged(cgrp)
					Return
				End If
			Next
		Catch ex As Exception
			DebugTry(ex.Message)
			DebugTry(ex.StackTrace)
		End Try
	End Sub

	''' <summary>
	''' Returns the 1-based selected position, 0 when nothing is selected, or -1 for an unknown
	''' group.
	''' </summary>
	Private Function GetSelected(ByVal groupname As String) As Integer
		For Each cgrp As cKeyGroup In KeyGroups
			If (cgrp.Name = groupname.ToUpper()) Then
				Return cgrp.Selected
			End If
		Next
		Return -1
	End Function

	Private Sub InitAndLoad()
		Dim VersionString As String
		Dim Version As Double

		' Asks the loop to stop, then polls every 10 ms until LoopWorking drops, so shared state
		' is not rebuilt while the loop uses it.
		LoopStop = True
		While (LoopWorking)
			Thread.Sleep(10)
		End While

		Try
			' Takes the version field from character 19 onward and parses it with the invariant
			' culture; if parsing fails, Version stays 0.
			VersionString = Mid(Trim(UC.Getfield(True, _SoftwareVersion)), 19)
			Double.TryParse(VersionString, NumberStyles.Float, CultureInfo.InvariantCulture, Version)
			DebugInfo("Running on UCCNC version " & Version.ToString())
			' Below the minimum, startup stops before any settings objects or groups are created.
			If (Version < MinimumVersion) Then
				DebugInfoStat("*** requires UCCNC " & MinimumVersion.ToString() & " or later")
				DebugInfoStat("*** This version of probing plugin")
				Exit Sub
			End If
			' Feature flags come from version thresholds: 1.2115 gives Reset and Stop events but
			' no X tool offset, while 1.2116 or later gives both.
			IsOffsetX = (Version >= 1.2116)
			DebugInfo("X tool offset " + IIf(IsOffsetX, "enabled", "disabled"))
			IsResetAndStopEvent = (Version >= 1.2115)
			DebugInfo("Reset and Stop events " + IIf(IsResetAndStopEvent, "exist", "emulated"))

		Catch ex As Exception
			DebugTry(ex.Message)
			DebugTry(ex.StackTrace)
			MsgBox("Probe (InitAndLoad): " & ex.Message)
			Exit Sub
		End Try

		UseMessages = IsMessagesEnabled()

		ButtonNames = UC.Getbuttonsdescriptions()
		SetInterfaceIDs()

		SetIsProbeRunning(True)
		ScreensetName = UC.Readkey("Screensetsettings", "mainscreenfilename", "")

		InfoFile = Application.StartupPath & "\Documentation\Probe_help.mht"

		' MSettings must exist before Results.Decimals reads DisplayDecimals from it.
		MSettings = New MachineSettings(Me)

		Results.Decimals = MSettings.DisplayDecimals
		Results.Clear()

		LastModals = New Modals(Me)
		FixtureNo = LastModals.Fixture
		LastModals.Parse("")

		Inform = New InfoForm(Me)
		Inform.SetInfo(InfoFile)

		ProbeRWS = New ReadWriteSettings(Me)
		ProbeRWS.SetSection("Probing")
		' One ProbeSettings per PMode value 0 to 11. SetParametersToDefault and LoadParameters use
		' the same range and expect these entries to exist.
		For i = 0 To 11
			PSet(i) = New ProbeSettings(Me, CType(i, PMode))
		Next

		TouchProbeWpCoords.LED = TouchProbeWpCoordsSavedLED
		MobileProbeCoords.LED = MobileProbeCoordsSavedLED
		FixedProbeCoords.LED = FixedProbeCoordsSavedLED

		' The groups must exist before ResetProbingPlugin, whose SetSelected calls find groups by
		' name and do nothing for a missing one.
		AddGroup("Mode", ModeBtnBase, 12)
		AddGroup("ToolProbeMode", ToolProbeModeBtnBase, 3)
		AddGroup("InnerCorner", InnerCornerSelectBtnBase, 4)
		AddGroup("OuterCorner", OuterCornerSelectBtnBase, 4)
		AddGroup("Axis1", Axis1BtnBase, 6)
		AddGroup("Axis2", Axis2BtnBase, 6)
		AddGroup("AxisC", AxisCBtnBase, 6)
		AddGroup("BlowMode", BlowModeBtnBase, 4)
		AddGroup("BlowType", BlowTypeBtnBase, 2)

		' Disable LEDs are assigned after the groups are added, because SetGroupDisableLED only
		' changes groups already in KeyGroups.
		SetGroupDisableLED("Axis1", Axis1DisableLED)
		SetGroupDisableLED("Axis2", Axis2DisableLED)
		SetGroupDisableLED("AxisC", AxisCDisableLED)

		MaxFixtureNo = 6
		ResetProbingPlugin()
	End Sub

	''' <summary>
	''' Rebuilds all parameters with the loop stopped and PluginEnabled off, and turns both back on
	''' only at the end.
	''' </summary>
	Private Sub ResetProbingPlugin()
		SetIsProbeRunning(True)

		LoopStop = True
		While (LoopWorking)
			Thread.Sleep(10)
		End While
		PluginEnabled = False

		' Defaults come first, so any key missing from storage keeps its default value.
		SetParametersToDefault()
		LoadParameters()

		' Each per-axis move flag survives only when MSettings also enables that axis.
		For i = AxisSetting.Axis1 To AxisSetting.AxisC
			TouchProbeWpCoords.Move(i) = TouchProbeWpCoords.Move(i) And MSettings(i)
			MobileProbeCoords.Move(i) = MobileProbeCoords.Move(i) And MSettings(i)
			FixedProbeCoords.Move(i) = FixedProbeCoords.Move(i) And MSettings(i)
		Next

		VarsToFields()
		' Output blowing is kept only for a valid port and pin, and then starts with the output
		' off; otherwise blowing is turned off.
		If (BlowMode = BlowModes.BlowWithOutput) Then
			If (UC.IsValidPortPin(BlowPort, BlowPin, True)) Then
				SetBlowerOutput(False)
			Else
				BlowMode = BlowModes.NoBlow
			End If
		End If

		' Each stored enum value is used as the group's 1-based button position, so a value of 0
		' leaves the group with nothing selected.
		SetSelected("Mode", ProbeMode)
		SetSelected("ToolProbeMode", ToolProbeMode)
		SetSelected("InnerCorner", InnerCornerSelect)
		SetSelected("OuterCorner", OuterCornerSelect)
		SetSelected("BlowMode", BlowMode)
		SetSelected("BlowType", BlowType)

		ShowMobileProbePos()
		ShowFixedProbePos()

		' Re-enabled only after every field and button reflects the loaded values.
		PluginEnabled = True
		LoopStop = False

		SetIsProbeRunning(False)
	End Sub

	''' <summary>
	''' Resets every probing parameter, including the per-mode settings, saved positions and tool
	''' offsets, to its startup value. PSet must already be filled by InitAndLoad.
	''' </summary>
	Private Sub SetParametersToDefault()
		ProbeMode = PMode.SimpleProbe

		ToolProbeMode = TPMode.Touch
		ToolAxis = Axis.aNone
		ToolP = 0

		SimpleAxis = Axis.aNone
		SimpleP = 0

		AnglePAxis = Axis.aNone
		AngleP = 0
		AngleCAxis = Axis.aNone
		AngleC = 0

		PocketAxis = Axis.aNone
		PocketP = 0

		OuterPAxis = Axis.aNone
		OuterP = 0
		OuterCAxis = Axis.aNone
		OuterC = 0

		InnerCornerSelect = CornerSelect.None
		InnerCornerAxis1 = Axis.aNone
		InnerCornerP1 = 0
		InnerCornerAxis2 = Axis.aNone
		InnerCornerP2 = 0

		OuterCornerSelect = CornerSelect.None
		OuterCornerAxis1 = Axis.aNone
		OuterCornerP1 = 0
		OuterCornerAxis2 = Axis.aNone
		OuterCornerP2 = 0

		RectInnerAxis1 = Axis.aNone
		RectInnerP1 = 0
		RectInnerAxis2 = Axis.aNone
		RectInnerP2 = 0
		CircleInnerAxis1 = Axis.aNone
		CircleInnerP1 = 0
		CircleInnerAxis2 = Axis.aNone
		CircleInnerP2 = 0

		RectOuterAxis1 = Axis.aNone
		RectOuterP1 = 0
		RectOuterAxis2 = Axis.aNone
		RectOuterP2 = 0
		RectOuterAxisC = Axis.aNone
		RectOuterC = 0
		CircleOuterAxis1 = Axis.aNone
		CircleOuterP1 = 0
		CircleOuterAxis2 = Axis.aNone
		CircleOuterP2 = 0
		CircleOuterAxisC = Axis.aNone
		CircleOuterC = 0

		pGageHeight = 0
		pProbeDiameter = 0
		pFineDistance = 0
		pRetract = 0
		pFastFeed = 0
		pFineFeed = 0

		ZeroProbedAxis = False
		ZeroOnAllOffsets = False
		SingleProbeMode = False
		EnableRetract = False
		PauseBeforeProbe = False
		ManualProbeMode = False
		Axis1CountGage = False
		Axis1CountDia = False
		Axis2CountGage = False
		Axis2CountDia = False
		SetOffsetProbe(False)

		For i = 0 To 11
			PSet(i).SetDefaults()
		Next

		pSafeX = 0
		pSafeY = 0
		pSafeZ = 0
		SafeXPositive = True
		SafeYPositive = True
		SafeZPositive = True

		SaveMobileProbePos = False
		SaveWpReferences = False

		OverrideProbeDia = False
		ProbeDiameterOvr = 0

		LimitTraverseSpeed = False
		TraverseSpeedLimit = 0

		BlowMode = BlowModes.NoBlow
		BlowPort = 0
		BlowPin = 0
		BlowActiveLow = False
		BlowTime = 0
		BlowType = BlowTypes.ToolProbes
		SeparateSettingsPerMode = False
		' -1 matches the fallback that LoadParameters uses for this key.
		ReferenceToolNumber = -1
		ReferenceProbeMach = 0

		MobileProbeCoords.Invalidate()
		MobileRefBase = 0
		MobileWpReferenced = False
		MobileWpOffset = 0

		FixedProbeCoords.Invalidate()
		FixedRefBase = 0
		FixedWpReferenced = False
		FixedWpOffset = 0

		ProbeOffset.SetTo(0, 0, 0, 0, 0, 0)
		CurrentToolHasOffset = False
		' Keeps the LED consistent with the cleared offset flag.
		UC.SetLED(CurrentToolHasOffset, CurrentToolHasOffsetLED)
		MobileToolOffsetList.Clear()
		MobileToolOffset.Invalidate()
		LastTool = -1
	End Sub

	''' <summary>
	''' Reads stored settings over the current values. Grouped keys are read as arrays of the given
	''' length, and their elements are used in the order listed in the comment above each block.
	''' </summary>
	Private Sub LoadParameters()
		Dim AxisOffset As Double
		Dim axname() As String = {}
		Dim i As Integer = 0
		Dim ind As Integer
		Dim MoveAxis As Boolean

		Try
			ProbeRWS.Read("Mode", ProbeMode, PMode.SimpleProbe)

			'short version: ToolProbeMode, ToolAxis, ToolP
			If ProbeRWS.Read(axname, "Tool", 3) Then
				' The index restarts at 0 for each grouped key, because axname is reused for every
				' read.
				i = 0
				ProbeRWS.TryParse(axname(PostInc(i)), ToolProbeMode, TPMode.Touch)
				ToolAxis = AxisFromName(axname(PostInc(i)))
				ProbeRWS.TryParse(axname(PostInc(i)), ToolP, 0)
			End If

			'short version: SimpleAxis, SimpleP
			If ProbeRWS.Read(axname, "Simple", 2) Then
				i = 0
				SimpleAxis = AxisFromName(axname(PostInc(i)))
				ProbeRWS.TryParse(axname(PostInc(i)), SimpleP, 0)
			End If

			'short version: AnglePAxis, AngleP, AngleCAxis, AngleC
			If ProbeRWS.Read(axname, "Angle", 4) Then
				i = 0
				AnglePAxis = AxisFromName(axname(PostInc(i)))
				ProbeRWS.TryParse(axname(PostInc(i)), AngleP, 0)
				AngleCAxis = AxisFromName(axname(PostInc(i)))
				ProbeRWS.TryParse(axname(PostInc(i)), AngleC, 0)
			End If

			'short version: PocketAxis, PocketP
			If ProbeRWS.Read(axname, "Pocket", 2) Then
				i = 0
				PocketAxis = AxisFromName(axname(PostInc(i)))
				ProbeRWS.TryParse(axname(PostInc(i)), PocketP, 0)
			End If

			'short version: OuterPAxis, OuterP, OuterCAxis, OuterC
			If ProbeRWS.Read(axname, "Outer", 4) Then
				i = 0
				OuterPAxis = AxisFromName(axname(PostInc(i)))
				ProbeRWS.TryParse(axname(PostInc(i)), OuterP, 0)
				OuterCAxis = AxisFromName(axname(PostInc(i)))
				ProbeRWS.TryParse(axname(PostInc(i)), OuterC, 0)
			End If

			'short version: InnerCornerSelect, InnerCornerAxis1, InnerCornerP1, InnerCornerAxis2, InnerCornerP2
			If ProbeRWS.Read(axname, "InnerCorner", 5) Then
				i = 0
				ProbeRWS.TryParse(axname(PostInc(i)), InnerCornerSelect, CornerSelect.None)
				InnerCornerAxis1 = AxisFromName(axname(PostInc(i)))
				ProbeRWS.TryParse(axname(PostInc(i)), InnerCornerP1, 0)
				InnerCornerAxis2 = AxisFromName(axname(PostInc(i)))
				ProbeRWS.TryParse(axname(PostInc(i)), InnerCornerP2, 0)
			End If

			'short version: OuterCornerSelect, OuterCornerAxis1, OuterCornerP1, OuterCornerAxis2, OuterCornerP2
			If ProbeRWS.Read(axname, "OuterCorner", 5) Then
				i = 0
				ProbeRWS.TryParse(axname(PostInc(i)), OuterCornerSelect, CornerSelect.None)
				OuterCornerAxis1 = AxisFromName(axname(PostInc(i)))
				ProbeRWS.TryParse(axname(PostInc(i)), OuterCornerP1, 0)
				OuterCornerAxis2 = AxisFromName(axname(PostInc(i)))
				ProbeRWS.TryParse(axname(PostInc(i)), OuterCornerP2, 0)
			End If

			'short version: RectInnerAxis1, RectInnerP1, RectInnerAxis2, RectInnerP2
			If ProbeRWS.Read(axname, "RectInner", 4) Then
				i = 0
				RectInnerAxis1 = AxisFromName(axname(PostInc(i)))
				ProbeRWS.TryParse(axname(PostInc(i)), RectInnerP1, 0)
				RectInnerAxis2 = AxisFromName(axname(PostInc(i)))
				ProbeRWS.TryParse(axname(PostInc(i)), RectInnerP2, 0)
			End If

			'short version: CircleInnerAxis1, CircleInnerP1, CircleInnerAxis2, CircleInnerP2
			If ProbeRWS.Read(axname, "CircleInner", 4) Then
				i = 0
				CircleInnerAxis1 = AxisFromName(axname(PostInc(i)))
				ProbeRWS.TryParse(axname(PostInc(i)), CircleInnerP1, 0)
				CircleInnerAxis2 = AxisFromName(axname(PostInc(i)))
				ProbeRWS.TryParse(axname(PostInc(i)), CircleInnerP2, 0)
			End If

			'short version: RectOuterAxis1, RectOuterP1, RectOuterAxis2, RectOuterP2, RectOuterAxisC, RectOuterC
			If ProbeRWS.Read(axname, "RectOuter", 6) Then
				i = 0
				RectOuterAxis1 = AxisFromName(axname(PostInc(i)))
				ProbeRWS.TryParse(axname(PostInc(i)), RectOuterP1, 0)
				RectOuterAxis2 = AxisFromName(axname(PostInc(i)))
				ProbeRWS.TryParse(axname(PostInc(i)), RectOuterP2, 0)
				RectOuterAxisC = AxisFromName(axname(PostInc(i)))
				ProbeRWS.TryParse(axname(PostInc(i)), RectOuterC, 0)
			End If

			'short version: CircleOuterAxis1, CircleOuterP1, CircleOuterAxis2, CircleOuterP2, CircleOuterAxisC, CircleOuterC
			If ProbeRWS.Read(axname, "CircleOuter", 6) Then
				i = 0
				CircleOuterAxis1 = AxisFromName(axname(PostInc(i)))
				ProbeRWS.TryParse(axname(PostInc(i)), CircleOuterP1, 0)
				CircleOuterAxis2 = AxisFromName(axname(PostInc(i)))
				ProbeRWS.TryParse(axname(PostInc(i)), CircleOuterP2, 0)
				CircleOuterAxisC = AxisFromName(axname(PostInc(i)))
				ProbeRWS.TryParse(axname(PostInc(i)), CircleOuterC, 0)
			End If

			' Each per-mode settings object loads its own values.
			For i = 0 To 11
				PSet(i).Load()
			Next

			ProbeRWS.Read("SafeX", pSafeX, 0)
			ProbeRWS.Read("SafeY", pSafeY, 0)
			ProbeRWS.Read("SafeZ", pSafeZ, 0)
			ProbeRWS.Read("SafeXPositive", SafeXPositive, True)
			ProbeRWS.Read("SafeYPositive", SafeYPositive, True)
			ProbeRWS.Read("SafeZPositive", SafeZPositive, True)

			ProbeRWS.Read("SaveMobileProbePos", SaveMobileProbePos, False)
			ProbeRWS.Read("SaveWpReferences", SaveWpReferences, False)

			ProbeRWS.Read("OverrideProbeDia", OverrideProbeDia, False)
			ProbeRWS.Read("ProbeDiameterOvr", ProbeDiameterOvr, 0)

			ProbeRWS.Read("LimitTraverseSpeed", LimitTraverseSpeed, False)
			ProbeRWS.Read("TraverseSpeedLimit", TraverseSpeedLimit, 0)
			' Blower holds mode, time and type; port, pin and polarity are separate keys.
			If ProbeRWS.Read(axname, "Blower", 3) Then
				i = 0
				ProbeRWS.TryParse(axname(PostInc(i)), BlowMode, BlowModes.NoBlow)
				ProbeRWS.TryParse(axname(PostInc(i)), BlowTime, 0)
				ProbeRWS.TryParse(axname(PostInc(i)), BlowType, 1)
			End If
			ProbeRWS.Read("BlowerPort", BlowPort, 0)
			ProbeRWS.Read("BlowerPin", BlowPin, 0)
			ProbeRWS.Read("BlowerActiveLow", BlowActiveLow, False)

			ProbeRWS.Read("SeparateSettingsPerMode", SeparateSettingsPerMode, False)
			ProbeRWS.Read("ReferenceToolNumber", ReferenceToolNumber, -1)
			ProbeRWS.Read("ReferenceProbeMach", ReferenceProbeMach, 0)

			' 17 fields: IsSaved, Plane, six move/offset pairs (12 fields), then RefBase,
			' WpReferenced and WpOffset (1+1+12+3).
			If ProbeRWS.Read(axname, "MobileProbePos", 17) Then
				i = 0
				ProbeRWS.TryParse(axname(PostInc(i)), MobileProbeCoords.IsSaved, False)
				' A stored position is used only while SaveMobileProbePos is set; otherwise the
				' rest of the key is skipped.
				MobileProbeCoords.IsSaved = MobileProbeCoords.IsSaved And SaveMobileProbePos
				If MobileProbeCoords.IsSaved Then
					ProbeRWS.TryParse(axname(PostInc(i)), MobileProbeCoords.Plane, 0)
					For AxisNr As Integer = 1 To 6
						ProbeRWS.TryParse(axname(PostInc(i)), MoveAxis, False)
						ProbeRWS.TryParse(axname(PostInc(i)), AxisOffset, 0)
						MobileProbeCoords.SetAxis(AxisNr, AxisOffset, MoveAxis)
					Next
					ProbeRWS.TryParse(axname(PostInc(i)), MobileRefBase, 0)
					ProbeRWS.TryParse(axname(PostInc(i)), MobileWpReferenced, False)
					' The workpiece-referenced flag is likewise kept only when SaveWpReferences is
					' set.
					MobileWpReferenced = MobileWpReferenced And SaveWpReferences
					ProbeRWS.TryParse(axname(PostInc(i)), MobileWpOffset, 0)
				End If
			End If

			If ProbeRWS.Read(axname, "FixedProbePos", 17) Then
				i = 0
				' Unlike the mobile position, the saved flag is used as stored, without being
				' combined with SaveMobileProbePos.
				ProbeRWS.TryParse(axname(PostInc(i)), FixedProbeCoords.IsSaved, False)
				If FixedProbeCoords.IsSaved = True Then
					ProbeRWS.TryParse(axname(PostInc(i)), FixedProbeCoords.Plane, 0)
					For AxisNr As Integer = 1 To 6
						ProbeRWS.TryParse(axname(PostInc(i)), MoveAxis, False)
						ProbeRWS.TryParse(axname(PostInc(i)), AxisOffset, 0)
						FixedProbeCoords.SetAxis(AxisNr, AxisOffset, MoveAxis)
					Next
					ProbeRWS.TryParse(axname(PostInc(i)), FixedRefBase, 0)
					ProbeRWS.TryParse(axname(PostInc(i)), FixedWpReferenced, False)
					FixedWpReferenced = FixedWpReferenced And SaveWpReferences
					ProbeRWS.TryParse(axname(PostInc(i)), FixedWpOffset, 0)
				End If
			End If

			If ProbeRWS.Read(axname, "ProbeOffset", 6) Then
				i = 0
				For ind = 1 To 6
					ProbeRWS.TryParse(axname(PostInc(i)), AxisOffset, 0)
					' Offsets are set with the move flag False on all six axes.
					ProbeOffset.SetAxis(ind, AxisOffset, False)
				Next
			End If

			' Tools 1 to 96 each have an optional six-value key; only tools whose key exists are
			' added to MobileToolOffsetList.
			For tool As Integer = 1 To 96
				If ProbeRWS.Read(axname, "MobileToolOffset" & tool.ToString, 6) Then
					Dim MTO As New MobileToolOffsetData
					MTO.Tool = tool
					MTO.Offset = New AllAxes(Me)
					i = 0
					For AxisNr As Integer = 1 To 6
						ProbeRWS.TryParse(axname(PostInc(i)), AxisOffset, 0)
						MTO.Offset.SetAxis(i, AxisOffset, True)
					Next
					MTO.Offset.IsSaved = True
					MobileToolOffsetList.Add(MTO)
				End If
			Next

			' Runs after every stored value has been read.
			SettingsFromClass()
		Catch ex As Exception
			' Any failure resets everything to defaults, discarding values already read, including
			' tool offsets added to the list.
			SetParametersToDefault()
		End Try
	End Sub

End Class
