Imports System.IO
Imports System.Threading
Imports Plugininterface

''' <summary>
''' The plug-in as its host starts it: a UCCNCplugin given Init_event on the stand-in, set up as a
''' homed 3-axis mill with reset off. Screen numbers: shared/screen-ids.md.
''' </summary>
Public Class Rig
    Public ReadOnly UC As Entry
    Public ReadOnly Plugin As UCCNCplugin
    Public ReadOnly Profile As String
    Public ReadOnly Messages As New MessagesPlugin

    Public Sub New(Optional ByVal profilefile As String = Nothing, Optional ByVal version As String = "1.2116", Optional ByVal withMessages As Boolean = False, Optional ByVal setup As Action(Of Entry) = Nothing)
        Profile = If(profilefile, Path.Combine(Path.GetTempPath(), "probing-" & Guid.NewGuid().ToString("N") & ".pro"))
        UC = New Entry(Profile)
        UC.Setfieldtext(True, "Software version: " & version, 902)
        UC.Setfield(True, 4, 195)
        For axis = 0 To 2
            UC.SetCheckbox(1 + 9 * axis, True)
            UC.Setfield(True, 400, 8 + 15 * axis)
            UC.SetCombobox(4 + axis, "ZXY".Substring(axis, 1))
            UC.SetLED(True, 56 + axis)
        Next
        If withMessages Then UC.Plugins("Messages.dll") = Messages
        If setup IsNot Nothing Then setup(UC)
        Plugin = New UCCNCplugin
        Plugin.Init_event(UC)
        Plugin.Loop_event()
    End Sub

    ''' <summary>Presses a button as the host does, on a thread of its own, and waits for it a little.</summary>
    Public Function Press(ByVal button As Integer, Optional ByVal wait As Integer = 10000) As Thread
        Dim t As New Thread(Sub() Plugin.Buttonpress_event(button, True))
        t.Start()
        t.Join(wait)
        Return t
    End Function

    ''' <summary>Types into a field; the host's loop then runs once, as it would within 25 ms.</summary>
    Public Sub Type(ByVal field As Integer, ByVal text As String)
        UC.Setfieldtext(True, text, field)
        Plugin.Textfieldtexttyped_event(field, True, text)
        Plugin.Loop_event()
    End Sub

    Public Function Field(ByVal number As Integer) As String
        Return UC.Getfield(True, number)
    End Function

    Public Function Msg(ByVal text As String) As Object
        Return Plugin.Informplugin_event(text)
    End Function

    Public Sub Surface(ByVal axis As Integer, ByVal p As Double, Optional ByVal axis2 As Integer = 0, Optional ByVal slope As Double = 0)
        UC.Surfaces.Add(New Entry.Surface With {.Axis = axis, .P = p, .Axis2 = axis2, .Slope = slope})
    End Sub

    ''' <summary>Chooses a mode and Axis1, and types the distances and feeds.</summary>
    Public Sub Mode(ByVal mode As Integer, ByVal axis1 As Integer, ByVal p1 As Double, Optional ByVal axis2 As Integer = 0, Optional ByVal p2 As Double = 0, Optional ByVal axisC As Integer = 0, Optional ByVal c As Double = 0)
        Press(800 + mode)
        If axis1 > 0 Then Press(821 + axis1)
        If axis2 > 0 Then Press(827 + axis2)
        If axisC > 0 Then Press(833 + axisC)
        Type(2701, p1.ToString())
        Type(2702, p2.ToString())
        Type(2703, c.ToString())
        Type(2706, "1")
        Type(2709, "500")
        Type(2710, "50")
    End Sub

    ''' <summary>Presses Start probing and waits until the probe thread has ended.</summary>
    Public Sub Probe()
        UC.Setfieldtext(True, "-", 2700)
        Press(821)
        WaitFor(Function() Field(2700) <> "-" And Not UC.GetLED(310))
    End Sub

    ''' <summary>Answers a pause on the status line with Start probing.</summary>
    Public Sub Confirm()
        WaitFor(Function() UC.GetLED(301))
        Thread.Sleep(50)
        Press(821)
    End Sub

    Public Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim until = Date.Now.AddSeconds(20)
        Do Until condition()
            If Date.Now > until Then Throw New TimeoutException()
            Thread.Sleep(5)
        Loop
    End Sub

    ''' <summary>The status messages so far, joined by "|".</summary>
    Public Function Status() As String
        SyncLock UC.StatusMessages
            Return String.Join("|", UC.StatusMessages)
        End SyncLock
    End Function

    ''' <summary>The G-code lines run so far, joined by "|".</summary>
    Public Function Code() As String
        SyncLock UC.Code
            Return String.Join("|", UC.Code)
        End SyncLock
    End Function
End Class

''' <summary>The "Messages.dll" plug-in a test registers, as the host hands Informplugin on: it answers dialogs.</summary>
Public Class MessagesPlugin
    Public Answer As DialogResult = DialogResult.Yes
    Public ReadOnly Asked As New List(Of String)

    Public Function Informplugin_event(ByVal message As Object) As Object
        If message Is Nothing Then Return True
        Asked.Add(CStr(message))
        Return Answer
    End Function
End Class
