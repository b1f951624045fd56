''' <summary>
''' Queries and resets, settings and the debug identity.
''' </summary>
Public Class QueryAndSettingsTests
    <Fact>
    Public Sub QueriesReportPathsStatusAndResetsEmptyTheLists()
        Dim pass = LoadNewVendor()
        Dim options = NewOptions()
        options.AppPath = "/opt/tool"
        Dim lic = License.NewLicense(options, pass)

        Assert.Equal({"/opt/tool"}, License.GetAppPaths(pass))
        Assert.Null(lic.ThisDrawing())
        Assert.Equal("This is not a network license.", lic.NetworkStatus2Text())
        Assert.Equal("No license found on server.", lic.NetworkStatus2Text(License.ServerStatus.NoLicense))

        License.ResetConfigs(pass)
        Assert.Empty(License.GetAppPaths(pass))
    End Sub

    <Fact>
    Public Sub SettingsHaveDefaultsAndComeBackFromTheConfigFile()
        Dim path = NewVendor()
        License.Load_License_MY_FromFile(path)
        Dim config = LicenseConfig.GetConfig()
        Assert.Equal(TimeSpan.FromHours(4), config.NotificationMinInterval)
        Assert.Equal(TimeSpan.FromHours(4), config.AllAppsDownloadMinInterval)
        Assert.Equal(7, config.DaysLeftToStartExpirationNotification)

        config.Config_ServerAddress = "saved-server"
        config.NoNotification = True
        config.Config_Save()
        config.Config_ServerAddress = "unsaved-server"
        config.pReadSettings(True)

        Assert.Equal("saved-server", config.Config_ServerAddress)
        Assert.True(config.NoNotification)
        Assert.Contains("saved-server", IO.File.ReadAllText(path & ".config"))
    End Sub

    <Fact>
    Public Sub DebugIdentityNamesAndPlacesTheAppsWindow()
        Dim pass = LoadNewVendor()
        License.NewLicense(NewOptions(), pass)
        License.Set99e794706fbe4e8a94c6d81e59b34196(XProtocol.CynotiaCrypto.Encrypt("PC7,User7,8", "any"))
        Dim title = "", bounds As Rectangle
        Try
            Drive(Sub() License.ActivateApps(pass),
                  Sub(frm)
                      title = frm.Text
                      bounds = frm.Bounds
                  End Sub)
        Finally
            Connect2Server.mdebugComputerName = Nothing
            Connect2Server.mdebugUserName = Nothing
            Connect2Server.mdebugWindowIndex = 0
        End Try
        Assert.Equal("User7 | PC7 | Test Vendor Apps | 1 apps found", title)
        ' Window index 8 places it second in the second row of 300-wide windows.
        Assert.Equal(New Rectangle(300, bounds.Height, 300, bounds.Height), bounds)
    End Sub
End Class
