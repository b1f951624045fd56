' Shows and drives a license activation dialog for a single-device activation key (first tab) or a
' network license from a server (second tab). The Load handler fills the labels from mLicense and
' its options, picks the starting tab and subscribes to port and network-license events, which the
' Closed handler unsubscribes. cmdOK_Click activates, extends a trial, deactivates or sends a
' network request depending on the tab and on txAK.ReadOnly, which IfLicensed sets once a single
' license is active. UpdateNetworkStatus and TrialStatus turn the license state into label text,
' and the event handlers marshal background notifications onto the UI thread before touching
' controls.
Imports AlviRio.XProtocol.CynotiaCrypto

Friend Class frmActivate

    ''' <summary>
    ''' Parameterless delegate that NewPortFound uses to call itself again on the thread that owns
    ''' cbPortNumber.
    ''' </summary>
    Private Delegate Sub RaiseEvent1Callback()

    ''' <summary>
    ''' Optional; when set, its name and version are shown instead of the product name and version
    ''' from mLicense.
    ''' </summary>
    Public LApp As LicenseManagerApp
    ''' <summary>
    ''' Must be assigned before the form loads, because the Load handler reads it straight away.
    ''' </summary>
    Public mLicense As License

    Private NewPortF As Boolean

    Private Sub frmActivate_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ShowErrorMessage()

        Text = MyPasswords.AlviRio_Name & " App License Activation"

        picLogo.Image = MyPasswords.Logo

        lbPort.Text = MyPasswords.const_portnumber_prefix

        lbDesc.Text = ""
        lbAssemblyVer.Text = System.Reflection.Assembly.GetExecutingAssembly.GetName().Version.ToString()
        ' Removing the page at index 1 drops the network tab, so SelectedIndex can never be 1
        ' afterwards and every network branch below that tests for index 1 is skipped.
        If mLicense.mOptions.NoNetworkLicense Then
            tabControl.TabPages.RemoveAt(1)
        ElseIf mLicense.IsNetworkLicense Then
            tabControl.SelectTab(1)
        Else
            tabControl.SelectTab(0)
        End If

        ' Message precedence: alternative text from the options wins, then the registry-read trial
        ' label, then fixed text when AcadAppCOM is Nothing, otherwise the designer text with its
        ' literal number replaced by TrialLimit.
        If mLicense.mOptions.AlternativeMessage1 <> "" Then
            lbMessage1.Text = mLicense.mOptions.AlternativeMessage1
            lbMessage1.Text &= Environment.NewLine
            lbMessage1.Text &= mLicense.mOptions.AlternativeMessage2
        ElseIf mLicense.mOptions.TrialMode = License.TrialMode.RegistryRead Then
            lbMessage1.Visible = False
            lbMessage30days.Visible = True
            ' The design-time label text holds the literal that is swapped for the configured
            ' trial limit.
            lbMessage30days.Text = lbMessage30days.Text.Replace("30", mLicense.mOptions.TrialLimit.ToString)
        ElseIf mLicense.mOptions.AcadAppCOM Is Nothing Then
            lbMessage1.Text = "Your Device is not licensed. You can use this trial license for evaluation purpose only. "
            lbMessage1.Text += "Please refer to the application documents for more information."
        Else
            lbMessage1.Text = lbMessage1.Text.Replace("700", mLicense.mOptions.TrialLimit.ToString)
        End If


        If mLicense.mOptions.AlternativeMessage3 <> "" Then
            lbMessage2.Text = mLicense.mOptions.AlternativeMessage3
        End If
        MyPasswords.SetLinks(lbMessage2)
        MyPasswords.SetLinks(lbMessage2_Network)

        lbNetworkNote.Text = lbNetworkNote.Text.Replace("FENROTOR World", MyPasswords.AlviRio_Name)


        txComNumber.Text = MyPasswords.ComputerID

        ' Version text gets " - n" appended only when iCode_Version is positive, so a version with
        ' iCode_Version 3 reads as that version followed by " - 3".
        If LApp IsNot Nothing Then
            lbAppName.Text = LApp.Name
            lbVersion.Text = LApp.CurrentVersion.ToString
            If mLicense.mOptions.iCode_Version > 0 Then
                lbVersion.Text &= " - " & mLicense.mOptions.iCode_Version.ToString
            End If
        Else
            lbAppName.Text = mLicense.mOptions.ProductName
            Dim V = mLicense.Version.ToString
            If mLicense.mOptions.iCode_Version > 0 Then
                V &= " - " & mLicense.mOptions.iCode_Version.ToString
            End If
            lbVersion.Text = V
        End If


        txtServer.Text = Connect2Server.ActiveConnect2Server.ServerAddress


        ' Items are two-digit strings: 1 becomes "01" and 12 stays "12", matching the last two
        ' characters of PortNumber shown in the combo and recombined with the prefix in
        ' updatePortNumber.
        For i = 1 To MyPasswords.const_portnumber_maxRange
            cbPortNumber.Items.Add(i.ToString("0#"))
        Next
        cbPortNumber.Text = Connect2Server.ActiveConnect2Server.PortNumber.Substring(Connect2Server.ActiveConnect2Server.PortNumber.Length - 2)

        AddHandler Connect2Server.ActiveConnect2Server.NewPortFound, AddressOf NewPortFound
        AddHandler License.NetworkLicenseChanged2, AddressOf NewNetworkLicenseComes

        ' Status starts as the plain trial text and is replaced below according to whether the
        ' license is active and whether it is a network license.
        Dim LicStatus As Boolean = (mLicense.Licensed = MyPasswords.const_Licensed)
        lbStatus.Text = "Trial License."
        If LicStatus Then
            IfLicensed()
            If mLicense.IsNetworkLicense Then
                UpdateNetworkStatus()
            End If
        Else
            If mLicense.IsNetworkLicense Then
                UpdateNetworkStatus()
            Else
                lbStatus.Text = TrialStatus()
            End If
        End If
        ' Marks the OK button with an admin image when the license reports an elevated admin
        ' context.
        If mLicense.AdminElevated Then
            cmdOK.Image = My.Resources.Admin
            cmdOK.ImageAlign = ContentAlignment.MiddleLeft
        End If
    End Sub

    ''' <summary>
    ''' Acts only for this form's license and only when the new network status is LicenseOK or
    ''' OldLicenseOK. The update runs through Invoke on the UI thread, and comparing against the
    ''' LicenseOK text keeps IfLicensed and the sound from repeating when the label already shows
    ''' it. Exceptions from Invoke, such as when the form's handle is gone, are ignored.
    ''' </summary>
    Private Sub NewNetworkLicenseComes(ByVal lic As License)
        If lic Is mLicense AndAlso mLicense.IsNetworkLicense AndAlso (mLicense.NetworkStatus = License.ServerStatus.LicenseOK OrElse mLicense.NetworkStatus = License.ServerStatus.OldLicenseOK) Then
            If lbMessage4.InvokeRequired Then
                Try
                    lbMessage4.Invoke(Sub()
                                          If lbMessage4.Text <> mLicense.NetworkStatus2Text(License.ServerStatus.LicenseOK) Then
                                              IfLicensed()
                                              My.Computer.Audio.PlaySystemSound(Media.SystemSounds.Asterisk)
                                          End If

                                          Return
                                      End Sub)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub
    Private Sub NewNetworkLicenseComes2()
    End Sub

    ''' <summary>
    ''' Returns "Trial - Expired" for a negative day count, otherwise the remaining days, e.g. 5
    ''' gives "Trial - 5 days left" and 1 gives "Trial - 1 day left". Outside registry-read trial
    ''' mode it returns "Trial License" without checking any period.
    ''' </summary>
    Private Function TrialStatus() As String
        If mLicense.mOptions.TrialMode = License.TrialMode.RegistryRead Then
            Dim trialDays As Integer = 0
            Dim trialExpired As Boolean
            ' TrialOK fills trialDays and trialExpired through the passed variables; when the
            ' expired flag is set, the trial label is rewritten here as a side effect.
            mLicense.TrialOK(trialDays, trialExpired)
            If trialExpired Then
                lbMessage30days.Text = "Your Device is not fully licensed. "
                If trialDays < 0 Then
                    lbMessage30days.Text &= "Your trial license is expired"
                Else
                    lbMessage30days.Text &= " You can use this trial license for evaluation purpose only. Trial license will expire in " & trialDays.ToString & " day" & IIf(trialDays > 1, "s", "").ToString
                End If
            End If
            Return If(trialDays < 0, _
                       "Trial - Expired", _
                       "Trial - " & trialDays.ToString & _
                       " day" & IIf(trialDays > 1, "s", "").ToString & _
                       " left")
        Else
            Return "Trial License"
        End If
    End Function

    ''' <summary>
    ''' Called from the port-search event, possibly on a background thread; in that case it
    ''' re-invokes itself on the combo's thread before changing the combo text.
    ''' </summary>
    Private Sub NewPortFound()
        If cbPortNumber.InvokeRequired Then
            Dim d As New RaiseEvent1Callback(AddressOf NewPortFound)
            cbPortNumber.Invoke(d, New Object() {})
        Else
            cbPortNumber.Text = Connect2Server.ActiveConnect2Server.PortNumber.Substring(Connect2Server.ActiveConnect2Server.PortNumber.Length - 2)
            NewPortF = True
        End If
    End Sub

    ''' <summary>
    ''' Does nothing unless the network tab is selected. The message comes from the messenger state
    ''' first: no messenger, then no server, then the text for the license status. A firewall hint
    ''' is appended for OldLicenseOK and NoOldLicense.
    ''' </summary>
    Private Sub UpdateNetworkStatus()
        If tabControl.SelectedIndex = 1 Then
            Dim status As License.ServerStatus = mLicense.NetworkStatus
            Select Case status
                Case License.ServerStatus.LicenseOK, License.ServerStatus.OldLicenseOK
                    lbStatus.Text = "Network License Activated"

                Case Else
                    lbStatus.Text = "No Network License received" & vbCrLf & TrialStatus()
            End Select
            If Connect2Server.ActiveConnect2Server.mMessenger Is Nothing Then
                lbMessage4.Text = "Connection is not created. Unknown error."
            Else
                If Connect2Server.ActiveConnect2Server.mMessenger.NoServer Then
                    lbMessage4.Text = "Server not found, or Port Number is invalid."
                Else
                    lbMessage4.Text = mLicense.NetworkStatus2Text(status)
                End If
                If status = License.ServerStatus.OldLicenseOK OrElse status = License.ServerStatus.NoOldLicense Then
                    lbMessage4.Text &= vbCrLf & "If the server name and port number are correct, check that there is no firewall blocking the communication with the license server."
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Switches the selected tab's controls into the licensed state. On the single tab, making txAK
    ''' read-only is what cmdOK_Click and tabControl_SelectedIndexChanged later use to treat the
    ''' button as Deactivate.
    ''' </summary>
    Private Sub IfLicensed()
        If tabControl.SelectedIndex = 1 Then
            lbStatus.Text = "Network License Activated"
            lbMessage4.Text = mLicense.NetworkStatus2Text(mLicense.NetworkStatus)
        Else
            If txAK.Text = "" Then txAK.Text = mLicense.mActivationKey
            lbStatus.Text = "Single License Activated"
            lbMessage1.Text = "Your Device is licensed."
            lbMessage30days.Text = lbMessage1.Text
            lbMessage2.Visible = False
            txAK.ReadOnly = True
            cmdOK.Text = "Deactivate"
        End If
        ' A disabled network page also leaves cmdOK disabled whenever that tab is selected,
        ' through tabControl_SelectedIndexChanged.
        If Not mLicense.IsNetworkLicense Then
            TabPage2.Enabled = False
        End If
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click


        If tabControl.SelectedIndex = 0 Then

            ' A read-only key box means a single license is already active, so the button
            ' deactivates instead of activating.
            If Not txAK.ReadOnly Then
                Dim AK As String = txAK.Text
                AK = AK.Trim
                ' Setting the trimmed key is what makes mLicense re-check it; Licensed is read
                ' right after to see whether the key was accepted.
                mLicense.ActivationKey = AK
                If mLicense.Licensed = MyPasswords.const_Licensed Then
                    lbDesc.Text = "Congratulation! Your Device is now fully licensed."
                    IfLicensed()
                    txAK.Text = AK
                    My.Computer.Audio.PlaySystemSound(Media.SystemSounds.Asterisk)
                Else
                    txAK.SelectAll()
                    ' A key that does not license the device may still extend the trial; a
                    ' non-empty result from LicenseExtendedTo signals that.
                    If mLicense.LicenseExtendedTo(AK) <> "" Then
                        lbDesc.Text = "New Trial period is activated."
                        My.Computer.Audio.PlaySystemSound(Media.SystemSounds.Asterisk)
                    Else
                        lbDesc.Text = "Invalid Activation Key."
                    End If
                End If
                lbStatus.Text = TrialStatus()
            Else
                ' Deactivation asks for confirmation first and closes the form afterwards, so no
                ' control states need resetting.
                If (MessageBox.Show("Do you really want to remove license from this Device?", MessageBoxTitle, MessageBoxButtons.OKCancel)) = Windows.Forms.DialogResult.OK Then
                    mLicense.Deactivate()
                    Me.Close()
                End If
            End If
        Else

            ' The address is stored before the request so it goes to the server and port currently
            ' entered.
            updatePortNumber()


            ' The network path uses this fixed key text instead of a user-entered key.
            Dim AK As String = "Network License"
            mLicense.ActivationKey = AK
            mLicense.Licensed(True, True)

            UpdateNetworkStatus()

        End If
    End Sub

    Private Sub updatePortNumber()
        ' Recombines the prefix with the two-digit combo text, e.g. a combo value of "07" gives
        ' prefix & "07"; the address is saved only when that or the trimmed server name differs
        ' from the active connection.
        If Connect2Server.ActiveConnect2Server.PortNumber <> MyPasswords.const_portnumber_prefix & cbPortNumber.Text OrElse Connect2Server.ActiveConnect2Server.ServerAddress <> txtServer.Text.Trim Then
            License.SetNetworkLicenseAddress(txtServer.Text.Trim, MyPasswords.const_portnumber_prefix & cbPortNumber.Text)
        End If
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        Me.Close()
    End Sub

    ''' <summary>
    ''' Keeps the button caption and enabled state in step with the selected tab: Activate or
    ''' Deactivate on the single tab, Send Request on the network tab, enabled there only when
    ''' TabPage2 is enabled.
    ''' </summary>
    Private Sub tabControl_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tabControl.SelectedIndexChanged
        If tabControl.SelectedIndex = 0 Then
            If txAK.ReadOnly Then
                cmdOK.Text = "Deactivate"
            Else
                cmdOK.Text = "Activate"
            End If
            cmdOK.Enabled = True
        Else
            cmdOK.Enabled = TabPage2.Enabled
            cmdOK.Text = "Send Request"
        End If
    End Sub

    Private Sub lbMessage2_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lbMessage2.LinkClicked
        Try
            Dim sysInfo As New ProcessStartInfo
            ' Spaces in the product name become %20 so the mailto URL stays valid; the body
            ' carries the device code from txComNumber.
            sysInfo.FileName = "mailto:" & MyPasswords.AlviRio_Email & "?subject=" & mLicense.mOptions.ProductName.Replace(" ", "%20") & "%20%28request%20for%20single%20license%20activation%20key%29&body=Device%20Code%3A%20" & txComNumber.Text
            sysInfo.UseShellExecute = True
            Process.Start(sysInfo)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    Private Sub lbMessage2_Network_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lbMessage2_Network.LinkClicked
        Try
            Dim sysInfo As New ProcessStartInfo
            ' Same mailto construction as the single-license link but with an empty body; failures
            ' to start the mail client are ignored here.
            sysInfo.FileName = "mailto:" & MyPasswords.AlviRio_Email & "?subject=" & mLicense.mOptions.ProductName.Replace(" ", "%20") & "%20%28Inquiry%20about%20network%20license%29&body="
            sysInfo.UseShellExecute = True
            Process.Start(sysInfo)
        Catch ex As Exception
        End Try

    End Sub

    Private Sub txtServer_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtServer.TextChanged
        ' Shows the default-server label only while the server box is empty.
        lbDefaultServer.Visible = txtServer.Text = ""
    End Sub

    Private Sub cmdCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCopy.Click
        My.Computer.Clipboard.Clear()
        ' Builds the version string the same way as the Load handler so the copied request matches
        ' the version shown in the dialog.
        Dim V = mLicense.Version.ToString
        If mLicense.mOptions.iCode_Version > 0 Then
            V &= " - " & mLicense.mOptions.iCode_Version.ToString
        End If
        My.Computer.Clipboard.SetText("Please send an Activation Key for " & mLicense.mOptions.ProductName & " " & V & ". My Device Code: " & txComNumber.Text)
    End Sub

    Private Sub frmActivate_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        ' The events outlive the form, so the handlers must be removed or a closed form would stay
        ' subscribed.
        RemoveHandler License.NetworkLicenseChanged2, AddressOf NewNetworkLicenseComes
        RemoveHandler Connect2Server.ActiveConnect2Server.NewPortFound, AddressOf NewPortFound
    End Sub

    Private Sub picLogo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picLogo.Click
        MyPasswords.LogoClick()
    End Sub
End Class
