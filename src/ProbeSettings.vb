''' <summary>
''' One instance per probing mode; every key goes to the "Probing" section.
''' </summary>
Class ProbeSettings

    ''' <summary>
    ''' Plugin instance handed in by the caller; it supplies UC and also the PostInc helper that
    ''' Load uses to step through a stored list.
    ''' </summary>
    Private UCP As UCCNCplugin
    Private UC As Plugininterface.Entry
    ''' <summary>
    ''' Chooses the storage layout: General uses one key per field, and every other mode packs all
    ''' fields into one list.
    ''' </summary>
    Private ProbeMode As UCCNCplugin.PMode
    ''' <summary>
    ''' Created in the constructor and bound to its section there, so Load and Save only pass key
    ''' names.
    ''' </summary>
    Private RWS As ReadWriteSettings

    ''' <summary>
    ''' Public fields that callers edit directly. Load overwrites them from storage and Save writes
    ''' out whatever they hold at the time of the call.
    ''' </summary>
    Public GageHeight As Double = 0
    Public FineDistance As Double = 0
    Public Retract As Double = 0
    Public FastFeed As Double = 0
    Public FineFeed As Double = 0
    Public ZeroProbedAxis As Boolean = False
    Public ZeroOnAllOffsets As Boolean = False
    Public SingleProbeMode As Boolean = False
    Public EnableRetract As Boolean = False
    Public PauseBeforeProbe As Boolean = False
    Public ManualProbeMode As Boolean = False
    Public Axis1CountGage As Boolean = False
    Public Axis1CountDia As Boolean = False
    Public Axis2CountGage As Boolean = False
    Public Axis2CountDia As Boolean = False
    Public OffsetProbe As Boolean = False

    Public Sub New(ByVal ucplugin As UCCNCplugin, ByVal pmd As UCCNCplugin.PMode)
        UCP = ucplugin
        UC = UCP.UC
        ProbeMode = pmd
        ' Each instance gets its own reader/writer. Its section must be set before any Read or
        ' Write call, which is why the constructor does it.
        RWS = New ReadWriteSettings(UCP)
        RWS.SetSection("Probing")
    End Sub

    ''' <summary>
    ''' Puts every field back to the same value as its initializer and the defaults used by Load.
    ''' Storage is not touched until Save is called.
    ''' </summary>
    Public Sub SetDefaults()
        GageHeight = 0
        FineDistance = 0
        Retract = 0
        FastFeed = 0
        FineFeed = 0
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
        OffsetProbe = False
    End Sub

    Public Sub Load()
        ' General mode keeps each value under its own key; other modes keep one comma-separated
        ' list under "Set_" plus the mode name.
        If ProbeMode = UCCNCplugin.PMode.General Then
            ' The third argument is the default passed to Read for this key, and it matches the
            ' value SetDefaults uses.
            RWS.Read("GageHeight", GageHeight, 0)
            RWS.Read("FineDistance", FineDistance, 0)
            RWS.Read("Retract", Retract, 0)
            RWS.Read("FastFeed", FastFeed, 0)
            RWS.Read("FineFeed", FineFeed, 0)
            RWS.Read("ZeroProbedAxis", ZeroProbedAxis, False)
            RWS.Read("ZeroOnAllOffsets", ZeroOnAllOffsets, False)
            RWS.Read("SingleProbeMode", SingleProbeMode, False)
            RWS.Read("EnableRetract", EnableRetract, False)
            RWS.Read("PauseBeforeProbe", PauseBeforeProbe, False)
            RWS.Read("ManualProbeMode", ManualProbeMode, False)
            RWS.Read("Axis1CountGage", Axis1CountGage, False)
            RWS.Read("Axis1CountDia", Axis1CountDia, False)
            RWS.Read("Axis2CountGage", Axis2CountGage, False)
            RWS.Read("Axis2CountDia", Axis2CountDia, False)
            RWS.Read("OffsetProbe", OffsetProbe, False)
            ' OffsetProbe is always False after Load, whatever is stored.
            OffsetProbe = False
        Else
            ' sor starts as an empty array and is filled by Read. c is the index passed to every
            ' PostInc call in turn.
            Dim keySet As String, sor() As String = {}, c As Integer
            ' c must start at 0 so the first parse takes element 0, GageHeight, and each later
            ' field takes the next element in Save's order.
            c = 0
            ' Enum ToString gives the member name, so each non-General mode has its own key. Save
            ' builds the identical key.
            keySet = "Set_" & ProbeMode.ToString
            ' A list of 15 fields has no OffsetProbe entry; one of 16 has it last. Any other count
            ' leaves every field unchanged.
            If RWS.Read(sor, keySet, 15) Then
                ' These reads must follow the same order as the list written in Save.
                RWS.TryParse(sor(UCP.PostInc(c)), GageHeight, 0)
                ' Each field depends on its position: if a parse line is added or removed here,
                ' every later field reads its neighbour's value.
                RWS.TryParse(sor(UCP.PostInc(c)), FineDistance, 0)
                ' A field that does not parse takes the default given here, not its previous
                ' value.
                RWS.TryParse(sor(UCP.PostInc(c)), Retract, 0)
                RWS.TryParse(sor(UCP.PostInc(c)), FastFeed, 0)
                RWS.TryParse(sor(UCP.PostInc(c)), FineFeed, 0)
                RWS.TryParse(sor(UCP.PostInc(c)), ZeroProbedAxis, False)
                RWS.TryParse(sor(UCP.PostInc(c)), ZeroOnAllOffsets, False)
                RWS.TryParse(sor(UCP.PostInc(c)), SingleProbeMode, False)
                RWS.TryParse(sor(UCP.PostInc(c)), EnableRetract, False)
                RWS.TryParse(sor(UCP.PostInc(c)), PauseBeforeProbe, False)
                RWS.TryParse(sor(UCP.PostInc(c)), ManualProbeMode, False)
                RWS.TryParse(sor(UCP.PostInc(c)), Axis1CountGage, False)
                RWS.TryParse(sor(UCP.PostInc(c)), Axis1CountDia, False)
                RWS.TryParse(sor(UCP.PostInc(c)), Axis2CountGage, False)
                RWS.TryParse(sor(UCP.PostInc(c)), Axis2CountDia, False)
                ' A 15-element list carries no OffsetProbe entry, so the field is set here rather
                ' than being left with whatever value it held before.
                OffsetProbe = False
            ElseIf RWS.Read(sor, keySet, 16) Then
                ' Same first 15 fields at the same indices as the branch above; index 15 is the
                ' trailing OffsetProbe entry.
                RWS.TryParse(sor(UCP.PostInc(c)), GageHeight, 0)
                RWS.TryParse(sor(UCP.PostInc(c)), FineDistance, 0)
                RWS.TryParse(sor(UCP.PostInc(c)), Retract, 0)
                RWS.TryParse(sor(UCP.PostInc(c)), FastFeed, 0)
                RWS.TryParse(sor(UCP.PostInc(c)), FineFeed, 0)
                RWS.TryParse(sor(UCP.PostInc(c)), ZeroProbedAxis, False)
                RWS.TryParse(sor(UCP.PostInc(c)), ZeroOnAllOffsets, False)
                RWS.TryParse(sor(UCP.PostInc(c)), SingleProbeMode, False)
                RWS.TryParse(sor(UCP.PostInc(c)), EnableRetract, False)
                RWS.TryParse(sor(UCP.PostInc(c)), PauseBeforeProbe, False)
                RWS.TryParse(sor(UCP.PostInc(c)), ManualProbeMode, False)
                RWS.TryParse(sor(UCP.PostInc(c)), Axis1CountGage, False)
                RWS.TryParse(sor(UCP.PostInc(c)), Axis1CountDia, False)
                RWS.TryParse(sor(UCP.PostInc(c)), Axis2CountGage, False)
                RWS.TryParse(sor(UCP.PostInc(c)), Axis2CountDia, False)
                RWS.TryParse(sor(UCP.PostInc(c)), OffsetProbe, False)
                OffsetProbe = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the current field values without checking them. The layout matches the branch Load
    ''' takes for the same mode.
    ''' </summary>
    Public Sub Save()
        Dim keySet As String
        If ProbeMode = UCCNCplugin.PMode.General Then
            ' Values are passed as typed fields, so any formatting for this layout is left to
            ' Write.
            RWS.Write("GageHeight", GageHeight)
            RWS.Write("FineDistance", FineDistance)
            RWS.Write("Retract", Retract)
            RWS.Write("FastFeed", FastFeed)
            RWS.Write("FineFeed", FineFeed)
            RWS.Write("ZeroProbedAxis", ZeroProbedAxis)
            RWS.Write("ZeroOnAllOffsets", ZeroOnAllOffsets)
            RWS.Write("SingleProbeMode", SingleProbeMode)
            RWS.Write("EnableRetract", EnableRetract)
            RWS.Write("PauseBeforeProbe", PauseBeforeProbe)
            RWS.Write("ManualProbeMode", ManualProbeMode)
            RWS.Write("Axis1CountGage", Axis1CountGage)
            RWS.Write("Axis1CountDia", Axis1CountDia)
            RWS.Write("Axis2CountGage", Axis2CountGage)
            RWS.Write("Axis2CountDia", Axis2CountDia)
            ' OffsetProbe is stored even though Load resets it to False after reading.
            RWS.Write("OffsetProbe", OffsetProbe)
        Else
            ' Doubles use InvariantCulture so the decimal point can never be a comma. Under a
            ' comma-decimal culture, 1.5 would become "1,5" and split into two elements. That
            ' gives 17 fields, which matches neither count Load accepts, so every field would be
            ' left unchanged. Booleans are written as "True" or "False".
            keySet = "Set_" & ProbeMode.ToString()
            ' Field order here sets the index each value is read from in Load.
            RWS.Write(keySet, GageHeight.ToString(CultureInfo.InvariantCulture) & "," & _
                              FineDistance.ToString(CultureInfo.InvariantCulture) & "," & _
                              Retract.ToString(CultureInfo.InvariantCulture) & "," & _
                              FastFeed.ToString(CultureInfo.InvariantCulture) & "," & _
                              FineFeed.ToString(CultureInfo.InvariantCulture) & "," & _
                              ZeroProbedAxis.ToString & "," & _
                              ZeroOnAllOffsets.ToString & "," & _
                              SingleProbeMode.ToString & "," & _
                              EnableRetract.ToString & "," & _
                              PauseBeforeProbe.ToString & "," & _
                              ManualProbeMode.ToString & "," & _
                              Axis1CountGage.ToString & "," & _
                              Axis1CountDia.ToString & "," & _
                              Axis2CountGage.ToString & "," & _
                              Axis2CountDia.ToString & "," & _
                              OffsetProbe.ToString)
        End If
    End Sub

End Class
