''' <summary>
''' J3 licence or trial checks, registry-date mode.
''' </summary>
Public Class TrialTests
    <Fact>
    Public Sub RegistryTrialRunsThirtyDaysFromFirstUse()
        Dim lic = License.NewLicense(NewOptions(), LoadNewVendor())
        Dim dayleft As Integer
        Assert.Equal(MyPasswords.const_Licensed, lic.CheckLicenseOrTrial(True, dayleft))
        Assert.Equal(30, dayleft)
        Assert.Equal(StoredDate(Today), RegValue(lic, "d"))

        SetRegValue(lic, "d", StoredDate(Today.AddDays(-10)))
        Assert.Equal(MyPasswords.const_Licensed, lic.TrialOK(dayleft))
        Assert.Equal(20, dayleft)
        Assert.Equal("True", lic.Licensed())
    End Sub

    <Fact>
    Public Sub ExpiredOrUnreadableTrialDateGivesTrue()
        Dim lic = License.NewLicense(NewOptions(), LoadNewVendor())
        Dim dayleft As Integer
        SetRegValue(lic, "d", StoredDate(Today.AddDays(-31)))
        Assert.Equal("True", lic.CheckLicenseOrTrial(True, dayleft))
        Assert.Equal(-1, dayleft)

        SetRegValue(lic, "d", "not a date")
        Assert.Equal("True", lic.TrialOK(dayleft))
        SetRegValue(lic, "d", StoredDate(Today.AddDays(5)))
        Assert.Equal("True", lic.TrialOK(dayleft))
    End Sub

    <Fact>
    Public Sub EndDateMarksAnExtendedTrial()
        Dim lic = License.NewLicense(NewOptions(), LoadNewVendor())
        Dim dayleft As Integer, extended As Boolean
        SetRegValue(lic, "d", ">" & StoredDate(Today.AddDays(45)))
        Assert.Equal(MyPasswords.const_Licensed, lic.TrialOK(dayleft, extended))
        Assert.Equal(45, dayleft)
        Assert.True(extended)
    End Sub

    <Fact>
    Public Sub ExpiredTrialOpensTheActivationWindowUnlessNoOpenAct()
        Dim lic = License.NewLicense(NewOptions(), LoadNewVendor())
        SetRegValue(lic, "d", StoredDate(Today.AddDays(-40)))
        Dim status = ""
        Dim result = "unset"
        Dim shown = Drive(Sub() result = lic.CheckLicenseOrTrial(),
                          Sub(frm) status = CType(frm, frmActivate).lbStatus.Text)
        Assert.Single(shown)
        Assert.Equal("Trial - Expired", status)
        Assert.Equal("", result)
    End Sub
End Class
