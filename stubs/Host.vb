' Stand-in for the host program: a short console program that does the host's part for the
' plug-ins in its Plugins folder and no more. It sets the stand-in machine up from machine.txt,
' loads each plug-in, calls its events, runs its loop, and takes the user's actions as typed
' commands, one a line, until "quit" or the end of input.
Imports System.IO
Imports System.Reflection
Imports System.Threading

Namespace UCCNC
    Public Class Program
        ''' <summary>The host's main window; Nothing in this console host.</summary>
        Public mainform As Form

        Private Shared UC As Plugininterface.Entry
        Private Shared ReadOnly Loaded As New List(Of Object)

        Shared Sub Main(ByVal args As String())
            Dim folder = AppDomain.CurrentDomain.BaseDirectory
            UC = New Plugininterface.Entry(If(args.Length > 0, args(0), Path.Combine(folder, "Profiles", "Default.pro")))
            Dim setup = Path.Combine(folder, "machine.txt")
            If File.Exists(setup) Then
                For Each line In File.ReadAllLines(setup)
                    Run(line)
                Next
            End If
            For Each dll In Directory.GetFiles(Path.Combine(folder, "Plugins"), "*.dll")
                For Each type In Assembly.LoadFrom(dll).GetTypes()
                    If type.Name = "UCCNCplugin" Then
                        Dim plugin As Object = Activator.CreateInstance(type)
                        Dim properties = plugin.Getproperties_event(New Plugininterface.Entry.Pluginproperties)
                        Console.WriteLine("plugin " & properties.pluginname & " " & properties.pluginversion)
                        plugin.Init_event(UC)
                        plugin.Startup_event()
                        plugin.Showup_event()
                        UC.Plugins(Path.GetFileName(dll)) = plugin
                        Loaded.Add(plugin)
                    End If
                Next
            Next
            Dim running = True
            Dim loopThread As New Thread(Sub()
                                             Do While running
                                                 For Each plugin In Loaded
                                                     plugin.Loop_event()
                                                 Next
                                                 Thread.Sleep(25)
                                             Loop
                                         End Sub)
            loopThread.IsBackground = True
            loopThread.Start()
            Dim command = Console.ReadLine()
            Do While command IsNot Nothing AndAlso command.Trim() <> "quit"
                Run(command)
                command = Console.ReadLine()
            Loop
            running = False
            loopThread.Join()
            For Each plugin In Loaded
                plugin.Shutdown_event()
            Next
        End Sub

        Private Shared Sub Run(ByVal command As String)
            Dim words = command.Trim().Split(New Char() {" "c}, 3, StringSplitOptions.RemoveEmptyEntries)
            If words.Length = 0 OrElse words(0).StartsWith("#") Then Return
            Dim n As Integer = 0
            If words.Length > 1 Then Integer.TryParse(words(1), n)
            Dim rest As String = If(words.Length > 2, words(2), Nothing)
            Dim isOn = rest = "on"
            Try
                Select Case words(0)
                    Case "press"
                        Dim hostbutton = n = 167 Or n = 168
                        If hostbutton Then UC.Switchbutton(True, True, n)
                        ' A press runs on a thread of its own and may block; the next command waits for it a little.
                        Dim presses = Loaded.Select(Function(p) New Thread(Sub() p.Buttonpress_event(n, True))).ToList()
                        presses.ForEach(Sub(t) t.Start())
                        If hostbutton Then Thread.Sleep(100) : UC.Switchbutton(True, False, n)
                        presses.ForEach(Sub(t) t.Join(500))
                    Case "type"
                        UC.Setfieldtext(True, If(rest, ""), n)
                        ForAll(Sub(p) p.Textfieldtexttyped_event(n, True, If(rest, "")))
                    Case "click"
                        ForAll(Sub(p) p.Textfieldclick_event(n, True))
                    Case "field"
                        If rest Is Nothing Then Console.WriteLine("field " & n & " = " & UC.Getfield(True, n)) Else UC.Setfieldtext(True, rest, n)
                    Case "led"
                        If rest Is Nothing Then Console.WriteLine("led " & n & " " & OnOff(UC.GetLED(n))) Else UC.SetLED(isOn, n)
                    Case "var"
                        If rest Is Nothing Then Console.WriteLine("var " & n & " = " & UC.Getvar(n)) Else UC.Setvar(Val(rest), n)
                    Case "button"
                        Console.WriteLine("button " & n & " " & OnOff(UC.Getbuttonstate(n)))
                    Case "check"
                        UC.SetCheckbox(n, isOn)
                    Case "combo"
                        UC.SetCombobox(n, If(rest, ""))
                    Case "key"
                        Dim key = rest.Split(New Char() {" "c}, 2)
                        If key.Length > 1 Then UC.Writekey(words(1), key(0), key(1)) Else Console.WriteLine(words(1) & "/" & rest & " = " & UC.Readkey(words(1), rest, ""))
                    Case "msg"
                        Dim message = command.Trim().Substring(3).Trim()
                        For Each plugin In Loaded
                            Dim answer As Object = plugin.Informplugin_event(message)
                            If TypeOf answer Is IEnumerable AndAlso Not TypeOf answer Is String Then
                                For Each item In CType(answer, IEnumerable)
                                    Console.WriteLine("  " & If(item Is Nothing, "Nothing", item.ToString()))
                                Next
                            Else
                                Console.WriteLine("answer: " & If(answer Is Nothing, "Nothing", answer.ToString()))
                            End If
                        Next
                    Case "fixture"
                        UC.SetFixture(n - 53)
                        ForAll(Sub(p) p.Fixturechanged_event(n))
                    Case "reset"
                        isOn = words(1) = "on"
                        UC.SetLED(isOn, 25)
                        ForAll(Sub(p) p.Resetchanged_event(isOn))
                    Case "stop"
                        UC.StopMachine()
                        ForAll(Sub(p) p.Stoppressed_event())
                    Case "surface"
                        Dim surface As New Plugininterface.Entry.Surface With {.Axis = "XYZABC".IndexOf(words(1)) + 1}
                        Dim values = (rest & " ").Split(" "c)
                        surface.P = Val(values(0))
                        If values.Length > 2 AndAlso values(1) <> "" Then surface.Axis2 = "XYZABC".IndexOf(values(1)) + 1 : surface.Slope = Val(values(2))
                        UC.Surfaces.Add(surface)
                    Case "tool"
                        UC.Gettooltabledata()(n).Dia = Val(rest)
                    Case "waitled"
                        Dim until = Date.Now.AddSeconds(30)
                        Do Until UC.GetLED(n) = isOn Or Date.Now > until
                            Thread.Sleep(10)
                        Loop
                        Console.WriteLine("led " & n & " " & OnOff(UC.GetLED(n)))
                    Case "sleep"
                        Thread.Sleep(n)
                    Case Else
                        Console.WriteLine("unknown command: " & words(0))
                End Select
            Catch ex As Exception
                Console.WriteLine("error: " & ex.Message)
            End Try
        End Sub

        Private Shared Sub ForAll(ByVal handler As Action(Of Object))
            For Each plugin In Loaded
                handler(plugin)
            Next
        End Sub

        Private Shared Function OnOff(ByVal state As Boolean) As String
            Return If(state, "on", "off")
        End Function
    End Class
End Namespace
