''' <summary>
''' The apps window: the vendor's app list (http or local file), installed apps, CAD app bundles and
''' the window's actions.
''' </summary>
Public Class AppsWindowTests
    Implements IDisposable

    Private ReadOnly cleanups As New List(Of Action)

    Public Sub Dispose() Implements IDisposable.Dispose
        cleanups.ForEach(Sub(c) c())
    End Sub

    Private Function FreePort() As Integer
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>
    ''' A plain static file server on this machine for the folder.
    ''' </summary>
    Private Sub ServeFolder(ByVal folder As String, ByVal port As Integer)
        Dim server = Process.Start(New ProcessStartInfo("python3", $"-m http.server {port} --bind 127.0.0.1 --directory ""{folder}""") With {
                                   .UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True})
        cleanups.Add(Sub() If Not server.HasExited Then server.Kill())
        For i = 1 To 50
            Try
                Using probe As New Net.Sockets.TcpClient("127.0.0.1", port)
                End Using
                Exit For
            Catch
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Private Sub InstallApp(ByVal name As String, ByVal version As String, ByVal folder As String)
        Dim key = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & Guid.NewGuid.ToString("N") & "_is1"
        Using uninstall = Registry.LocalMachine.CreateSubKey(key)
            uninstall.SetValue("DisplayName", name)
            uninstall.SetValue("DisplayVersion", version)
            uninstall.SetValue("InstallLocation", folder)
            uninstall.SetValue("Comments", "build #2")
        End Using
        cleanups.Add(Sub() Registry.LocalMachine.DeleteSubKeyTree(key))
    End Sub

    ''' <summary>
    ''' Loads the vendor with update notifications off, so that registering a product starts no
    ''' download of its own and the list is read when the window opens. Returns its password.
    ''' </summary>
    Private Function LoadWithoutNotifications(ByVal descriptor As String) As String
        License.Load_License_MY_FromFile(descriptor)
        LicenseConfig.GetConfig().NoNotification = True
        LicenseConfig.GetConfig().Config_Save()
        Return MyPasswords.const_Password
    End Function

    ''' <summary>
    ''' The rows' cells and the first line of the note once the list is built (a download may still
    ''' be running).
    ''' </summary>
    Private Function Cells(ByVal frm As frmActivateApps) As List(Of String)
        Dim quiet = 0
        For i = 1 To 100
            quiet = If(LicenseManagerApp.IsGenerating OrElse frm.lbNote.Text.StartsWith("Connecting"), 0, quiet + 1)
            If quiet = 5 Then Exit For
            Application.DoEvents()
            Threading.Thread.Sleep(100)
        Next
        Dim result As New List(Of String)
        For Each item As ListViewItem In frm.lvApps.Items
            result.Add(String.Join("|", item.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(c) c.Text)))
        Next
        result.Add(frm.lbNote.Text.Split({vbCrLf}, StringSplitOptions.None)(0))
        Return result
    End Function

    ''' <summary>
    ''' Opens the apps window, reads its cells, then hands it to act; other windows go to answerOther.
    ''' </summary>
    Private Function Rows(ByVal open As Action, Optional ByVal act As Action(Of frmActivateApps) = Nothing,
                          Optional ByVal answerOther As Action(Of Form) = Nothing) As List(Of String)
        Dim result As List(Of String) = Nothing
        Drive(open,
            Sub(form)
                Dim frm = TryCast(form, frmActivateApps)
                If frm Is Nothing Then
                    answerOther?.Invoke(form)
                    Return
                End If
                result = Cells(frm)
                act?.Invoke(frm)
            End Sub)
        Return result
    End Function

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub ListedAndInstalledAppsShowWithLicenceAndUpdateStatus(ByVal overHttp As Boolean)
        Dim descriptor = NewVendor()
        Dim registered = NewOptions()
        registered.ProductName = "Alpha " & registered.ProductName
        Dim installed = NewOptions()
        installed.ProductName = "Beta " & installed.ProductName
        Dim notInstalled = NewOptions()
        Dim link As String = Nothing
        If overHttp Then
            Dim port = FreePort()
            ServeFolder(IO.Path.GetDirectoryName(descriptor), port)
            link = $"http://127.0.0.1:{port}/apps.txt"
        End If
        WriteAppList(descriptor, {ListEntry(registered, "2.0"), ListEntry(installed, "3.0"), ListEntry(notInstalled, "1.0")}, link)
        InstallApp(installed.ProductName, "3.0", "/opt/beta")
        Dim pass = LoadWithoutNotifications(descriptor)
        License.NewLicense(registered, pass)

        Dim updateLink As Object = Nothing
        Dim cells = Rows(Sub() License.ActivateApps(pass), Sub(frm) updateLink = frm.lvApps.Items(0).SubItems(4).Tag)

        Assert.Equal("https://vendor.test/" & registered.iCode, updateLink)
        Assert.Equal({registered.ProductName & "|1.0|Trial license. 30 day(s) left.|Single|▷ Update available",
                      installed.ProductName & "|3.0|Trial license.|Single|▷ Up to date",
                      Reflection.Assembly.GetAssembly(GetType(License)).GetName().Version.ToString}, cells)
        Dim auto = License.NewLicense(installed.iCode, pass)
        Assert.Equal("/opt/beta", auto.FolderPath)
        Assert.Equal(2, auto.mOptions.iCode_Version)
    End Sub

    <Fact>
    Public Sub RegisteredAppsAreListedOnceWhenAnInstalledAppGetsItsLicenceAsTheWindowOpens()
        Dim descriptor = NewVendor()
        Dim roof = NewOptions(), stair = NewOptions(), grid = NewOptions()
        WriteAppList(descriptor, {ListEntry(roof, "1.0"), ListEntry(stair, ""), ListEntry(grid, "0.9")})
        InstallApp(grid.ProductName, "0.9", "/opt/grid")
        ' Update notifications stay on (the default), so the installed app's new licence asks for the
        ' list again while the window maps the registered ones.
        License.Load_License_MY_FromFile(descriptor)
        Dim pass = MyPasswords.const_Password
        License.NewLicense(roof, pass)
        License.NewLicense(stair, pass)

        Dim cells = Rows(Sub() License.ActivateApps(pass))

        Assert.Equal({grid.ProductName & "|0.9|Trial license.|Single|▷ Up to date",
                      roof.ProductName & "|1.0|Trial license. 30 day(s) left.|Single|▷ Up to date",
                      stair.ProductName & "|1.0|Trial license. 30 day(s) left.|Single|▷ Unknown"}.OrderBy(Function(r) r),
                     cells.Take(3).OrderBy(Function(r) r))
        Assert.Equal(4, cells.Count)
    End Sub

    <Fact>
    Public Sub UpdateOnlyFilterAndNotificationOptionAreSaved()
        Dim descriptor = NewVendor()
        Dim outdated = NewOptions(), current = NewOptions()
        WriteAppList(descriptor, {ListEntry(outdated, "1.1"), ListEntry(current, "1.0")})
        Dim pass = LoadWithoutNotifications(descriptor)
        License.NewLicense(outdated, pass)
        License.NewLicense(current, pass)
        Dim unfiltered = 0, optionsAlpha = 0
        Dim closed As frmActivateApps = Nothing

        Dim cells = Rows(Sub() License.ActivateApps_ShowUpdateOnly(pass),
                         Sub(frm)
                             closed = frm
                             optionsAlpha = CType(frm.pbUpdate.Image, Bitmap).GetPixel(8, 8).A
                             frm.ShowUpdateAvailableOnlyToolStripMenuItem.PerformClick()
                             unfiltered = frm.lvApps.Items.Count
                             frm.UpdateNotificationToolStripMenuItem.PerformClick()
                         End Sub)

        Assert.Equal(outdated.ProductName & "|1.0|Trial license. 30 day(s) left.|Single|▷ Update available", cells(0))
        Assert.Equal(2, cells.Count)
        Assert.Equal(2, unfiltered)
        ' The picture that opens the options menu must be seen.
        Assert.Equal(255, optionsAlpha)
        LicenseConfig.GetConfig().pReadSettings(True)
        Assert.False(LicenseConfig.GetConfig().NoNotification1)
        ' A mapping that completes after the window closed leaves the closed window alone.
        Dim listed = closed.lvApps.Items.Count
        License.NewLicense(NewOptions(), pass)
        License.MapWithLicenseManagerApps2()
        Assert.Equal(listed, closed.lvApps.Items.Count)
    End Sub

    <Fact>
    Public Sub FailedDownloadOffersToTryAgainAndFallsBackToTheSavedCopy()
        Dim descriptor = NewVendor()
        Dim app = NewOptions()
        Dim port = FreePort()
        WriteAppList(descriptor, {ListEntry(app, "1.0")}, $"http://127.0.0.1:{port}/apps.txt")
        Dim pass = LoadWithoutNotifications(descriptor)
        License.NewLicense(app, pass)
        LicenseManagerApp.Generate(False, True)
        Assert.IsType(Of Net.WebException)(LicenseManagerApp.mError)
        Dim retried As List(Of String) = Nothing, fallback As List(Of String) = Nothing
        Dim version = Reflection.Assembly.GetAssembly(GetType(License)).GetName().Version.ToString

        Dim failed = Rows(Sub() License.ActivateApps(pass),
            Sub(frm)
                ServeFolder(IO.Path.GetDirectoryName(descriptor), port)
                ClickLink(frm.lbNote, 0)
                retried = Cells(frm)
                Dispose()
                License.MapWithLicenseManagerApps(True, True)
                fallback = Cells(frm)
            End Sub)

        Assert.Equal({app.ProductName & "|1.0|Trial license. 30 day(s) left.|Single|-",
                      "Can't download apps information. Click here to try it again"}, failed)
        Assert.Equal({app.ProductName & "|1.0|Trial license. 30 day(s) left.|Single|▷ Up to date", version}, retried)
        Assert.Equal({app.ProductName & "|1.0|Trial license. 30 day(s) left.|Single|▷ Up to date",
                      "Can't download update app information. Click here to try it again"}, fallback)
    End Sub

    <Fact>
    Public Sub AFinishedListIsReadWithItsOwnKeyWhileAnotherKeysDownloadRuns()
        Dim descriptor = NewVendor()
        Dim app = NewOptions()
        WriteAppList(descriptor, {ListEntry(app, "1.0")})
        Dim pass = LoadWithoutNotifications(descriptor)
        ' Reading this vendor's list once files its key before the other vendor's.
        LicenseManagerApp.Generate(False, True)
        ' Another vendor's list comes from a server that takes the request and never answers.
        Dim silent As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        silent.Start()
        LoadWithoutNotifications(NewVendor("AllAppsTxtDownloadLink=http://127.0.0.1:" & CType(silent.LocalEndpoint, Net.IPEndPoint).Port & "/apps.txt"))
        LicenseManagerApp.Generate(True, True)
        WaitFor(Function() IO.Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "download*.tmp").Any(), 50)

        License.Load_License_MY_FromFile(descriptor)
        LicenseManagerApp.Generate(False, True)
        Dim active = MyPasswords.const_Password
        Dim names = LicenseManagerApp.mCollection.Select(Function(a) a.Name).ToList()
        Dim finished = False
        Dim onDone As LicenseManagerApp.GenerateDoneEventHandler = Sub() finished = True
        AddHandler LicenseManagerApp.GenerateDone, onDone
        silent.Stop()
        WaitFor(Function() finished, 100)
        RemoveHandler LicenseManagerApp.GenerateDone, onDone

        Assert.Equal(pass, active)
        Assert.Equal({app.ProductName}, names)
    End Sub

    <Fact>
    Public Sub BundlesShowTheirStorePageAndActionsUseTheRowsApp()
        Dim pass = LoadWithoutNotifications(NewVendor("PackageCompanyDetailWildcard=Test Vendor*"))
        Dim bundled = NewOptions(), pathless = NewOptions()
        bundled.ProductName = "Alpha " & bundled.ProductName
        pathless.ProductName = "Gamma " & pathless.ProductName
        Dim plugins = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Autodesk", "ApplicationPlugins")
        Dim bundle = IO.Path.Combine(plugins, bundled.iCode & ".bundle")
        IO.Directory.CreateDirectory(bundle)
        cleanups.Add(Sub() IO.Directory.Delete(bundle, True))
        Dim package As New XElement("ApplicationPackage", New XAttribute("Name", bundled.ProductName), New XAttribute("AppVersion", "1.5.0"),
                                    New XAttribute("OnlineDocumentation", "https://apps.autodesk.com/ACD/en/Detail/Index?id=42"),
                                    New XElement("CompanyDetails", New XAttribute("Name", "Test Vendor Ltd")))
        package.Save(IO.Path.Combine(bundle, "PackageContents.xml"))
        License.NewLicense(bundled, pass)
        License.NewLicense(pathless, pass)
        Dim activated As New List(Of String)
        Dim storeLink As Object = Nothing

        Dim cells = Rows(Sub() License.ActivateApps_ShowApp(pass, pathless.ProductName),
            Sub(frm)
                storeLink = frm.lvApps.Items(0).SubItems(5).Tag
                frm.lvApps.Items(0).Selected = True
                frm.cmdOpen.PerformClick()
                frm.cmdActivate.PerformClick()
                frm.lvApps.Items(1).Selected = True
                frm.cmdOpen.PerformClick()
            End Sub,
            Sub(other) activated.Add(CType(other, frmActivate).lbAppName.Text))

        Assert.Equal(bundled.ProductName & "|1.0|Trial license. 30 day(s) left.|Single|Not found|▷ Available", cells(0))
        Assert.Equal("https://apps.autodesk.com/ACD/en/Detail/Index?id=42", storeLink)
        Assert.Equal({pathless.ProductName, bundled.ProductName}, activated)
        Assert.Contains(Messages, Function(m) m.Contains(bundle))
        Assert.Equal("The application path property of the license is empty", Messages.Last)
    End Sub
End Class
