''' <summary>
''' Licence or trial checks, registry-date mode.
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

''' <summary>
''' Count-mode trials through the CAD host's model space.
''' </summary>
Public Class CountTrialTests
    <Fact>
    Public Sub CountTrialHoldsWhileTheModelSpaceIsUnderTheLimit()
        Dim host As New CadHost.AcadApplication
        Dim options = NewOptions(License.TrialMode.ModelSpaceCount)
        options.AcadAppCOM = host
        Dim lic = License.NewLicense(options, LoadNewVendor())
        Assert.Same(host.ActiveDocument, lic.ThisDrawing())

        host.ActiveDocument.Modelspace.Count = 699
        Assert.Equal(MyPasswords.const_Licensed, lic.CheckLicenseOrTrial(True))
        host.ActiveDocument.Modelspace.Count = 700
        Assert.Equal("True", lic.CheckLicenseOrTrial(True))
    End Sub

    <Fact>
    Public Sub WindowsTellTheObjectLimitAndOpenOverTheHostWindow()
        Using hostWindow As New Form
            hostWindow.Show()
            Dim host As New CadHost.AcadApplication With {.HWND = hostWindow.Handle.ToInt64}
            Dim options = NewOptions(License.TrialMode.ModelSpaceCount)
            options.AcadAppCOM = host
            options.TrialLimit = 50
            host.ActiveDocument.Modelspace.Count = 60
            Dim pass = LoadNewVendor()
            Dim lic = License.NewLicense(options, pass)
            Dim message = "", status = ""

            Drive(Sub() lic.EnterActivationKey(), Sub(frm) message = CType(frm, frmActivate).lbMessage1.Text)
            Drive(Sub() License.ActivateApps(pass), Sub(frm) status = CType(frm, frmActivateApps).lvApps.Items(0).SubItems(2).Text)

            Assert.Contains("less than 50 objects", message)
            Assert.Equal("Trial license. Current drawing exceeds the limit number of objects.", status)
        End Using
    End Sub
End Class
