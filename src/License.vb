''' <summary>
''' Keeps the licensing state of each product: activation keys in the registry through
''' LicenseRegKey, trial periods counted either by days from a stored date or by the number of model
''' space objects, and network licenses checked through Connect2Server. Shared members hold one
''' Collection of License objects per constant password in mCollections, and mCollection points at
''' the one for the active License_MY. NewLicense creates or reuses instances by iCode, and
''' InitLicense fills each from the registry. Licensed, TrialOK and CheckLicenseOrTrial return
''' MyPasswords.const_Licensed when the product may run and "True" when it may not. The shared
''' mapping routines pair licenses with LicenseManagerApp entries and AppBundle items, by iCode or
''' by a name-match score of at least 80, and may create licenses for apps that have none.
''' </summary>
Public Class License
    ''' <summary>
    ''' One license Collection per constant password. After_License_MY_Loaded adds the entries, and
    ''' My_constPassword finds an instance's password by scanning these collections for that exact
    ''' object.
    ''' </summary>
    Private Shared mCollections As New Dictionary(Of String, Collection)
    ''' <summary>
    ''' Network result codes. A network check sets these into Status, and NetworkStatus2Text turns
    ''' them into user text.
    ''' </summary>
    Public Enum ServerStatus
        NotYetInit = 0
        NoLicense = 1
        RunOutOfLicense = 2
        LicenseOK = 3
        OldLicenseOK = 4
        NoOldLicense = 5
        LicensesAreLocked = 6
        LicenseAreLockedByUserAtOtherPC = 7
        OldLevelLicenseFound = 8
    End Enum
    ''' <summary>
    ''' ModelSpaceCount compares the drawing's model space object count with TrialLimit.
    ''' RegistryRead counts days from a date stored in the registry.
    ''' </summary>
    Public Enum TrialMode
        ModelSpaceCount = 0
        RegistryRead = 1
    End Enum

    Friend ServerDownAllow As Double
    Friend MaxHoursToUse As Double
    Friend StartUsageTime As Date
    Friend RunCountAfter As Integer
    Friend RequestMsg As String

    Public Shared Event NetworkLicenseChanged(ByVal msg As String)
    Public Shared Event NetworkLicenseChanged2(Lic As License)

    ''' <summary>
    ''' Each event is raised only when its own argument is non-null, so a caller can raise either
    ''' event or both.
    ''' </summary>
    Friend Shared Sub networkLicenseChangedRaise(ByVal msg As String, lic As License)
        If msg IsNot Nothing Then RaiseEvent NetworkLicenseChanged(msg)
        If lic IsNot Nothing Then RaiseEvent NetworkLicenseChanged2(lic)
    End Sub
    ''' <summary>
    ''' Removes this product from the config's pending network-app list and reports whether it was
    ''' there. The list is comma-separated and uppercased, and each entry is scored against the
    ''' product name; only a score strictly above 80 counts. Only the first matching entry is
    ''' removed. The other entries are joined back with ", " and saved. If the matching entry was
    ''' the only one, the saved value becomes Nothing. Licensed uses a True result to turn this
    ''' license into a network license.
    ''' </summary>
    Private Function Check_Config_NetworkApps() As Boolean
        Dim Config = LicenseConfig.GetConfig(Nothing)
        Dim s = Config.Config_PendingApps_ForSetupNetworkLicense
        If s = "" Then Return False
        s = s.ToUpper
        Dim prodName = mOptions.ProductName.ToUpper
        Dim as2s() = s.Split(",")
        Dim s_isnot_a_name As String = Nothing
        Const MatchThreshold As Double = 80
        Dim found As Boolean

        For Each [each] In as2s
            ' Once a match is found, later entries are not scored, so a second entry for the same
            ' product stays in the list.
            Dim is_a_name = If(found, False, CommonStrings.MatchTexts(prodName, [each], False, {MyPasswords.MatchAppsNameShouldOmitThisText}) > MatchThreshold)
            If is_a_name Then
                found = True
            Else
                If s_isnot_a_name Is Nothing Then
                    s_isnot_a_name = [each]
                Else
                    s_isnot_a_name &= ", " & [each]
                End If
            End If
        Next
        If found Then
            Config.Config_PendingApps_ForSetupNetworkLicense = s_isnot_a_name
            Config.Config_Save()
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Before the address changes, all licenses are returned and the messenger is disconnected; any
    ''' failure there is ignored so the new address is still stored. Each license in mCollection is
    ''' then reset to NotYetInit, which makes the next Licensed call contact the new server.
    ''' mCollection must already be set by After_License_MY_Loaded.
    ''' </summary>
    Friend Shared Sub SetNetworkLicenseAddress(ByVal serverAddress As String, ByVal portNumber As String)
        Dim server = Connect2Server.ActiveConnect2Server
        Try
            server.ReturnAllLicenses()
            server.mMessenger.Disconnect()
        Catch
        End Try
        Connect2Server.ActiveConnect2Server.ServerAddress = serverAddress
        Connect2Server.ActiveConnect2Server.PortNumber = portNumber
        For Each licitem As License In mCollection
            licitem.Status = ServerStatus.NotYetInit
        Next
        Connect2Server.ActiveConnect2Server.Save()
    End Sub
    '____________________Static File___________________
    Friend Shared mCollection As Collection
    ''' <summary>
    ''' Licenses waiting for an update check. Only the first entry starts
    ''' LicenseManagerApp.Generate, and LicenseManagerAppsGenerateDone handles and clears the whole
    ''' batch.
    ''' </summary>
    Private Shared LicenseToCheckUpdates As List(Of License)
    ''' <summary>
    ''' The activation window opened last. ActivateApps0 closes it before it opens a new one.
    ''' </summary>
    Private Shared mfrmActivateApps As frmActivateApps

    Public Shared ReadOnly Property Logo As Drawing.Bitmap
        Get
            Return MyPasswords.Logo
        End Get
    End Property
    Public ReadOnly Property Name As String
        Get
            Return mOptions.ProductName
        End Get
    End Property
    Public ReadOnly Property FolderPath As String
        Get
            Return mOptions.AppPath
        End Get
    End Property

    ''' <summary>
    ''' Clears every per-password collection but keeps the dictionary entries, so mCollection still
    ''' refers to a collection that is now empty.
    ''' </summary>
    Public Shared Sub ResetConfigs(ByVal pass As String)
        Connect2Server.ResetConfigs()
        For Each col In mCollections.Values
            col.Clear()
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing when no password can be obtained for the given License_MY. If a password is
    ''' found but has no collection yet, the Dictionary indexer throws KeyNotFoundException.
    ''' </summary>
    Friend Shared Function LicenseCollection(ByVal License_MY As Object) As Collection
        Dim pass = MyPasswords.Get_const_Password_WithoutSwitch(License_MY)
        If pass Is Nothing Then
            Return Nothing
        End If
        Return mCollections(pass)
    End Function

    ''' <summary>
    ''' Selects or creates the collection for the current const_Password, then tells the server
    ''' connection, LicenseManagerApp, InstalledApp and AppBundle about the switch. mCollection is
    ''' set first, so those classes see the new collection.
    ''' </summary>
    Friend Shared Sub After_License_MY_Loaded()
        If mCollections.ContainsKey(MyPasswords.const_Password) Then
            mCollection = mCollections(MyPasswords.const_Password)
        Else
            mCollection = New Collection
            mCollections.Add(MyPasswords.const_Password, mCollection)
        End If

        Connect2Server.GetConnect2Server(MyPasswords.mLicense_MY)
        LicenseManagerApp.LicenseMYSwitched()
        InstalledApp.LicenseMYSwitched()
        AppBundle.LicenseMYSwitched()
    End Sub
    Public Shared Function Load_License_MY_FromFile(ByVal filepath As String) As Boolean
        Return MyPasswords.Load_License_MY_FromFile(filepath)
    End Function
    Public Shared Sub Load_License_MY(ByVal LicenseMY As Object)
        MyPasswords.Load_License_MY(LicenseMY)
    End Sub
    ''' <summary>
    ''' Splits a code such as "ABC.3" into "ABC", written back through ByRef, and returns 3. A code
    ''' without a dot returns 0. If the text after the first dot is not an integer, the conversion
    ''' throws before iCode is cut. The exception is swallowed, so "ABC.x" returns 0 and stays
    ''' "ABC.x".
    ''' </summary>
    Private Shared Function Get_iCode_Version(ByRef iCode As String) As Integer
        If iCode.Contains(".") Then
            Dim dotpos = iCode.IndexOf(".")
            Dim i As Integer
            Try
                i = iCode.Substring(dotpos + 1)
                iCode = iCode.Substring(0, dotpos)
            Catch
            End Try
            Return i
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Switches the active License_MY before it checks the password, and a wrong password throws.
    ''' An empty iCode always creates a new License, added without a key, so every such call adds
    ''' another instance. A non-empty iCode reuses the instance already in the collection. If the
    ''' requested version is higher, that instance moves to the new version and reads its registry
    ''' state again. A new keyed license may also be queued for an update notification.
    ''' </summary>
    Public Shared Function NewLicense(ByVal initOptions As LicenseOptions, ByVal passWord As String) As License
        Try
            MyPasswords.Switch_License_My(passWord)
            If passWord <> MyPasswords.const_Password Then
                Throw New Exception("Invalid access to License dll")
            End If
            '____________________________________
            Dim result As License
            If initOptions.iCode = "" Then
                result = New License
                result.InitLicense(initOptions)
                mCollection.Add(result)
                FixAutoVersionLic(result)
            Else
                ' A version written inside the code, as "ABC.2", is used only when no explicit
                ' iCode_Version was given.
                If initOptions.iCode_Version = 0 AndAlso initOptions.iCode.Contains(".") Then
                    Dim iCode_ = initOptions.iCode
                    initOptions.iCode_Version = Get_iCode_Version(iCode_)
                    initOptions.iCode = iCode_
                End If
                If mCollection.Contains(initOptions.iCode) Then
                    result = mCollection(initOptions.iCode)
                    If result.mOptions.iCode_Version < initOptions.iCode_Version Then
                        result.mOptions.iCode_Version = initOptions.iCode_Version
                        result.mLicensed = False
                        result.readLicenselic()
                    End If
                Else
                    ' In VB, comparing a string with Nothing by = is also true for "", so an empty
                    ' ProductName is rejected as well.
                    If initOptions.ProductName = Nothing OrElse initOptions.ProductVersion Is Nothing Then
                        Throw New Exception("License info is not suffice. Please check Product Name, App Path, Product Version.")
                    End If
                    result = New License
                    result.InitLicense(initOptions)
                    mCollection.Add(result, result.mOptions.iCode)
                    FixAutoVersionLic(result)
                    '____________config notifier
                    Dim config = LicenseConfig.GetConfig(Nothing)
                    ' NoNotification is checked a second time after pReadSettings(True) reloads
                    ' the settings from storage.
                    If Not config.NoNotification Then
                        config.pReadSettings(True)
                        If Not config.NoNotification Then
                            Dim delt = Now - config.LastNotification
                            ' A negative gap, where the last notification time lies in the future,
                            ' is skipped. For example, with a one-day interval and a last
                            ' notification three hours ago, nothing is queued.
                            If delt.TotalSeconds >= 0 AndAlso delt > config.NotificationMinInterval Then
                                If LicenseToCheckUpdates Is Nothing Then
                                    LicenseToCheckUpdates = New List(Of License)
                                End If
                                LicenseToCheckUpdates.Add(result)
                                ' Only the license that starts the batch hooks GenerateDone and
                                ' starts generation. Licenses added before it finishes are handled
                                ' by the same callback.
                                If LicenseToCheckUpdates.Count = 1 Then
                                    AddHandler LicenseManagerApp.GenerateDone, AddressOf LicenseManagerAppsGenerateDone
                                    LicenseManagerApp.Generate(True, False)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            Return result
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Acts only when the product version is 0.0, as set by SetPurchaseTrial or
    ''' automaticallyCreateLicense. It then takes the version of the best-matching installed app. A
    ''' failed lookup, an empty result or an unparsable version leaves 0.0 in place.
    ''' </summary>
    Private Shared Sub FixAutoVersionLic(ByVal res As License)
        If res.mOptions.ProductVersion.Major = 0 AndAlso res.mOptions.ProductVersion.Minor = 0 Then
            Dim vs As String
            Try
                vs = res.BestMatchedInstalledAppVersion()
            Catch ex As Exception
                Return
            End Try
            If vs <> "" Then
                Try
                    res.mOptions.ProductVersion = New Version(vs)
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Unhooks itself first, so it runs once for each Generate. Each queued license is linked both
    ''' ways to the manager app whose iCode matches without regard to case. When the app's
    ''' UpdateVersion is newer than its CurrentVersion, a notification is shown. At most one
    ''' notification is shown, and unparsable versions are skipped. The queue is cleared at the end.
    ''' </summary>
    Private Shared Sub LicenseManagerAppsGenerateDone()
        Dim notified As Boolean
        RemoveHandler LicenseManagerApp.GenerateDone, AddressOf LicenseManagerAppsGenerateDone
        If LicenseToCheckUpdates IsNot Nothing Then
            For Each lappman In LicenseManagerApp.mCollection
                For Each lic In LicenseToCheckUpdates
                    If lappman.iCode.ToUpper = lic.mOptions.iCode.ToUpper Then
                        lappman.AssocLicense = lic

                        If Not lic.mOptions.AssocLicenseManagerApp.Contains(lappman) Then
                            lic.mOptions.AssocLicenseManagerApp.Add(lappman)
                        End If

                        Try
                            Dim avail = New Version(lappman.UpdateVersion)
                            If avail > lappman.CurrentVersion Then
                                ShowUpdateDesktopNotification2(lic, "", False)
                                notified = True
                                ' This leaves only the inner loop. The check after it also leaves
                                ' the outer loop, so manager apps after the notified one are not
                                ' linked.
                                Exit For
                            End If
                        Catch
                        End Try
                    End If
                Next
                If notified Then Exit For
            Next
            LicenseToCheckUpdates.Clear()
        End If
    End Sub
    ''' <summary>
    ''' LastNotification is saved before launching, so the throttling in NewLicense counts from now
    ''' even if no helper executable is found. The helper is looked for next to the running
    ''' application first, then in the shared folder under CommonApplicationData. The lic argument
    ''' is used only for the activation-window variant, which passes lic.Name.
    ''' </summary>
    Friend Shared Sub ShowUpdateDesktopNotification2(ByVal lic As License, ByVal Message As String, Optional ByVal showActivationWindow As Boolean = False)
        If Message = Nothing Then Message = ""
        Dim config = LicenseConfig.GetConfig(Nothing)
        config.LastNotification = Now
        config.Config_Save()
        Dim pathLicenseForApps As String = ""
        pathLicenseForApps = IO.Path.Combine(My.Application.Info.DirectoryPath, "License For Apps.exe")
        If Not IO.File.Exists(pathLicenseForApps) Then
            pathLicenseForApps = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "FENROTOR World", "Shared Files", "License For Apps.exe")
        End If
        If IO.File.Exists(pathLicenseForApps) Then
            Dim s As New ProcessStartInfo(pathLicenseForApps, "")
            With s
                .WindowStyle = ProcessWindowStyle.Normal
                Dim license_MY_path As String = MyPasswords.GetLicenseMYFilePath(Nothing)
                If showActivationWindow Then
                    ' The helper takes "4.3" as its first argument, then a command word, then the
                    ' License_MY path and the message.
                    .Arguments = $"""4.3"" ShowActivationNotification ""{license_MY_path}"" ""{Message}"" ""{lic.Name}"""
                Else
                    .Arguments = $"""4.3"" ShowDesktopNotification ""{license_MY_path}"" ""{Message}"""
                End If
            End With
            Process.Start(s)
        End If
    End Sub

    ''' <summary>
    ''' Get_iCode_Version strips any ".n" suffix from appCode through ByRef, so the lookup uses the
    ''' bare code and the version is dropped. A wrong password shows a message and returns Nothing.
    ''' A code that is not in the collection makes the Collection lookup throw.
    ''' </summary>
    Public Shared Function NewLicense(ByVal appCode As String, ByVal passWord As String) As License
        MyPasswords.Switch_License_My(passWord)
        Get_iCode_Version(appCode)
        If passWord <> MyPasswords.const_Password Then
            md_Commons.MessageBoxShow("Invalid license", Nothing)
            Return Nothing
        End If
        Return mCollection(appCode)
    End Function
    Public Shared Sub ActivateApps_ShowUpdateOnly(ByVal pass As String)
        ActivateApps0(pass, 0, , True)
    End Sub

    Public Shared Sub ActivateApps_ShowApp(ByVal pass As String, ByVal appname As String)
        ActivateApps0(pass, 0, , False, appname)
    End Sub

    ''' <summary>
    ''' While this is set, PutNotificationAboutDayLeftToPendingList returns before it shows anything
    ''' or increments the notification count.
    ''' </summary>
    Public Shared Property TemporaryNoNotification As Boolean
        Get
            Return frmActivateApps_Is_On_Suppress_Notification
        End Get
        Set(value As Boolean)
            frmActivateApps_Is_On_Suppress_Notification = value
        End Set
    End Property
    Friend Shared Property frmActivateApps_Is_On_Suppress_Notification As Boolean
    Public Shared Sub ActivateApps(ByVal pass As String)
        ActivateApps0(pass)
    End Sub
    Public Shared Sub ActivateApps(ByVal pass As String, Optional ByVal ParentHWN As Long = 0,
                                   Optional ByVal NoAutomaticallyCreateLicense As Boolean = False)
        ActivateApps0(pass, ParentHWN, NoAutomaticallyCreateLicense)
    End Sub

    ''' <summary>
    ''' Closes any earlier window, switches License_MY and reloads the settings. It then starts the
    ''' license mapping in the background and shows the activation form. When a parent handle is
    ''' given, the form is shown modeless and owned by that native window. If that fails, or no
    ''' handle is given, it falls back to a modal dialog.
    ''' </summary>
    Private Shared Sub ActivateApps0(ByVal pass As String, Optional ByVal ParentHWN As Long = 0,
                                      Optional ByVal NoAutomaticallyCreateLicense As Boolean = False,
                                      Optional ByVal UpdateOnly As Boolean = False,
                                      Optional ByVal appname2activate As String = Nothing)
        If mfrmActivateApps IsNot Nothing Then
            Try
                mfrmActivateApps.Close()
            Catch
            End Try
        End If
        MyPasswords.Switch_License_My(pass)
        LicenseConfig.GetConfig(Nothing).pReadSettings(True)
        ' This is a shared field, so the value also holds for every later
        ' MapWithLicenseManagerApps call until the next ActivateApps0.
        License.NoAutomaticallyCreateLicense = NoAutomaticallyCreateLicense
        MapWithLicenseManagerApps(True, False)
        Dim frm = New frmActivateApps()
        mfrmActivateApps = frm
        frm.ShowUpdateAvailOnly = UpdateOnly
        frm.AppName2Activate = appname2activate
        If ParentHWN > 0 Then
            Try
                Dim win32 As New NativeWindow
                win32.AssignHandle(New IntPtr(ParentHWN))
                frm.Show(win32)
            Catch ex As Exception
                frm.ShowDialog()
                frm.TopMost = True
                frm.TopLevel = True
            End Try
        Else
            frm.ShowDialog()
        End If
    End Sub
    '____________________Static File___________________

    Private Sub SwitchToMyLicenseMY()
        ' Makes this instance's own License_MY active before anything else reads keys or
        ' passwords.
        MyPasswords.Switch_License_My(My_constPassword())
    End Sub

    ''' <summary>
    ''' Returns the password whose collection stores this exact object under its iCode. Licenses
    ''' added without a key, as NewLicense does for an empty iCode, are not found, and the result is
    ''' Nothing.
    ''' </summary>
    Private Function My_constPassword() As String
        For Each pass In mCollections.Keys
            Dim col = mCollections(pass)
            If col.Contains(mOptions.iCode) AndAlso col(mOptions.iCode) Is Me Then
                Return pass
            End If
        Next
        Return Nothing
    End Function
    Friend Function My_LicenseCollection() As Collection
        ' A Nothing password makes the Dictionary indexer throw.
        Return mCollections(My_constPassword())
    End Function
    Friend Function My_mLicense_MY() As Object
        Dim pass = My_constPassword()
        Return MyPasswords.mLicense_MYs(pass)
    End Function
    '______________________Non-Static File blow:

    Friend mActivationKey As String
    Public Function EnterActivationKey(Optional ByVal Message As String = "", Optional ByVal parentHWN As Long = 0) As String
        Return EnterActivationKey(Nothing, Message, parentHWN)
    End Function
    ''' <summary>
    ''' Free licenses return const_Licensed at once. If no parent window is given, the AutoCAD COM
    ''' window handle is used when available, and errors reading it are ignored. After the dialog
    ''' closes, the license is checked again with Licensed(False, False, False), and the method
    ''' returns const_Licensed or "".
    ''' </summary>
    Friend Function EnterActivationKey(ByVal LApp As LicenseManagerApp, Optional ByVal Message As String = "", Optional ByVal parentHWN As Long = 0) As String
        SwitchToMyLicenseMY()
        If mOptions.Free Then Return MyPasswords.const_Licensed

        Dim frm = New frmActivate
        If Message <> "" Then
            frm.lbMessage1.Text = Message
        End If
        frm.mLicense = Me
        frm.LApp = LApp
        Try
            If parentHWN = 0 And (mOptions.AcadAppCOM IsNot Nothing) Then parentHWN = mOptions.AcadAppCOM.HWND
        Catch ex As Exception
        End Try
        If parentHWN > 0 Then
            Try
                Dim win32 As New NativeWindow
                win32.AssignHandle(New IntPtr(parentHWN))
                ' The borrowed native handle is released after the modal dialog returns.
                frm.ShowDialog(win32)
                win32.ReleaseHandle()
            Catch ex As Exception
                frm.ShowDialog()
                frm.TopMost = True
                frm.TopLevel = True
            End Try
        Else
            frm.ShowDialog()
        End If
        If Me.Licensed(False, False, False) = MyPasswords.const_Licensed Then Return MyPasswords.const_Licensed
        Return ""
    End Function

    'do not use:
    Public Shared Sub Set99e794706fbe4e8a94c6d81e59b34196(ByVal Password As String)
        Try

            ' The decrypted text must hold three comma-separated parts, used in order as debug
            ' computer name, user name and window index. If decryption fails or there are too few
            ' parts, the empty Catch leaves the earlier values in place.
            Dim s = XProtocol.CynotiaCrypto.Decrypt(Password, "DEBUG_KEY_PLACEHOLDER").Split(",")
            Connect2Server.mdebugComputerName = s(0)
            Connect2Server.mdebugUserName = s(1)
            Connect2Server.mdebugWindowIndex = s(2)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Loads License_MY from the file, then adds the uppercased app name to the pending network-app
    ''' list unless a trimmed, uppercased entry already equals it. Check_Config_NetworkApps later
    ''' consumes that entry when a matching product calls Licensed.
    ''' </summary>
    Public Shared Sub SetNetworkLicenseAddress(ByVal serverAddress As String, ByVal portNumber As String, ByVal appname As String, ByVal License_MY_Path As String)
        MyPasswords.Load_License_MY_FromFile(License_MY_Path)
        Dim Config = LicenseConfig.GetConfig(Nothing)
        If appname <> "" Then
            appname = appname.ToUpper
            Dim value = Config.Config_PendingApps_ForSetupNetworkLicense
            If value = "" Then
                Config.Config_PendingApps_ForSetupNetworkLicense = appname
            Else
                Dim as2s() = value.Split(",")
                Dim found As Boolean
                For Each [each] In as2s
                    If appname = [each].Trim.ToUpper Then
                        found = True
                    End If
                Next
                If Not found Then
                    Config.Config_PendingApps_ForSetupNetworkLicense = value & "," & appname
                End If
            End If
        End If
        SetNetworkLicenseAddress(serverAddress, portNumber)
    End Sub
    Public Shared Sub SetPurchaseTrial(ByVal iCode As String, ByVal iCode_Version As String, ByVal pass As String, ByVal License_MY_Path As String)
        ' The file is loaded before the password check, so the check compares against the
        ' const_Password of that file.
        MyPasswords.Load_License_MY_FromFile(License_MY_Path)
        If pass <> MyPasswords.const_Password Then
            md_Commons.MessageBoxShow("Error in SetPurchaseTrial", Nothing)
            Return
        End If
        ' The options below are used only if no license with this iCode exists yet. Otherwise
        ' NewLicense returns the existing instance unchanged, and the "p" or "d" choice in
        ' GetOrSetUpRegisteredDate follows that instance's own IsPurchasedTrial.
        Dim options As New LicenseOptions With {.iCode = iCode}
        If iCode_Version <> "" Then
            ' The version string is converted to Integer implicitly, so non-numeric text throws.
            options.iCode_Version = iCode_Version
        End If
        options.ProductName = "Unknown"
        options.ProductVersion = New Version
        options.IsPurchasedTrial = True
        Dim lic = NewLicense(options, MyPasswords.const_Password)
        Dim dummy As Boolean
        ' Writes today's date under "p" when no date is stored yet, which starts the
        ' purchased-trial clock.
        lic.GetOrSetUpRegisteredDate(dummy)
    End Sub

    ''' <summary>
    ''' Lists AppPath for every license in the active collection, in collection order, including
    ''' empty paths.
    ''' </summary>
    Public Shared Function GetAppPaths(ByVal pass As String) As List(Of String)

        MyPasswords.Switch_License_My(pass)
        Dim res As New List(Of String)
        For Each lic As License In mCollection
            res.Add(lic.mOptions.AppPath)
        Next
        Return res
    End Function

    Private ReadOnly Property NoServer As Boolean
        Get
            Return Connect2Server.GetConnect2Server(My_mLicense_MY()).mMessenger.NoServer()
        End Get
    End Property
    Public Function NetworkStatus2Text(ByVal status As ServerStatus) As String
        Select Case status
            Case ServerStatus.LicenseOK
                Return "Network license received."
            Case ServerStatus.NoLicense
                Return "No license found on server."
            Case ServerStatus.NoOldLicense
                If NoServer Then
                    Return "No license. No Server."
                Else
                    Return "No license. Server does not respond."
                End If
            Case ServerStatus.OldLicenseOK
                If NoServer Then
                    Return "Temporarily using old license. No Server."
                Else
                    Return "Temporarily using old license. Server does not respond."
                End If

            Case ServerStatus.RunOutOfLicense
                Return "All licenses on server are in use."
            Case ServerStatus.NotYetInit
                Return "Not yet check."
            Case ServerStatus.LicensesAreLocked
                Return "Licenses are locked for a period of time."
            Case ServerStatus.LicenseAreLockedByUserAtOtherPC
                Return "License is being used by the user at other PC"
            Case ServerStatus.OldLevelLicenseFound
                Return "N/A: Licenses of lower level version found."
            Case Else
                Return "Error"
        End Select
    End Function
    ''' <summary>
    ''' A locked network license shows its remaining hours with up to two decimals; for example 1.5
    ''' gives "1.5 hrs" and 2 gives "2 hrs".
    ''' </summary>
    Public Function NetworkStatus2Text() As String
        If IsNetworkLicense Then
            If Status = ServerStatus.LicensesAreLocked Then
                Return $"Licenses are locked for {lockedTimePending.ToString("0.##")} hrs"
            Else
                Return NetworkStatus2Text(Status)
            End If
        Else
            Return "This is not a network license."
        End If
    End Function

    ''' <summary>
    ''' Starts as NotYetInit, which Licensed treats like an earlier failed attempt. Unless the
    ''' connection is in a frozen attempt, the first network check therefore shows the connecting
    ''' UI.
    ''' </summary>
    Friend Status As ServerStatus = ServerStatus.NotYetInit
    Friend lockedTimePending As Double
    Public ReadOnly Property NetworkStatus As ServerStatus
        Get
            Return Status
        End Get
    End Property

    ''' <summary>
    ''' Friend, so instances come only from NewLicense inside this assembly.
    ''' </summary>
    Friend Sub New()
    End Sub

    Friend mOptions As LicenseOptions
    ''' <summary>
    ''' Ignored for free licenses. Spaces are removed, and the key is saved as "z" in the registry
    ''' key that has no version. A non-network key that carries an expiry date valid for this
    ''' computer switches the license to the registry day-count trial. The date is stored with a
    ''' "&gt;" prefix under "p" for purchased trials and under "d" otherwise, and
    ''' GetOrSetUpRegisteredDate reads "&gt;" as an end date. Errors are shown in a message box.
    ''' </summary>
    Friend Property ActivationKey As String
        Get
            Return mActivationKey
        End Get
        Set(ByVal value As String)
            If mOptions.Free Then Return
            value = value.Trim
            value = value.Replace(" ", "")
            mActivationKey = value
            Try
                Dim regkey As New LicenseRegKey(Me, -1)
                regkey.SetValue("z", mActivationKey)
                If Not mActivationKey Like "Network*" Then
                    Dim expiredDate = LicenseExtendedTo(mActivationKey)
                    If expiredDate <> "" Then
                        SwitchToReadRegMode()
                        If mOptions.IsPurchasedTrial Then
                            regkey.SetValue("p", ">" & expiredDate)
                        Else
                            regkey.SetValue("d", ">" & expiredDate)
                        End If
                    End If
                End If
            Catch ex As Exception
                md_Commons.MessageBoxShow("Can't save ActivationKey to activate the app: " & ex.Message, Nothing)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Forces the registry day-count trial. ModelSpaceCount, value 0, becomes RegistryRead, and
    ''' TrialLimit is always set to 30. TrialOK keeps the previous limit so it can go back to count
    ''' mode.
    ''' </summary>
    Private Sub SwitchToReadRegMode()
        If mOptions.TrialMode = 0 Then
            mOptions.TrialMode = TrialMode.RegistryRead
        End If
        mOptions.TrialLimit = 30
    End Sub
    ''' <summary>
    ''' Accepts two forms: "expired date = yyyyMMdd &gt; key", or eight digits followed by "a" and
    ''' the key. In the second form the key starts after the ninth character. The key must pass
    ''' CheckKeyGen against the computer ID plus "expireddate=" and the date. For version 0 a key
    ''' from the old generator is also accepted. On success the date comes back as "#" and the hex
    ''' of Date.ToBinary; every failure returns Nothing.
    ''' </summary>
    Friend Function LicenseExtendedTo(ByVal EnterKey As String) As String
        If mOptions.Free Then Return Nothing

        Dim EnterKeyTest = EnterKey.ToLower

        ' Only the lowercased copy is matched against the patterns; the original casing is kept
        ' for the key that is checked.
        If Not (EnterKeyTest Like "expired*date*=*" OrElse EnterKeyTest Like "########a*") Then Return Nothing
        Dim expiredDate = ""
        Try
            If EnterKeyTest Like "expired*date*=*" Then
                ' Without a ">" there is no s(1), and the resulting exception is caught and
                ' returns Nothing.
                Dim s = EnterKey.Split(">")
                expiredDate = s(0).TrimEnd
                EnterKey = s(1).TrimStart
                expiredDate = expiredDate.Split("=")(1).TrimStart
            Else
                expiredDate = EnterKey.Substring(0, 8)
                EnterKey = EnterKey.Substring(9)
            End If

            Dim passed = False
            If MyPasswords.CheckKeyGen(EnterKey, mOptions.iCode, mOptions.iCode_Version, MyPasswords.ComputerID() & "expireddate=" & expiredDate) Then
                passed = True
            ElseIf mOptions.iCode_Version = 0 AndAlso MyPasswords.KeyGen_Old(MyPasswords.ComputerID_SingleLicense_Old(mOptions.UseComputerNameAsID) & "expireddate=" & expiredDate, mOptions.iCode) = EnterKey Then
                passed = True
            End If
            If passed Then
                Dim d = Date.ParseExact(expiredDate, "yyyyMMdd", Nothing)
                expiredDate = "#" & Hex(d.ToBinary)
                Return expiredDate
            End If
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks for "p" in the user scope first, then in the admin scope. An admin value is copied up
    ''' when running elevated. Any non-empty "p" value marks a purchased trial.
    ''' </summary>
    Private Function InitCheckIsPurchasedTrial(ByVal regkey As LicenseRegKey) As Boolean
        Dim expiredDate = regkey.GetValue("p", False)
        If expiredDate = "" Then
            expiredDate = regkey.GetValue("p", True)
            If (expiredDate <> "") AndAlso AdminElevated Then
                regkey.ElevateValue("p")
            End If
        End If
        If expiredDate <> "" Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Takes the first non-empty value, in the order "p" user, "p" admin, "d" user, "d" admin. The
    ''' trial counts as extended only if that value starts with "&gt;", as the ActivationKey setter
    ''' writes it. A "p" value without "&gt;" therefore hides any "d" value.
    ''' </summary>
    Private Function InitCheckIsExtentTrial(ByVal regkey As LicenseRegKey) As Boolean
        Dim expiredDate = regkey.GetValue("p", False)
        If expiredDate = "" Then
            expiredDate = regkey.GetValue("p", True)
            If expiredDate = "" Then
                expiredDate = regkey.GetValue("d", False)
                If expiredDate = "" Then
                    expiredDate = regkey.GetValue("d", True)
                End If
            End If
        End If
        If expiredDate <> "" AndAlso expiredDate.StartsWith(">") Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Makes sure the list of associated manager apps exists, because the mapping code adds to it
    ''' without a check. The registry state is then loaded.
    ''' </summary>
    Private Sub InitLicense(ByVal initOptions As LicenseOptions)
        mOptions = initOptions
        If mOptions.AssocLicenseManagerApp Is Nothing Then
            mOptions.AssocLicenseManagerApp = New List(Of LicenseManagerApp)()
        End If
        readLicenselic()
    End Sub


    ''' <summary>
    ''' Checks in this order: a full license with connecting UI allowed, then the trial, then either
    ''' "True" or the activation dialog. CheckTrialOnly skips the first step.
    ''' </summary>
    Public Function CheckLicenseOrTrial(Optional ByVal NoOpenAct As Boolean = False, Optional ByRef dayleft As Integer = 0,
                                        Optional ByVal CheckTrialOnly As Boolean = False) As String
        SwitchToMyLicenseMY()

        ' Passing False for ReturnTrueIfIsWithinPurchaseTrial leaves purchased trials to TrialOK
        ' below, which also fills dayleft.
        If (Not CheckTrialOnly) AndAlso Licensed(True, False, False) = MyPasswords.const_Licensed Then Return MyPasswords.const_Licensed

        If TrialOK(dayleft) = MyPasswords.const_Licensed Then Return MyPasswords.const_Licensed
        If NoOpenAct Then
            Return "True"
        Else
            Return EnterActivationKey()
        End If
    End Function
    Public ReadOnly Property IsNetworkLicense As Boolean
        Get
            If mOptions.NoNetworkLicense Then Return False
            Return mActivationKey Like "Network*"
        End Get
    End Property

    ''' <summary>
    ''' When the license is for all users but the process is not elevated, the helper is started
    ''' with the "runas" verb. It receives the encrypted "Name|iCodeAndVersion" and the License_MY
    ''' path, and the in-memory state is cleared after it exits, whatever it did. Otherwise
    ''' "Deactivated" is written as "z", and License.lic, Key.txt and License.ini in AppPath are
    ''' deleted, with errors ignored.
    ''' </summary>
    Public Sub Deactivate()
        If mOptions.Free Then Return
        SwitchToMyLicenseMY()
        If mLicensed AndAlso ForAllUser AndAlso Not AdminElevated Then
            Dim pathLicenseForApps As String = ""
            pathLicenseForApps = IO.Path.Combine(My.Application.Info.DirectoryPath, "License For Apps.exe")
            Dim s As New ProcessStartInfo(pathLicenseForApps, "")
            s.UseShellExecute = True
            s.Verb = "runas"
            With s
                .WindowStyle = ProcessWindowStyle.Normal
                Dim data1 = ""
                Dim license_MY_path As String = MyPasswords.GetLicenseMYFilePath(Nothing)
                If license_MY_path Is Nothing Then license_MY_path = ""
                data1 &= Name & "|" & mOptions.iCodeAndVersion()
                data1 = XProtocol.CynotiaCrypto.Encrypt(data1, MyPasswords.const_Password)
                .Arguments = $"""4.3"" Deactivate ""{data1}"" ""{license_MY_path}"""
            End With
            Try
                Process.Start(s).WaitForExit()
            Catch ex As Exception
                md_Commons.MessageBoxShow("Process Run Error: " & ex.Message, Nothing)
            End Try

            mLicensed = False
            mActivationKey = ""
            Return
        End If
        Dim regkey As New LicenseRegKey(Me, -1)
        ' customicodeversion is above 0 only when readLicenselic found the key under a higher
        ' version, so the deactivation is written to that version's key.
        If customicodeversion > 0 Then
            regkey = New LicenseRegKey(Me, customicodeversion)
        End If
        Try
            regkey.SetValue("z", "Deactivated")
        Catch ex As Exception
            md_Commons.MessageBoxShow("Registry SetValue Error: " & ex.Message, Nothing)
        End Try
        Try
            Dim filenames = {"License.lic", "Key.txt", "License.ini"}
            If mOptions.AppPath <> "" Then
                For Each filename In filenames
                    filename = IO.Path.Combine(mOptions.AppPath, filename)
                    If IO.File.Exists(filename) Then
                        Try
                            IO.File.Delete(filename)
                        Catch
                        End Try
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        mLicensed = False
        mActivationKey = ""
    End Sub

    ''' <summary>
    ''' Returns const_Licensed or "True", where "True" means not licensed. Order: free products; the
    ''' cached mLicensed; dropping a network key when network licensing is off; the special key; a
    ''' fresh registry read; then either a server check or local key validation. If both fail, a
    ''' pending network-app entry or a purchased trial can still grant use.
    ''' </summary>
    Public Function Licensed(Optional showConnecting As Boolean = False,
                             Optional ByVal IgnorePreFailedAttempts As Boolean = False,
                             Optional ByVal ReturnTrueIfIsWithinPurchaseTrial As Boolean = True) As String
        If mOptions.Free Then
            Return MyPasswords.const_Licensed
        End If
        SwitchToMyLicenseMY()

        If mLicensed Then Return MyPasswords.const_Licensed

        If mActivationKey Like "Network*" AndAlso mOptions.NoNetworkLicense Then
            mActivationKey = ""
        End If

        'test special key
        If mOptions.SpecialKey <> "" AndAlso mActivationKey = mOptions.SpecialKey Then
            ' A special key that is not network-like reaches NotNetworkLicense with mLicensed
            ' already set, so the fresh key is written to the registry there.
            mLicensed = True
        ElseIf mActivationKey Like "Network*" = False Then
            readLicenselic()
            If mLicensed Then Return MyPasswords.const_Licensed
        End If

        If Not mActivationKey Like "Network*" Then GoTo NotNetworkLicense
LastCheckOK: 'and  mActivationKey like network*
        ' After a failed or unstarted check the attempt counter always grows, but the connecting
        ' UI is forced only outside a frozen period.
        If Not IgnorePreFailedAttempts Then
            If Status = ServerStatus.NoOldLicense OrElse
Status = ServerStatus.OldLicenseOK OrElse
Status = ServerStatus.NotYetInit Then
                Dim frozen = Connect2Server.GetConnect2Server(Me).IsInFrozenAttempt()
                Connect2Server.GetConnect2Server(Me).noserverAttempts += 1
                If Not frozen Then
                    showConnecting = True
                End If
            End If
        End If
        Try
            ' Server exceptions are ignored and lead to "True".
            If Connect2Server.GetConnect2Server(Me).Check(Me, showConnecting) Then Return MyPasswords.const_Licensed
        Catch ex As Exception
        End Try
        GoTo TrialOK

NotNetworkLicense:
        Dim activK = mActivationKey
        Dim oldLicKey = ""
        If Not mLicensed Then
            ' Only version 0 builds an old-format key. Other versions use "N/A" in its place, so
            ' they are checked by CheckKeyGen.
            If mOptions.iCode_Version = 0 Then
                oldLicKey = MyPasswords.KeyGen_Old(MyPasswords.ComputerID_SingleLicense_Old(mOptions.UseComputerNameAsID), mOptions.iCode)
            Else
                oldLicKey = "N/A"
            End If
            If mActivationKey <> "" Then
                activK = mActivationKey.Replace("-", vbCrLf)
                activK = mActivationKey.Replace(";", vbCrLf)
                activK = mActivationKey.Replace(",", vbCrLf)
                activK = mActivationKey.Replace(" ", "")
            End If
            ' Candidate keys are separated by CRLF, and each non-empty line is tried in turn. A
            ' candidate passes as the old key with or without a leading "A", or through
            ' CheckKeyGen with or without a leading "A".
            For Each k In activK.Split({vbCrLf}, StringSplitOptions.None)
                If k <> "" Then
                    If Not oldLicKey = "" Then
                        If k = oldLicKey OrElse k = "A" & oldLicKey Then
                            mLicensed = True : Exit For
                        End If
                    End If

                    If MyPasswords.CheckKeyGen(k, mOptions.iCode, mOptions.iCode_Version, Nothing) Then
                        mLicensed = True : Exit For
                    ElseIf k.StartsWith("A") Then
                        k = k.Substring(1)
                        If MyPasswords.CheckKeyGen(k, mOptions.iCode, mOptions.iCode_Version, Nothing) Then
                            mLicensed = True : Exit For
                        End If
                    End If
                End If
            Next
        End If
        If mLicensed Then
            Try
                Dim regkey = New LicenseRegKey(Me, -1)
                ' Whatever key was accepted, the registry receives a key freshly generated for
                ' this computer, and ForAllUser follows the current elevation.
                mActivationKey = MyPasswords.KeyGen(MyPasswords.ComputerID(), mOptions.iCode, mOptions.iCode_Version)
                regkey.SetValue("z", mActivationKey)
                mForAllUser = AdminElevated
            Catch ex As Exception
            End Try
            Return MyPasswords.const_Licensed
        End If

        ' Going through the ActivationKey setter also saves "Network License" to the registry
        ' before the jump to the network check.
        If Check_Config_NetworkApps() Then
            mActivationKey = "Network License"
            ActivationKey = mActivationKey
            GoTo LastCheckOK

        ElseIf mOptions.IsPurchasedTrial And ReturnTrueIfIsWithinPurchaseTrial Then
            Dim tt As Integer
            If TrialOK(tt) = MyPasswords.const_Licensed Then
                Return MyPasswords.const_Licensed
            End If
        End If
TrialOK:
        Return "True"
    End Function

    Public ReadOnly Property IsPurchaseTrial As Boolean
        Get
            Return mOptions.IsPurchasedTrial
        End Get
    End Property
    Public ReadOnly Property NoNetworkLicense As Boolean
        Get
            Return mOptions.NoNetworkLicense
        End Get
    End Property


    Public Function ThisDrawing() As Object
        If mOptions.AcadAppCOM Is Nothing Then Return Nothing
        Return mOptions.AcadAppCOM.ActiveDocument
    End Function
    ''' <summary>
    ''' Free licenses return "True" here; it is Licensed and EnterActivationKey that give free
    ''' products const_Licensed. Purchased trials always count days in the registry. If such a trial
    ''' has run out and the license was first in count mode, the code goes back to ModelSpaceCount
    ''' with the saved limit and tests the drawing. That mode change stays in mOptions.
    ''' </summary>
    Public Function TrialOK(Optional ByRef dayleft As Integer = 0, Optional ByRef isExtended As Boolean = False) As String
        If mOptions.Free Then Return "True"
        SwitchToMyLicenseMY()
        Dim ModelSpaceCountMode = mOptions.TrialMode = TrialMode.ModelSpaceCount
        Dim DefLimit = mOptions.TrialLimit
        Dim TimeIsUp As Boolean
        If mOptions.IsPurchasedTrial Then
            SwitchToReadRegMode()
        End If
        If mOptions.TrialMode <> TrialMode.ModelSpaceCount Then GoTo RegMode
CountMode:
        ' With no drawing open there is nothing to count, so the trial passes. For example, with a
        ' limit of 500, 499 objects pass and 500 fail.
        If Me.ThisDrawing() Is Nothing Then Return MyPasswords.const_Licensed
        If Me.ThisDrawing().Modelspace.Count < mOptions.TrialLimit Then
            Return MyPasswords.const_Licensed
        Else
            Return "True"
        End If
RegMode:
        Dim c = Today
        Dim datesetup, datecount As Date
        Try
            datesetup = GetOrSetUpRegisteredDate(TimeIsUp)
        Catch ex As Exception
            md_Commons.MessageBoxShow("Error occurs when access Window Registry. Trial period can't start. " & vbCrLf & ex.Message, Nothing)
            Return "True"
        End Try

        ' With an end date the stored date is the deadline; otherwise the deadline is the start
        ' date plus TrialLimit days.
        If TimeIsUp Then
            datecount = datesetup
        Else
            datecount = datesetup.AddDays(mOptions.TrialLimit)
        End If
        isExtended = TimeIsUp

        ' TimeSpan.Days truncates toward zero. With a limit of 30 and a start five days ago,
        ' dayleft is 25 and the trial passes.
        dayleft = datecount.Subtract(c).Days
        ' More days left than the limit means the start date lies in the future. Moving c one day
        ' past the deadline fails the trial; for example, a start 10 days ahead gives dayleft 40,
        ' which is over 30.
        If Not TimeIsUp AndAlso dayleft > mOptions.TrialLimit Then
            c = datecount.AddDays(1)
        End If
        ' Called before the outcome is decided, but the callee itself ignores negative dayleft.
        PutNotificationAboutDayLeftToPendingList(Me, dayleft)
        If datecount >= c Then
            Return MyPasswords.const_Licensed
        Else
            If ModelSpaceCountMode Then
                mOptions.TrialMode = TrialMode.ModelSpaceCount
                mOptions.TrialLimit = DefLimit
                GoTo CountMode
            Else
                Return "True"
            End If
        End If
    End Function
    ''' <summary>
    ''' Runs only while no License_MY object is loaded. It notifies when dayleft is at or below the
    ''' configured start, at least two days have passed since the last notice, fewer than three
    ''' notices were shown, dayleft is not negative and notifications are not suppressed. Example:
    ''' start 7, dayleft 5, last notice three days ago, count 1, so a notice is shown and the count
    ''' becomes 2.
    ''' </summary>
    Private Shared Sub PutNotificationAboutDayLeftToPendingList(ByVal license As License, ByVal dayleft As Integer)
        If MyPasswords.mLicense_MY IsNot Nothing Then Return
        Dim config = LicenseConfig.GetConfig(Nothing)
        If dayleft > config.DaysLeftToStartExpirationNotification Then Return
        Dim LastExpirationNotification = config.LastExpirationNotification(license.Name)
        If Now - LastExpirationNotification < TimeSpan.FromDays(2) Then Return
        Dim expirationNotificationCount = config.ExpirationNotificationCount(license.Name)
        If expirationNotificationCount >= 3 OrElse dayleft < 0 Then Return
        Dim msgDayleft As String
        If dayleft = 1 Then
            msgDayleft = " day"
        Else
            msgDayleft = " days"
        End If
        If frmActivateApps_Is_On_Suppress_Notification Then Return
        ShowUpdateDesktopNotification2(license, dayleft & msgDayleft & " left in the trial period of " & license.Name & vbCrLf & "Click here to go to the Activation Window.", True)

        config.ExpirationNotificationCount(license.Name) = expirationNotificationCount + 1
        config.LastExpirationNotification(license.Name) = Now
        config.Config_Save()
    End Sub
    Public ReadOnly Property Version As Version
        Get
            Return mOptions.ProductVersion
        End Get
    End Property
    ''' <summary>
    ''' Refreshes the installed-app list, then tries the product name as it is, then with " for
    ''' AutoCAD", then with " for BricsCAD". It returns "" if none of them matches.
    ''' </summary>
    Public Function BestMatchedInstalledAppVersion() As String
        InstalledApp.LicenseMYSwitched()
        Dim ist = InstalledApp.BestMatched(Name)
        If ist Is Nothing Then
            ist = InstalledApp.BestMatched(Name & " for AutoCAD")
        End If
        If ist Is Nothing Then
            ist = InstalledApp.BestMatched(Name & " for BricsCAD")
        End If

        If ist Is Nothing Then
            Return ""
        End If
        Return ist.CurrentVersion
    End Function

    Friend Shared Function GetAssemblyInfo(ByVal dllPath As String) As System.Reflection.AssemblyName
        Try
            Return System.Reflection.AssemblyName.GetAssemblyName(dllPath)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' An invalid versionmin throws to the caller, because it is parsed outside the Try. An
    ''' unreadable assembly gives Nothing, and the resulting null access is caught and returns
    ''' False.
    ''' </summary>
    Friend Shared Function CheckLicenseForApps_Version(ByVal versionmin As String, ByVal licforapppath As String) As Boolean
        Dim ver = New Version(versionmin)
        Try
            If GetAssemblyInfo(licforapppath).Version >= ver Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Set by automaticallyCreateLicense. readLicenselic2 only looks for an extended trial in the
    ''' registry when this flag is set.
    ''' </summary>
    Friend Property IsAutomaticallyCreatedByLicenseExtension As Boolean

    Friend Shared Event MapWithLicenseManagerAppsDone2 As LicenseManagerApp.GenerateDoneEventHandler
    ''' <summary>
    ''' Does nothing until a collection is active. In async mode the pairing finishes in the
    ''' GenerateDone callback; otherwise it runs as soon as Generate returns.
    ''' </summary>
    Friend Shared Sub MapWithLicenseManagerApps(Optional ByVal RunAsync As Boolean = False, Optional ByVal ForceDownload As Boolean = False)
        If mCollection Is Nothing Then Return
        If RunAsync Then
            AddHandler LicenseManagerApp.GenerateDone, AddressOf MapWithLicenseManagerAppsGenerateDone
        End If
        LicenseManagerApp.Generate(RunAsync, ForceDownload)
        If Not RunAsync Then
            MapWithLicenseManagerApps2()
        End If
    End Sub
    Private Shared Sub MapWithLicenseManagerAppsGenerateDone()
        MapWithLicenseManagerApps2()
    End Sub
    ''' <summary>
    ''' Runs only if generation had no error, or fell back to a saved download. Pass one links
    ''' licenses and manager apps whose iCodes are equal without regard to case. Pass two sorts the
    ''' name matches by score and assigns them greedily. Pass three creates licenses for unlinked
    ''' apps that have an installed match, and bundles are mapped last. The done event is raised
    ''' even when the mapping was skipped.
    ''' </summary>
    Friend Shared Sub MapWithLicenseManagerApps2(Optional ByVal temprun As Boolean = False)
        RemoveHandler LicenseManagerApp.GenerateDone, AddressOf MapWithLicenseManagerAppsGenerateDone
        If LicenseManagerApp.mError Is Nothing OrElse LicenseManagerApp.mError.Message = "Saved download used" Then
            Dim map As New List(Of Object)
            For Each lic As License In mCollection
                For Each lappman In LicenseManagerApp.mCollection
                    If lic.mOptions.iCode.ToUpper = lappman.iCode.ToUpper Then
                        If lic.mOptions.iCode <> "" Then
                            If Not lic.mOptions.AssocLicenseManagerApp.Contains(lappman) Then
                                lic.mOptions.AssocLicenseManagerApp.Add(lappman)
                            End If
                            lappman.AssocLicense = lic
                        ElseIf lic.mOptions.iCode = "" Then
                            Dim matchResult = CommonStrings.MatchTexts(lappman.Name, lic.Name, False, {MyPasswords.MatchAppsNameShouldOmitThisText})
                            Const MatchThreshold As Double = 80
                            If matchResult >= MatchThreshold Then
                                map.Add(New Object() {matchResult, lic, lappman})
                            End If
                        End If
                    End If
                Next
            Next

            ' A temporary run stops after the exact-code links, without fuzzy mapping, bundles or
            ' the done event.
            If temprun Then Exit Sub
            MapSort(map)
            For Each line As Object In map
                Dim matchResult As Double = line(0)
                Dim lic As License = TryCast(line(1), License)
                Dim lappman As LicenseManagerApp = TryCast(line(2), LicenseManagerApp)
                ' Greedy one-to-one pairing in descending score order. If a license scores 95 with
                ' app A and 85 with app B, it gets A. B is then skipped because the license
                ' already has an associated app.
                If lappman.AssocLicense Is Nothing AndAlso lic.mOptions.AssocLicenseManagerApp.Count <= 0 Then

                    If Not lic.mOptions.AssocLicenseManagerApp.Contains(lappman) Then
                        lic.mOptions.AssocLicenseManagerApp.Add(lappman)
                    End If
                    lappman.AssocLicense = lic
                End If
            Next
            '____________________________________________________________________
            If Not NoAutomaticallyCreateLicense Then
                'map unmap lic man app with auto created lic
                Dim i = 0
                For Each lappman In LicenseManagerApp.mCollection
                    If lappman.AssocLicense Is Nothing AndAlso lappman.MatchedInstalledApp IsNot Nothing Then
                        automaticallyCreateLicense(lappman, Nothing)
                        i += 1
                    End If
                Next
            End If

            '____________________________________________________________________
            Try
                AppBundle.InitAll(MyPasswords.const_Package_CompanyDetail_Wildcard)
                AppBundle.GetUpdateInfo()
                MapWithAppBundles()
            Catch ex As Exception
                md_Commons.MessageBoxShow("Map bundles error: " & ex.Message, Nothing)
            End Try
        End If
        RaiseEvent MapWithLicenseManagerAppsDone2()
    End Sub
    ''' <summary>
    ''' Pairs licenses with bundles one-to-one, taking name-match scores of 80 or more in descending
    ''' order. A license or bundle that is already linked is not paired again. Manager apps are then
    ''' matched with bundles.
    ''' </summary>
    Private Shared Sub MapWithAppBundles()
        Dim map As New List(Of Object)
        For Each lic As License In mCollection
            For Each item In AppBundle.Collection
                Dim matchResult = CommonStrings.MatchTexts(item.AppName, lic.Name, False, {MyPasswords.MatchAppsNameShouldOmitThisText})
                Const MatchThreshold As Double = 80
                If matchResult >= MatchThreshold Then
                    map.Add(New Object() {matchResult, lic, item})
                End If
            Next
        Next
        '__________________SORT_MAP______________________
        MapSort(map)
        '_________________MAP________________________
        For Each line As Object In map
            Dim matchResult As Double = line(0)
            Dim lic As License = line(1)
            Dim bundle As AppBundle = line(2)
            If bundle.AssocLicense Is Nothing AndAlso lic.mOptions.AssocBundle Is Nothing Then
                lic.mOptions.AssocBundle = bundle
                bundle.AssocLicense = lic
            End If
        Next
        MapLicManAppWithAppBundleThenCreateLic()
    End Sub

    ''' <summary>
    ''' Sorts the entries by their score at index 0, highest first. List.Sort is unstable, so
    ''' entries with equal scores have no fixed order.
    ''' </summary>
    Private Shared Sub MapSort(ByVal map As List(Of Object))
        map.Sort(Function(item1, item2)
                     Dim d1 As Double = item1(0)
                     Dim d2 As Double = item2(0)
                     If d1 > d2 Then Return -1
                     If d1 < d2 Then Return 1
                     Return 0
                 End Function)
    End Sub

    ''' <summary>
    ''' Uses the same greedy one-to-one pairing for manager apps that have an installed match. Each
    ''' new pair is then offered to automaticallyCreateLicense, which creates nothing if the app
    ''' already has a license, though the bundle link stays.
    ''' </summary>
    Private Shared Sub MapLicManAppWithAppBundleThenCreateLic()
        Dim map As New List(Of Object)
        For Each lappman As LicenseManagerApp In LicenseManagerApp.mCollection
            For Each item In AppBundle.Collection
                Dim matchResult = CommonStrings.MatchTexts(item.AppName, lappman.Name, False, {MyPasswords.MatchAppsNameShouldOmitThisText})
                Const MatchThreshold As Double = 80
                If matchResult >= MatchThreshold Then
                    map.Add(New Object() {matchResult, lappman, item})
                End If
            Next
        Next
        MapSort(map)
        For Each line As Object In map
            Dim matchResult As Double = line(0)
            Dim lappman As LicenseManagerApp = line(1)
            Dim bundle As AppBundle = line(2)
            If bundle.AssocLicenseManagerApp Is Nothing AndAlso lappman.AssocBundle Is Nothing AndAlso lappman.MatchedInstalledApp IsNot Nothing Then
                lappman.AssocBundle = bundle
                bundle.AssocLicenseManagerApp = lappman
                automaticallyCreateLicense(lappman, bundle)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Set by ActivateApps0 and checked both here and in MapWithLicenseManagerApps2.
    ''' </summary>
    Private Shared NoAutomaticallyCreateLicense As Boolean
    ''' <summary>
    ''' Builds options from the manager app. Path and version come from the bundle when there is
    ''' one, otherwise from the installed app. An unparsable or missing version becomes 0.0, which
    ''' FixAutoVersionLic inside NewLicense may replace. An empty iCode gives a free license, and
    ''' NewLicense always creates a new instance for it.
    ''' </summary>
    Private Shared Sub automaticallyCreateLicense(ByVal lApp As LicenseManagerApp, ByVal appB As AppBundle)
        If NoAutomaticallyCreateLicense Then Return
        If lApp.AssocLicense IsNot Nothing Then Return
        Dim lopt As New LicenseOptions
        lopt.iCode = lApp.iCode
        lopt.ProductName = lApp.Name
        lopt.SpecialKey = lApp.SpecCode()
        If appB IsNot Nothing Then
            lopt.AppPath = appB.Path
            Try
                lopt.ProductVersion = New Version(appB.AppVersion)
            Catch
                lopt.ProductVersion = New Version
            End Try
        Else
            If lApp.MatchedInstalledApp IsNot Nothing Then
                lopt.AppPath = lApp.MatchedInstalledApp.InstallationFolder
            End If
            Try
                ' If there is no installed app, the null access is caught and the version falls
                ' back to 0.0.
                lopt.ProductVersion = New Version(lApp.MatchedInstalledApp.CurrentVersion)
            Catch
                lopt.ProductVersion = New Version
            End Try
        End If

        If lApp.iCode = "" Then lopt.Free = True
        lopt.iCode_Version = lApp.iCode_Version
        Dim lic = NewLicense(lopt, MyPasswords.const_Password)
        lic.mOptions.AssocLicenseManagerApp.Add(lApp)
        lApp.AssocLicense = lic
        If appB IsNot Nothing Then
            lic.mOptions.AssocBundle = appB
            appB.AssocLicense = lic
        End If
        lic.IsAutomaticallyCreatedByLicenseExtension = True
    End Sub

    ''' <summary>
    ''' Decides whether admin-scope registry values are copied up and whether the license counts as
    ''' for all users.
    ''' </summary>
    Friend Property AdminElevated As Boolean

    Private mForAllUser As Boolean
    Public ReadOnly Property ForAllUser As Boolean
        Get
            Return mForAllUser
        End Get
    End Property
    ''' <summary>
    ''' Only a license that is already active reads the registry again, so admin-scope values are
    ''' copied up under the current elevation.
    ''' </summary>
    Friend Sub ReInitElevatedLicense()
        If Not mLicensed Then
            Return
        End If
        readLicenselic()
    End Sub

    ''' <summary>
    ''' Once True, Licensed returns at once. Deactivate and a version increase in NewLicense set it
    ''' back to False.
    ''' </summary>
    Private mLicensed As Boolean = False
    ''' <summary>
    ''' Tries the registry under iCode_Version and the next three versions, and the first valid key
    ''' wins. For example, base version 2 with the key under version 4 sets customicodeversion to 4.
    ''' If none is valid, the base version is read again so the key and regkey reflect it. A network
    ''' key seen in any attempt leads to "NetworkLicense". An old-format key is replaced and saved,
    ''' but mLicensed is not set on that path.
    ''' </summary>
    Private Sub readLicenselic()
        mActivationKey = ""
        mForAllUser = False
        Dim wasLicensed As Boolean
        If mOptions.Free Then Exit Sub
        Try
            Dim regkey As LicenseRegKey = Nothing
            Dim isLicensed As Boolean
            Dim networklicense As Boolean = False
            Dim i As Integer
            For i = 0 To 3
                isLicensed = readLicenselic2(regkey, mOptions.iCode_Version + i)
                If mActivationKey.Contains("Network") Then
                    networklicense = True
                End If
                If isLicensed Then
                    If i > 0 Then
                        customicodeversion = mOptions.iCode_Version + i
                    End If
                    Exit For
                End If
            Next
            If Not isLicensed Then
                readLicenselic2(regkey, mOptions.iCode_Version)
            End If
            If Not isLicensed Then
                If networklicense Then
                    mActivationKey = "NetworkLicense"
                End If
            End If

            If isLicensed Then
                mLicensed = True
                ' When the old crypto was used, the stored key is regenerated in the current
                ' format and saved back.
                If XProtocol.CynotiaCrypto.oldCryptoHasBeenUsed Then
                    mActivationKey = MyPasswords.KeyGen(MyPasswords.ComputerID(), mOptions.iCode, mOptions.iCode_Version)
                    regkey.SetValue("z", mActivationKey)
                    If AdminElevated Then
                        mForAllUser = True
                    End If
                End If
                Return
            End If
            Dim oldLicKey = MyPasswords.KeyGen_Old(MyPasswords.ComputerID_SingleLicense_Old(mOptions.UseComputerNameAsID), mOptions.iCode)
            If Not isLicensed AndAlso mActivationKey = oldLicKey Then
                mActivationKey = MyPasswords.KeyGen(MyPasswords.ComputerID(), mOptions.iCode, mOptions.iCode_Version)
                regkey.SetValue("z", mActivationKey)
                If AdminElevated Then
                    mForAllUser = True
                End If
                Return
            End If
        Catch ex As Exception
        End Try
        If mActivationKey Like "Network*" Or wasLicensed Then
            mActivationKey = "NetworkLicense"
        End If
    End Sub

    ''' <summary>
    ''' -1 means the key was found under the base version.
    ''' </summary>
    Private customicodeversion As Integer = -1

    ''' <summary>
    ''' Opens the key for the given version. Purchased and extended trials are detected only for the
    ''' base version. The user "z" value is checked against the base iCode_Version, not the version
    ''' argument; if it passes, the license counts as for all users. Otherwise an admin "z" value is
    ''' used if it holds a network key or passes CheckKeyGen, and it is copied up when elevated.
    ''' regkey is returned through ByRef for the caller's later writes.
    ''' </summary>
    Private Function readLicenselic2(ByRef regkey As LicenseRegKey, ByVal icodeversion As Integer) As Boolean
        Dim licensedUsing_OldKeyGenFormat As Boolean

        regkey = New LicenseRegKey(Me, icodeversion)
        If icodeversion = mOptions.iCode_Version Then
            If Not mOptions.IsPurchasedTrial Then
                mOptions.IsPurchasedTrial = InitCheckIsPurchasedTrial(regkey)
                If mOptions.IsPurchasedTrial Then
                    SwitchToReadRegMode()
                End If
            End If
            If mOptions.TrialMode <> TrialMode.RegistryRead AndAlso Me.IsAutomaticallyCreatedByLicenseExtension AndAlso InitCheckIsExtentTrial(regkey) Then
                SwitchToReadRegMode()
            End If
        End If
        mActivationKey = regkey.GetValue("z", False)
        Dim adminKey = regkey.GetValue("z", True)
        If mActivationKey = Nothing Then
            mActivationKey = ""
        Else
            licensedUsing_OldKeyGenFormat = MyPasswords.CheckKeyGen(mActivationKey, mOptions.iCode, mOptions.iCode_Version, Nothing)
        End If
        If licensedUsing_OldKeyGenFormat Then
            mForAllUser = True
        ElseIf adminKey <> "" Then
            If adminKey.Contains("Network") Then
                mActivationKey = adminKey
                If AdminElevated Then
                    regkey.ElevateValue("z")
                    mForAllUser = True
                End If
            ElseIf MyPasswords.CheckKeyGen(adminKey, mOptions.iCode, mOptions.iCode_Version, Nothing) Then
                licensedUsing_OldKeyGenFormat = True
                mActivationKey = adminKey
                If AdminElevated Then
                    regkey.ElevateValue("z")
                    mForAllUser = True
                End If
            End If
        End If

        Return licensedUsing_OldKeyGenFormat
    End Function

    ''' <summary>
    ''' Uses "p" for purchased trials and "d" otherwise. With no stored value in either scope, today
    ''' is written as "#" plus the hex of Date.ToBinary, today is returned and IsEndingDate is left
    ''' untouched. The user value is preferred, unless only the admin value is an end date.
    ''' IsEndingDate is only ever set to True, so callers start it at False.
    ''' </summary>
    Private Function GetOrSetUpRegisteredDate(ByRef IsEndingDate As Boolean) As Date
        Dim regkey As New LicenseRegKey(Me, -1)
        Dim datestr = ""
        Dim p As String
        If mOptions.IsPurchasedTrial Then
            p = "p"
        Else
            p = "d"
        End If
        Dim adminDate = ""
        datestr = regkey.GetValue(p, False)
        adminDate = regkey.GetValue(p, True)
        Dim dateout As Date
        If datestr = "" AndAlso adminDate = "" Then
            dateout = Today
            datestr = "#" & Hex(dateout.ToBinary)
            regkey.SetValue(p, datestr)
            Return Today
        End If
        If datestr = "" Then
            datestr = adminDate
        ElseIf adminDate <> "" AndAlso (Not datestr.StartsWith(">")) AndAlso adminDate.StartsWith(">") Then
            datestr = adminDate
        End If
        Try
            ' A leading ">" marks a deadline. The rest is either "#" with the hex of a ToBinary
            ' value or a plain yyyyMMdd date.
            If datestr.Substring(0, 1) = ">" Then
                datestr = datestr.Substring(1)
                IsEndingDate = True
            End If
            If datestr.Substring(0, 1) = "#" Then
                datestr = datestr.Substring(1)
                dateout = Date.FromBinary(Long.Parse(datestr, Globalization.NumberStyles.HexNumber))
            Else
                dateout = Date.ParseExact(datestr, "yyyyMMdd", Nothing)
            End If
        Catch ex As Exception
            ' An unreadable value counts as a deadline of yesterday, so the trial fails.
            IsEndingDate = True
            dateout = Today - New TimeSpan(1, 0, 0, 0)
        End Try
        Return dateout
    End Function
End Class
