''' <summary>
''' The activation window, deactivation and purchased trials.
''' </summary>
Public Class ActivationTests
    <Fact>
    Public Sub ActivationWindowShowsTheProductAndRefusesWrongKeys()
        Dim options = NewOptions()
        options.iCode_Version = 2
        Dim lic = License.NewLicense(options, LoadNewVendor())
        Dim texts As New List(Of String)
        Dim clipboard = ""
        Dim mailed = WatchOpening("mailto:sales@vendor.test?subject=" & options.ProductName.Replace(" ", "%20") &
                                  "%20%28request%20for%20single%20license%20activation%20key%29&body=Device%20Code%3A%20" & MyPasswords.ComputerID())
        Dim result = Drive(Sub() lic.EnterActivationKey("Please activate"),
            Sub(form)
                Dim frm = CType(form, frmActivate)
                texts.AddRange({frm.lbAppName.Text, frm.lbVersion.Text, frm.txComNumber.Text, frm.lbStatus.Text, frm.lbMessage1.Text})
                frm.txAK.Text = "WRONG-KEY"
                frm.cmdOK.PerformClick()
                texts.AddRange({frm.lbDesc.Text, frm.lbStatus.Text})
                frm.lbDesc.Text = ""
                frm.txAK.Text = "20991231a0123456789ABCDEF012345678"
                frm.cmdOK.PerformClick()
                texts.Add(frm.lbDesc.Text)
                frm.cmdCopy.PerformClick()
                clipboard = My.Computer.Clipboard.GetText()
                ClickLink(frm.lbMessage2, 0)
                frm.cmdCancel.PerformClick()
            End Sub)

        Assert.Equal({options.ProductName, "1.0 - 2", MyPasswords.ComputerID(), "Trial - 30 days left", "Please activate",
                      "Invalid Activation Key.", "Trial - 30 days left", "Invalid Activation Key."}, texts)
        Assert.Equal("Please send an Activation Key for " & options.ProductName & " 1.0 - 2. My Device Code: " & MyPasswords.ComputerID(), clipboard)
        WaitFor(Function() IO.File.Exists(mailed), 20)
        Assert.True(IO.File.Exists(mailed), String.Join(",", Messages))
        Assert.Equal("20991231a0123456789ABCDEF012345678", RegValue(lic, "z"))
        Assert.Equal(StoredDate(Today), RegValue(lic, "d"))
        Assert.Equal("True", lic.Licensed())
    End Sub

    <Fact>
    Public Sub DeactivateMarksTheProductAndRemovesItsLicenceFiles()
        Dim options = NewOptions()
        options.AppPath = IO.Path.GetDirectoryName(NewVendor())
        Dim files = {"License.lic", "Key.txt", "License.ini"}.Select(Function(f) IO.Path.Combine(options.AppPath, f)).ToList()
        files.ForEach(Sub(f) IO.File.WriteAllText(f, "key"))
        Dim lic = License.NewLicense(options, LoadNewVendor())
        lic.mActivationKey = "STALE"

        lic.Deactivate()

        Assert.Equal("Deactivated", RegValue(lic, "z"))
        Assert.All(files, Sub(f) Assert.False(IO.File.Exists(f)))
        Assert.Equal("", lic.mActivationKey)
        Assert.Equal("True", lic.Licensed())
    End Sub

    <Fact>
    Public Sub PurchaseTrialStoresItsStartDateAndRefusesAWrongPassword()
        Dim path = NewVendor()
        Dim pass = IO.File.ReadAllLines(path)(0).Substring("Password=".Length)
        License.SetPurchaseTrial("PT1", "2", pass, path)
        Dim lic = License.NewLicense("PT1", pass)
        Assert.True(lic.IsPurchaseTrial)
        Assert.Equal(2, lic.mOptions.iCode_Version)
        Assert.Equal(StoredDate(Today), RegValue(lic, "p"))
        Assert.Equal(MyPasswords.const_Licensed, lic.Licensed())

        Drive(Sub() License.SetPurchaseTrial("PT2", "", "wrong", path))
        Assert.Equal({"Error in SetPurchaseTrial"}, Messages)
    End Sub
End Class
