''' <summary>
''' Notifications through the helper program.
''' </summary>
Public Class NotificationTests
    <Fact>
    Public Sub NewerListedVersionStartsTheHelperOncePerInterval()
        Dim path = NewVendor()
        Dim products = Enumerable.Range(0, 4).Select(Function(i) NewOptions()).ToList()
        WriteAppList(path, products.Select(Function(p) ListEntry(p, "2.0")))
        License.Load_License_MY_FromFile(path)
        Dim pass = MyPasswords.const_Password
        Dim config = LicenseConfig.GetConfig()
        Dim started = "4.3" & vbTab & "ShowDesktopNotification" & vbTab & path & vbTab & vbLf

        License.NewLicense(products(0), pass)
        Assert.Equal(1, HelperStarts(started, 1))
        Assert.True(Now - config.LastNotification < TimeSpan.FromMinutes(1))

        License.NewLicense(products(1), pass)
        config.LastNotification = Now.AddHours(-5)
        config.NoNotification = True
        config.Config_Save()
        License.NewLicense(products(2), pass)
        config.NoNotification = False
        config.Config_Save()
        License.TemporaryNoNotification = True
        Try
            License.NewLicense(products(3), pass)
        Finally
            License.TemporaryNoNotification = False
        End Try
        Assert.Equal(1, HelperStarts(started, 0))
    End Sub

    <Fact>
    Public Sub TrialEndingStartsTheHelperAtMostThreeTimesTwoDaysApart()
        Dim lic = License.NewLicense(NewOptions(), MyPasswords.Get_const_Password_WithoutSwitch(Nothing))
        Dim config = LicenseConfig.GetConfig()
        Dim started = "4.3" & vbTab & "ShowActivationNotification" & vbTab & vbTab & "5 days left in the trial period of " & lic.Name & vbCrLf &
                      "Click here to go to the Activation Window." & vbTab & lic.Name & vbLf
        SetRegValue(lic, "d", StoredDate(Today.AddDays(-25)))

        lic.TrialOK()
        Assert.Equal(1, HelperStarts(started, 1))
        lic.TrialOK()
        License.TemporaryNoNotification = True
        config.LastExpirationNotification(lic.Name) = Now.AddDays(-3)
        Try
            lic.TrialOK()
        Finally
            License.TemporaryNoNotification = False
        End Try
        Assert.Equal(1, HelperStarts(started, 0))
        ' The saved update-notification option is about update notices, not the trial.
        config.NoNotification = True
        Try
            For i = 1 To 3
                config.LastExpirationNotification(lic.Name) = Now.AddDays(-3)
                lic.TrialOK()
            Next
        Finally
            config.NoNotification = False
        End Try
        Assert.Equal(3, HelperStarts(started, 3))
    End Sub
End Class
