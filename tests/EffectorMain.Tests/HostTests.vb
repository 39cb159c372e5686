Imports Effector.Plugin.Interface
Imports Xunit

Public Class HostTests

    <Fact>
    Public Sub PluginReachesSettingsLogAndProcessesThroughIHost()
        Dim Root As New TestRoot("[Plugin]
Count=7
Ratio=0.75
Name=Sample
")
        Dim Host As IHost = New SupervisorFunctions()

        Assert.Equal(7, Host.PlgGetPrivateProfileInt("Plugin", "Count", 0))
        Assert.Equal(0.75, Host.PlgGetPrivateProfileDouble("Plugin", "Ratio", 0))
        Dim sName As String = ""
        Assert.Equal(6, Host.PlgGetPrivateProfileString("Plugin", "Name", "", sName))
        Assert.Equal("Sample", sName)
        Assert.True(Host.PlgWritePrivateProfileString("Plugin", "Name", "Other"))
        Host.PlgGetPrivateProfileString("Plugin", "Name", "", sName)
        Assert.Equal("Other", sName)

        Assert.True(Host.PlgOutLog("from the plugin"))
        Assert.Contains("from the plugin", Root.sLog())

        Assert.True(Host.PlgExecProcessAsync(Root.WriteTool(), "main", ""))
        Assert.Equal(3, TestRoot.WaitForExitCode(AddressOf Host.PlgCheckExecProcessAsync))
    End Sub

End Class
