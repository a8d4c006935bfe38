' Handles text commands that other plugins or macros send to this plugin, shows the help form and
' message dialogs, and reports the plugin version. PluginMessage splits a command at its first
' colon, upper-cases and trims both halves, and dispatches on the name; the commands that move the
' machine, set coordinates or run code act only while _debug is True. Form-showing methods start
' their own STA threads, and the shared InfoShown flag stops a second modal info form from opening
' while one is up. ShowDialog sends text through Messages.dll when that plugin reports itself
' enabled, and otherwise uses a standard MessageBox.
Imports System.Threading
Imports System.Reflection

Partial Public Class UCCNCplugin

#Region "Declarations"

    '// Modes: sync with CodePList
    ' General = 0
    ' ToolProbe = 1
    ' SimpleProbe = 2
    ' AngleProbe = 3
    ' PocketProbe = 4
    ' OuterProbe = 5
    ' InnerCornerProbe = 6
    ' OuterCornerProbe = 7
    ' RectInnerProbe = 8
    ' CircleInnerProbe = 9
    ' RectOuterProbe = 10
    ' CircleOuterProbe = 11
    '
    Friend Enum PMode
        ''' <summary>
        ''' Values are implicit, 0 to 11 in declaration order, so inserting or reordering a member
        ''' shifts every later value that CodePList must match.
        ''' </summary>
        General
        ToolProbe
        SimpleProbe
        AngleProbe
        PocketProbe
        OuterProbe
        InnerCornerProbe
        OuterCornerProbe
        RectInnerProbe
        CircleInnerProbe
        RectOuterProbe
        CircleOuterProbe
    End Enum

    ' Tool probe modes, as the three ToolProbeMode buttons select them
    Friend Enum TPMode
        ''' <summary>
        ''' None = 0 stands for no tool probe mode chosen.
        ''' </summary>
        None = 0
        Touch = 1
        Mobile = 2
        Fixed = 3
    End Enum

    ' Inner and outer corner choice: none, or corner 1 to 4 as the corner buttons select it
    Friend Enum CornerSelect
        None = 0
    End Enum

    Friend Enum Axis
        aNone = 0       ' no axis, as AxisFromName gives
    End Enum

    ' Axis numbers as MSettings indexes them
    Friend Enum AxisSetting
        Axis1 = 1
        AxisC = 6
    End Enum

#End Region

    ' plugin interface
    Private Function PluginMessage(ByVal msg As String)
        ' Returns a Boolean, Double, String, Double array or Nothing depending on the command.
        ' Nothing comes back for unknown names, on/off arguments that are neither ON nor OFF,
        ' cases that leave the Select without a Return, and exceptions.
        Dim bRes As Boolean
        Dim colonPos As Integer

        Dim cmdName As String
        Dim cmdArg As String

        Dim hasArg As Boolean

        Try
            ' InStr is 1-based and gives 0 when there is no colon. For "Debug: on", colonPos is 6,
            ' Left takes "Debug" and Mid from 7 gives " on", which becomes "ON".
            colonPos = InStr(msg, ":")

            bRes = False

            cmdName = ""
            cmdArg = ""

            hasArg = colonPos > 0
            If hasArg Then
                ' Only the first colon splits; any later colons stay inside cmdArg, which
                ' coordinate lines and CODE commands receive whole.
                cmdName = Left(msg, colonPos - 1).ToUpper.Trim
                cmdArg = Mid(msg, colonPos + 1).ToUpper.Trim
            Else
                cmdName = msg.ToUpper.Trim
            End If

            Select Case cmdName
                Case "DEBUG"            ' Debug debug on|off
                    ' On ON the flag is set before logging and on OFF it is cleared after, so both
                    ' messages are written while _debug is True.
                    If cmdArg = "ON" Then
                        _debug = True
                        DebugInfo("Debug ON, version " & _verstr)
                        Return True
                    ElseIf cmdArg = "OFF" Then
                        DebugInfo("Debug OFF")
                        _debug = False
                        Return True
                    Else
                        ' Exit Select with any other argument reaches the final Return Nothing,
                        ' which callers can tell apart from True.
                        Exit Select
                    End If

                Case "ISPLUGINENABLED"  ' IsPluginEnabled
                    Return PluginEnabled

                Case "GETVERSION"       ' GetVersion
                    Return _verstr

                Case "GETDEBUG"         ' GetDebug
                    Return _debug

                Case "GETBUGREPORT"     ' GetBugReport
                    Return _internal_log

                Case "EMULATOR"         ' EMULATOR = on|off
                    If cmdArg = "ON" Then
                        _emulator = True
                        DebugInfo("Emulator ON")
                        Return True
                    ElseIf cmdArg = "OFF" Then
                        _emulator = False
                        DebugInfo("Emulator OFF")
                        Return True
                    Else
                        Exit Select
                    End If

                Case "MYINFOENABLED"    ' MyInfoEnabled=on|off
                    If cmdArg = "ON" Then
                        _myinfoenabled = True
                        DebugInfo("MyInfoEnabled ON")
                        Return True
                    ElseIf cmdArg = "OFF" Then
                        _myinfoenabled = False
                        DebugInfo("MyInfoEnabled OFF")
                        Return True
                    Else
                        Exit Select
                    End If

                Case "RESETPROBINGPLUGIN"  ' ResetProbingPlugin
                    DebugInfo("ResetProbingPlugin")
                    ' No Return here, so this command also ends with Nothing after the reset.
                    ResetProbingPlugin()

                Case "ENABLEG31POST"    ' EnableG31Post=on|off
                    If cmdArg = "ON" Then
                        _doG31post = True
                        DebugInfo("G31Post enabled")
                        Return True
                    ElseIf cmdArg = "OFF" Then
                        _doG31post = False
                        DebugInfo("G31Post disabled")
                        Return True
                    Else
                        Exit Select
                    End If

                Case "SETG31POST"       ' SetG31Post=<macro_name>
                    ' cmdArg is already upper-cased and trimmed, so the macro name is stored in
                    ' upper case; an empty argument stores "".
                    _G31post = cmdArg
                    DebugInfo("G31Post is set to '" & cmdArg & "'")
                    Return True

                Case "GETLASTPROBEMACH" ' GetLastProbeMach
                    DebugInfo("LastProbeMachCorr = " & LastProbeMachCorr.ToString("F6"))
                    Return LastProbeMachCorr

                Case "GETLASTPROBEMACHARRAY" ' GetLastProbeMachArray
                    Return LastProbeMachArray

                Case "GETG43TLO"        ' GetG43TLO, calculated as GetLastProbeMach - ReferenceProbeMach
                    ' ReferenceToolNumber of -1 means no reference tool, and 0.0 is returned.
                    ' Example: LastProbeMachCorr -42.5 and ReferenceProbeMach -40.0 give a G43TLO
                    ' of -2.5.
                    If ReferenceToolNumber <> -1 Then
                        Dim _g43tlo As Double = LastProbeMachCorr - ReferenceProbeMach
                        DebugInfo("G43TLO = " & _g43tlo.ToString("F6"))
                        Return _g43tlo
                    End If
                    DebugInfo("G43TLO: no reference tool")
                    Return 0.0

                Case "SETG43TLO"        '  SetG43TLO
                    bRes = SetG43TLO()
                    DebugInfo("SetG43TLO " + IIf(bRes, "completed", "failed"))
                    Return bRes

                Case "GETCURRENTMOBILETOOLOFFSET"   ' GetCurrentMobileToolOffset
                    If MobileToolOffset.IsSaved Then
                        ' Array order is X, Y, Z, A, B, C; when no offset is saved the caller gets
                        ' Nothing.
                        Dim _mtool As Double() = {MobileToolOffset.X, MobileToolOffset.Y, MobileToolOffset.Z, MobileToolOffset.A, MobileToolOffset.B, MobileToolOffset.C}
                        Return _mtool
                    Else
                        Return Nothing
                    End If

                Case "ENABLEAUXMACRO"   ' EnableAuxMacro=on|off
                    If cmdArg = "ON" Then
                        _doAuxMacro = True
                        DebugInfo("AuxMacro enabled")
                        Return True
                    ElseIf cmdArg = "OFF" Then
                        _doAuxMacro = False
                        DebugInfo("AuxMacro disabled")
                        Return True
                    Else
                        Exit Select
                    End If

                Case "SETAUXMACRO"      ' SetAuxMacro=<macro_name>
                    _AuxMacro = cmdArg
                    DebugInfo("AuxMacro is set to '" & cmdArg & "'")
                    Return True

                Case "SETTCP"       ' SetTCP
                    ' This and every command below it return False at once while _debug is False.
                    If Not _debug Then
                        Return False
                    Else
                        ' Returns whether the line parsed, filling ToolChangeCoords from it.
                        Return LineSplitter.GetCoordsFromLine(cmdArg, ToolChangeCoords)
                    End If

                Case "SETMPP"       ' SetMPP
                    If Not _debug Then
                        Return False
                    Else
                        Return LineSplitter.GetCoordsFromLine(cmdArg, MobileProbeCoords)
                    End If

                Case "SETFPP"       ' SetFPP
                    If Not _debug Then
                        Return False
                    Else
                        Return LineSplitter.GetCoordsFromLine(cmdArg, FixedProbeCoords)
                    End If

                Case "MOVETOTCP"        ' MoveTo ToolChangeCoords
                    If Not _debug Then
                        Return False
                    ElseIf ToolChangeCoords.IsSaved Then
                        Return SafeMoveTo(ToolChangeCoords)
                    End If

                Case "SAVECURRENTPOS"  ' SaveCurrentPos
                    If Not _debug Then
                        Return False
                    Else
                        SavedCoords.SaveCurrentMach()
                        Return True
                    End If

                Case "MOVETOSAVEDPOS"   ' MoveTo SavedCoords
                    If Not _debug Then
                        Return False
                    ElseIf SavedCoords.IsSaved Then
                        bRes = SafeMoveTo(SavedCoords)
                        ' SavedCoords is invalidated whatever the move returned, so repeating this
                        ' command needs a new SAVECURRENTPOS first.
                        SavedCoords.Invalidate()
                        Return bRes
                    End If

                Case "MOVETO"           ' MoveTo <coords>
                    If Not _debug Then
                        Return False
                    Else
                        ' A fresh AllAxes receives the parsed line; if parsing fails no move is
                        ' made and Nothing is returned.
                        Dim moveto As New AllAxes(Me)
                        If LineSplitter.GetCoordsFromLine(cmdArg, moveto) Then
                            Return SafeMoveTo(moveto)
                        End If
                    End If

                Case "CODE"
                    If Not _debug Then
                        Return False
                    End If
                    ' CodeSync receives the argument upper-cased and trimmed.
                    Return CodeSync(cmdArg)

                Case Else
                    Exit Select
            End Select

        Catch ex As Exception
            ' Errors are logged and fall through to Return Nothing.
            DebugTry(ex.Message)
            DebugTry(ex.StackTrace())
        End Try

        Return Nothing
    End Function

    ' thread for SafeMoveTo
    ' Mini-lag (10...19 ms) on UCCNC thread during move
    ''' <summary>
    ''' Runs SafeMoveTo on its own STA background thread while the caller polls every 10 ms with no
    ''' timeout. The result comes from SafeMoveToResult, not from the value SafeMoveTo returns.
    ''' </summary>
    Private Function CallSafeMoveTo(ByVal move As AllAxes) As Boolean
        Dim thrSafeMoveTo As New Thread(Sub() SafeMoveTo(move))
        ' Copies the caller's culture so number formatting inside the move thread matches the
        ' calling thread.
        thrSafeMoveTo.CurrentCulture = Thread.CurrentThread.CurrentCulture
        thrSafeMoveTo.SetApartmentState(ApartmentState.STA)
        thrSafeMoveTo.IsBackground = True
        DebugInfo("thrSafeMoveTo start")
        Thread.Sleep(50)
        thrSafeMoveTo.Start()
        ' Blocks the calling thread until the move thread ends, checking every 10 ms.
        While (thrSafeMoveTo.IsAlive)
            System.Threading.Thread.Sleep(10)
        End While
        DebugInfo("thrSafeMoveTo finished")
        Return SafeMoveToResult
    End Function

    Private Sub InfoButton()
        Dim btnc, ledc, fldc As Integer
        Try
            ' Counts are inclusive ranges: BtnBase 100 and LastBtn 149 give 50 buttons.
            btnc = LastBtn - BtnBase + 1
            ledc = LastLED - LEDBase + 1
            fldc = LastFld - FldBase + 1
            DebugInfoStat("Buttons: " & BtnBase.ToString & ".." & LastBtn.ToString & ", " & btnc.ToString)
            DebugInfoStat("LEDs: " & LEDBase.ToString & ".." & LastLED.ToString & ", " & ledc.ToString)
            DebugInfoStat("Fields: " & FldBase.ToString & ".." & LastFld.ToString & ", " & fldc.ToString)
            ' AndAlso short-circuits, so the reset and referencing checks run only after the user
            ' confirms, and M1020 runs only when all three hold.
            If Confirm("Move to emulation point?") AndAlso Not IsResetActive() AndAlso CheckAllReferenced() Then
                CodeSync("M1020", True)
            End If

        Catch ex As Exception
            DebugTry(ex.Message)
            DebugTry(ex.StackTrace())
        End Try
    End Sub

    ' get button info, thread version
    Private Sub GetButtonInfo(Buttonnumber As Integer)
        Try
            ' Each call starts a new STA thread, which WinForms dialogs need; this thread is not
            ' marked background.
            Dim thrButtonInfo As New Thread(Sub() GetButtonInfoThread(Buttonnumber))
            thrButtonInfo.CurrentCulture = Thread.CurrentThread.CurrentCulture
            thrButtonInfo.SetApartmentState(ApartmentState.STA)
            thrButtonInfo.Start()
        Catch ex As Exception
            DebugTry(ex.Message)
            DebugTry(ex.StackTrace())
        End Try
    End Sub

    Private Sub GetButtonInfoThread(Buttonnumber As Integer)
        Try
            ' Clears info mode, switches the Info button off and re-enables keys before the form
            ' is shown.
            InfoMode = False
            UC.Switchbutton(True, False, InfoBtn)   ' reset "Info" button
            KeysEnabled = True
            DebugInfo("Info on button: " & Buttonnumber.ToString)
            ' Inform is created on first use and reused for later buttons.
            If Inform Is Nothing Then
                Inform = New InfoForm(Me)
                DebugInfo("Probing (GetButtonInfo): Inform is Nothing")
            End If
            ' When the form is already open but minimized it is restored, so the new SetInfo text
            ' is visible.
            If InfoShown AndAlso Inform.WindowState = FormWindowState.Minimized Then Inform.WindowState = FormWindowState.Normal

            ' different infos per button
            Select Case Buttonnumber
                ' InfoBtn and StartProbeBtn append their own suffix to InfoFile; any other button
                ' opens InfoFile as it is.
                Case InfoBtn
                    Inform.SetInfo(InfoFile & "#192.168.1.1")

                Case StartProbeBtn
                    Inform.SetInfo(InfoFile & "#192.168.1.3")

                Case Else
                    Inform.SetInfo(InfoFile)
            End Select

            ' ShowDialog blocks this thread until the form closes; while InfoShown is True, later
            ' calls only update and restore the open form.
            If Not InfoShown Then
                InfoShown = True
                Inform.ShowDialog()
                InfoShown = False
            End If
        Catch ex As Exception
            DebugTry(ex.Message)
            DebugTry(ex.StackTrace())
        End Try
    End Sub

    ' show the information form, thread version
    Private Sub ShowInfo()
        Try
            Dim thrShowInfo As New Thread(Sub() ShowInfoThread())
            thrShowInfo.CurrentCulture = Thread.CurrentThread.CurrentCulture
            thrShowInfo.SetApartmentState(ApartmentState.STA)
            thrShowInfo.Start()
        Catch ex As Exception
            DebugTry(ex.Message)
            DebugTry(ex.StackTrace())
        End Try
    End Sub

    Private Sub ShowInfoThread()
        Try
            ' Returns at once if any info form is open; otherwise a new TopMost form is created on
            ' each call.
            If InfoShown Then Exit Sub
            Dim DocsForm As InfoForm
            DocsForm = New InfoForm(Me)
            DocsForm.SetInfo(InfoFile)
            InfoShown = True
            DocsForm.TopMost = True
            DocsForm.ShowDialog()
            InfoShown = False
        Catch ex As Exception
            DebugTry(ex.Message)
            DebugTry(ex.StackTrace())
        End Try
    End Sub

    ' check Messages plugin
    Private Function IsMessagesEnabled() As Boolean
        Dim bRes As Boolean = False

        ' Only a Boolean reply counts; any other reply, including Nothing, gives False.
        Dim OutParam As Object = UC.Informplugin("Messages.dll", Nothing)
        If TypeOf (OutParam) Is Boolean Then
            bRes = CBool(OutParam)
        End If
        Return bRes
    End Function

    ' use Messages.dll
    Private Function ShowDialog(msg As String, caption As String, buttons As System.Windows.Forms.MessageBoxButtons, style As String) As System.Windows.Forms.DialogResult
        ' An empty caption becomes "Probing".
        If caption = "" Then caption = "Probing"
        If IsMessagesEnabled() Then
            ' Text is sent as style, button set name, ":", caption, "|", message; style "" with
            ' OKCancel, caption "Probing" and message "Go?" gives "OKCancel:Probing|Go?". The
            ' reply is converted to DialogResult.
            Return UC.Informplugin("Messages.dll", style & buttons.ToString & ":" & caption & "|" & msg)
        Else
            ' The [nl] marker is turned into a line break only on this path; Messages.dll receives
            ' it unchanged.
            Return MessageBox.Show(UC.exec.mainform, msg.Replace("[nl]", Environment.NewLine), caption, buttons)
        End If
    End Function

    ' plugin version from assembly
    Private Function GetVer() As Double
        Dim ga As System.Version
        Dim sv As String
        Dim res As Double

        ga = Assembly.GetExecutingAssembly().GetName().Version
        sv = ga.Major.ToString & "." & ga.Minor.ToString("D2") & ga.Build.ToString("D2") & ga.Revision.ToString("D2")
        ' Invariant culture makes "." the decimal separator whatever the machine locale; a failed
        ' parse returns 0.0.
        If Double.TryParse(sv, NumberStyles.Float, CultureInfo.InvariantCulture, res) Then
            Return res
        End If
        Return 0.0
    End Function
    Private Function GetVerStr() As String
        ' F6 always prints six decimals, e.g. 1.020304 becomes "1.020304".
        Return GetVer.ToString("F6")
    End Function

    ''' <summary>
    ''' Pairs a tool number with the axis offsets kept for it.
    ''' </summary>
    Private Class MobileToolOffsetData
        Public Tool As Integer
        Public Offset As AllAxes
    End Class

    ''' <summary>
    ''' Holds a named list of button numbers with current and previous selection, a disabled flag
    ''' and an LED number.
    ''' </summary>
    Private Class cKeyGroup
        Public Name As String
        Public Selected As Integer
        Public OldSelected As Integer
        Public Disabled As Boolean
        Public DisableLED As Integer
        Public Buttons As List(Of Integer)
    End Class

    Friend Enum BlowModes
        ''' <summary>
        ''' Numbering starts at 1, so the members are 1 to 4 and 0 is not a defined mode.
        ''' </summary>
        NoBlow = 1
        BlowWithM7
        BlowWithM8
        BlowWithOutput
    End Enum

    Friend Enum BlowTypes
        ''' <summary>
        ''' ToolProbes is 1 and AllProbes 2; 0 is not a defined type.
        ''' </summary>
        ToolProbes = 1
        AllProbes
    End Enum

#Region "Declarations"

    ' GPL Location
#End Region

End Class
