''' <summary>
''' Reads and writes plugin settings as string keys in one section. SetSection chooses that section
''' and must be called first, because every Read and Write overload uses it. Values are written with
''' ToString and read back with TryParse. When a key is missing or cannot be parsed, the caller's
''' default is used. The TryParse overloads do the same for strings the caller has already read.
''' </summary>
Class ReadWriteSettings
    Private UCP As UCCNCplugin
    Private UC As Plugininterface.Entry
    Private Section As String = ""

    Public Sub New(ByVal ucplugin As UCCNCplugin)
        UCP = ucplugin
        UC = UCP.UC
    End Sub

    Public Sub SetSection(ByVal sect As String)
        Section = sect
    End Sub
    Public Sub Write(ByVal key As String, ByVal content As String)
        UC.Writekey(Section, key, content)
    End Sub

    Public Sub Write(ByVal key As String, ByVal content As Double)
        UC.Writekey(Section, key, content.ToString())
    End Sub

    Public Sub Write(ByVal key As String, ByVal content As Integer)
        UC.Writekey(Section, key, content.ToString())
    End Sub

    Public Sub Write(ByVal key As String, ByVal content As Boolean)
        UC.Writekey(Section, key, content.ToString())
    End Sub

    ''' <summary>
    ''' "---" marks a missing key. Otherwise the value is split on commas, and the result says
    ''' whether the number of parts matches count. Example: "1,2,3" with count 3 gives True; with
    ''' count 4 dest gets the same three parts but the result is False.
    ''' </summary>
    Public Function Read(ByRef dest() As String, ByVal key As String, ByVal count As Integer) As Boolean
        Dim sor As String
        sor = UC.Readkey(Section, key, "---")
        If sor = "---" Then
            dest = {}
            Return False
        Else
            dest = sor.Split(",")
            Return dest.Count = count
        End If
    End Function

    Public Sub Read(ByVal key As String, ByRef variable As Double, ByVal defvalue As Double)
        ' The default is also passed to Readkey, so both a missing key and bad text give defvalue.
        ' Parsing uses the current culture, as Write's ToString does.
        If Not Double.TryParse(UC.Readkey(Section, key, defvalue.ToString), variable) Then variable = defvalue
    End Sub

    Public Sub Read(ByVal key As String, ByRef variable As Integer, ByVal defvalue As Integer)
        If Not Integer.TryParse(UC.Readkey(Section, key, defvalue.ToString), variable) Then variable = defvalue
    End Sub

    Public Sub Read(ByVal key As String, ByRef variable As Boolean, ByVal defvalue As Boolean)
        If Not Boolean.TryParse(UC.Readkey(Section, key, defvalue.ToString), variable) Then variable = defvalue
    End Sub

    Public Sub TryParse(ByVal value As String, ByRef variable As Double, ByVal defvalue As Double)
        ' Unlike Read, this parses with the invariant culture, so "." is the decimal mark.
        If Not Double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, variable) Then variable = defvalue
    End Sub

    Public Sub TryParse(ByVal value As String, ByRef variable As Integer, ByVal defvalue As Integer)
        If Not Integer.TryParse(value, variable) Then variable = defvalue
    End Sub

    Public Sub TryParse(ByVal value As String, ByRef variable As Boolean, ByVal defvalue As Boolean)
        If Not Boolean.TryParse(value, variable) Then variable = defvalue
    End Sub

End Class
