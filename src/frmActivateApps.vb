' Lists the user's licensed apps in a list view and lets the user activate, open, elevate, or
' follow update and app-store links for them. Load fills the list through MapDone and subscribes
' to the license-mapping and network-license events; Closed removes those handlers and resets the
' two notification flags that Load set. MapDone merges two sources, the License collection and
' LicenseManagerApp.mCollection, into rows whose Tag holds either a license iCode or an app Name,
' and GetLic, GetLApp and GetItem all find rows through that Tag. updateLvItem fills a row's
' status, license-type, update and store columns, and is reused after activation, elevation and
' network changes.
Imports System.IO
Imports System.Reflection

Friend Class frmActivateApps

    ''' <summary>
    ''' Set at load; pbUpdate_Click and the notification menu handler call LicenseConfig.GetConfig
    ''' again instead of reading this field.
    ''' </summary>
    Dim config As LicenseConfig

    Private Sub frmActivateApps_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        config = LicenseConfig.GetConfig(Nothing)

        lbNote.SendToBack()

        License.frmActivateApps_Is_On_Suppress_Notification = True    'Suppress notification on LicenseManagerApp form

        Me.picLogo.Image = MyPasswords.Logo
        MyPasswords.SetLinks(lbLogo)
        ' The list is filled once immediately. The handler added below refills it whenever license
        ' mapping completes, until the Closed handler removes it.
        MapDone()

        AddHandler Me.lvApps.MouseMove, AddressOf lvApps_MouseMove
        AddHandler License.MapWithLicenseManagerAppsDone2, mMapDoneHandler


        ' MapDone above has just written the version text; while generation is still running this
        ' shows "Connecting" until the mapping-done event runs MapDone again and rewrites the
        ' label.
        If LicenseManagerApp.IsGenerating Then
            lbNote.Text = "Connecting ... "
        End If

        ' Stays frozen while the form is open; the Closed handler sets it back to False.
        Connect2Server.ActiveConnect2Server.freezeNotification = True

        ' When the process is already elevated the elevate button is hidden and its image moves to
        ' the activate button, aligned left so the caption still fits.
        If IsAdminElevated() Then
            Me.cmdElevate.Visible = False
            Me.cmdActivate.Image = Me.cmdElevate.Image
            Me.cmdActivate.ImageAlign = ContentAlignment.MiddleLeft
        Else
            Me.cmdElevate.Visible = True
        End If

        ' Removed again in the Closed handler, so network changes after closing do not reach this
        ' form.
        AddHandler License.NetworkLicenseChanged2, AddressOf NewNetworkLicenseComes
    End Sub

    ''' <summary>
    ''' Marshals a changed network license onto the list view's thread with Invoke and refreshes
    ''' that license's rows through updateLic; any exception from Invoke is swallowed.
    ''' </summary>
    Private Sub NewNetworkLicenseComes(lic As License)
        If lvApps.InvokeRequired Then
            Try
                Me.lvApps.Invoke(Sub()
                                     updateLic(lic)
                                 End Sub)
            Catch ex As Exception
            End Try

            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Builds the caption from the filter mode and the current row count. When a debug computer or
    ''' user name is set, each is prefixed and the window is shrunk to 300 px wide and placed on a
    ''' grid six windows across, using the 1-based mdebugWindowIndex: index 8 gives x = 7 Mod 6 = 1
    ''' and y = 7 \ 6 = 1, so Location = (300, Height).
    ''' </summary>
    Private Sub SetTitleText()
        If Me.ShowUpdateAvailOnly Then
            Text = MyPasswords.AlviRio_Name & " Update Available Apps"
        Else
            Text = MyPasswords.AlviRio_Name & " Apps"
        End If
        ' MapDone calls this after removing unresolved rows, so the count excludes them.
        Text &= " | " & lvApps.Items.Count.ToString & " apps found"
        Dim bFound As Boolean = False
        If Connect2Server.mdebugComputerName <> "" Then
            Text = Connect2Server.mdebugComputerName & " | " & Text
            bFound = True
        End If
        If Connect2Server.mdebugUserName <> "" Then
            Text = Connect2Server.mdebugUserName & " | " & Text
            bFound = True
        End If
        Dim y As Integer = 0
        Dim x As Integer = (Connect2Server.mdebugWindowIndex - 1) Mod 6
        y = (Connect2Server.mdebugWindowIndex - 1) \ 6
        If bFound Then
            ' Size is then set to MinimumSize, so the height also drops to the minimum height.
            MinimumSize = New Size(300, MinimumSize.Height)
            Size = MinimumSize
            StartPosition = FormStartPosition.Manual
            Location = New Point(x * 300, y * Height)
        End If
    End Sub

    Private Sub Setup_lbNote_Click()
        ' Finds the phrase that MapDone puts into its download-error messages; the link length of
        ' 10 is the length of "Click here".
        Dim p = lbNote.Text.IndexOf("Click here")
        If p >= 0 Then
            lbNote.LinkArea = New LinkArea(p, 10)   'Only click here is click-able

        Else
            lbNote.LinkArea = New LinkArea
        End If
    End Sub

    Dim mMapDoneFromLicense As Boolean
    ' MapDone takes an optional argument, so only this one delegate can be both added and removed.
    Dim mMapDoneHandler As New LicenseManagerApp.GenerateDoneEventHandler(AddressOf MapDone)
    ''' <summary>
    ''' Adds, refreshes and prunes rows. A call from another thread re-invokes the stored delegate
    ''' on the list view's thread and returns. The first loop covers licenses that have no
    ''' associated store app, the second covers store apps that have an associated license, and then
    ''' rows that resolve to no license are removed. Finally the method selects, sorts and, when
    ''' AppName2Activate is set, opens activation for the named app. Existing rows are updated in
    ''' place, so callers that want a full rebuild clear lvApps.Items first.
    ''' </summary>
    Friend Sub MapDone(Optional fromLicenseClass As Boolean = False)
        If fromLicenseClass Then
            mMapDoneFromLicense = True
        End If


        If lvApps.InvokeRequired Then
            lvApps.Invoke(mMapDoneHandler)
            Exit Sub
        End If


        Dim opt As LicenseOptions
        Dim lvItem As ListViewItem
        Dim Lic As License


        ' lbNoteMoved makes the 36 px shift happen once per change of state: two error calls in a
        ' row move the label up only once, and the first call without an error moves it back down.
        If LicenseManagerApp.mError Is Nothing Then
            If lbNoteMoved Then
                lbNote.Top += 36
                lvApps.Height += 36
                lbNoteMoved = False
            End If
            lbNote.Text = Assembly.GetExecutingAssembly().GetName().Version.ToString
        Else
            If Not lbNoteMoved Then
                lbNote.Top -= 36
                lvApps.Height -= 36
                lbNoteMoved = True
            End If
            ' The wording depends on an exact match of the error text; any other error gets the
            ' general message.
            If LicenseManagerApp.mError.Message = "Saved download used" Then
                lbNote.Text = "Can't download update app information. Click here to try it again"
            Else
                lbNote.Text = "Can't download apps information. Click here to try it again"
            End If
            ' The version follows a blank line so it still shows under the two-line error text.
            lbNote.Text &= vbCrLf & vbCrLf & Assembly.GetExecutingAssembly().GetName().Version.ToString
        End If

        Setup_lbNote_Click()


        For Each Lic In License.LicenseCollection(MyPasswords.mLicense_MY)
            Dim lvItem2 As ListViewItem = GetItem(Lic)
            opt = Lic.mOptions
            lvItem = Nothing

            ' A license gets its own iCode-tagged row only when no row carries its iCode and no
            ' store app is associated with it; associated licenses get their rows in the second
            ' loop under the app name.
            If lvItem2 Is Nothing AndAlso Lic.mOptions.AssocLicenseManagerApp.Count = 0 Then
                If Not ShowUpdateAvailOnly Then
                    lvItem = lvApps.Items.Add(opt.ProductName)
                    lvItem.Tag = opt.iCode
                    If opt.ProductVersion.Revision < 0 Then
                        lvItem.SubItems.Add(opt.ProductVersion.ToString(2))
                    Else
                        lvItem.SubItems.Add(opt.ProductVersion.ToString(3))
                    End If

                    ' Three placeholders give each row five sub-items, so updateLvItem can index
                    ' columns 2 to 4 without adding any.
                    lvItem.SubItems.Add("")
                    lvItem.SubItems.Add("")
                    lvItem.SubItems.Add("")

                    updateLvItem(lvItem, Lic)
                End If
            Else
                lvItem = lvItem2
            End If
            ' True only when a row already existed. If the license has since gained an associated
            ' app, the row is retagged with the app name and shows the app's version, so
            ' GetItem(LApp) finds it in the second loop.
            If lvItem2 IsNot Nothing AndAlso lvItem IsNot Nothing Then
                If Lic.mOptions.AssocLicenseManagerApp.Count > 0 Then
                    lvItem.Tag = Lic.mOptions.AssocLicenseManagerApp(0).Name
                    If Lic.mOptions.AssocLicenseManagerApp(0).CurrentVersion.Revision < 0 Then
                        lvItem.SubItems(1).Text = Lic.mOptions.AssocLicenseManagerApp(0).CurrentVersion.ToString(2)
                    Else
                        lvItem.SubItems(1).Text = Lic.mOptions.AssocLicenseManagerApp(0).CurrentVersion.ToString(3)
                    End If
                Else
                    updateLvItem(lvItem, Lic)
                End If
            End If
        Next

        ' MapWithLicenseManagerApps2 is called before the loop that reads each app's AssocLicense.
        If LicenseManagerApp.mCollection IsNot Nothing AndAlso LicenseManagerApp.mCollection.Count > 0 Then

            License.MapWithLicenseManagerApps2(True)

            For Each LApp In LicenseManagerApp.mCollection
                ' Store apps with no associated license never get a row and are later dropped if
                ' one exists.
                If LApp.AssocLicense IsNot Nothing Then
                    Dim lvItem2 As ListViewItem = GetItem(LApp)
                    opt = LApp.AssocLicense.mOptions
                    lvItem = Nothing

                    If lvItem2 Is Nothing Then


                        ' Nothing gives the enum's zero value; the status is only computed in
                        ' update-only mode.
                        Dim StatusUIType As LicenseManagerApp.UpdateStatus = Nothing
                        If ShowUpdateAvailOnly Then
                            StatusUIType = CheckUpdateStatus(LApp.AssocLicense, LApp)
                        End If

                        ' In update-only mode a new row is added only for an UpdateAvailable app,
                        ' but rows that already exist are still refreshed below.
                        If Not ShowUpdateAvailOnly OrElse StatusUIType = LicenseManagerApp.UpdateStatus.UpdateAvailable Then
                            lvItem = lvApps.Items.Add(LApp.Name)
                            lvItem.Tag = LApp.Name
                            If LApp.CurrentVersion.Minor < 0 Then
                                lvItem.SubItems.Add(LApp.CurrentVersion.ToString(1))
                            ElseIf LApp.CurrentVersion.Revision < 0 Then
                                lvItem.SubItems.Add(LApp.CurrentVersion.ToString(2))
                            Else
                                lvItem.SubItems.Add(LApp.CurrentVersion.ToString(3))
                            End If

                            lvItem.SubItems.Add("")
                            lvItem.SubItems.Add("")
                            lvItem.SubItems.Add("")
                        End If
                    Else
                        lvItem = lvItem2
                        ' The row may have been found under a license iCode retagged in the first
                        ' loop, so its caption is switched to the app name.
                        lvItem.Text = LApp.Name
                    End If
                    If lvItem IsNot Nothing Then
                        updateLvItem(lvItem, LApp.AssocLicense, LApp)
                    End If
                End If
            Next
        End If

        ' Rows are collected first and removed afterwards because removing items from lvApps.Items
        ' during its own For Each would break the enumeration.
        Dim lvItemToDelete As New List(Of ListViewItem)

        For Each lvItem In lvApps.Items
            ' GetLic tries the Tag as an iCode and then as an app name; a row that matches
            ' neither, such as a store app without a license, is dropped.
            Lic = GetLic(lvItem)
            If Lic Is Nothing Then
                lvItemToDelete.Add(lvItem)
            Else
                If AppName2Activate <> "" Then
                    ' ToLower on both sides makes the target-name match case-insensitive.
                    If AppName2Activate.ToLower = Lic.Name.ToLower Then
                        lvItem.Selected = True
                        lvItem.EnsureVisible()
                    End If
                End If
            End If
        Next

        For Each lvItem In lvItemToDelete
            lvApps.Items.Remove(lvItem)
        Next

        If lvApps.Items.Count > 0 Then
            ' The default selection of the first row happens before Sort, so the selected row may
            ' not end up at the top.
            If AppName2Activate = "" Then
                lvApps.Items(0).Selected = True
            End If
        End If
        Me.cmdActivate.Enabled = lvApps.Items.Count > 0
        Me.cmdOpen.Enabled = Me.cmdActivate.Enabled
        SetTitleText()

        ' The order comes from the list view's Sorting or ListViewItemSorter settings.
        lvApps.Sort()

        ' After the list is built, every license whose name matches the target gets
        ' EnterActivationKey with an empty key and a zero handle.
        If AppName2Activate <> "" Then
            For Each Lic In License.LicenseCollection(MyPasswords.mLicense_MY)
                If Lic.Name.ToLower = AppName2Activate.ToLower Then
                    Lic.EnterActivationKey("", 0L)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Without an app, the result depends only on whether the download failed: NotOnStore or
    ''' CantConnect. With an app, UpdateVersion is parsed and compared with CurrentVersion, so "2.1"
    ''' against 2.0.5 gives UpdateAvailable. An empty or malformed UpdateVersion makes the Version
    ''' constructor throw, which yields Unknown.
    ''' </summary>
    Public Function CheckUpdateStatus(Lic As License, Optional LApp As LicenseManagerApp = Nothing) As LicenseManagerApp.UpdateStatus
        Dim StatusUIType As LicenseManagerApp.UpdateStatus
        If LApp Is Nothing Then
            If LicenseManagerApp.mError Is Nothing Then
                StatusUIType = LicenseManagerApp.UpdateStatus.NotOnStore
            Else
                StatusUIType = LicenseManagerApp.UpdateStatus.CantConnect
            End If
        Else
            Try
                Dim LApp_UpdateVersion As Version = New Version(LApp.UpdateVersion)
                If LApp_UpdateVersion > LApp.CurrentVersion Then
                    StatusUIType = LicenseManagerApp.UpdateStatus.UpdateAvailable
                Else
                    StatusUIType = LicenseManagerApp.UpdateStatus.UpToDate
                End If
            Catch ex As Exception
                StatusUIType = LicenseManagerApp.UpdateStatus.Unknown
            End Try
        End If
        Return StatusUIType
    End Function

    ''' <summary>
    ''' True while lbNote is shifted 36 px up and the list is 36 px shorter to make room for an
    ''' error message.
    ''' </summary>
    Private lbNoteMoved As Boolean = False
    ''' <summary>
    ''' Writes column 2 (status), column 3 (license type), column 4 (update, only when colUpdate
    ''' exists) and column 5 (store link, added on demand). The row must already have five
    ''' sub-items; a Nothing row is ignored, which lets updateLic pass unmatched lookups straight
    ''' through.
    ''' </summary>
    Private Sub updateLvItem(lvItem As ListViewItem, Lic As License, Optional LApp As LicenseManagerApp = Nothing)
        Dim isExtended As Boolean
        If lvItem IsNot Nothing Then
            Dim daysLeft As Integer = 0

            Dim lvSubItem1 As ListViewItem.ListViewSubItem
            lvSubItem1 = lvItem.SubItems(2)

            Dim lvSubItem2 As ListViewItem.ListViewSubItem
            lvSubItem2 = lvItem.SubItems(3)
            ' "Single" is the default and is replaced below for free and network licenses.
            lvSubItem2.Text = "Single"
            ' Without this, the per-sub-item green ForeColor set below would be ignored in favour
            ' of the row's style.
            lvItem.UseItemStyleForSubItems = False
            ' A free license leaves the status column untouched; the type reads "Free App" only
            ' when the matched store app is also free.
            If Lic.mOptions.Free Then
                If LApp IsNot Nothing AndAlso LApp.Free Then
                    lvSubItem2.Text = "Free App"
                Else
                    lvSubItem2.Text = "Not Applicable"
                End If
            ElseIf Lic.IsNetworkLicense Then
                lvSubItem2.Text = "Network"
                lvSubItem1.Text = Lic.NetworkStatus2Text()
            Else
                If Lic.Licensed(False, False, False) = MyPasswords.const_Licensed Then
                    lvSubItem1.Text = "Single license activated"
                    If Lic.ForAllUser Then
                        lvSubItem1.Text &= " (All Users)"
                    Else
                        lvSubItem1.Text &= " (Current User)"
                    End If
                Else
                    ' isExtended only changes the wording: it adds "(E)" after the number of days left.
                    Select Case Lic.TrialOK(daysLeft, isExtended)
                        Case MyPasswords.const_Licensed
                            ' This trial mode is limited by the drawing's object count rather than
                            ' by days, so no day count is shown.
                            If Lic.mOptions.TrialMode = License.TrialMode.ModelSpaceCount Then
                                lvSubItem1.Text = "Trial license."
                            Else
                                If isExtended Then
                                    lvSubItem1.Text = "Trial license. " & daysLeft & " day(s) left (E)." 'see also sub License.Licensed() 
                                Else
                                    lvSubItem1.Text = "Trial license. " & daysLeft & " day(s) left."  'see also sub License.Licensed() 
                                End If
                            End If

                        Case Else
                            If Lic.mOptions.TrialMode = License.TrialMode.ModelSpaceCount Then
                                lvSubItem1.Text = "Trial license. Current drawing exceeds the limit number of objects."
                            Else
                                lvSubItem1.Text = "Trial license expired."
                            End If
                    End Select
                End If
            End If

            If colUpdate IsNot Nothing Then
                lvSubItem2 = lvItem.SubItems(4)

                Dim StatusUIType As LicenseManagerApp.UpdateStatus
                Dim bAvoidLink As Boolean = True

                StatusUIType = CheckUpdateStatus(Lic, LApp)

                ' The link target is the app's WebPage, or WebPageFromEmail when that is empty. It
                ' is stored in the sub-item Tag, which the mouse-move and click handlers read to
                ' show the hand cursor and open the page.
                If LApp IsNot Nothing Then
                    Dim WebPage = LApp.WebPage
                    If WebPage = "" Then
                        WebPage = MyPasswords.WebPageFromEmail()
                    End If
                    lvSubItem2.Tag = WebPage
                    If WebPage <> "" Then
                        lvSubItem2.ForeColor = Color.Green
                        bAvoidLink = False
                    End If
                End If

                ' None and Unknown both display "Unknown"; CantConnect shows only a dash.
                Select Case StatusUIType
                    Case LicenseManagerApp.UpdateStatus.None
                        lvSubItem2.Text = "Unknown"
                    Case LicenseManagerApp.UpdateStatus.NotOnStore
                        lvSubItem2.Text = "Not found"
                    Case LicenseManagerApp.UpdateStatus.Unknown
                        lvSubItem2.Text = "Unknown"
                    Case LicenseManagerApp.UpdateStatus.UpdateAvailable
                        lvSubItem2.Text = "Update available"
                    Case LicenseManagerApp.UpdateStatus.UpToDate
                        lvSubItem2.Text = "Up to date"
                    Case LicenseManagerApp.UpdateStatus.CantConnect
                        lvSubItem2.Text = "-"
                End Select
                If Not bAvoidLink Then
                    lvSubItem2.Text = "▷ " & lvSubItem2.Text
                End If
            End If

            ' The app's bundle takes precedence over the license's bundle.
            Dim bAppStore As AppBundle = Nothing
            If LApp IsNot Nothing Then
                bAppStore = LApp.AssocBundle
            End If
            If bAppStore Is Nothing Then
                bAppStore = Lic.mOptions.AssocBundle
            End If
            If bAppStore IsNot Nothing AndAlso bAppStore.AppStoreWebPage <> "" Then
                ' The column is created the first time any row has a store page, at 1.5 times the
                ' update column's width (for example 100 px gives 150 px); cmdUpdate_Click removes
                ' it before a retry.
                If colAppStore Is Nothing Then
                    colAppStore = lvApps.Columns.Add("On Autodesk App Store")
                    colAppStore.Width = CInt(colUpdate.Width * 1.5)
                End If

                ' Rows from MapDone have five sub-items, so on the first pass index 5 throws and
                ' the sixth sub-item is appended; later refreshes reuse it.
                Try
                    lvSubItem2 = lvItem.SubItems(5)
                Catch ex As Exception
                    lvSubItem2 = lvItem.SubItems.Add("")
                End Try
                lvSubItem2.Text = "▷ Available"
                lvSubItem2.Tag = bAppStore.AppStoreWebPage
                lvSubItem2.ForeColor = Color.Green
            End If

        End If
    End Sub

    ''' <summary>
    ''' Stays Nothing until some row has a store page.
    ''' </summary>
    Private colAppStore As ColumnHeader = Nothing

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Reached from the button, from a list double-click through PerformClick, and from
    ''' lbLogo_LinkClicked with lbLogo as sender. With the logo as sender it sends a mail request
    ''' instead of opening activation: a support mail when no license is selected, or a key request
    ''' for the selected license.
    ''' </summary>
    Private Sub cmdActivate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdActivate.Click
        Dim lvItem As ListViewItem = Nothing
        Dim lic As License = Nothing
        Dim LApp As LicenseManagerApp = Nothing

        Try
            ' SelectedItems(0) throws when nothing is selected; only the activate button reports
            ' that, while the logo path continues with lic still Nothing.
            lvItem = lvApps.SelectedItems(0)
            lic = GetLic(lvItem)
            LApp = GetLApp(lvItem)
        Catch ex As Exception
            If sender Is Me.cmdActivate Then
                MessageBoxShow("Select an App in the list first.", Me)
                Exit Sub
            End If

        End Try

        If lic Is Nothing Then
            ' Only the logo path acts on a missing license; other senders just return.
            If sender Is Me.lbLogo Then

                MessageBoxShow("No app selected.", Nothing)

                Try
                    Dim lInfo2 As New ProcessStartInfo

                    lInfo2.FileName = "mailto:" & MyPasswords.AlviRio_Email & "?subject=AlviRio_Apps_Support"
                    lInfo2.UseShellExecute = True
                    Process.Start(lInfo2)

                Catch ex As Exception
                End Try
            End If
            Exit Sub

        End If

        If lic.mOptions.Free Then
            MessageBoxShow("License is not applicable, or free", Nothing)
            Exit Sub
        End If


        If sender Is Me.lbLogo Then

            Try
                Dim lInfo2 As New ProcessStartInfo

                ' The mailto URI is built by hand: spaces in the product name become %20, and the
                ' subject suffix and body label are already percent-encoded, with %28 and %29 as
                ' the parentheses and %3A as the colon.
                lInfo2.FileName = "mailto:" & MyPasswords.AlviRio_Email & "?subject=" & lic.mOptions.ProductName.Replace(" ", "%20") &
                            "%20%28request%20for%20single%20license%20activation%20key%29" &
                            "&body=Computer%20Number%3A%20" & MyPasswords.ComputerID()


                lInfo2.UseShellExecute = True
                Process.Start(lInfo2)

            Catch ex As Exception
            End Try

            Exit Sub

        End If

        lic.EnterActivationKey(LApp, "", Me.Handle)

        ' Refreshes every row tied to this license, including rows under associated app names.
        updateLic(lic)


    End Sub

    ''' <summary>
    ''' A license associated with store apps is refreshed on each app's row; otherwise its own iCode
    ''' row is refreshed if present.
    ''' </summary>
    Private Sub updateLic(lic As License)
        Dim lvItem As ListViewItem
        Dim LApp As LicenseManagerApp = Nothing
        If lic.mOptions.AssocLicenseManagerApp.Count > 0 Then
            For Each LApp In lic.mOptions.AssocLicenseManagerApp
                lvItem = GetItem(LApp)
                updateLvItem(lvItem, lic, LApp)
            Next
        Else
            lvItem = GetItem(lic)
            If lvItem IsNot Nothing Then
                updateLvItem(lvItem, lic)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resolves a row's Tag as a license iCode first, then as a store app name whose associated
    ''' license is returned; it returns Nothing when neither matches.
    ''' </summary>
    Private Function GetLic(lvItem As ListViewItem) As License
        Dim iCode As String = CStr(lvItem.Tag)
        Dim lic As License
        For Each lic In License.LicenseCollection(MyPasswords.mLicense_MY)
            If lic.mOptions.iCode = iCode Then
                Return lic
            End If
        Next
        Dim LApp As LicenseManagerApp = GetLApp(lvItem)
        If LApp IsNot Nothing Then
            Return LApp.AssocLicense
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first store app whose Name equals the row Tag exactly (case-sensitive), or
    ''' Nothing when the collection is absent or has no match.
    ''' </summary>
    Private Function GetLApp(lvItem As ListViewItem) As LicenseManagerApp
        If LicenseManagerApp.mCollection IsNot Nothing Then
            Dim iName As String = CStr(lvItem.Tag)
            Dim LApp As LicenseManagerApp
            For Each LApp In LicenseManagerApp.mCollection
                If LApp.Name = iName Then
                    Return LApp
                End If
            Next
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Returns the first row tagged with this license's iCode, or Nothing.
    ''' </summary>
    Private Function GetItem(Lic As License) As ListViewItem
        Dim lvItem As ListViewItem
        Dim lvItemRet As ListViewItem = Nothing

        For Each lvItem In lvApps.Items
            If CStr(lvItem.Tag) = Lic.mOptions.iCode Then
                lvItemRet = lvItem
                Exit For
            End If
        Next

        Return lvItemRet
    End Function

    ''' <summary>
    ''' Returns the first row tagged with this app's Name, or Nothing.
    ''' </summary>
    Private Function GetItem(LApp As LicenseManagerApp) As ListViewItem
        Dim lvItem As ListViewItem
        Dim lvItemRet As ListViewItem = Nothing

        For Each lvItem In lvApps.Items
            If CStr(lvItem.Tag) = LApp.Name Then
                lvItemRet = lvItem
                Exit For
            End If
        Next

        Return lvItemRet
    End Function

    Private Sub lvApps_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles lvApps.SelectedIndexChanged

    End Sub

    Private Sub lvApps_DoubleClick(sender As Object, e As EventArgs) Handles lvApps.DoubleClick
        Me.cmdActivate.PerformClick()
    End Sub

    Private Sub cmdOpen_Click(sender As Object, e As EventArgs) Handles cmdOpen.Click
        Dim lvItem As ListViewItem = Nothing

        Try
            lvItem = lvApps.SelectedItems(0)
        Catch ex As Exception
            MessageBoxShow("Select an App in the list first.", Me)
            Exit Sub
        End Try

        Dim AppPath As String = ""
        Dim lic As License = GetLic(lvItem)
        Dim LApp As LicenseManagerApp = GetLApp(lvItem)

        ' The path is taken from the first non-empty source, in this order: the app's bundle path,
        ' the matched installed app folder, the license's bundle path, and then the license's
        ' AppPath.
        If LApp IsNot Nothing AndAlso
            LApp.AssocBundle IsNot Nothing Then

            AppPath = LApp.AssocBundle.Path
        End If

        If AppPath = "" AndAlso LApp IsNot Nothing AndAlso LApp.MatchedInstalledApp IsNot Nothing Then
            AppPath = LApp.MatchedInstalledApp.InstallationFolder
        End If

        If AppPath = "" AndAlso lic IsNot Nothing Then
            If lic.mOptions.AssocBundle IsNot Nothing Then
                AppPath = lic.mOptions.AssocBundle.Path
            Else
                AppPath = lic.mOptions.AppPath
            End If
        End If

        If AppPath = "" Then
            MessageBoxShow("The application path property of the license is empty", Me)
            Exit Sub
        End If

        Try
            ' With UseShellExecute the path opens with its default shell handler, so a folder
            ' opens in Explorer.
            Process.Start(New ProcessStartInfo With {
                .FileName = AppPath,
                .UseShellExecute = True
                })
        Catch ex As Exception
            MessageBoxShow("Error when open application path: " & vbCrLf & vbCrLf & AppPath & vbCrLf & vbCrLf & ex.Message, Me)
        End Try
    End Sub

    ''' <summary>
    ''' Undoes what Load set up, using the same stored delegate so RemoveHandler matches the one
    ''' added.
    ''' </summary>
    Private Sub frmActivateApps_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        RemoveHandler License.NetworkLicenseChanged2, AddressOf NewNetworkLicenseComes
        RemoveHandler License.MapWithLicenseManagerAppsDone2, mMapDoneHandler
        Connect2Server.ActiveConnect2Server.freezeNotification = False
        License.frmActivateApps_Is_On_Suppress_Notification = False
    End Sub

    Private Sub lbLogo_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lbLogo.LinkClicked
        ' The "webpage" link opens the site; any other link on the logo label goes through the
        ' mail path of cmdActivate_Click.
        If e.Link.LinkData.ToString = "webpage" Then
            Dim webPage As String = MyPasswords.WebPageFromEmail()

            Process.Start(New ProcessStartInfo With {
                .FileName = webPage,
                .UseShellExecute = True
                })
        Else
            cmdActivate_Click(Me.lbLogo, e)
        End If
    End Sub

    ''' <summary>
    ''' Shows the hand cursor only while the pointer is over an update or store sub-item whose Tag
    ''' holds a non-empty link.
    ''' </summary>
    Private Sub lvApps_MouseMove(ByVal sender As System.Object,
                                 ByVal e As System.Windows.Forms.MouseEventArgs)
        If colUpdate IsNot Nothing Then
            Dim lvSubItem As ListViewItem.ListViewSubItem = GetUpdateItem()
            If lvSubItem Is Nothing Then
                lvApps.Cursor = Cursors.Default
            Else
                Dim p As String = ""
                If lvSubItem.Tag IsNot Nothing Then
                    p = lvSubItem.Tag.ToString
                End If
                If p <> "" Then
                    lvApps.Cursor = Cursors.Hand
                Else
                    lvApps.Cursor = Cursors.Default
                End If
            End If
        End If
    End Sub

    Private Function GetUpdateItem() As ListViewItem.ListViewSubItem
        ' Cursor.Position is in screen coordinates, so it is converted to the list's client
        ' coordinates before hit-testing the bounds.
        Dim p As Point = lvApps.PointToClient(Cursor.Position)

        For Each lvItem As ListViewItem In lvApps.Items
            If lvItem.Bounds.Contains(p) Then
                Dim lvSubItem As ListViewItem.ListViewSubItem = lvItem.SubItems(4)
                If lvSubItem.Bounds.Contains(p) Then
                    Return lvSubItem
                Else
                    ' The store sub-item exists only on rows that updateLvItem gave a sixth
                    ' sub-item.
                    If lvItem.SubItems.Count >= 6 Then
                        lvSubItem = lvItem.SubItems(5)
                        If lvSubItem.Bounds.Contains(p) Then
                            Return lvSubItem
                        End If
                    End If
                End If
            End If
        Next
        Return Nothing
    End Function

    Private Sub lvApps_Click(sender As Object, e As EventArgs) Handles lvApps.Click
        ' The hand cursor set by the mouse-move handler serves as the sign that the pointer is
        ' over a link.
        If colUpdate IsNot Nothing AndAlso lvApps.Cursor = Cursors.Hand Then
            Dim lvSubItem As ListViewItem.ListViewSubItem = GetUpdateItem()
            If lvSubItem IsNot Nothing Then
                Dim p As String = lvSubItem.Tag.ToString
                If p <> "" Then
                    Dim lInfo2 As New ProcessStartInfo
                    lInfo2.FileName = p
                    lInfo2.UseShellExecute = True
                    Process.Start(lInfo2)
                End If
            End If
        End If
    End Sub

    Private Sub picLogo_Click(sender As Object, e As EventArgs) Handles picLogo.Click
        MyPasswords.LogoClick()
    End Sub

    ''' <summary>
    ''' Runs the helper executable next to this program with the "runas" verb, which prompts for
    ''' elevation, and waits for it to exit. It then re-initialises every license and refreshes
    ''' every row. If the user declines the prompt, Process.Start throws and the catch shows the
    ''' error message.
    ''' </summary>
    Private Sub Elevate(sender As Object, e As EventArgs) Handles cmdElevate.Click
        If License.LicenseCollection(MyPasswords.mLicense_MY).Count = 0 Then
            MessageBoxShow("No app found", Nothing)
            Exit Sub
        End If

        Dim p As String = ""
        p = Path.Combine(My.Application.Info.DirectoryPath, "License For Apps.exe")

        If System.IO.File.Exists(p) Then
            ' Helpers that fail the 4.3.0 version check are refused before any elevation prompt
            ' appears.
            If Not License.CheckLicenseForApps_Version("4.3.0", p) Then
                MessageBoxShow("Function is not available. Please find update for the following app: " & p, Nothing)
                Exit Sub
            End If
        Else
            MessageBoxShow("File not found: " & p, Nothing)
            Exit Sub
        End If


        Dim startInfo As New System.Diagnostics.ProcessStartInfo(p, "")
        With startInfo

            Dim AllLicStr As String = ""

            Dim LicenseMY = MyPasswords.GetLicenseMYFilePath(Nothing)
            If LicenseMY Is Nothing Then LicenseMY = ""

            Dim Lic As License
            For Each Lic In License.LicenseCollection(MyPasswords.mLicense_MY)
                ' Each license adds "Name|iCodeAndVersion;", and the whole string is encrypted
                ' before it goes on the command line.
                AllLicStr &= Lic.Name & "|" & Lic.mOptions.iCodeAndVersion() & ";"
            Next

            AllLicStr = XProtocol.CynotiaCrypto.Encrypt(AllLicStr, MyPasswords.const_Password)

            .UseShellExecute = True
            .Verb = "runas"  'Run As Administrator
            .WindowStyle = ProcessWindowStyle.Normal
            ' The resulting arguments are "4.3", Elevate, the quoted encrypted list and the quoted
            ' license file path, which is empty when none was found.
            .Arguments = String.Format("""4.3"" Elevate " & " " & """{0}"" ""{1}""", AllLicStr, LicenseMY)
        End With
        Try
            Dim procAdmin As System.Diagnostics.Process = System.Diagnostics.Process.Start(startInfo)
            With procAdmin
                .WaitForExit()
                .Dispose()


                For Each licToReInit As License In License.LicenseCollection(MyPasswords.mLicense_MY)
                    licToReInit.ReInitElevatedLicense()
                Next

                Dim lvItem As ListViewItem
                Dim lic As License
                For Each lvItem In lvApps.Items
                    ' Rows tagged by app name take the app's associated license; other rows
                    ' resolve through GetLic.
                    Dim LApp As LicenseManagerApp = GetLApp(lvItem)
                    If LApp IsNot Nothing Then
                        lic = LApp.AssocLicense
                    Else
                        lic = GetLic(lvItem)
                    End If
                    updateLvItem(lvItem, lic, LApp)
                Next

            End With
        Catch ex As Exception
            MessageBoxShow("Error occurs: " & ex.Message, Nothing)
        End Try
    End Sub


    Private _ShowUpdateAvailOnly As Boolean

    ''' <summary>
    ''' Read by MapDone and SetTitleText; the options menu toggles it and rebuilds the list.
    ''' </summary>
    Public Property ShowUpdateAvailOnly() As Boolean
        Get
            Return _ShowUpdateAvailOnly
        End Get
        Set(value As Boolean)
            _ShowUpdateAvailOnly = value
        End Set
    End Property

    Dim _AppName2Activate As String

    ''' <summary>
    ''' When set before the form loads, MapDone selects the matching row and opens activation for
    ''' it; the name comparison ignores case.
    ''' </summary>
    Public Property AppName2Activate() As String
        Get
            Return _AppName2Activate
        End Get
        Set(value As String)
            _AppName2Activate = value
        End Set
    End Property

    Private Sub pbUpdate_Click(sender As Object, e As EventArgs) Handles pbUpdate.Click
        Dim config As LicenseConfig = LicenseConfig.GetConfig(Nothing)
        ' The menu item is checked when notifications are on, which is when NoNotification1 is
        ' False.
        Me.UpdateNotificationToolStripMenuItem.Checked = Not config.NoNotification1
        ShowUpdateAvailableOnlyToolStripMenuItem.Checked = ShowUpdateAvailOnly
        popupmenuOptions.Show(Me.pbUpdate, New Point(2, Me.pbUpdate.Height))

    End Sub

    Private Sub UpdateNotificationToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles UpdateNotificationToolStripMenuItem.Click
        Dim config As LicenseConfig = LicenseConfig.GetConfig(Nothing)
        ' The toggle is saved at once, and the menu state is read back from the config the next
        ' time the menu opens.
        config.NoNotification1 = Not config.NoNotification1
        config.Config_Save()
    End Sub

    Private Sub ShowUpdateAvailableOnlyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowUpdateAvailableOnlyToolStripMenuItem.Click
        ShowUpdateAvailOnly = Not ShowUpdateAvailOnly
        ' The list is cleared first because MapDone only adds and refreshes rows, so rows that
        ' fail the new filter would otherwise remain.
        lvApps.Items.Clear()
        MapDone()
    End Sub

    ''' <summary>
    ''' Only the "Click here" range is clickable (see Setup_lbNote_Click), and clicking it retries
    ''' the download.
    ''' </summary>
    Private Sub lbNote_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lbNote.LinkClicked
        cmdUpdate_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Restarts mapping and drops the store column so it is rebuilt. If generation is still
    ''' running, the mapping-done handler refreshes the list later; otherwise MapDone runs at once
    ''' and replaces the "Connecting" text.
    ''' </summary>
    Private Sub cmdUpdate_Click(sender As Object, e As EventArgs)
        lbNote.Text = "Connecting ..."
        License.MapWithLicenseManagerApps(True, True)
        If colAppStore IsNot Nothing Then
            lvApps.Columns.Remove(colAppStore)
            colAppStore = Nothing
        End If
        If Not LicenseManagerApp.IsGenerating Then
            MapDone()
        End If
    End Sub
End Class
