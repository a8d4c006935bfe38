Imports System.Threading
Imports System.Globalization
Imports System.IO

Partial Public Class UCCNCplugin

	' Property of the Plugin System
	Friend UC As Plugininterface.Entry
	''' <summary>
	''' This is checked at the start of each Loop_event.
	''' </summary>
	Friend LoopStop As Boolean
	Friend LoopWorking As Boolean

	Private Const AS3 As Boolean = True
	Private Const AS3Jog As Boolean = False


#Region "Plugin Version and Info -----------------------------------------------------------------------------------------------------------------"
	Private FirstRun As Boolean = True
	Private PluginEnabled As Boolean = False

	Private Const MinimumVersion As Double = 1.2112

	Friend Const _beta As Boolean = True

	Friend _author As String = "Sample Author"
	Friend _pluginname As String = "Probing"
	Friend _verstr As String = "?"
	Friend _debug As Boolean = False
	Friend _debugname As String = "Probing"
	Private _debugtofile As Boolean = False
	Private _debugfile As String = ""
	Private _internal_log As New List(Of String)
	Private InternalLogSameStampCount As Integer = 0
	Private InternalLogLastStamp As String = ""

	Private Sub SetPluginStrings()
		_verstr = Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString()
		Do While Right(_verstr, 2) = ".0"
			_verstr = Left(_verstr, _verstr.Length - 2)
		Loop
		' The suffix is added whatever _beta holds. Because _verstr is rebuilt from the assembly
		' version on each call, calling this from both the constructor and Getproperties_event
		' never doubles the suffix.
		_verstr = _verstr & " beta"
	End Sub
	' Constructor
	Public Sub New()
		' The log goes to Plugins\Probing.log under the host's startup folder. It is deleted here,
		' so each session starts a new file and every later DebugInfo or DebugTry appends to it.
		_debugtofile = True
		_debugfile = Application.StartupPath & "\Plugins\" & _debugname & ".log"
		If File.Exists(_debugfile) Then
			File.Delete(_debugfile)
		End If
		SetPluginStrings()
		' This is the first entry in the new log file.
		DebugInfo("DebugToFile ON, version " & _verstr)
	End Sub

	' Plugin INIT Event....
	Public Sub Init_event(ByVal UC As Plugininterface.Entry)
		' Pluginsystem has read the DLL into memory and have constructed the plugin 
		' Pluginsystem just have loaded the common plugin values and thats all. 
		Me.UC = UC

		Try
			' This is the culture every event handler restores. Each entry point compares the
			' current thread culture by name and puts this one back if it differs, because the
			' host may call in on threads with another culture. It must be set here, before any of
			' those handlers run.
			CCulture = Thread.CurrentThread.CurrentCulture

			Results = New ProbeResults(Me)
			' Errors during loading are only logged, so the host keeps running. The handlers that
			' do work check PluginEnabled first.
			InitAndLoad()
		Catch ex As Exception
			DebugTry(ex.Message)
			DebugTry(ex.StackTrace)
		End Try
	End Sub

	' Plugin System wants to read the properties ...only at the load!!!!  (Only base values for properties, because user data have not come!)
	Public Function Getproperties_event(ByVal Properties As Plugininterface.Entry.Pluginproperties) As Plugininterface.Entry.Pluginproperties
		SetPluginStrings()
		Properties.author = _author
		Properties.pluginname = _pluginname
		Properties.pluginversion = _verstr
		Return Properties
	End Function


	' Showing Configdialog....
	Public Sub Configure_event()
		' Showing the Config dialog if there is one
		' Descrease the loopstop counters if you open other forms here (modal form!)
		' and increase after the modal form was closed!!!
		' Need Loopstop wait for sure! Because we don't want halt the loop....
		If Thread.CurrentThread.CurrentCulture.ToString() <> CCulture.ToString() Then
			' The old and new culture names are logged so changes made by the host show up in the
			' log.
			DebugInfo(Thread.CurrentThread.CurrentCulture.ToString() & " -> " & CCulture.ToString())
			Thread.CurrentThread.CurrentCulture = CCulture
		End If
	End Sub

	' UCCNC Main program started...., 
	Public Sub Startup_event()
		' The main software started Probably the screen is black
		' All Error messages form should be generated in a Showup sub not here!!!
		If Thread.CurrentThread.CurrentCulture.ToString() <> CCulture.ToString() Then
			DebugInfo(Thread.CurrentThread.CurrentCulture.ToString() & " -> " & CCulture.ToString())
			Thread.CurrentThread.CurrentCulture = CCulture
		End If
	End Sub

	' Pluginscreen Showup...
	Public Sub Showup_event()
		' Our plugin screen just have shown 
		If Thread.CurrentThread.CurrentCulture.ToString() <> CCulture.ToString() Then
			DebugInfo(Thread.CurrentThread.CurrentCulture.ToString() & " -> " & CCulture.ToString())
			Thread.CurrentThread.CurrentCulture = CCulture
		End If
	End Sub

	' Plugin or whole main progam is closing...
	Public Sub Shutdown_event()
		Try
			' Main program is closing, shutting all plugins down
			' Best place to clean up all used sources...
			' Save settings...
			' Close all handles for files or databases.... if have

			If Thread.CurrentThread.CurrentCulture.ToString() <> CCulture.ToString() Then
				DebugInfo(Thread.CurrentThread.CurrentCulture.ToString() & " -> " & CCulture.ToString())
				Thread.CurrentThread.CurrentCulture = CCulture
			End If


			' Settings are written only when the plugin was enabled, so a session in which it
			' never enabled does not write the settings.
			If PluginEnabled Then
				SaveSettings()
			End If
		Catch ex As Exception
			' Saving errors at shutdown are logged and not rethrown.
			DebugTry(ex.Message)
			DebugTry(ex.StackTrace)
		End Try
	End Sub

	' Called from plugin system capture how many time/second
	' Important!! The whole rutine will be slow down until return
	Public Sub Loop_event()
		' Setting LoopStop makes later calls return at once. A call already past this check still
		' runs to the end.
		If LoopStop Then
			' Plugin system will not wait until loop exit
			' but the Stop will not halt the loop! keep in mind!
			' Just request for Exit asap!
			Exit Sub
		End If
		' This guard stops re-entry. If the previous call is still inside ManageLoop, this call is
		' dropped rather than queued, so a slow pass skips ticks instead of stacking them.
		If LoopWorking Then
			' already working, Just return, we delayed too much.  	
			Exit Sub
		End If
		If Not PluginEnabled Then
			Exit Sub
		End If
		' This must be set before any work and cleared only after ManageLoop returns. It is the
		' only thing that keeps two passes from running at the same time.
		LoopWorking = True
		' The culture is checked only on the first pass here, while the other events check on
		' every call.
		If FirstRun Then
			FirstRun = False
			If Thread.CurrentThread.CurrentCulture.ToString() <> CCulture.ToString() Then
				DebugInfo(Thread.CurrentThread.CurrentCulture.ToString() & " -> " & CCulture.ToString())
				Thread.CurrentThread.CurrentCulture = CCulture
			End If
		End If
		Try

			' do your looping processing here...
			ManageLoop()
		Catch ex As Exception
		End Try

		LoopWorking = False
	End Sub

	' Other plugin want to inform YOU
	Public Function Informplugin_event(ByVal Message As Object) As Object
		If Thread.CurrentThread.CurrentCulture.ToString() <> CCulture.ToString() Then
			DebugInfo(Thread.CurrentThread.CurrentCulture.ToString() & " -> " & CCulture.ToString())
			Thread.CurrentThread.CurrentCulture = CCulture
		End If

		' A Nothing message is answered with True. Only strings reach PluginMessage, and any other
		' type gets Nothing back.
		If Message Is Nothing Then
			Return True
		End If
		If TypeOf (Message) Is String Then
			Return PluginMessage(Message)
		End If

		' Return Nothing in other cases
		Return Nothing
	End Function
	''' <summary>
	''' No value can be returned here because the call goes to all plugins. Only the culture is
	''' restored.
	''' </summary>
	Public Sub Informplugins_event(ByVal Message As Object)
		' Some other plugin calling YOU and all other plugins to...
		' Do not return anything because you don't know the sender

		If Thread.CurrentThread.CurrentCulture.ToString() <> CCulture.ToString() Then
			DebugInfo(Thread.CurrentThread.CurrentCulture.ToString() & " -> " & CCulture.ToString())
			Thread.CurrentThread.CurrentCulture = CCulture
		End If

	End Sub

	' User button pressed on your screen...
	Public Sub Buttonpress_event(ByVal ButtonNumber As Integer, ByVal OnScreen As Boolean)
		' Button pressed at button 
		' Just from your screen
		' OnScreen have the information ( True in your screen, false other Keyboard events)

		If Thread.CurrentThread.CurrentCulture.ToString() <> CCulture.ToString() Then
			DebugInfo(Thread.CurrentThread.CurrentCulture.ToString() & " -> " & CCulture.ToString())
			Thread.CurrentThread.CurrentCulture = CCulture
		End If

		' Button presses are ignored until the plugin is enabled.
		If PluginEnabled Then ManageButtons(ButtonNumber, OnScreen)
	End Sub

	' User click on our label on the screen
	Public Sub Textfieldclick_event(ByVal labelnumber As Integer, ByVal Ismainscreen As Boolean)
		' User clicked on textboy number labelnumber (absolute)
		' Only main screen labels will called back with this...
		If Thread.CurrentThread.CurrentCulture.ToString() <> CCulture.ToString() Then
			DebugInfo(Thread.CurrentThread.CurrentCulture.ToString() & " -> " & CCulture.ToString())
			Thread.CurrentThread.CurrentCulture = CCulture
		End If

		' Only main screen labels are handled, and only while the plugin is enabled. Both operands
		' of And are evaluated, which is harmless for plain Booleans.
		If PluginEnabled And Ismainscreen Then ManageFields(labelnumber)

	End Sub
	' Textfield modified...
	Public Sub Textfieldtexttyped_event(ByVal labelnumber As Integer, ByVal Ismainscreen As Boolean, ByVal text As String)
		' Value changed at textfield labelnumber (absolute)
		' New value is text (all value passed here as string)
		' Can be set Propreties in this call!
		' Only main screen labels will called back with this...
		If Thread.CurrentThread.CurrentCulture.ToString() <> CCulture.ToString() Then
			DebugInfo(Thread.CurrentThread.CurrentCulture.ToString() & " -> " & CCulture.ToString())
			Thread.CurrentThread.CurrentCulture = CCulture
		End If

		' A typed value is passed on as the raw string. Turning it into a number is left to
		' FieldChanged under the restored culture.
		If PluginEnabled And Ismainscreen Then FieldChanged(labelnumber, text)
	End Sub

	' Need check the main Calling Thread (CyclethreadCall) to compare...
	Public Sub Cyclethreadstart_event()
		If Thread.CurrentThread.CurrentCulture.ToString() <> CCulture.ToString() Then
			DebugInfo(Thread.CurrentThread.CurrentCulture.ToString() & " -> " & CCulture.ToString())
			Thread.CurrentThread.CurrentCulture = CCulture
		End If
	End Sub

	' User changed the Fixture...
	Public Sub Fixturechanged_event(ByVal fixturenumber As Integer)
		' Called when selected fixture is changed....
		' Called 3 times when from 1 -> 6 is changed....
		' Called when screen set is changed too...
		' Called before fixture is really changed...

		If Thread.CurrentThread.CurrentCulture.ToString() <> CCulture.ToString() Then
			DebugInfo(Thread.CurrentThread.CurrentCulture.ToString() & " -> " & CCulture.ToString())
			Thread.CurrentThread.CurrentCulture = CCulture
		End If

		' This may be called several times for one change and before the fixture has really
		' changed, as noted above.
		If PluginEnabled Then FixtureChangedEvent(fixturenumber)
	End Sub

	' User changed the Reseet button state (physically pressed and released ....)
	Public Sub Resetchanged_event(ByVal Newresetstate As Boolean)
		' Called when physical Reset button state is changed
		ResetChangedEvent(Newresetstate)
	End Sub

	' User physically pressed the Stop button 
	Public Sub Stoppressed_event()
		' Stop presses are forwarded even while the plugin is disabled, with no culture restore.
		StopPressedEvent()
	End Sub

	Private Function IsMoving() As Boolean
		Dim IsMovingThread As Thread
		IsMovingThread = New Thread(AddressOf CheckIsMoving)
		' The worker gets the caller's culture, so it runs with the same settings as the calling
		' thread.
		IsMovingThread.CurrentCulture = Thread.CurrentThread.CurrentCulture
		IsMovingThread.Start()
		' The calling thread spins at full speed until the worker ends. IsMovingFlag is read only
		' after IsAlive turns False, which is after the worker has written it.
		Do While IsMovingThread.IsAlive
		Loop
		Return IsMovingFlag
	End Function
	''' <summary>
	''' This runs on the worker thread started by IsMoving. It hands its answer back only through
	''' IsMovingFlag, which any other caller of IsMoving shares.
	''' </summary>
	Private Sub CheckIsMoving()
		IsMovingFlag = UC.IsMoving
	End Sub

	Private Function IsMacroStopped() As Boolean
		Return UC.Ismacrostopped
	End Function


	''' <summary>
	''' This shows the text in the host's status line and also logs it, through the two-argument
	''' DebugInfo overload.
	''' </summary>
	Friend Sub DebugInfoStat(ByVal str As String)
		UC.AddStatusmessage(str)
		DebugInfo(str, 1)
	End Sub

	Friend Sub DebugTry(ByVal str As String)
		' Frame 1 is the caller, so the logged method name is whoever called DebugTry. Routing it
		' through another helper would log that helper's name instead.
		Dim method As String = New StackFrame(1).GetMethod().Name
		Dim hdr = "<" & _debugname & "> [" & method & "] "
		' Each log entry ends with CR LF.
		Dim line = SplitLines(hdr, str) + Chr(13) + Chr(10)
		If _debugtofile Then
			IO.File.AppendAllText(_debugfile, line)
		End If
		' Unlike DebugInfo, this writes out even when _debug is False, so caught exceptions are
		' always reported.
		WriteLines(hdr, str)
	End Sub

	Friend Sub DebugInfo(ByVal str As String)
		' As in DebugTry, the logged name is that of the direct caller.
		Dim method As String = New StackFrame(1).GetMethod().Name
		Dim hdr = "<" & _debugname & "> [" & method & "] "
		Dim line = SplitLines(hdr, str) + Chr(13) + Chr(10)
		If _debugtofile Then
			IO.File.AppendAllText(_debugfile, line)
		End If
		' File logging depends only on _debugtofile, which the constructor sets to True. _debug
		' only controls WriteLines.
		If _debug Then
			WriteLines(hdr, str)
		End If
	End Sub


#End Region

#Region "Settings"

	Friend Const _ResetLED As Integer = 25
	Friend Const _ProbingLED As Integer = 24
	Friend Const _ProbeLED As Integer = 37
	Friend Const _DemoModeLED As Integer = 218
	Friend Const _CyclestartLED As Integer = 54
	Friend Const _SafeProbeModeLED As Integer = 243
	Friend Const _XHomedLED As Integer = 56
	Friend Const _YHomedLED As Integer = 57
	Friend Const _ZHomedLED As Integer = 58
	Friend Const _AHomedLED As Integer = 59
	Friend Const _BHomedLED As Integer = 60
	Friend Const _CHomedLED As Integer = 61
	Friend Const _ProbedOKLED As Integer = 244
	Friend Const _MachineCoordsLED As Integer = 62
	Friend Const _AxisHomeOffsetBase As Integer = 7
	Friend Const _AxisStepsPerUnitBase As Integer = 8
	Friend Const _AxisEnabledBase As Integer = 1
	Friend Const _DisplayDecimalsField As Integer = 195
	Friend Const _HomeSequenceBase As Integer = 4
	Friend Const _SlaveAxisBase As Integer = 1
	Friend Const _FloodMistEnabledCB As Integer = 70
	Friend Const _FloodM7OnDelayField As Integer = 187
	Friend Const _MistM8OnDelayField As Integer = 188
	Friend Const _SoftwareVersion As Integer = 902
	Friend Const _G92OffsetFields As Integer = 500
	Friend Const _ToolOffsetZField As Integer = 169
	Friend Const _WorkOffsetFields As Integer = 133
	Friend Const _WorkCoords As Integer = 97
	Friend Const _SetFeedRateField As Integer = 867
	Friend Const _ActiveModalsField As Integer = 877
	Friend Const _MachCoordFields As Integer = 871
	Friend Const _ActiveToolNumber As Integer = 897
	Friend Const _ToolOffsetXField As Integer = 2763
	Friend Const _CycleStopBtn As Integer = 130
	Friend Const _ApplySettingsBtn As Integer = 168
	Friend Const _SaveSettingsBtn As Integer = 167
	Friend Const _SafeProbeModeOnButton As Integer = 545
	Friend Const _SafeProbeModeOffButton As Integer = 546

	Private Const _ProbePositive As Boolean = True
	Private Const _ProbeNegative As Boolean = False

	Private Const TabBase As Integer = 26
	Private Const TabLEDBase As Integer = 187

	Private ProbeRWS As ReadWriteSettings
	''' <summary>
	''' Holds indices 0 to 11, one per PMode value.
	''' </summary>
	Private PSet(11) As ProbeSettings
	Private Results As ProbeResults
	Private LastProbeTabLED As Boolean = False

	Private ScreensetName As String = ""
	Private ProbeMode As Integer = 0            ' Selected menu
	' Tool probe mode (ProbeMode = 1)
	Private ToolP As Double = 0.0
	Private ToolAxis As Integer = 0
	Private ToolProbeMode As Integer = 0
	' Simple block mode (ProbeMode = 2)
	Private SimpleP As Double = 0.0
	Private SimpleAxis As Integer = 0
	' Angle on the block 1 (ProbeMode = 3)
	Private AngleP As Double = 0.0
	Private AnglePAxis As Integer = 0
	Private AngleC As Double = 0.0
	Private AngleCAxis As Integer = 0
	' Pocket block mode (ProbeMode = 4)
	Private PocketP As Double = 0.0
	Private PocketAxis As Integer = 0
	' Outer block mode (ProbeMode = 5)
	Private OuterP As Double = 0.0
	Private OuterPAxis As Integer = 0
	Private OuterC As Double = 0.0
	Private OuterCAxis As Integer = 0
	' Inner corner mode (ProbeMode = 6)
	Private InnerCornerP1 As Double = 0.0
	Private InnerCornerAxis1 As Integer = 0
	Private InnerCornerP2 As Double = 0.0
	Private InnerCornerAxis2 As Integer = 0
	Private InnerCornerSelect As Integer = 0
	' Outer corner mode (ProbeMode = 7)
	Private OuterCornerP1 As Double = 0.0
	Private OuterCornerAxis1 As Integer = 0
	Private OuterCornerP2 As Double = 0.0
	Private OuterCornerAxis2 As Integer = 0
	Private OuterCornerSelect As Integer = 0
	' Inner rectangle mode (ProbeMode = 8)
	Private RectInnerP1 As Double = 0.0
	Private RectInnerAxis1 As Integer = 0
	Private RectInnerP2 As Double = 0.0
	Private RectInnerAxis2 As Integer = 0
	' Inner circle mode (ProbeMode = 9)
	Private CircleInnerP1 As Double = 0.0
	Private CircleInnerAxis1 As Integer = 0
	Private CircleInnerP2 As Double = 0.0
	Private CircleInnerAxis2 As Integer = 0
	' Outer rectangle mode (ProbeMode = 10)
	Private RectOuterP1 As Double = 0.0
	Private RectOuterAxis1 As Integer = 0
	Private RectOuterP2 As Double = 0.0
	Private RectOuterAxis2 As Integer = 0
	Private RectOuterC As Double = 0.0
	Private RectOuterAxisC As Integer = 0
	' Outer circle mode (ProbeMode = 11)
	Private CircleOuterP1 As Double = 0.0
	Private CircleOuterAxis1 As Integer = 0
	Private CircleOuterP2 As Double = 0.0
	Private CircleOuterAxis2 As Integer = 0
	Private CircleOuterC As Double = 0.0
	Private CircleOuterAxisC As Integer = 0
	' Variables for the actual ProbeMode
	Friend pAxis1 As Integer = 0
	Private pAxis1P As Double = 0.0
	Friend pAxis2 As Integer = 0
	Private pAxis2P As Double = 0.0
	Private pAxisC As Integer = 0
	Private pAxisCC As Double = 0.0

	' Setpoint variables
	Private ProbeInWpProbePos As Boolean = False
	Private TouchProbeWpCoords As AllAxes = New AllAxes(Me)
	Private MobileProbeCoords As AllAxes = New AllAxes(Me)
	Private FixedProbeCoords As AllAxes = New AllAxes(Me)
	Private SaveMobileProbePos As Boolean = False
	Private SaveWpReferences As Boolean = False
	Private MobileRefBase As Double = 0.0
	Private MobileWpOffset As Double
	Private MobileWpReferenced As Boolean
	Private FixedRefBase As Double = 0.0
	Private FixedWpOffset As Double
	Private FixedWpReferenced As Boolean

	' Common probing settings
	Private pGageHeight As Double = 0.0
	Private pProbeDiameter As Double = 0.0
	Private pFineDistance As Double = 0.0
	Private pRetract As Double = 0.0
	Private pSafeXYZ As Double = 0.0
	Private pFastFeed As Double = 0.0
	Private pFineFeed As Double = 0.0

	Private ZeroProbedAxis As Boolean = False
	Private ZeroOnAllOffsets As Boolean = False
	Private SingleProbeMode As Boolean = False
	Private EnableRetract As Boolean = False
	Private PauseBeforeProbe As Boolean = False
	Private ManualProbeMode As Boolean = False
	Private InfoMode As Boolean = False
	Private Axis1CountGage As Boolean = False
	Private Axis1CountDia As Boolean = False
	Private Axis2CountGage As Boolean = False
	Private Axis2CountDia As Boolean = False
	Private OffsetProbe As Boolean = False
	Private ProbeOffset As AllAxes = New AllAxes(Me)
	Private pSafeX As Double = 0.0
	Private pSafeY As Double = 0.0
	Private pSafeZ As Double = 0.0
	Private SafeXPositive As Boolean = True
	Private SafeYPositive As Boolean = True
	Private SafeZPositive As Boolean = True
	Private OverrideProbeDia As Boolean = False
	Private ProbeDiameterOvr As Double = 0.0
	Private LimitTraverseSpeed As Boolean = False
	Private TraverseSpeedLimit As Double = 0.0
	Private SeparateSettingsPerMode As Boolean = False

	' Internals
	Private IsToolProbe As Boolean = False

	' Blower variables
	Private BlowMode As Integer = 0         ' Off 
	Private BlowPort As Integer = 0
	Private BlowPin As Integer = 0
	Private BlowActiveLow As Boolean = False
	Private BlowTime As Double = 0.0
	Private BlowType As Integer = 0

	' Tool offset measure or compensate with G43
	Private ReferenceToolNumber As Integer = -1
	Private ReferenceProbeMach As Double = 0
	Private ToolChangeCoords As AllAxes = New AllAxes(Me)
	Private SavedCoords As AllAxes = New AllAxes(Me)

	' Probing statuses
	Private IsProbeRunning As Boolean = False
	Private Paused As Boolean = False
	Private PauseTextFlashCnt As Integer = 0
	Private PauseText As String = ""
	Private Const PauseStatusText As String = "Probe paused."

	' Fixture offset values (index = plugin axis index + 1 device axis index + 1)
	Private LastProbeMachCorr As Double = 0.0
	Private MaxFixtureNo As Integer = 0
	''' <summary>
	''' Holds indices 0 to 42, so 43 values.
	''' </summary>
	Private LastOffsets(42) As Double

	' Mobile tool offsets
	Private MobileToolOffsetList As New List(Of MobileToolOffsetData)
	Private MobileToolOffset As AllAxes = New AllAxes(Me)
	Private CurrentToolHasOffset As Boolean = False

	' Probe results (Start position for each axes, End and calcualted results)
	Private LastProbeSuccess As Boolean = False
	Private LastProbeAxis As Integer = 0

	' Statuses for various GUI updates
	Private LastResetState As Boolean = False
	Private LastStopState As Boolean = False
	Private LastProbing As Boolean = False
	Private LastMachLED As Boolean = False
	Private LastModalsText As String = ""
	Private LastModals As Modals
	Private LastTool As Integer = -1
	Friend FixtureNo As Integer = 0

	' Machine settings and keys to disable
	Friend MSettings As MachineSettings
	Private KeyGroups As New List(Of cKeyGroup)
	Private KeysEnabled As Boolean = False
	Private IsMovingFlag As Boolean = False
	Private IsStoppedFlag As Boolean = False

	' Culture for text manipulation
	Private CCulture As CultureInfo


	Private ToolProbeResult As Boolean = False


	' Info popup form
	Private Inform As InfoForm
	Private InfoFile As String = ""
	Private InfoShown As Boolean = False


	'' ================================================================================================
	' Added for support the NVRAM emulation
	Private LastProbeMachArray(5) As Double?

	' Plugin settings
	Private _myinfoenabled As Boolean = False

	Private _emulator As Boolean = False

	Private _doG31post As Boolean = False
	Private _G31post As String = ""
	Private _doAuxMacro As Boolean = False
	Private _AuxMacro As String = ""


#End Region

#Region "Button, field, LED, etc numbers in PAGE6"

	Private IsOffsetX As Boolean = False
	Private IsResetAndStopEvent As Boolean = False

	' Other
	Private UseMessages As Boolean = False
	Private ButtonNames As List(Of Plugininterface.Entry.Functionproperties)

	Private BtnBase As Integer = 800
	Private LEDBase As Integer = 300
	Private FldBase As Integer = 2700

	Private LastBtn As Integer = 0
	Private LastLED As Integer = 0
	Private LastFld As Integer = 0

	Private QuickJumpBtn As Integer = 0

	Private ModeBtnBase As Integer = 0
	Private InnerCornerSelectBtnBase As Integer = 0
	Private OuterCornerSelectBtnBase As Integer = 0

	Private StartProbeBtn As Integer = 0

	' Probing axis buttons (19 buttons) at MODE 
	Private Axis1BtnBase As Integer = 0
	Private Axis2BtnBase As Integer = 0
	Private AxisCBtnBase As Integer = 0

	Private ToolProbeModeBtnBase As Integer = 0

	' Other buttons at ENVH
	Private SetAsWpProbePosBtn As Integer = 0
	Private ProbeInWpProbePosBtn As Integer = 0
	Private GotoWpProbePosBtn As Integer = 0
	Private SetAsMobileProbePosBtn As Integer = 0
	Private SetAsFixedProbePosBtn As Integer = 0
	Private GotoProbePosBtn As Integer = 0

	Private RefCurrentAsWpBtn As Integer = 0
	Private RefProbeAsWpBtn As Integer = 0
	Private ZeroProbedAxisBtn As Integer = 0
	Private ZeroOnAllOffsetsBtn As Integer = 0

	Private SingleProbeModeBtn As Integer = 0
	Private EnableRetractBtn As Integer = 0
	Private PauseBeforeProbeBtn As Integer = 0
	Private ManualProbeModeBtn As Integer = 0
	Private InfoBtn As Integer = 0
	Private GotoRefBtn As Integer = 0
	Private Axis1CountGageBtn As Integer = 0
	Private Axis1CountDiaBtn As Integer = 0
	Private Axis2CountGageBtn As Integer = 0
	Private Axis2CountDiaBtn As Integer = 0

	Private MobileProbePosAEnaBtn As Integer = 0
	Private MobileProbePosBEnaBtn As Integer = 0
	Private MobileProbePosCEnaBtn As Integer = 0
	Private FixedProbePosAEnaBtn As Integer = 0
	Private FixedProbePosBEnaBtn As Integer = 0
	Private FixedProbePosCEnaBtn As Integer = 0
	Private SafeXPositiveBtn As Integer = 0
	Private SafeYPositiveBtn As Integer = 0
	Private SafeZPositiveBtn As Integer = 0
	Private SaveMobileProbePosBtn As Integer = 0
	Private SaveWpReferencesBtn As Integer = 0
	Private OverrideProbeDiaBtn As Integer = 0
	Private LimitTraverseSpeedBtn As Integer = 0
	Private SeparateSettingsPerModeBtn As Integer = 0

	' Blower buttons at BLOW
	Private BlowModeBtnBase As Integer = 0
	Private BlowOffBtn As Integer = 0
	Private BlowM7Btn As Integer = 0
	Private BlowM8Btn As Integer = 0
	Private BlowPortPinBtn As Integer = 0
	Private BlowActiveLowBtn As Integer = 0
	Private BlowTypeBtnBase As Integer = 0
	Private BlowToolProbesBtn As Integer = 0
	Private BlowAllProbesBtn As Integer = 0
	Private BlowerBtn As Integer = 0

	' Additional buttons at MEAS
	Private SaveProbeSettingsBtn As Integer = 0
	Private OffsetProbeBtn As Integer = 0
	Private SaveAsG43ToolOffsetBtn As Integer = 0
	Private MoveToProbeOffsetBtn As Integer = 0

	' LEDs
	Private ProbeErrorLED As Integer = 0
	Private ProbePausedLED As Integer = 0
	Private Axis1DisableLED As Integer = 0
	Private Axis2DisableLED As Integer = 0
	Private AxisCDisableLED As Integer = 0
	Private TouchProbeWpCoordsSavedLED As Integer = 0
	Private MobileProbeCoordsSavedLED As Integer = 0
	Private FixedProbeCoordsSavedLED As Integer = 0
	Private MobileWpReferencedLED As Integer = 0
	Private FixedWpReferencedLED As Integer = 0
	Private ProbeInProgressLED As Integer = 0
	Private OffsetProbeLED As Integer = 0
	Private CurrentToolHasOffsetLED As Integer = 0

	' Textfields
	Private StatusFld As Integer = 0
	Private Axis1PFld As Integer = 0
	Private Axis2PFld As Integer = 0
	Private Axis3CFld As Integer = 0
	Private GageHeightFld As Integer = 0
	Private ProbeDiameterFld As Integer = 0
	Private FineDistanceFld As Integer = 0
	Private RetractFld As Integer = 0
	Private SafeXYZFld As Integer = 0
	Private FastFeedFld As Integer = 0
	Private FineFeedFld As Integer = 0
	Friend ResultsPos1PFld As Integer = 0
	Friend ResultsPos1NFld As Integer = 0
	Friend ResultsSize1Fld As Integer = 0
	Friend ResultsCenter1Fld As Integer = 0
	Friend ResultsAngleFld As Integer = 0
	Friend ResultsPos2PFld As Integer = 0
	Friend ResultsPos2NFld As Integer = 0
	Friend ResultsSize2Fld As Integer = 0
	Friend ResultsCenter2Fld As Integer = 0
	Private MobileProbePosFldBase As Integer = 0
	Private FixedProbePosFldBase As Integer = 0
	Private SafeXFld As Integer = 0
	Private SafeYFld As Integer = 0
	Private SafeZFld As Integer = 0
	Private SafeXYZLabelFld As Integer = 0
	Private OverrideProbeDiaFld As Integer = 0
	Private TraverseSpeedLimitFld As Integer = 0

	' Blower
	Private BlowPortFld As Integer = 0
	Private BlowPinFld As Integer = 0
	Private BlowTimeFld As Integer = 0

	' Other
	Private ProbeOffsetFldBase As Integer = 0
	Private ReferenceToolNumberFld As Integer = 0

	Private SafeMoveToResult As Boolean

#End Region

End Class
