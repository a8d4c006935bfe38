Public Class StartTests
    <Fact>
    Public Sub InitEnablesThePlugin()
        Dim rig As New Rig()
        Assert.Equal(True, rig.Msg("IsPluginEnabled"))
    End Sub
End Class
