' Holds up to two probe hits per axis (a + and a − side) in machine coordinates, plus an optional
' angle, and shows them in the plugin's results fields. Each setter stores its value and then
' calls Update, which rewrites every result field. Update adds the display fixture's offset to
' each position. When both hits of an axis are present, it also computes the size and center for
' that axis. _NumFormat sets the number format for all field text and is read and written through
' Decimals.
Imports System.Math
Friend Class ProbeResults
    Const AS3 = True
    Private UCP As UCCNCplugin
    Private UC As Plugininterface.Entry
    Public Sub New(pluginmain As UCCNCplugin)
        UCP = pluginmain
        UC = UCP.UC
    End Sub
    Private _NumFormat As String = "F4"
    Public Property Decimals As Integer
        Get
            ' Reads the digits after the leading "F" of the format string, so "F4" gives 4.
            ' Setting 3 stores "F3".
            Return Convert.ToInt32(Mid(_NumFormat, 2))
        End Get
        Set(value As Integer)
            _NumFormat = "F" & value.ToString
        End Set
    End Property
    Private _Axis1 As Integer = 0
    Private _Axis2 As Integer = 0
    ''' <summary>
    ''' Nothing means that side has not been probed yet, and Update then writes empty text to its
    ''' field.
    ''' </summary>
    Private _Pos1P As Double? = Nothing
    Private _Pos1N As Double? = Nothing
    ''' <summary>
    ''' Sizes and centers are plain Doubles that Update recomputes only when both hits of their axis
    ''' exist. Clear does not reset them.
    ''' </summary>
    Private _Size1 As Double = Nothing
    Private _Center1 As Double = Nothing
    Private _Angle As Double? = Nothing
    Private _Pos2P As Double? = Nothing
    Private _Pos2N As Double? = Nothing
    Private _Size2 As Double = Nothing
    Private _Center2 As Double = Nothing
    Public Sub Clear()
        _Axis1 = 0
        _Axis2 = 0
        _Pos1P = Nothing
        _Pos1N = Nothing
        _Angle = Nothing
        _Pos2P = Nothing
        _Pos2N = Nothing
        Update()
    End Sub
    ''' <summary>
    ''' Any AxisNo other than 1 or 2 changes nothing and skips Update.
    ''' </summary>
    Public Sub Clear(AxisNo As Integer)
        If AxisNo = 1 Then
            _Axis1 = 0
            _Pos1P = Nothing
            _Pos1N = Nothing
            Update()
        ElseIf AxisNo = 2 Then
            _Axis2 = 0
            _Pos2P = Nothing
            _Pos2N = Nothing
            Update()
        End If
    End Sub
    ' Set API coordinates
    '    ProbeNo: 1=+ 2=-
    Public Sub SetAxisMach(AxisNo As Integer, ProbeNo As Integer, Coord As Double)
        ' A ProbeNo of 1 stores the + hit, and any other value stores the − hit.
        If AxisNo = 1 Then
            ' The axis index is taken from the plugin at the time of the hit, and Update uses it
            ' to look up the fixture offset for this axis.
            _Axis1 = UCP.pAxis1
            If ProbeNo = 1 Then
                _Pos1P = Coord
            Else
                _Pos1N = Coord
            End If
        ElseIf AxisNo = 2 Then
            _Axis2 = UCP.pAxis2
            If ProbeNo = 1 Then
                _Pos2P = Coord
            Else
                _Pos2N = Coord
            End If
        End If
        Update()
    End Sub
    Public Sub SetAngle(value As Double)
        _Angle = value
        Update()
    End Sub
    ' Update axis positions in results table
    Public Sub Update()
        ' sd records the last stage reached, so the debug message in the Catch block shows which
        ' field was being written when an exception occurred.
        Dim sd As String = "?"
        Try
            Dim disp = UCP.GetDisplayFixture
            ' A display fixture of 0 means no offset is added. IIf evaluates both branches, so
            ' GetOffset is still called when disp is 0.
            Dim off1 As Double = IIf(disp = 0, 0.0, UCP.GetOffset(disp, _Axis1))
            Dim off2 As Double = IIf(disp = 0, 0.0, UCP.GetOffset(disp, _Axis2))
            ' Position 1+
            If _Pos1P Is Nothing Then
                sd = "1b"
                UC.Setfieldtext(AS3, "", UCP.ResultsPos1PFld)
            Else
                sd = "1a"
                UC.Setfieldtext(AS3, FD(_Pos1P + off1), UCP.ResultsPos1PFld)
            End If
            ' Position 1-
            If _Pos1N Is Nothing Then
                sd = "2b"
                UC.Setfieldtext(AS3, "", UCP.ResultsPos1NFld)
            Else
                sd = "2a"
                UC.Setfieldtext(AS3, FD(_Pos1N + off1), UCP.ResultsPos1NFld)
            End If
            ' Position 2+
            If _Pos2P Is Nothing Then
                sd = "3b"
                UC.Setfieldtext(AS3, "", UCP.ResultsPos2PFld)
            Else
                sd = "3a"
                UC.Setfieldtext(AS3, FD(_Pos2P + off2), UCP.ResultsPos2PFld)
            End If
            ' Position 2-
            If _Pos2N Is Nothing Then
                sd = "4b"
                UC.Setfieldtext(AS3, "", UCP.ResultsPos2NFld)
            Else
                sd = "4a"
                UC.Setfieldtext(AS3, FD(_Pos2N + off2), UCP.ResultsPos2NFld)
            End If
            ' Angle
            If _Angle Is Nothing Then
                sd = "5b"
                UC.Setfieldtext(AS3, "", UCP.ResultsAngleFld)
            Else
                sd = "5a"
                ' The angle is not a position, so no fixture offset is added to it.
                UC.Setfieldtext(AS3, FD(_Angle), UCP.ResultsAngleFld)
            End If
            ' Size + center 1
            If (_Pos1P IsNot Nothing) And (_Pos1N IsNot Nothing) Then
                sd = "6a"
                ' The size uses raw machine values, so the offset cancels out. Example: + at 12.5,
                ' − at 2.5, offset −10 gives size 10 and center 2.5 − 10 + 5 = −2.5.
                _Size1 = _Pos1P - _Pos1N
                _Center1 = _Pos1N + off1 + (_Size1 / 2)
                UC.Setfieldtext(AS3, FD(_Size1), UCP.ResultsSize1Fld)
                UC.Setfieldtext(AS3, FD(_Center1), UCP.ResultsCenter1Fld)
            Else
                sd = "6b"
                UC.Setfieldtext(AS3, "", UCP.ResultsSize1Fld)
                UC.Setfieldtext(AS3, "", UCP.ResultsCenter1Fld)
            End If
            ' Size + center 2
            If (_Pos2P IsNot Nothing) And (_Pos2N IsNot Nothing) Then
                sd = "7a"
                _Size2 = _Pos2P - _Pos2N
                _Center2 = _Pos2N + off2 + (_Size2 / 2)
                UC.Setfieldtext(AS3, FD(_Size2), UCP.ResultsSize2Fld)
                UC.Setfieldtext(AS3, FD(_Center2), UCP.ResultsCenter2Fld)
            Else
                sd = "7b"
                UC.Setfieldtext(AS3, "", UCP.ResultsSize2Fld)
                UC.Setfieldtext(AS3, "", UCP.ResultsCenter2Fld)
            End If
        Catch ex As Exception
            UCP.DebugTry("(" & sd & ", '" & _NumFormat & "'): " & ex.Message)
            UCP.DebugTry(ex.StackTrace)
        End Try
    End Sub
    ' Format double
    Public Function FD(value As Double) As String
        ' Uses the format current at call time, so changing Decimals affects only fields written
        ' afterwards.
        Return value.ToString(_NumFormat)
    End Function
End Class
