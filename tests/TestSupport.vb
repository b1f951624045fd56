' Modal windows share one message loop, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Vendor descriptors with their own password and registry path, the licence's registry values,
''' and a driver for the modal windows the library opens.
''' </summary>
Friend Module TestSupport
    Friend Function NewVendor(Optional ByVal extraLines As String = "") As String
        Dim id = Guid.NewGuid.ToString("N")
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "alvirio-" & id)
        IO.Directory.CreateDirectory(folder)
        Dim path = IO.Path.Combine(folder, "License_MY.txt")
        IO.File.WriteAllText(path, "Password=pass-" & id & vbCrLf & "Name=Test Vendor" & vbCrLf &
                             "Email=sales@vendor.test" & vbCrLf & "RegistryPath=Software\AlviRioTests\" & id & vbCrLf & extraLines)
        Return path
    End Function

    ''' <summary>
    ''' Loads a new vendor and returns its password.
    ''' </summary>
    Friend Function LoadNewVendor(Optional ByVal extraLines As String = "") As String
        Dim path = NewVendor(extraLines)
        Assert.True(License.Load_License_MY_FromFile(path))
        Return MyPasswords.const_Password
    End Function

    ''' <summary>
    ''' Writes the app list beside the descriptor, encrypted as the vendor publishes it, and names it
    ''' as the descriptor's AllAppsTxtDownloadLink unless another link is given.
    ''' </summary>
    Friend Function WriteAppList(ByVal descriptor As String, ByVal entries As IEnumerable(Of String), Optional ByVal link As String = Nothing) As String
        Dim list = IO.Path.Combine(IO.Path.GetDirectoryName(descriptor), "apps.txt")
        XProtocol.CynotiaCrypto.Encrypt2File(String.Join(vbCrLf, entries), "vendor", list)
        IO.File.AppendAllText(descriptor, vbCrLf & "AllAppsTxtDownloadLink=" & If(link, list))
        Return list
    End Function

    ''' <summary>
    ''' Name, iCode, Trial, SpecCode, WebPage and UpdateVersion of one app-list entry.
    ''' </summary>
    Friend Function ListEntry(ByVal options As LicenseOptions, ByVal updateVersion As String) As String
        Return String.Join(vbTab, {options.ProductName, options.iCode, "30", "", "https://vendor.test/" & options.iCode, updateVersion})
    End Function

    Friend ReadOnly HelperLog As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "License For Apps.log")

    ''' <summary>
    ''' How many starts of the helper program recorded text, waiting up to four seconds for the
    ''' expected count (the whole time when none is expected).
    ''' </summary>
    Friend Function HelperStarts(ByVal text As String, ByVal expected As Integer) As Integer
        Dim count = 0
        For i = 1 To 20
            If IO.File.Exists(HelperLog) Then count = IO.File.ReadAllText(HelperLog).Split({text}, StringSplitOptions.None).Length - 1
            If count >= expected AndAlso expected > 0 Then Exit For
            Threading.Thread.Sleep(200)
        Next
        Return count
    End Function

    ''' <summary>
    ''' Waits for something another process or thread does, checking every 100 ms, at most tries
    ''' times.
    ''' </summary>
    Friend Sub WaitFor(ByVal condition As Func(Of Boolean), ByVal tries As Integer)
        For i = 1 To tries
            If condition() Then Return
            Threading.Thread.Sleep(100)
        Next
    End Sub

    Friend Function NewOptions(Optional ByVal mode As License.TrialMode = License.TrialMode.RegistryRead) As LicenseOptions
        Dim id = Guid.NewGuid.ToString("N").Substring(0, 8).ToUpper
        Return New LicenseOptions With {.iCode = "T" & id, .ProductName = "Tool " & id,
                                        .ProductVersion = New Version(1, 0), .TrialMode = mode}
    End Function

    Friend Function RegValue(ByVal lic As License, ByVal name As String) As String
        Return New LicenseRegKey(lic, -1).GetValue(name, True)
    End Function

    Friend Sub SetRegValue(ByVal lic As License, ByVal name As String, ByVal value As String)
        Call New LicenseRegKey(lic, -1).SetValue(name, value)
    End Sub

    Friend Function StoredDate(ByVal d As Date) As String
        Return "#" & Hex(d.ToBinary)
    End Function

    ''' <summary>
    ''' Texts of the message boxes closed by the last Drive.
    ''' </summary>
    Friend Messages As New List(Of String)

    ''' <summary>
    ''' Runs action on this thread; each window it opens is handed to answer once it shows, then
    ''' closed if still open. Message boxes are recorded in Messages and closed. Returns the windows
    ''' answered.
    ''' </summary>
    Friend Function Drive(ByVal action As Action, Optional ByVal answer As Action(Of Form) = Nothing) As List(Of Form)
        Dim before = Application.OpenForms.Cast(Of Form)().ToList()
        Dim seen As New List(Of Form)
        Dim failure As Exception = Nothing
        Dim scan As EventHandler = Nothing
        Messages.Clear()
        scan = Sub()
                   For Each frm In Application.OpenForms.Cast(Of Form)().ToList()
                       If Not frm.Visible OrElse seen.Contains(frm) OrElse before.Contains(frm) Then Continue For
                       seen.Add(frm)
                       ' The connecting box closes itself once the server answers.
                       If TypeOf frm Is frmConnecting Then Continue For
                       If frm.GetType().Name = "MessageBoxForm" Then
                           Messages.Add(frm.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(frm))
                       ElseIf answer IsNot Nothing Then
                           ' A timer does not tick again inside its own handler, so windows that
                           ' the answer opens are watched by a timer of their own.
                           Using nested As New Timer With {.Interval = 150}
                               AddHandler nested.Tick, scan
                               nested.Start()
                               Try
                                   answer(frm)
                               Catch ex As Exception
                                   If failure Is Nothing Then failure = ex
                               End Try
                           End Using
                       End If
                       If frm.Visible Then frm.Close()
                   Next
               End Sub
        ' The library is called from the host's UI thread, whose context brings asynchronous
        ' completions (such as a download's) back to that thread.
        Dim previous = Threading.SynchronizationContext.Current
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Using timer As New Timer With {.Interval = 150}
            AddHandler timer.Tick, scan
            timer.Start()
            action()
        End Using
        Threading.SynchronizationContext.SetSynchronizationContext(previous)
        If failure IsNot Nothing Then Throw New Exception("In a window: " & failure.Message, failure)
        Return seen
    End Function

    ''' <summary>
    ''' Mono's shell execute never reaches the desktop's handler on Linux, but it runs a program on
    ''' PATH named like the target. This puts one there that leaves a file when started, and returns
    ''' that file's path: it exists once the target has been opened.
    ''' </summary>
    Friend Function WatchOpening(ByVal target As String) As String
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "alvirio-open-" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Dim opener = IO.Path.Combine(folder, target)
        IO.File.WriteAllText(opener, "#!/bin/sh" & vbLf & "touch """ & folder & "/opened""" & vbLf)
        Process.Start("chmod", "+x """ & opener & """").WaitForExit()
        Environment.SetEnvironmentVariable("PATH", folder & IO.Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        Return IO.Path.Combine(folder, "opened")
    End Function

    Friend Sub ClickLink(ByVal label As LinkLabel, ByVal index As Integer)
        Dim onClicked = GetType(LinkLabel).GetMethod("OnLinkClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        onClicked.Invoke(label, {New LinkLabelLinkClickedEventArgs(label.Links(index))})
    End Sub
End Module
