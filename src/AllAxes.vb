''' <summary>
''' Holds one six-axis position (X, Y, Z, A, B, C) with a move flag for each axis, a plane number
''' and a saved flag, and shows the saved flag on a plugin LED. A position is filled from the
''' plugin's machine or work coordinates, from six explicit values, or one axis at a time through
''' SetAxis. Filling all six at once marks the position saved. Public indexers take axis numbers 1
''' to 6, while the arrays are 0-based. EqualsTo compares two positions within per-axis tolerances
''' taken from a third instance, and logs why a comparison failed.
''' </summary>
Class AllAxes
    Private UCP As UCCNCplugin
    Private _coords(5) As Double     '// ' 0 based '
    Private _move(5) As Boolean      '// ' 0 based '
    ''' <summary>
    ''' -1 means no plane has been assigned. EqualsTo only requires the two planes to match, so two
    ''' positions that both have no plane still agree on plane.
    ''' </summary>
    Private _plane As Integer = -1
    Private _saved As Boolean = False
    ''' <summary>
    ''' Number of the LED to drive. Zero or below turns LED updates off, so with the default of -1
    ''' ShowLED does nothing until LED is set.
    ''' </summary>
    Private _led As Integer = -1

    ''' <summary>
    ''' Coordinates start at zero; Invalidate then marks the position unsaved and sets every axis to
    ''' move.
    ''' </summary>
    Public Sub New(pluginmain As UCCNCplugin)
        UCP = pluginmain
        Invalidate() '// ' initialize '
    End Sub

#Region "Members"
    Public ReadOnly Property X As Double
        Get
            X = _coords(0)
        End Get
    End Property

    Public ReadOnly Property Y As Double
        Get
            Y = _coords(1)
        End Get
    End Property

    Public ReadOnly Property Z As Double
        Get
            Z = _coords(2)
        End Get
    End Property

    Public ReadOnly Property A As Double
        Get
            A = _coords(3)
        End Get
    End Property

    Public ReadOnly Property B As Double
        Get
            B = _coords(4)
        End Get
    End Property

    Public ReadOnly Property C As Double
        Get
            C = _coords(5)
        End Get
    End Property

    Public Property Plane As Integer
        Get
            Plane = _plane
        End Get
        Set(ByVal value As Integer)
            _plane = value
        End Set
    End Property

    Public Property IsSaved As Boolean
        Get
            IsSaved = _saved
        End Get
        Set(ByVal value As Boolean)
            _saved = value
            ShowLED()
        End Set
    End Property

    Public Property LED As Integer
        Get
            LED = _led
        End Get
        Set(ByVal value As Integer)
            _led = value
            ShowLED()
        End Set
    End Property

    ''' <summary>
    ''' A ptr outside 1 to 6 indexes past the array and raises IndexOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property Axis(ByVal ptr As Integer) As Double 'ptr=1...6 = XYZABC'
        Get
            Axis = _coords(ptr - 1)
        End Get
    End Property

    Public Property Move(ByVal ptr As Integer) As Boolean 'ptr=1...6 = XYZABC'
        Get
            Move = _move(ptr - 1)
        End Get
        Set(ByVal value As Boolean)
            ' Acts only when the flag really changes. Enabling an axis leaves its stored value
            ' incomplete, so the position becomes unsaved. Disabling an axis sets its coordinate
            ' to zero.
            If _move(ptr - 1) <> value Then
                _move(ptr - 1) = value
                If value Then
                    _saved = False
                Else
                    _coords(ptr - 1) = 0
                End If
                ShowLED()
            End If
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Copies machine coordinates for plugin axes 1 to 6 into X to C, marks the position saved and
    ''' updates the LED.
    ''' </summary>
    Public Sub SaveCurrentMach()
        _coords(0) = UCP.GetMachCoord(1)
        _coords(1) = UCP.GetMachCoord(2)
        _coords(2) = UCP.GetMachCoord(3)
        _coords(3) = UCP.GetMachCoord(4)
        _coords(4) = UCP.GetMachCoord(5)
        _coords(5) = UCP.GetMachCoord(6)
        _saved = True
        ShowLED()
    End Sub

    ''' <summary>
    ''' Same steps as SaveCurrentMach, but reads work coordinates.
    ''' </summary>
    Public Sub SaveCurrentWork()
        _coords(0) = UCP.GetWorkCoord(1)
        _coords(1) = UCP.GetWorkCoord(2)
        _coords(2) = UCP.GetWorkCoord(3)
        _coords(3) = UCP.GetWorkCoord(4)
        _coords(4) = UCP.GetWorkCoord(5)
        _coords(5) = UCP.GetWorkCoord(6)
        _saved = True
        ShowLED()
    End Sub

    Public Sub SetTo(ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal a As Double, ByVal b As Double, ByVal c As Double)
        _coords(0) = x
        _coords(1) = y
        _coords(2) = z
        _coords(3) = a
        _coords(4) = b
        _coords(5) = c
        _saved = True
        ShowLED()
    End Sub

    ''' <summary>
    ''' Sets one axis (1-based) and its move flag, but leaves the saved flag and the LED alone. The
    ''' line parser calls it once per axis, then calls SetTo to mark the result saved when the line
    ''' asks for it.
    ''' </summary>
    Public Sub SetAxis(ByVal Ptr As Integer, ByVal coord As Double, ByVal Move As Boolean)
        _coords(Ptr - 1) = coord
        _move(Ptr - 1) = Move
    End Sub

    ''' <summary>
    ''' Marks the position unsaved and enables every axis again. Coordinates are kept, so
    ''' SaveCurrentMach, SaveCurrentWork or SetTo is needed to mark it saved again.
    ''' </summary>
    Public Sub Invalidate()
        _saved = False
        For optr As Integer = 0 To 5
            _move(optr) = True
        Next
        ShowLED()
    End Sub

    Private Sub ShowLED()
        If _led > 0 Then UCP.UC.SetLED(_saved, _led)
    End Sub

    ''' <summary>
    ''' Equal only when the planes match, both positions are saved, and each axis that moves in both
    ''' lies within Diff's coordinate for that axis; an axis disabled in either one is skipped.
    ''' Example: X of 10.000 against 10.004 with a Diff X of 0.005 passes, since 0.004 &lt;= 0.005.
    ''' </summary>
    Function EqualsTo(ByVal Test As AllAxes, ByVal Diff As AllAxes) As Boolean
        EqualsTo = _plane = Test._plane And _saved And Test._saved
        For optr As Integer = 0 To 5
            If _move(optr) And Test._move(optr) Then
                EqualsTo = EqualsTo And (Math.Abs(_coords(optr) - Test._coords(optr)) <= Diff._coords(optr))
            End If
        Next

        ' On failure, logs both positions, the tolerances and each reason that failed. When
        ' neither side is saved, no message about saving is logged.
        If Not EqualsTo Then
            UCP.DebugInfo("This: " & str())
            UCP.DebugInfo("Test: " & Test.str())
            UCP.DebugInfo("Diff: " & Diff.ToString())

            If _plane <> Test._plane Then UCP.DebugInfo("<> Plane")
            If _saved And Test._saved Then
            ElseIf _saved Then
                UCP.DebugInfo("Test is not saved")
            ElseIf Test._saved Then
                UCP.DebugInfo("This is not saved")
            End If

            For optr As Integer = 0 To 5
                If _move(optr) And Test._move(optr) AndAlso Math.Abs(_coords(optr) - Test._coords(optr)) > Diff._coords(optr) Then
                    UCP.DebugInfo(Mid("XYZABC", optr + 1, 1) & ": " & Math.Abs(_coords(optr) - Test._coords(optr)).ToString("F6") & " > " & Diff._coords(optr).ToString("F6"))
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Like ToString, but also adds the plane and the saved flag as 1 or 0; only EqualsTo's debug
    ''' log uses it.
    ''' </summary>
    Private Function str() As String
        Return "X" & _coords(0).ToString("F6") & ", Y" & _coords(1).ToString("F6") & ", Z" & _coords(2).ToString("F6") & ", A" & _coords(3).ToString("F6") & ", B" & _coords(4).ToString("F6") & ", C" & _coords(5).ToString("F6") & ", P" & _plane.ToString & ", S" & IIf(_saved, "1", "0")
    End Function

    Public Overrides Function ToString() As String
        Return "X" & _coords(0).ToString("F6") & ", Y" & _coords(1).ToString("F6") & ", Z" & _coords(2).ToString("F6") & ", A" & _coords(3).ToString("F6") & ", B" & _coords(4).ToString("F6") & ", C" & _coords(5).ToString("F6")
    End Function

    ''' <summary>
    ''' With ShowMovesOnly, lists only the axes whose move flag is set and removes the leading ", "
    ''' with Mid(..., 3). If no axis moves, it returns an empty string.
    ''' </summary>
    Public Overloads Function ToString(ByVal ShowMovesOnly As Boolean) As String
        ToString = ""
        If ShowMovesOnly Then
            If _move(0) Then ToString &= ", X" & _coords(0).ToString("F6")
            If _move(1) Then ToString &= ", Y" & _coords(1).ToString("F6")
            If _move(2) Then ToString &= ", Z" & _coords(2).ToString("F6")
            If _move(3) Then ToString &= ", A" & _coords(3).ToString("F6")
            If _move(4) Then ToString &= ", B" & _coords(4).ToString("F6")
            If _move(5) Then ToString &= ", C" & _coords(5).ToString("F6")
            If ToString <> "" Then ToString = Mid(ToString, 3)
        Else
            ToString = "X" & _coords(0).ToString("F6") & ", Y" & _coords(1).ToString("F6") & ", Z" & _coords(2).ToString("F6") & ", A" & _coords(3).ToString("F6") & ", B" & _coords(4).ToString("F6") & ", C" & _coords(5).ToString("F6")
        End If

    End Function

    ''' <summary>
    ''' Lists only nonzero coordinates. Example: X = 0, Y = 2.5 and the rest zero gives "Y2.500000"
    ''' where "." is the decimal mark; if all are zero it returns an empty string.
    ''' </summary>
    Public Function ToStringNZ() As String
        Dim s As String

        s = ""
        For optr = 0 To 5
            If _coords(optr) <> 0 Then
                s &= ", " & Mid("XYZABC", optr + 1, 1) & _coords(optr).ToString("F6")
            End If
        Next
        If s <> "" Then s = Mid(s, 3)
        Return s
    End Function

End Class
