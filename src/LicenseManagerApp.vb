' Keeps a catalog of apps per key, where the key is the value of MyPasswords.const_Password when
' the entry is written. For each key, dictionaries hold the app list, last error, generating flag,
' temp file and latest download time, and the shared public fields mirror the entry for the active
' key. Generate clears links to licenses and bundles, starts an empty list, scans installed apps,
' then downloads the catalog or reads it from a local path. DownloadCompleted decrypts the text,
' falling back to a copy cached in settings, and builds one entry per tab-separated line through
' CreateApp. MapWithInstalledApps then pairs entries with installed apps by name score, clears
' IsGenerating and raises GenerateDone.
Imports System.IO

Class LicenseManagerApp

	''' <summary>
	''' These fields mirror the active key's dictionary entries, so each place that changes them
	''' also writes the matching dictionary entry, or a later key switch would restore the old
	''' value.
	''' </summary>
	Public Shared mCollection As List(Of LicenseManagerApp)
	Public Shared mError As Exception
	Public Shared IsGenerating As Boolean

    Private Shared mdestfile As String

    Public Shared Event GenerateDone()

    ''' <summary>
    ''' A key has no entries until Generate or the download path stores them, so the lookups in
    ''' LicenseMYSwitched need a fallback for each missing key.
    ''' </summary>
    Private Shared mCollections As Dictionary(Of String, List(Of LicenseManagerApp)) = New Dictionary(Of String, List(Of LicenseManagerApp))
    Private Shared mdestfiles As Dictionary(Of String, String) = New Dictionary(Of String, String)
    Private Shared mErrors As Dictionary(Of String, Exception) = New Dictionary(Of String, Exception)
    Private Shared mIsGeneratings As Dictionary(Of String, Boolean) = New Dictionary(Of String, Boolean)
    Private Shared mLatestDownloadTimes As Dictionary(Of String, Date) = New Dictionary(Of String, Date)

    ''' <summary>
    ''' Reloads the shared fields for the newly active key. A key that was never generated gets
    ''' Nothing, False, "" and the default Date, and that default date makes Now minus it far larger
    ''' than any interval, so its first Generate is not throttled.
    ''' </summary>
    Friend Shared Sub LicenseMYSwitched()
        If mCollections.ContainsKey(MyPasswords.const_Password) Then
            mCollection = mCollections(MyPasswords.const_Password)
        Else
            mCollection = Nothing
        End If
        If mErrors.ContainsKey(MyPasswords.const_Password) Then
            mError = mErrors(MyPasswords.const_Password)
        Else
            mError = Nothing
        End If
        If mIsGeneratings.ContainsKey(MyPasswords.const_Password) Then
            IsGenerating = mIsGeneratings(MyPasswords.const_Password)
        Else
            IsGenerating = False
        End If
        If mdestfiles.ContainsKey(MyPasswords.const_Password) Then
            mdestfile = mdestfiles(MyPasswords.const_Password)
        Else
            mdestfile = ""
        End If
        If mLatestDownloadTimes.ContainsKey(MyPasswords.const_Password) Then
            mLatestDownloadTime = mLatestDownloadTimes(MyPasswords.const_Password)
        Else
            mLatestDownloadTime = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Clears links in both directions between licenses, bundles and catalog entries, so the list
    ''' about to be replaced is no longer referenced from License or AppBundle objects.
    ''' </summary>
    Public Shared Sub ClearRelationships()
		'clear cross reference
		For Each lic As License In License.mCollection
			If lic.mOptions.AssocBundle IsNot Nothing Then
				lic.mOptions.AssocBundle.AssocLicense = Nothing
				lic.mOptions.AssocBundle = Nothing
			End If
			lic.mOptions.AssocLicenseManagerApp.Clear()
		Next
		If mCollection IsNot Nothing Then
			For Each lma In mCollection
				If lma.AssocBundle IsNot Nothing Then
					lma.AssocBundle.AssocLicenseManagerApp = Nothing
					lma.AssocBundle = Nothing
				End If
				lma.AssocLicense = Nothing
			Next
		End If
    End Sub

    Private Shared mLatestDownloadTime As Date

    Public Shared Sub Generate(Optional RunAsync As Boolean = False, Optional ForceRefresh As Boolean = False)
		' A call made while a run is in progress returns without raising GenerateDone, so the
		' caller only sees the event from the run already under way.
		If IsGenerating Then Exit Sub

		If mErrors.Keys.Contains(MyPasswords.const_Password) Then
			mError = mErrors(MyPasswords.const_Password)
		End If
		' With no link configured, the active key gets an empty catalog and the event fires at
		' once, without any scan or mapping.
		If MyPasswords.AllAppsTxtDownloadLink = "" Then
			ClearRelationships()
			mCollection = New List(Of LicenseManagerApp)
			mCollections(MyPasswords.const_Password) = mCollection

			RaiseEvent GenerateDone()
			Exit Sub
		End If


        ' Skip the download if the last one happened within the configured interval
        Dim config = LicenseConfig.GetConfig(Nothing)
        ' For example, if the interval is ten minutes and the last download was four minutes ago,
        ' the current list is kept and only the event fires. ForceRefresh skips this check.
        If Not ForceRefresh AndAlso (Now - mLatestDownloadTime) < config.AllAppsDownloadMinInterval Then
            RaiseEvent GenerateDone()
            Return
        End If


		mError = Nothing
        mErrors(MyPasswords.const_Password) = mError
        ' The time is stamped before the download, so a failed attempt also starts a new interval.
        mLatestDownloadTime = Now
		mLatestDownloadTimes(MyPasswords.const_Password) = mLatestDownloadTime
		IsGenerating = True
        mIsGeneratings(MyPasswords.const_Password) = IsGenerating

 
		ClearRelationships()
		mCollection = New List(Of LicenseManagerApp)
		mCollections(MyPasswords.const_Password) = mCollection

        ' Installed apps are scanned first because MapWithInstalledApps reads
        ' InstalledApp.mCollection at the end of the run.
        InstalledApp.ScanInstalledApps()
        DownloadAndDecrypt(RunAsync)

    End Sub

    Private Shared Function DownloadAndDecrypt(Optional RunAsync As Boolean = False) As Boolean
        Dim LocalName = MyPasswords.AllAppsTxtDownloadLink
        ' The link may be a local file path. In that case the file is decrypted in place, and
        ' DownloadCompleted does not delete it because it equals the link.
        If File.Exists(LocalName) Then
            mdestfile = LocalName
            mdestfiles(MyPasswords.const_Password) = LocalName
            DownloadCompleted(Nothing, Nothing)
        Else
            ' This sets the protocol for the whole process through ServicePointManager, not just
            ' for this client.
            Net.ServicePointManager.Expect100Continue = True
            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

            Using client = New Net.WebClient()

                mdestfile = GetTempFileName()
                mdestfiles(MyPasswords.const_Password) = mdestfile
                Try
                    If RunAsync Then
                        ' You can attach an event handler to be notified when the download is complete
                        AddHandler client.DownloadFileCompleted, AddressOf DownloadCompleted

                        ' In async mode, DownloadCompleted runs from the completion event.
                        ' IsGenerating stays True until MapWithInstalledApps finishes.
                        ' The key travels as the user token, so the completion knows whose download finished.
                        client.DownloadFileAsync(New Uri(MyPasswords.AllAppsTxtDownloadLink), mdestfile, MyPasswords.const_Password)
                    Else
                        client.DownloadFile(New Uri(MyPasswords.AllAppsTxtDownloadLink), mdestfile)

                        DownloadCompleted(Nothing, Nothing)
                    End If
                    Return True
                Catch ex As Exception
                    ' An empty file is written so that DownloadCompleted still runs. It finds no
                    ' decrypted text and falls back to the list cached in settings, or else reports
                    ' the error.
                    File.WriteAllText(mdestfile, "")
                    DownloadCompleted(Nothing, New System.ComponentModel.AsyncCompletedEventArgs(ex, False, Nothing))
                End Try
                Return True

            End Using

        End If
        Return True
    End Function


    ''' <summary>
    ''' Removes every download*.tmp file in the application directory before it names a new one, and
    ''' ignores any file it cannot delete. The name uses the millisecond of the current time (0 to
    ''' 999), for example download417.tmp.
    ''' </summary>
    Private Shared Function GetTempFileName() As String
		' Check for and delete any temp file named with the pattern "download{ms}.tmp" (ms = milliseconds)
		Dim directoryPath As String = My.Application.Info.DirectoryPath
		For Each oldFile As String In Directory.GetFiles(directoryPath, "download*.tmp")
			Try
				File.Delete(oldFile)
			Catch
				' Ignore errors while deleting old temp files
			End Try
		Next

		' Generate a file name using milliseconds for uniqueness
		Dim fileName As String = Path.Combine(directoryPath, "download" & Now.Millisecond.ToString() & ".tmp")

		If File.Exists(fileName) Then
			Try
				File.Delete(fileName)
			Catch
				' Ignore errors while deleting old temp file
			End Try
		End If
		Return fileName
	End Function

	Private Shared Sub DownloadCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

		' The download is complete; you can now read the file
        mdestfile = ""
        ' Only the finished download's key is looked at: an asynchronous one names it in its user
        ' token, any other is the active key's. If its file exists, that key becomes the active
        ' license before decrypting, so the file is decrypted with its own key.
        Dim finishedKey = If(e Is Nothing OrElse e.UserState Is Nothing, MyPasswords.const_Password, e.UserState)
        For Each kvp As KeyValuePair(Of String, String) In mdestfiles
            Dim Licensemy = kvp.Key
            Dim destfile = kvp.Value
            If Licensemy = finishedKey AndAlso File.Exists(destfile) Then
                mdestfile = destfile
                MyPasswords.Switch_License_My(Licensemy)

            End If
        Next

		' A decryption failure leaves the text empty, and that routes the code into the settings
		' fallback below.
		Dim decryptedString = ""
		If mdestfile <> "" Then
			Try
                decryptedString = XProtocol.CynotiaCrypto.DecryptFile(mdestfile, MyPasswords.const_Password)
            Catch ex As Exception
                decryptedString = ""

            Finally
                Try
                    If decryptedString <> "" Then
                        ' The key is appended as a suffix so the fallback can tell which key the
                        ' cached copy belongs to. There is one settings slot, so only the key
                        ' saved last can fall back.
                        My.Settings.download = XProtocol.CynotiaCrypto.Encrypt(decryptedString, MyPasswords.const_Password) & MyPasswords.const_Password
                        My.Settings.Save()
                    End If
                    ' Errors while saving or deleting are swallowed so that parsing and mapping
                    ' still run.
                    If MyPasswords.AllAppsTxtDownloadLink <> mdestfile Then
                        File.Delete(mdestfile)
                    End If
                Catch
                End Try
            End Try
        End If
        If mdestfile = "" OrElse decryptedString = "" Then
            ' For a key of eight characters, the last eight characters are removed and the rest is
            ' decrypted. The error is set to a marker even though data was found, so callers can
            ' tell the catalog is a cached copy.
            If My.Settings.download.EndsWith(MyPasswords.const_Password) Then
                decryptedString = My.Settings.download
                decryptedString = decryptedString.Substring(0, decryptedString.Length - MyPasswords.const_Password.Length)
                decryptedString = XProtocol.CynotiaCrypto.Decrypt(decryptedString, MyPasswords.const_Password)
                mError = New Exception("Saved download used")
                mErrors(MyPasswords.const_Password) = mError
            End If
        End If

        ' The temp path is cleared, so a later LicenseMYSwitched for this key restores "" as its
        ' temp file.
        mdestfile = ""
        mdestfiles(MyPasswords.const_Password) = mdestfile

        mCollection = New List(Of LicenseManagerApp)
        mCollections(MyPasswords.const_Password) = mCollection

        ' Process decryptedString
        If decryptedString <> "" Then
            ' Only CRLF separates lines, so text using bare LF stays as one line. Empty lines give
            ' an empty Name and CreateApp skips them.
            Dim lines = decryptedString.Split(New String() {vbCrLf}, StringSplitOptions.None)

            Try
                For Each sItem In lines
                    CreateApp(sItem)
                Next
            Catch ex As Exception
				MessageBoxShow("Error reading Apps Update Info: " & ex.Message, Nothing)
			End Try


        Else
            ' A failed download, asynchronous or not, supplies its error in e.
            If e IsNot Nothing AndAlso e.Error IsNot Nothing Then
                mError = e.Error
            Else
                mError = Nothing
            End If
            mErrors(MyPasswords.const_Password) = mError

        End If

        ' Mapping runs even after a failure, because it is the step that clears IsGenerating and
        ' raises GenerateDone.
        MapWithInstalledApps()


    End Sub

    ''' <summary>
    ''' Fields are read in this order: Name, iCode, Trial, SpecCode, WebPage, UpdateVersion. A short
    ''' line keeps the fields before the first missing index. For example, "App&lt;tab&gt;12" sets
    ''' Name and iCode, fields(2) throws, and the entry is still added with the remaining properties
    ''' left as Nothing.
    ''' </summary>
    Private Shared Sub CreateApp(textline As String)
        Dim fields = textline.Split(New String() {vbTab}, StringSplitOptions.None)
        Dim LMA As New LicenseManagerApp
        With LMA
            Try
                .Name = fields(0)
            Catch ex As Exception

            End Try
            If .Name <> "" Then
                Try
                    .iCode = fields(1)
                    .Trial = fields(2)
                    .SpecCode = fields(3)
                    .WebPage = fields(4)
                    .UpdateVersion = fields(5)
                Catch ex As Exception

                End Try

                mCollection.Add(LMA)
            End If


        End With
    End Sub

    Public Enum UpdateStatus
        None = 0
        Unknown = 1
        UpToDate = 2
        UpdateAvailable = 3
        CantConnect = 4
        NotOnStore = 5
    End Enum

    Public Property iCode As String
    Public Property Name As String
    Public Property Trial As String
    Public Property SpecCode As String
    Public Property UpdateVersion As String
    ''' <summary>
    ''' When several catalog entries share one license, only the entry whose name best matches the
    ''' license's product name reports the license's version. Because the comparison is strictly
    ''' greater, a tie keeps the first entry. Other entries fall through to the bundle version, then
    ''' the installed app, then the license, then an empty Version.
    ''' </summary>
    Public ReadOnly Property CurrentVersion As Version
		Get
			If Me.AssocLicense IsNot Nothing AndAlso Not Me.AssocLicense.IsAutomaticallyCreatedByLicenseExtension Then
				Dim bestScore As Double = -1
				Dim bestMatchedApp As LicenseManagerApp = Nothing
				For Each lma In Me.AssocLicense.mOptions.AssocLicenseManagerApp
					Dim score = CommonStrings.MatchTexts(lma.Name, Me.AssocLicense.mOptions.ProductName, False, New String() {MyPasswords.MatchAppsNameShouldOmitThisText})
					If score > bestScore Then
						bestScore = score
						bestMatchedApp = lma
					End If
				Next
				If bestMatchedApp Is Me Then
					Return Me.AssocLicense.mOptions.ProductVersion
				End If
			End If

			If Me.AssocBundle IsNot Nothing Then
				Return New Version(Me.AssocBundle.AppVersion)
			ElseIf Me.MatchedInstalledApp IsNot Nothing Then
				Return New Version(Me.MatchedInstalledApp.CurrentVersion)
			ElseIf Me.AssocLicense IsNot Nothing Then
				Return Me.AssocLicense.mOptions.ProductVersion
			Else
				Return New Version
            End If
		End Get
	End Property
    Public Function iCode_Version() As Integer
        If MatchedInstalledApp IsNot Nothing Then
            ' With no matched installed app this returns 0. Otherwise CInt converts whatever
            ' InstalledApp.iCode_Version returns.
            Return CInt(MatchedInstalledApp.iCode_Version)
        Else
            Return 0
        End If
    End Function
    Public Property WebPage As String
    Friend Property MatchedInstalledApp As InstalledApp
    Friend Property AssocLicense As License
    Friend AssocBundle As AppBundle

    Public ReadOnly Property Free As Boolean
        Get
            ' In VB, Nothing compared with "" is equal, so an entry built from a line with no
            ' second field also counts as free.
            Return iCode = ""
        End Get
    End Property

    ''' <summary>
    ''' Pairs entries with installed apps greedily and one to one, taking the highest scores first.
    ''' For example, with A-X at 95, B-X at 90 and B-Y at 85, A gets X, B-X is skipped because X is
    ''' taken, and B gets Y. Pairs scoring below 80 are never considered.
    ''' </summary>
    Private Shared Sub MapWithInstalledApps()
        Dim matches As New List(Of Object)

        For Each lma In mCollection
            For Each instApp In InstalledApp.mCollection
                Dim score = CommonStrings.MatchTexts(lma.Name, instApp.Name, False, New String() {MyPasswords.MatchAppsNameShouldOmitThisText})
                If score >= 80 Then
                    matches.Add(New Object() {score, lma, instApp})
                End If
            Next
        Next


        ' List.Sort is not stable, so pairs with equal scores may be assigned in any order.
        matches.Sort(Function(item1, item2)
                         Dim score1 As Double = item1(0)
                         Dim score2 As Double = item2(0)

                         ' Compare score1 and score2
                         If score1 > score2 Then
                             Return -1
                         ElseIf score1 < score2 Then
                             Return 1
                         Else
                             Return 0
                         End If
                     End Function)

        ' Assign Lma with InstalledApp

        Dim assignedApps As New List(Of InstalledApp)
        For Each item In matches
            Dim lma1 As LicenseManagerApp = item(1)
            Dim instApp1 As InstalledApp = item(2)
            ' Every entry in the fresh list starts with no match, so this test only stops a second
            ' match for an entry within this run.
            If Not assignedApps.Contains(instApp1) AndAlso lma1.MatchedInstalledApp Is Nothing Then
                lma1.MatchedInstalledApp = instApp1
                assignedApps.Add(instApp1)
            End If

        Next

        IsGenerating = False
        mIsGeneratings(MyPasswords.const_Password) = IsGenerating
        RaiseEvent GenerateDone()
    End Sub


End Class
