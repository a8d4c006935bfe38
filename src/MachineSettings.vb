''' <summary>
''' Keeps a copy of machine settings read from the plugin host's settings fields: display decimals,
''' flood and mist options, and for each axis its enable state, home offset, home sequence, steps
''' per unit and slave links. The constructor runs Load, and Load can be called again to refresh.
''' Accessors take axis numbers 1 to 6, except HomeSequence, which takes 0 to 5. For a number out of
''' range they return the type's default value.
''' </summary>
Class MachineSettings
    Private Const AS3 As Boolean = True
    Private UCP As UCCNCplugin
    Private UC As Plugininterface.Entry
    Private _DisplayDecimals As Integer = 4
    Private _FloodMistEnabled As Boolean = False
    Private _FloodM7OnDelay As Double = 0
    Private _MistM8OnDelay As Double = 0
    Private _AxisEnabled(5) As Boolean
    Private _AxisHomeOffset(5) As Double
    ''' <summary>
    ''' Indices 0 to 2 (X, Y, Z) hold the number of the axis slaved to that axis. Indices 3 to 5 (A,
    ''' B, C) hold the number of the axis they follow. 0 means no link.
    ''' </summary>
    Private _SlaveAxis(5) As Integer
    Private _HomeSequence(5) As Integer
    Private _AxisStepsPerUnit(5) As Double

#Region "Members"
    Public ReadOnly Property DisplayDecimals As Integer
        Get
            DisplayDecimals = _DisplayDecimals
        End Get
    End Property

    Public ReadOnly Property FloodMistEnabled As Boolean
        Get
            FloodMistEnabled = _FloodMistEnabled
        End Get
    End Property

    Public ReadOnly Property FloodM7OnDelay As Double
        Get
            FloodM7OnDelay = _FloodM7OnDelay
        End Get
    End Property

    Public ReadOnly Property MistM8OnDelay As Double
        Get
            MistM8OnDelay = _MistM8OnDelay
        End Get
    End Property

    ''' <summary>
    ''' True only for axes 1 to 6 that are enabled and are not slaves. AndAlso stops an out-of-range
    ''' number from indexing the array.
    ''' </summary>
    Default Public ReadOnly Property AxisActive(ByVal ptr As Integer) As Boolean
        Get
            AxisActive = ptr > 0 And ptr < 7 AndAlso _AxisEnabled(ptr - 1) And Not IsSlaveAxis(ptr)
        End Get
    End Property

    Public ReadOnly Property AxisHomeOffset(ByVal ptr As Integer) As Double
        Get
            If ptr > 0 And ptr < 7 Then Return _AxisHomeOffset(ptr - 1)
        End Get
    End Property

    Public ReadOnly Property SlaveAxis(ByVal ptr As Integer) As Integer
        Get
            ' Only axes 1 to 3 (X, Y, Z) can have slaves.
            If ptr > 0 And ptr < 4 Then Return _SlaveAxis(ptr - 1)
        End Get
    End Property

    Public ReadOnly Property MasterAxis(ByVal ptr As Integer) As Integer
        Get
            ' Only axes 4 to 6 (A, B, C) can have a master.
            If ptr > 3 And ptr < 7 Then Return _SlaveAxis(ptr - 1)
        End Get
    End Property

    Public ReadOnly Property IsSlaveAxis(ByVal ptr As Integer) As Boolean
        Get
            IsSlaveAxis = ptr > 3 And ptr < 7 AndAlso _SlaveAxis(ptr - 1) <> 0
        End Get
    End Property

    Public ReadOnly Property HomeSequence(ByVal ptr As Integer) As Integer
        Get
            ' Unlike the other accessors, this one counts axes from 0.
            If ptr >= 0 And ptr <= 5 Then Return _HomeSequence(ptr)
        End Get
    End Property

    Public ReadOnly Property AxisStepsPerUnit(ByVal ptr As Integer) As Double
        Get
            If ptr > 0 And ptr < 7 Then Return _AxisStepsPerUnit(ptr - 1)
        End Get
    End Property
#End Region

    Public Sub New(ByVal ucplugin As UCCNCplugin)
        UCP = ucplugin
        UC = UCP.UC
        Load()
    End Sub

    Public Sub Load()
        Dim optr As Integer

        UCP.DebugInfo("MachineSettings.Load")

        _DisplayDecimals = UC.Getfieldint(True, UCCNCplugin._DisplayDecimalsField)
        _FloodMistEnabled = UC.Getcheckboxstate(True, UCCNCplugin._FloodMistEnabledCB)
        _FloodM7OnDelay = UC.Getfielddouble(True, UCCNCplugin._FloodM7OnDelayField)
        _MistM8OnDelay = UC.Getfielddouble(True, UCCNCplugin._MistM8OnDelayField)

        For optr = 0 To 5
            ' Each axis's setting ID is a base plus a step per axis: 9 for checkboxes, 15 for
            ' fields and 1 for comboboxes. For example, Z's home offset field is
            ' _AxisHomeOffsetBase + 30.
            _AxisEnabled(optr) = UC.Getcheckboxstate(True, UCCNCplugin._AxisEnabledBase + optr * 9)
            _AxisHomeOffset(optr) = UC.Getfielddouble(True, UCCNCplugin._AxisHomeOffsetBase + optr * 15)
            ' Cleared for every axis, so a repeated Load drops old slave links before they are
            ' rebuilt below.
            _SlaveAxis(optr) = 0
            _HomeSequence(optr) = UCP.AxisFromName(UC.Getcomboboxselection(True, UCCNCplugin._HomeSequenceBase + optr))
            _AxisStepsPerUnit(optr) = UC.Getfielddouble(True, UCCNCplugin._AxisStepsPerUnitBase + optr * 15)
        Next
        For optr = 0 To 2
            _SlaveAxis(optr) = UCP.AxisFromName(UC.Getcomboboxselection(True, UCCNCplugin._SlaveAxisBase + optr))
            ' A nonzero result also writes the link back. If Y's selection maps to 4, then
            ' _SlaveAxis(1) = 4 and _SlaveAxis(3) = 2, so axis 4 reports IsSlaveAxis as True,
            ' MasterAxis as 2 and AxisActive as False.
            If _SlaveAxis(optr) Then
                _SlaveAxis(_SlaveAxis(optr) - 1) = optr + 1
            End If
        Next
    End Sub

End Class
