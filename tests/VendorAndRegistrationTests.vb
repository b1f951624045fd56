''' <summary>
''' Vendor descriptors and product registration.
''' </summary>
Public Class VendorAndRegistrationTests
    <Fact>
    Public Sub LoadedDescriptorServesItsValuesAndOnlyItsPassword()
        Dim path = NewVendor("PortNumberPrefix=568")
        Assert.True(License.Load_License_MY_FromFile(path))
        Dim pass = MyPasswords.const_Password
        Dim lic = License.NewLicense(NewOptions(), pass)
        lic.TrialOK()

        Assert.Equal("Test Vendor", MyPasswords.AlviRio_Name)
        Assert.Equal("https://vendor.test", MyPasswords.WebPageFromEmail())
        Assert.Equal("568", MyPasswords.const_portnumber_prefix)
        Assert.Equal(path, MyPasswords.GetLicenseMYFilePath(Nothing))
        Assert.True(IO.File.Exists(path & ".config"))
        Dim group = Registry.CurrentUser.OpenSubKey(MyPasswords.RegistryPath & "\Licenses")
        Assert.Contains(group.GetSubKeyNames(), Function(k) k.ToUpper.StartsWith("{" & lic.mOptions.iCode))

        Dim refused = Assert.Throws(Of Exception)(Sub() License.NewLicense(NewOptions(), "another password"))
        Assert.Equal("Invalid access to License dll", refused.Message)
    End Sub

    <Fact>
    Public Sub DescriptorObjectIsKeptPerPasswordAndDefaultsServeWithoutOne()
        Dim first As New License_MY With {.Password = Guid.NewGuid.ToString, .Name = "Object Vendor"}
        License.Load_License_MY(first)
        License.Load_License_MY(New License_MY With {.Password = first.Password, .Name = "Second"})
        Assert.Same(first, MyPasswords.mLicense_MY)
        Assert.Equal("Object Vendor", MyPasswords.AlviRio_Name)
        Assert.Equal("567", MyPasswords.const_portnumber_prefix)

        License.NewLicense(NewOptions(), MyPasswords.Get_const_Password_WithoutSwitch(Nothing))
        Assert.Null(MyPasswords.mLicense_MY)
        Assert.Equal("FENROTOR World", MyPasswords.AlviRio_Name)
        Assert.Equal("", MyPasswords.LicenseConfigPath)
        Assert.False(License.Load_License_MY_FromFile(IO.Path.Combine(IO.Path.GetTempPath(), "missing-License_MY.txt")))
    End Sub

    <Fact>
    Public Sub LicenseIsCreatedOncePerCodeAndFoundAgainByCode()
        Dim pass = LoadNewVendor()
        Dim options = NewOptions()
        Dim code = options.iCode
        options.iCode = code & ".3"
        Dim lic = License.NewLicense(options, pass)

        Assert.Equal(code, lic.mOptions.iCode)
        Assert.Equal(3, lic.mOptions.iCode_Version)
        Dim again = NewOptions()
        again.iCode = code
        Assert.Same(lic, License.NewLicense(again, pass))
        Assert.Same(lic, License.NewLicense(code & ".3", pass))
    End Sub

    <Fact>
    Public Sub MissingProductNameOrVersionIsRefused()
        Dim pass = LoadNewVendor()
        Dim options = NewOptions()
        options.ProductName = ""
        Dim noName = Assert.Throws(Of Exception)(Sub() License.NewLicense(options, pass))
        options = NewOptions()
        options.ProductVersion = Nothing
        Dim noVersion = Assert.Throws(Of Exception)(Sub() License.NewLicense(options, pass))
        Assert.StartsWith("License info is not suffice.", noName.Message)
        Assert.Equal(noName.Message, noVersion.Message)
    End Sub

    <Fact>
    Public Sub ZeroVersionIsTakenFromTheBestMatchingInstalledApp()
        Dim pass = LoadNewVendor()
        Dim options = NewOptions()
        Dim uninstall = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & options.iCode & "_is1"
        Using key = Registry.LocalMachine.CreateSubKey(uninstall)
            key.SetValue("DisplayName", options.ProductName & " version 2.5")
            key.SetValue("DisplayVersion", "2.5.1")
        End Using
        Try
            options.ProductVersion = New Version(0, 0)
            Dim lic = License.NewLicense(options, pass)
            Assert.Equal(New Version(2, 5, 1), lic.Version)
            Assert.Equal("2.5.1", lic.BestMatchedInstalledAppVersion())
        Finally
            Registry.LocalMachine.DeleteSubKeyTree(uninstall)
        End Try
    End Sub
End Class
