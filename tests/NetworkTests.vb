''' <summary>
''' Network licences against the stand-in licence server on this machine (ports 57301-57310).
''' </summary>
Public Class NetworkTests
    Implements IDisposable

    Private ReadOnly server As Process
    Private ReadOnly serverLines As New Concurrent.ConcurrentQueue(Of String)
    Private ReadOnly changes As New List(Of String)
    Private ReadOnly changed As New List(Of License)
    Private ReadOnly descriptor As String = NewVendor("PortNumberPrefix=573")

    Public Sub New()
        server = Process.Start(New ProcessStartInfo(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LicenseServer.exe"), "127.0.0.1 57303") With {
                               .UseShellExecute = False, .RedirectStandardOutput = True})
        AddHandler server.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing Then serverLines.Enqueue(e.Data)
        server.BeginOutputReadLine()
        WaitFor(Function() serverLines.Contains("listening 57303"), 50)
        AddHandler License.NetworkLicenseChanged, AddressOf OnChanged
        AddHandler License.NetworkLicenseChanged2, AddressOf OnChanged2
    End Sub

    Private Sub OnChanged(ByVal msg As String)
        changes.Add(msg)
    End Sub

    Private Sub OnChanged2(ByVal lic As License)
        changed.Add(lic)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler License.NetworkLicenseChanged, AddressOf OnChanged
        RemoveHandler License.NetworkLicenseChanged2, AddressOf OnChanged2
        If Not server.HasExited Then server.Kill()
    End Sub

    ''' <summary>
    ''' Presses Send Request on the Network tab of the activation window and returns the window, the
    ''' status and the server message it shows.
    ''' </summary>
    Private Function SendRequest(ByVal lic As License, ByVal port As String) As String()
        Dim texts = {"", "", ""}
        Dim shown = Drive(Sub() lic.EnterActivationKey(),
            Sub(form)
                If TypeOf form IsNot frmActivate Then Return
                Dim frm = CType(form, frmActivate)
                frm.tabControl.SelectTab(1)
                frm.txtServer.Text = "127.0.0.1"
                frm.cbPortNumber.Text = port
                frm.cmdOK.PerformClick()
                ' A later status change, raised from a worker thread as Connect2Server raises it.
                Dim raise As New Threading.Thread(Sub() License.networkLicenseChangedRaise(Nothing, lic))
                raise.Start()
                While raise.IsAlive
                    Application.DoEvents()
                End While
                texts(1) = frm.lbStatus.Text
                texts(2) = frm.lbMessage4.Text
            End Sub)
        texts(0) = String.Join(",", shown.Select(Function(f) f.GetType().Name))
        Return texts
    End Function

    <Fact>
    Public Sub SendRequestShowsTheServersRefusal()
        License.Load_License_MY_FromFile(descriptor)
        Dim lic = License.NewLicense(NewOptions(), MyPasswords.const_Password)

        Dim texts = SendRequest(lic, "03")

        Assert.Equal({"No Network License received" & vbCrLf & "Trial - 30 days left", "No license found on server."}, texts.Skip(1))
        Assert.Contains("request " & lic.mOptions.iCode, serverLines)
        Assert.Contains(lic.Name & ": No license found on server.", changes)
        Assert.Contains(lic, changed)
        Assert.True(lic.IsNetworkLicense)
    End Sub

    <Fact>
    Public Sub MessagesHeldUntilTheConnectionIsUpAreAllSent()
        License.Load_License_MY_FromFile(descriptor)
        Connect2Server.ActiveConnect2Server.ServerAddress = "127.0.0.1"
        Dim messenger As New Connect2ServerMessenger(Connect2Server.ActiveConnect2Server)
        messenger.Send("Tool A" & vbCrLf & "HELDA" & vbCrLf & "1.0")
        messenger.Send("Tool B" & vbCrLf & "HELDB" & vbCrLf & "1.0")

        messenger.Connect("57303")
        WaitFor(Function() serverLines.Contains("request HELDB"), 50)
        messenger.Disconnect()

        Assert.Contains("request HELDA", serverLines)
        Assert.Contains("request HELDB", serverLines)
    End Sub

    <Fact>
    Public Sub SendRequestWithNothingListeningSaysServerNotFound()
        License.Load_License_MY_FromFile(descriptor)
        Dim lic = License.NewLicense(NewOptions(), MyPasswords.const_Password)
        server.Kill()
        server.WaitForExit()

        Dim texts = SendRequest(lic, "05")

        Assert.Equal("frmActivate,frmConnecting", texts(0))
        Assert.StartsWith("Server not found, or Port Number is invalid.", texts(2))
        Assert.Equal("No license. No Server.", lic.NetworkStatus2Text(License.ServerStatus.NoOldLicense))
    End Sub

    <Fact>
    Public Sub SavedAddressMakesTheNextCheckSearchTheRangeForTheServer()
        Dim options = NewOptions()
        License.SetNetworkLicenseAddress("127.0.0.1", "57305", options.ProductName, descriptor)
        Dim config = LicenseConfig.GetConfig()
        config.pReadSettings(True)
        Assert.Equal({"127.0.0.1", "57305", options.ProductName.ToUpper}, {config.Config_ServerAddress, config.Config_PortNumber, config.Config_PendingApps_ForSetupNetworkLicense})

        Dim pass = MyPasswords.const_Password
        Dim lic = License.NewLicense(options, pass)
        ' The first check shows the connecting box; when the refusal comes before the box opens,
        ' later checks start the search.
        Drive(Sub()
                  For i = 1 To 40
                      Assert.Equal("True", lic.Licensed())
                      If lic.NetworkStatus = License.ServerStatus.NoLicense Then Exit For
                      Application.DoEvents()
                      Threading.Thread.Sleep(250)
                  Next
              End Sub)

        Assert.True(lic.IsNetworkLicense)
        Assert.Equal(License.ServerStatus.NoLicense, lic.NetworkStatus)
        Assert.Equal("57303", Connect2Server.ActiveConnect2Server.PortNumber)
        Assert.Contains("search", serverLines)
        Assert.Contains("request " & options.iCode, serverLines)

        lic.Licensed()
        Connect2Server.ActiveConnect2Server.ReturnAllLicenses()
        WaitFor(Function() serverLines.Contains("return"), 20)
        Assert.Contains("return", serverLines)
        Assert.Contains("All licenses returned to server.", changes)

        ' Saving while connected stores the held licences; a new read must restore them silently.
        License.SetNetworkLicenseAddress("127.0.0.1", "57303", "", descriptor)
        Drive(Sub() License.ResetConfigs(pass))
        Assert.Empty(Messages)
    End Sub
End Class
