Imports System.Math
''' <summary>
''' Decodes the controller's active modal string into its G-code groups.
''' </summary>
Friend Class Modals
    Const AS3 = True
    Private UCP As UCCNCplugin
    Private UC As Plugininterface.Entry
    Public Sub New(pluginmain As UCCNCplugin)
        UCP = pluginmain
        UC = UCP.UC
        ' Parses once at construction. Parse must be called again to pick up later modal changes.
        Parse()
    End Sub
    ' Set active modals from field 877
    Public Sub Parse()
        ActiveModal = UC.Getfield(AS3, UCCNCplugin._ActiveModalsField)
        ParseInternal()
    End Sub
    ' Set active modals from modal string
    Public Sub Parse(modalstring As String)
        ' Expects the same format as field 877: tokens separated by "|", the first being the
        ' motion mode.
        ActiveModal = modalstring
        ParseInternal()
    End Sub
    Dim ActiveModal As String = ""
    Dim _Motion As String = ""
    Dim _Plane As String = ""
    Dim _CRComp As String = ""
    Dim _TLOffset As String = ""
    Dim _Scale As String = ""
    Dim _Fixture As String = ""
    Dim _PathCtrl As String = ""
    Dim _Rotate As String = ""
    Dim _DistMode As String = ""
    Dim _FeedMode As String = ""
    Dim _RetMode As String = ""
    Dim _XMode As String = ""
    Dim _SpindleMode As String = ""
    Dim _TLOToolNum As Integer = 0
    ' G0 G1 G2 G3 G38.2 G38.3 G38.4 G38.5 G80 G81 G82 G73 G76 G83 G85 G86 G88 G89
    Public ReadOnly Property MotionMode As String
        Get
            Return _Motion
        End Get
    End Property
    ' 0=G17 1=G18 2=G19
    Public ReadOnly Property Plane As Integer
        Get
            ' Returns -1 when the last parse found no plane token.
            If _Plane = "G17" Then
                Return 0
            ElseIf _Plane = "G18" Then
                Return 1
            ElseIf _Plane = "G19" Then
                Return 2
            Else
                Return -1
            End If
        End Get
    End Property
    Public ReadOnly Property PlaneStr As String
        Get
            Return _Plane
        End Get
    End Property
    '  0=G40 1=G41 2=G42
    Public ReadOnly Property CRComp As Integer
        Get
            If _CRComp = "G40" Then
                Return 0
            ElseIf _CRComp = "G41" Then
                Return 1
            ElseIf _CRComp = "G42" Then
                Return 2
            Else
                Return -1
            End If
        End Get
    End Property
    ' 0=G49 1=G43 2=G44
    Public ReadOnly Property TLOffset As Integer
        Get
            If _TLOffset = "G49" Then
                Return 0
            ElseIf _TLOffset = "G43" Then
                Return 1
            ElseIf _TLOffset = "G44" Then
                Return 2
            Else
                Return -1
            End If
        End Get
    End Property
    ' With G43/44 indicates tool #
    Public ReadOnly Property TLOToolNum As Integer
        Get
            Return _TLOToolNum
        End Get
    End Property
    ' 0=G50 1=G51
    Public ReadOnly Property Scale As Integer
        Get
            If _Scale = "G50" Then
                Return 0
            ElseIf _Scale = "G51" Then
                Return 1
            Else
                Return -1
            End If
        End Get
    End Property
    ' 1=G54 2=G55 3=G56 4=G57 5=G58 6=G59
    Public ReadOnly Property Fixture As Integer
        Get
            ' Numbering starts at 1 for G54. Returns -1 when no fixture token was found.
            If _Fixture = "G54" Then
                Return 1
            ElseIf _Fixture = "G55" Then
                Return 2
            ElseIf _Fixture = "G56" Then
                Return 3
            ElseIf _Fixture = "G57" Then
                Return 4
            ElseIf _Fixture = "G58" Then
                Return 5
            ElseIf _Fixture = "G59" Then
                Return 6
            Else
                Return -1
            End If
        End Get
    End Property
    ' G61 G61.1 G64
    Public ReadOnly Property PathCtrl As String
        Get
            Return _PathCtrl
        End Get
    End Property
    ' 0=G69 1=G68
    Public ReadOnly Property Rotate As Integer
        Get
            If _Rotate = "G69" Then
                Return 0
            ElseIf _Rotate = "G68" Then
                Return 1
            Else
                Return -1
            End If
        End Get
    End Property
    ' G90 G91
    Public ReadOnly Property DistMode As String
        Get
            Return _DistMode
        End Get
    End Property
    ' 0=G94 1=G93
    Public ReadOnly Property FeedMode As Integer
        Get
            ' G95 is accepted by the parser but maps to -1 here. FeedModeStr still returns it.
            If _FeedMode = "G94" Then
                Return 0
            ElseIf _FeedMode = "G93" Then
                Return 1
            Else
                Return -1
            End If
        End Get
    End Property
    Public ReadOnly Property FeedModeStr As String
        Get
            Return _FeedMode
        End Get
    End Property
    ' G98 G99
    Public ReadOnly Property RetMode As String
        Get
            Return _RetMode
        End Get
    End Property
    ' G7 G8
    Public ReadOnly Property XMode As String
        Get
            Return _XMode
        End Get
    End Property
    ' G96 G97
    Public ReadOnly Property SpindleMode As String
        Get
            Return _SpindleMode
        End Get
    End Property
    ' Parse saved
    Private Sub ParseInternal()
        Dim code As String
        ' An empty string gives a single empty token, so no group is set and MotionMode is "".
        Dim v() As String = ActiveModal.Split("|"c)
        ' Index 0 is never filled, because the loops start at 1.
        Dim arglist(UBound(v)) As String
        Dim pos, i, j As Integer
        Dim a, b, c As Double
        ' Clear modals
        _Motion = ""
        _Plane = ""
        _CRComp = ""
        _TLOffset = ""
        _Scale = ""
        _Fixture = ""
        _PathCtrl = ""
        _Rotate = ""
        _DistMode = ""
        _FeedMode = ""
        _RetMode = ""
        _XMode = ""
        _SpindleMode = ""
        _TLOToolNum = 0
        ' Separate args
        For i = 1 To UBound(v)
            pos = 0
            ' The scan starts after the leading letter. The first character that is neither a
            ' digit nor a decimal point marks where the arguments begin, e.g. "G43H5" splits into
            ' "G43" and "H5", and "G61.1" stays whole.
            For j = 2 To v(i).Length
                If Not IsNumeric(Mid(v(i), j, 1)) AndAlso Mid(v(i), j, 1) <> "." Then
                    pos = j
                    Exit For
                End If
            Next
            ' A token made only of the letter, digits and decimal points has no arguments.
            If pos = 0 Then
                arglist(i) = ""
            Else
                arglist(i) = Mid(v(i), pos)
                v(i) = Left(v(i), pos - 1)
            End If
        Next
        ' Separate modals
        _Motion = v(0)
        For i = 1 To UBound(v)
            ' Upper-cased so lowercase codes still match the cases below.
            code = v(i).ToUpper
            Select Case code
                Case "G17", "G18", "G19"
                    ' G17 G18 G19. Setting:
                    _Plane = code
                Case "G40", "G41", "G42"
                    ' G40 G41 G42. Setting:
                    _CRComp = code
                Case "G49", "G43", "G44"
                    ' G49 G43 G44. Setting:
                    _TLOffset = code
                    If _TLOffset = "G49" Then
                        _TLOToolNum = 0
                    Else
                        ' Drops the argument letter, so "H5" gives tool 5. If parsing fails,
                        ' TryParse sets the tool number to 0.
                        Integer.TryParse(Mid(arglist(i), 2), _TLOToolNum)
                    End If
                Case "G50", "G51"
                    ' G50 G51. Setting:
                    _Scale = code
                Case "G54", "G55", "G56", "G57", "G58", "G59"
                    ' G54 G55 G56 G57 G58 G59. Setting:
                    _Fixture = code
                Case "G61", "G61.1", "G64"
                    ' G61 G61.1 G64. Setting:
                    _PathCtrl = code
                Case "G68", "G69"
                    ' G68 G69. Setting:
                    _Rotate = code
                    If _Rotate = "G68" Then ' Get rotation args
                        ' The rotation values come from the controller, not from the token text.
                        UC.GetRotate(a, b, c)
                        arglist(i) = "A" & a.ToString("F6") & "B" & b.ToString("F6") & "R" & c.ToString("F6")
                    End If
                Case "G90", "G91"
                    ' G90 G91. Setting:
                    _DistMode = code
                Case "G93", "G94", "G95"
                    ' G93 G94 G95. Setting:
                    _FeedMode = code
                Case "G98", "G99"
                    ' G98 G99. Setting:
                    _RetMode = code
                Case "G7", "G8"
                    ' G7 G8. Setting:
                    _XMode = code
                Case "G96", "G97"
                    ' G96 G97. Setting:
                    _SpindleMode = code
                Case Else
                    ' Unknown codes are only logged. If a group appears twice, the later token
                    ' wins.
                    UCP.DebugInfo("Invalid modal: " & code)
            End Select
        Next
    End Sub
End Class
