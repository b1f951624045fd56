' Plays the CAD add-on: loads its vendor descriptor, registers one product with a 30-day registry
' trial, prints the licence check, then opens the apps window.
Module Program
    Sub Main()
        Dim descriptor = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "License_MY.txt")
        License.Load_License_MY_FromFile(descriptor)
        Dim options As New LicenseOptions With {
            .iCode = "EXAMPLE1",
            .ProductName = "Example Tool",
            .ProductVersion = New Version(1, 0),
            .TrialMode = License.TrialMode.RegistryRead}
        Dim lic = License.NewLicense(options, "Example-Vendor-Pass")
        Dim dayleft As Integer
        Console.WriteLine("CheckLicenseOrTrial: " & lic.CheckLicenseOrTrial(True, dayleft))
        Console.WriteLine("Days left: " & dayleft)
        License.ActivateApps("Example-Vendor-Pass")
    End Sub
End Module
