' Stand-in for the host's plug-in API. The host is a whole CNC control program that can't be had
' here, so this plain stand-in keeps its screen (fields, LEDs, buttons, settings), a profile file,
' a tool table and a simulated 6-axis machine that runs the G-code the plug-in sends. It has only
' the members the plug-in calls; what it reports goes to standard output.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading

Namespace Plugininterface

    Namespace Datatypes
        Public Class Tooltablestruct
            Public Dia As Double
        End Class
    End Namespace

    Public Class Entry

        Public Class Pluginproperties
            Public author As String
            Public pluginname As String
            Public pluginversion As String
        End Class

        Public Class Functionproperties
            Public functioncode As Integer
            Public functionname As String
        End Class

        ''' <summary>A workpiece face: machine position P on Axis, plus Slope times Axis2's machine position.</summary>
        Public Class Surface
            Public Axis, Axis2 As Integer
            Public P, Slope As Double
        End Class

        Public exec As New UCCNC.Program
        ''' <summary>Plug-ins by file name, for Informplugin.</summary>
        Public ReadOnly Plugins As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Surfaces As New List(Of Surface)
        ''' <summary>What was reported, kept for tests.</summary>
        Public ReadOnly StatusMessages As New List(Of String), Code As New List(Of String)

        Private ReadOnly Gate As New Object
        Private ReadOnly Fields As New Dictionary(Of Integer, String)
        Private ReadOnly LEDs As New HashSet(Of Integer)
        Private ReadOnly Buttons As New HashSet(Of Integer)
        Private ReadOnly Checkboxes As New HashSet(Of Integer)
        Private ReadOnly Comboboxes As New Dictionary(Of Integer, String)
        Private ReadOnly Vars As New Dictionary(Of Integer, Double)
        Private ReadOnly Pins As New HashSet(Of String)
        Private ReadOnly Tools(96) As Datatypes.Tooltablestruct
        Private ReadOnly Profile As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly ProfilePath As String
        Private ReadOnly Mach(5) As Double
        Private Motion As String = "G0", Plane As String = "G17", DistMode As String = "G90", FeedMode As String = "G94"
        Private Fixture As Integer = 1, ShownLayer As Integer = -1
        Private Feed As Double
        Private Stopped, Moving, GUIDisabled, JogDisabled As Boolean

        Private Const WorkPosFields = 97, WorkOffsetFields = 133, G92Fields = 500, MachFields = 871
        Private Const ToolOffsetZField = 169, ToolOffsetXField = 2763, ModalsField = 877
        Private Const ProbingLED = 24, ResetLED = 25, ProbedOKLED = 244, SafeProbeModeLED = 243, ProbeRadiusLED = 262
        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        Public Sub New(ByVal profilefile As String)
            ProfilePath = profilefile
            For i = 0 To 96
                Tools(i) = New Datatypes.Tooltablestruct
            Next
            If File.Exists(profilefile) Then
                Dim section As String = ""
                For Each line In File.ReadAllLines(profilefile)
                    If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                        section = line.Substring(1, line.Length - 2)
                    ElseIf line.Contains("=") Then
                        Dim eq = line.IndexOf("=")
                        Keys(section)(line.Substring(0, eq)) = line.Substring(eq + 1)
                    End If
                Next
            End If
            ShowModals()
        End Sub

        Private Sub Report(ByVal text As String)
            Console.WriteLine(text)
        End Sub

        Private Shared Function Num(ByVal value As Double) As String
            Return value.ToString("R", Inv)
        End Function

#Region "Screen"
        Public Function Getfield(ByVal isAS3 As Boolean, ByVal field As Integer) As String
            SyncLock Gate
                Dim work = field - WorkPosFields
                If work >= 0 And work < 36 Then Return Num(Mach(work Mod 6) - OffsetOf(work \ 6 + 1, work Mod 6 + 1))
                If field >= MachFields And field < MachFields + 6 Then Return Num(Mach(field - MachFields))
                Dim text As String = Nothing
                Return If(Fields.TryGetValue(field, text), text, "")
            End SyncLock
        End Function

        Public Function Getfielddouble(ByVal isAS3 As Boolean, ByVal field As Integer) As Double
            Dim value As Double
            Double.TryParse(Getfield(isAS3, field), NumberStyles.Float, Inv, value)
            Return value
        End Function

        Public Function Getfieldint(ByVal isAS3 As Boolean, ByVal field As Integer) As Integer
            Return CInt(Getfielddouble(isAS3, field))
        End Function

        Public Sub Setfield(ByVal isAS3 As Boolean, ByVal value As Double, ByVal field As Integer)
            Setfieldtext(isAS3, Num(value), field)
        End Sub

        Public Sub Setfieldtext(ByVal isAS3 As Boolean, ByVal text As String, ByVal field As Integer)
            SyncLock Gate
                Fields(field) = text
            End SyncLock
        End Sub

        ''' <summary>A stored value is already in effect.</summary>
        Public Sub Validatefield(ByVal isAS3 As Boolean, ByVal field As Integer)
        End Sub

        Public Function GetLED(ByVal led As Integer) As Boolean
            SyncLock Gate
                Return LEDs.Contains(led)
            End SyncLock
        End Function

        Public Sub SetLED(ByVal state As Boolean, ByVal led As Integer)
            SetFlag(LEDs, led, state)
        End Sub

        Public Function Getbuttonstate(ByVal button As Integer) As Boolean
            SyncLock Gate
                Return Buttons.Contains(button)
            End SyncLock
        End Function

        Public Sub Switchbutton(ByVal isAS3 As Boolean, ByVal state As Boolean, ByVal button As Integer)
            SetFlag(Buttons, button, state)
        End Sub

        Private Sub SetFlag(Of T)(ByVal flags As HashSet(Of T), ByVal item As T, ByVal state As Boolean)
            SyncLock Gate
                If state Then flags.Add(item) Else flags.Remove(item)
            End SyncLock
        End Sub

        Public Sub Callbutton(ByVal button As Integer)
            Select Case button
                Case 130 : StopMachine()
                Case 545 : SetLED(True, SafeProbeModeLED)
                Case 546 : SetLED(False, SafeProbeModeLED)
                Case Else : Report("button " & button)
            End Select
        End Sub

        Public Function Getcheckboxstate(ByVal isAS3 As Boolean, ByVal box As Integer) As Boolean
            SyncLock Gate
                Return Checkboxes.Contains(box)
            End SyncLock
        End Function

        Public Sub SetCheckbox(ByVal box As Integer, ByVal state As Boolean)
            SetFlag(Checkboxes, box, state)
        End Sub

        Public Function Getcomboboxselection(ByVal isAS3 As Boolean, ByVal box As Integer) As String
            SyncLock Gate
                Dim text As String = Nothing
                Return If(Comboboxes.TryGetValue(box, text), text, "")
            End SyncLock
        End Function

        Public Sub SetCombobox(ByVal box As Integer, ByVal text As String)
            SyncLock Gate
                Comboboxes(box) = text
            End SyncLock
        End Sub

        Public Sub AddStatusmessage(ByVal message As String)
            SyncLock StatusMessages
                StatusMessages.Add(message)
            End SyncLock
            Report("status: " & message)
        End Sub

        Public Function Isresetactive(ByVal show As Boolean) As Boolean
            Dim active = GetLED(ResetLED)
            If active And show Then AddStatusmessage("Reset is active!")
            Return active
        End Function

        Public Function Isfillshown() As Boolean
            Return False
        End Function

        Public Sub DisableGUI(ByVal disable As Boolean)
            GUIDisabled = disable
        End Sub

        Public Function IsGUIdisabled() As Boolean
            Return GUIDisabled
        End Function

        Public Sub Disablejog(ByVal disable As Boolean)
            JogDisabled = disable
        End Sub

        Public Sub Disableproberadius(ByVal disable As Boolean)
            SetLED(disable, ProbeRadiusLED)
        End Sub

        ''' <summary>Reports the layer when it changes.</summary>
        Public Sub selectlayer(ByVal isAS3 As Boolean, ByVal layer As Integer)
            If layer <> Interlocked.Exchange(ShownLayer, layer) Then Report("layer " & layer)
        End Sub

        ''' <summary>
        ''' Gives an empty list on every call, where the host would return its button functions with
        ''' their codes and names.
        ''' </summary>
        Public Function Getbuttonsdescriptions() As List(Of Functionproperties)
            Return New List(Of Functionproperties)
        End Function

        Public Function Gettooltabledata() As Datatypes.Tooltablestruct()
            Return Tools
        End Function

        Public Function Informplugin(ByVal dllname As String, ByVal message As Object) As Object
            Dim plugin As Object = Nothing
            If Not Plugins.TryGetValue(dllname, plugin) Then Return Nothing
            Return plugin.Informplugin_event(message)
        End Function
#End Region

#Region "Profile"
        Private Function Keys(ByVal section As String) As Dictionary(Of String, String)
            If Not Profile.ContainsKey(section) Then Profile(section) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Return Profile(section)
        End Function

        Public Function Readkey(ByVal section As String, ByVal key As String, ByVal defaultvalue As String) As String
            SyncLock Gate
                Dim value As String = Nothing
                Return If(Keys(section).TryGetValue(key, value), value, defaultvalue)
            End SyncLock
        End Function

        Public Sub Writekey(ByVal section As String, ByVal key As String, ByVal value As String)
            SyncLock Gate
                Keys(section)(key) = value
                Dim text As New Text.StringBuilder
                For Each s In Profile
                    text.AppendLine("[" & s.Key & "]")
                    For Each k In s.Value
                        text.AppendLine(k.Key & "=" & k.Value)
                    Next
                Next
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(ProfilePath)))
                File.WriteAllText(ProfilePath, text.ToString())
            End SyncLock
        End Sub
#End Region

#Region "Machine"
        Public Function Getvar(ByVal var As Integer) As Double
            SyncLock Gate
                Dim value As Double
                Vars.TryGetValue(var, value)
                Return value
            End SyncLock
        End Function

        Public Sub Setvar(ByVal value As Double, ByVal var As Integer)
            SyncLock Gate
                Vars(var) = value
            End SyncLock
        End Sub

        ''' <summary>
        ''' Always reports zero for all three values, whatever coordinate rotation the host would
        ''' have in effect.
        ''' </summary>
        Public Sub GetRotate(ByRef a As Double, ByRef b As Double, ByRef c As Double)
            a = 0 : b = 0 : c = 0
        End Sub

        Public Function getcurrentfeedrate() As Double
            Return Feed
        End Function

        Public Function IsMoving() As Boolean
            Return Moving
        End Function

        Public Function Ismacrostopped() As Boolean
            Return Stopped
        End Function

        ''' <summary>What the host's Stop button does: running code stops.</summary>
        Public Sub StopMachine()
            Stopped = True
            Report("stop")
        End Sub

        ''' <summary>Makes G(53 + fixture) the active fixture.</summary>
        Public Sub SetFixture(ByVal fixturenumber As Integer)
            SyncLock Gate
                Fixture = fixturenumber
                ShowModals()
            End SyncLock
        End Sub

        Public Function IsValidPortPin(ByVal port As Integer, ByVal pin As Integer, ByVal isoutput As Boolean) As Boolean
            Return port >= 1 And pin >= 1
        End Function

        Public Sub Setoutpin(ByVal port As Integer, ByVal pin As Integer)
            SetFlag(Pins, port & "." & pin, True)
            Report("pin " & port & "." & pin & " on")
        End Sub

        Public Sub Clroutpin(ByVal port As Integer, ByVal pin As Integer)
            SetFlag(Pins, port & "." & pin, False)
            Report("pin " & port & "." & pin & " off")
        End Sub

        Public Function Getoutpin(ByVal port As Integer, ByVal pin As Integer) As Boolean
            SyncLock Gate
                Return Pins.Contains(port & "." & pin)
            End SyncLock
        End Function

        Public Sub Codesync(ByVal line As String)
            Codelist(New List(Of String) From {line})
        End Sub

        ''' <summary>Runs the lines in order; a stop ends the list.</summary>
        Public Sub Codelist(ByVal lines As List(Of String))
            Stopped = False
            For Each line In lines
                If Stopped Then Exit For
                SyncLock Code
                    Code.Add(line)
                End SyncLock
                Report("gcode: " & line)
                RunLine(line.ToUpperInvariant())
            Next
        End Sub

        ''' <summary>Work offset, G92 and tool offset of an axis (1..6) in a fixture (1..6).</summary>
        Private Function OffsetOf(ByVal fixturenumber As Integer, ByVal axis As Integer) As Double
            Dim offset = FieldValue(WorkOffsetFields + 6 * (fixturenumber - 1) + axis - 1) + FieldValue(G92Fields + axis - 1)
            If axis = 3 Then offset += FieldValue(ToolOffsetZField)
            If axis = 1 Then offset += FieldValue(ToolOffsetXField)
            Return offset
        End Function

        Private Function FieldValue(ByVal field As Integer) As Double
            Dim value As Double
            If Fields.ContainsKey(field) Then Double.TryParse(Fields(field), NumberStyles.Float, Inv, value)
            Return value
        End Function

        Private Sub ShowModals()
            Fields(ModalsField) = String.Join("|", Motion, Plane, "G40", "G49", "G50", "G5" & (3 + Fixture), "G64", "G69", DistMode, FeedMode)
        End Sub

        Private Sub RunLine(ByVal line As String)
            Dim g As New List(Of Integer), axes As New Dictionary(Of Integer, Double), p As Double = 0
            For Each word As Match In Regex.Matches(line, "([A-Z])\s*([-+]?[0-9]*\.?[0-9]+)")
                Dim value = Double.Parse(word.Groups(2).Value, Inv)
                Select Case word.Groups(1).Value
                    Case "G" : g.Add(CInt(value * 10))
                    Case "F" : Feed = value
                    Case "P" : p = value
                    Case "L"
                    Case "X", "Y", "Z", "A", "B", "C" : axes("XYZABC".IndexOf(word.Groups(1).Value) + 1) = value
                    Case Else : Return
                End Select
            Next
            Dim machine = g.Contains(530)
            SyncLock Gate
                For Each gcode In g
                    Select Case gcode
                        Case 0, 10 : Motion = "G" & gcode \ 10
                        Case 170, 180, 190 : Plane = "G" & gcode \ 10
                        Case 540, 550, 560, 570, 580, 590 : Fixture = gcode \ 10 - 53
                        Case 900 : DistMode = "G90"
                        Case 930, 940 : FeedMode = "G" & gcode \ 10
                        Case 40, 100, 310, 530
                        Case Else : Return
                    End Select
                Next
                ShowModals()
            End SyncLock
            If g.Contains(100) Then
                For Each a In axes
                    Setfield(True, a.Value, WorkOffsetFields + 6 * (CInt(p) - 1) + a.Key - 1)
                Next
            ElseIf g.Contains(40) Then
                Dim until = Date.Now.AddSeconds(p)
                Do While Date.Now < until And Not Stopped
                    Thread.Sleep(10)
                Loop
            ElseIf g.Contains(310) And axes.Count = 1 Then
                Probe(axes.Keys(0), axes.Values(0))
            Else
                SyncLock Gate
                    For Each a In axes
                        Mach(a.Key - 1) = a.Value + If(machine, 0, OffsetOf(Fixture, a.Key))
                    Next
                End SyncLock
            End If
        End Sub

        ''' <summary>G31: moves toward the target and stops at the first surface it crosses.</summary>
        Private Sub Probe(ByVal axis As Integer, ByVal target As Double)
            SetLED(True, ProbingLED)
            Moving = True
            Thread.Sleep(100)
            SyncLock Gate
                Dim start = Mach(axis - 1), stopat = target + OffsetOf(Fixture, axis), touched = False
                For Each s In Surfaces
                    Dim face = s.P + If(s.Axis2 > 0, s.Slope * Mach(s.Axis2 - 1), 0)
                    If s.Axis = axis AndAlso (face - start) * (stopat - start) > 0 AndAlso Math.Abs(face - start) <= Math.Abs(stopat - start) Then
                        stopat = face : touched = True
                    End If
                Next
                If Not Stopped Then Mach(axis - 1) = stopat
                For i = 1 To 6
                    Vars(5060 + i) = Mach(i - 1) - OffsetOf(Fixture, i)
                Next
                Vars(5060) = If(touched And Not Stopped, 0, 1)
                If touched And Not Stopped Then LEDs.Add(ProbedOKLED) Else LEDs.Remove(ProbedOKLED)
            End SyncLock
            Moving = False
            SetLED(False, ProbingLED)
        End Sub
#End Region

    End Class

End Namespace
