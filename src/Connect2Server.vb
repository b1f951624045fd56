' Keeps one server-connection object per license key and decides whether each license may run. It
' combines replies from a license server with a cached, encrypted list of offline "starter"
' allowances. Check is the entry point: it swaps in a messenger found by a port scan, evaluates
' the cached status, counts repeated requests to decide when to scan other ports, connects, sends
' the request text and can show a modal wait box. Replies arrive in mMessenger_NewMessageReceived,
' which updates the license status and closes the wait box; a disconnect while that box is open
' restarts the scan. Save, also run on the messenger's Finalized event, writes address, port and
' the starter list back to the license config.
Imports System.Threading.Thread

Class Connect2Server
	Friend latestAttempt As Date
	Friend noserverAttempts As Integer

	Friend Sub BlueBoxShown()
		latestAttempt = Now()
		noserverAttempts = 1
	End Sub

	''' <summary>
	''' Returns True only while the counter is between 1 and 60 and the latest attempt is under 600
	''' seconds old. For example, BlueBoxShown three minutes ago gives count 1 and 180 &lt; 600, so
	''' True. A counter above 60 is reset to 0 and gives False, as does 0.
	''' </summary>
	Friend Function IsInFrozenAttempt() As Boolean
		Dim const_tolerance As Integer = 60
		'check if the last time its luanched as passed over "const_tolerance" , and within a 10 mins
		If noserverAttempts > 0 AndAlso noserverAttempts <= const_tolerance Then
			Return Now.Subtract(latestAttempt).TotalSeconds < 10 * 60
		Else
			If noserverAttempts > const_tolerance Then
				noserverAttempts = 0
			End If
			Return False
		End If
	End Function

	Friend Shared Sub ResetConfigs()
		' Each instance drops its messenger, rereads its settings and reloads its starter list;
		' the instances stay in the dictionary.
		For Each server As Connect2Server In mConnect2Servers.Values
			server._ResetConfigs()
		Next
	End Sub

	Friend Shared Sub ResetAll()
		For Each server As Connect2Server In mConnect2Servers.Values
			server._ResetAll()
		Next
		' The dictionary is replaced only after every instance has returned its licenses, so later
		' lookups build fresh instances.
		mConnect2Servers = New Generic.Dictionary(Of Object, Connect2Server)
	End Sub

	Private Sub _ResetAll()
		' Licenses are returned before Disconnect, because the return message is only sent while
		' the messenger is still connected.
		ReturnAllLicenses()
		If mMessenger IsNot Nothing Then
			mMessenger.Disconnect()
		End If
		starter_licenses = Nothing
		mMessenger = Nothing
		mLicense_MY = Nothing
		waitForm = Nothing
		waitLicense = Nothing
	End Sub

	Private Sub _ResetConfigs()
		If mMessenger IsNot Nothing Then
			mMessenger.Disconnect()
		End If
		mMessenger = Nothing
		mConfig.pReadSettings(True)
		' An empty port, "0", or a port without the prefix falls back to the prefix followed by
		' the highest port index.
		If PortNumber = "" OrElse PortNumber = "0" OrElse Not (PortNumber Like MyPasswords.const_portnumber_prefix & "*") Then
			PortNumber = MyPasswords.const_portnumber_prefix & MyPasswords.const_portnumber_maxRange.ToString()
		End If
		starter_licenses_load()
	End Sub

	''' <summary>
	''' Keyed by the license key object, or by the string "Default" when the key is Nothing.
	''' </summary>
	Public Shared mConnect2Servers As New Generic.Dictionary(Of Object, Connect2Server)

	' Note, this version use mLicense_MY for Dictionary key, 
	' Before  using Dictionary with mLicense_MY as Key, make sure that every
	' License only instantiate with an unique mLicense_MY object

	Public Shared ReadOnly Property ActiveConnect2Server As Connect2Server
		Get
			Return GetConnect2Server(MyPasswords.mLicense_MY)
		End Get
	End Property

	Private mLicense_MY As Object
	Private mConfig As LicenseConfig
	Friend ServerAddress As String
	Friend PortNumber As String
	Friend WithEvents mMessenger As Connect2ServerMessenger

	Friend Event NewPortFound()

	''' <summary>
	''' In Check, a valid license triggers a port scan after more than 10 requests spanning more
	''' than 2 seconds. An invalid one triggers it after more than 5 requests spanning more than 1
	''' second. Scans themselves run at most once per 5 seconds.
	''' </summary>
	Private Const const_waitingforConnect As Integer = 5
	Private Const const_timetostartSearch1 As Integer = 2
	Private Const const_counttostartSearch1 As Integer = 10
	Private Const const_timetostartSearch0 As Integer = 1
	Private Const const_counttostartSearch0 As Integer = 5
	Private Const const_timebwtSearching As Integer = 5

	''' <summary>
	''' Maps a license code (the Collection key) to its allowed offline days as a Double.
	''' </summary>
	Private starter_licenses As New Collection
	''' <summary>
	''' Reference time that offline days are counted from; set on each grant reply and restored from
	''' the config.
	''' </summary>
	Private thatDate As Date
	Public mSearchersForPort As List(Of Connect2ServerMessenger)
	Private mFoundMessenger As Connect2ServerMessenger
	Private requestCount As Integer
	Private requestTime As Date
	Friend Shared mdebugComputerName As String
	Friend Shared mdebugUserName As String
	Friend Shared mdebugWindowIndex As Integer
	Private waitForm As frmConnecting
	Private waitLicense As License
	''' <summary>
	''' Reply key taken from the last grant; it goes with the return-all message.
	''' </summary>
	Private mExitReplyKey As KeyValuePair(Of Integer, String)
	''' <summary>
	''' Set when the server announces a new port, so the Disconnected event that follows does not
	''' start a port scan.
	''' </summary>
	Private IsSwitchingPort As Boolean = False
	Private _freezeNotification As Boolean

	''' <summary>
	''' Takes address and port from the config, normalizes the port and restores the starter list.
	''' </summary>
	Private Sub New(mLicense_MY As Object)
		Me.mLicense_MY = MyPasswords.mLicense_MY
		mConfig = LicenseConfig.GetConfig(mLicense_MY)
		ServerAddress = mConfig.Config_ServerAddress
		PortNumber = mConfig.Config_PortNumber
		md_Commons.SetDecimalSymbol()
		If PortNumber = "" OrElse PortNumber = "0" OrElse Not (PortNumber Like MyPasswords.const_portnumber_prefix & "*") Then
			PortNumber = MyPasswords.const_portnumber_prefix & MyPasswords.const_portnumber_maxRange.ToString()
		End If
		starter_licenses_load()
	End Sub

	Public Function mconst_Password() As String
		Return MyPasswords.Get_const_Password_WithoutSwitch(mLicense_MY)
	End Function

	Public Shared Function GetConnect2Server(License As License) As Connect2Server
		Return GetConnect2Server(License.My_mLicense_MY())
	End Function

	''' <summary>
	''' A Nothing key is mapped to "Default", since a Generic.Dictionary cannot hold a Nothing key.
	''' Each key gets exactly one instance, created on first request.
	''' </summary>
	Public Shared Function GetConnect2Server(mLicense_MY As Object) As Connect2Server
		Dim result, newServer As Connect2Server
		If mLicense_MY Is Nothing Then
			If mConnect2Servers.ContainsKey("Default") Then
				result = mConnect2Servers("Default")
			Else
				newServer = New Connect2Server(mLicense_MY)
				mConnect2Servers.Add("Default", newServer)
				result = newServer
			End If
		ElseIf mConnect2Servers.ContainsKey(mLicense_MY) Then
			result = mConnect2Servers(mLicense_MY)
		Else
			newServer = New Connect2Server(mLicense_MY)
			mConnect2Servers.Add(mLicense_MY, newServer)
			result = newServer
		End If
		Return result
	End Function

	''' <summary>
	''' After decryption the text is a binary Date on the first line, then one "code|days" line per
	''' license. For example, "ABC|3" stores 3.0 under key "ABC". If the stored date is later than
	''' now, nothing is loaded. A decrypt, parse or duplicate-key failure shows a message and keeps
	''' any entries added so far.
	''' </summary>
	Private Sub starter_licenses_load()
		starter_licenses.Clear()
		Try
			Dim code As String
			Dim data As String = ""
			data = mConfig.Config_starter_licenses
			If data = "" Then
				Return
			End If
			data = XProtocol.CynotiaCrypto.Decrypt(data, "<STARTER_LICENSES_PASSWORD>")
			Dim lines() As String = data.Split(New String() {vbCrLf}, StringSplitOptions.None)
			Dim nowTime As Date = Now
			Dim l As Long = Long.Parse(lines(0))
			thatDate = Date.FromBinary(l)
			If thatDate.CompareTo(nowTime) > 0 Then
				Return
			End If
			Dim days As Double
			For i As Integer = 1 To lines.Length - 1
				Dim parts() As String = lines(i).Split(New String() {"|"}, StringSplitOptions.None)
				code = parts(0)
				days = Double.Parse(parts(1))
				starter_licenses.Add(days, code, Nothing, Nothing)
			Next
		Catch ex As Exception
			md_Commons.MessageBoxShow("Can not restore saved licenses.", Nothing)
		End Try
	End Sub

	''' <summary>
	''' Writes only licenses that are granted (current or cached), have no hour limit and have a
	''' positive offline allowance. Days are formatted as "0.#", so 1.5 is written as "1.5" and 7 as
	''' "7". The date written is thatDate, not the save time.
	''' </summary>
	Private Sub starter_licenses_save()
		Dim data As String = ""
		Dim l As Long = thatDate.ToBinary()
		data = l.ToString()
		For Each lic As License In License.LicenseCollection(mLicense_MY)
			If lic.Status = License.ServerStatus.LicenseOK OrElse lic.Status = License.ServerStatus.OldLicenseOK Then
				If Not (lic.MaxHoursToUse > 0) AndAlso lic.ServerDownAllow > 0 Then
					data = data & vbCrLf & lic.mOptions.iCode & "|" & lic.ServerDownAllow.ToString("0.#")
				End If
			End If
		Next
		data = XProtocol.CynotiaCrypto.Encrypt(data, "<STARTER_LICENSES_PASSWORD>")
		mConfig.Config_starter_licenses = data
	End Sub

	''' <summary>
	''' Updates and returns the cached verdict for a code without contacting the server. For status
	''' value 0, a starter entry sets ServerDownAllow and is valid until thatDate plus its days:
	''' with 3 days, it is valid until three days after the last grant. An expired entry is removed.
	''' An hour-limited grant that has run past MaxHoursToUse still passes three more checks
	''' (RunCountAfter 0, 1, 2) and becomes RunOutOfLicense on the fourth. An unknown code makes the
	''' lookup throw, which is swallowed, so the result is False.
	''' </summary>
	Private Function license_Check(code As String) As Boolean
		Dim lic As License = Nothing
		Try
			lic = License.LicenseCollection(mLicense_MY)(code)
			Dim expiry As Date
			If lic.Status = 0 Then
				If starter_licenses.Contains(code) Then
					Dim days As Double = CDbl(starter_licenses(code))
					lic.ServerDownAllow = days
					expiry = thatDate.AddDays(days)
					If Date.Compare(expiry, Now) > 0 Then
						lic.Status = License.ServerStatus.OldLicenseOK
					Else
						starter_licenses.Remove(code)
						lic.Status = License.ServerStatus.NoOldLicense
					End If
				Else
					lic.Status = License.ServerStatus.NoOldLicense
				End If
			ElseIf lic.Status = License.ServerStatus.OldLicenseOK Then
				expiry = thatDate.AddDays(lic.ServerDownAllow)
				If expiry.CompareTo(Now) >= 0 Then
					lic.Status = License.ServerStatus.OldLicenseOK
				Else
					If starter_licenses.Contains(code) Then
						starter_licenses.Remove(code)
					End If
					lic.Status = License.ServerStatus.NoOldLicense
				End If
			ElseIf lic.Status = License.ServerStatus.LicenseOK AndAlso lic.MaxHoursToUse > 0 Then
				Dim used As TimeSpan = Now.Subtract(lic.StartUsageTime)
				If used.TotalHours > lic.MaxHoursToUse Then
					If lic.RunCountAfter >= 3 Then
						lic.Status = License.ServerStatus.RunOutOfLicense
					Else
						lic.RunCountAfter += 1
						lic.Status = License.ServerStatus.LicenseOK
					End If
				End If
			End If
		Catch ex As Exception
		End Try
		If lic Is Nothing Then
			Return False
		Else
			Return lic.Status = License.ServerStatus.LicenseOK OrElse lic.Status = License.ServerStatus.OldLicenseOK
		End If
	End Function

	Public Sub Save()
		' The starter list is stored only while a messenger exists and NoServer() is False;
		' otherwise the stored list is left unchanged.
		If mMessenger IsNot Nothing AndAlso Not mMessenger.NoServer() Then
			starter_licenses_save()
		End If
		mConfig.Config_ServerAddress = ServerAddress
		mConfig.Config_PortNumber = PortNumber
		mConfig.Config_Save()
	End Sub

	Private Sub FinalizeEvent() Handles mMessenger.Finalized
		Save()
	End Sub

	''' <summary>
	''' Clears the offline cache and marks every license NoOldLicense. If connected, it sends the
	''' fixed return message with the last grant key, then raises a change notice.
	''' </summary>
	Public Sub ReturnAllLicenses()
		starter_licenses.Clear()
		If License.LicenseCollection(mLicense_MY) IsNot Nothing Then
			For Each lic As License In License.LicenseCollection(mLicense_MY)
				lic.Status = License.ServerStatus.NoOldLicense
			Next
		End If
		If mMessenger IsNot Nothing AndAlso mMessenger.Connected Then
			mMessenger.Send("09AWE4638435safa3ew409AUWEFJ", mExitReplyKey)
		End If
		License.networkLicenseChangedRaise("All licenses returned to server.", Nothing)
	End Sub

	Public Sub SearchingForPort()
		Dim searchMsg As String = "6545666y54434se354gser54ge454"
		Dim searcher As Connect2ServerMessenger
		Dim port As String
		' A Static local, so the 5-second throttle is shared across calls. Its default Date lets
		' the first call through.
		Static lastSearchTime As Date
		If Not ((Now - lastSearchTime).TotalSeconds < const_timebwtSearching) Then
			SearchingForPort_Clear()
			For Each lic As License In License.LicenseCollection(mLicense_MY)
				' Current grants are downgraded to cached grants so they can keep passing
				' license_Check during the scan. Other non-zero statuses that are not cached
				' grants become NoOldLicense.
				If lic.Status = License.ServerStatus.LicenseOK Then
					lic.Status = License.ServerStatus.OldLicenseOK
				ElseIf lic.Status <> License.ServerStatus.OldLicenseOK AndAlso lic.Status <> 0 Then
					lic.Status = License.ServerStatus.NoOldLicense
				End If
			Next
			lastSearchTime = Now
			mSearchersForPort = New List(Of Connect2ServerMessenger)
			For i As Integer = 1 To MyPasswords.const_portnumber_maxRange
				' Ports are the prefix plus a two-digit index, so index 7 gives prefix & "07"; the
				' current port is skipped.
				port = MyPasswords.const_portnumber_prefix & i.ToString("0#")
				If port <> PortNumber Then
					searcher = New Connect2ServerMessenger(Me)
					searcher.Connect(port)
					mSearchersForPort.Add(searcher)
					searcher.Send(searchMsg, Nothing)
				End If
			Next
		End If
	End Sub

	''' <summary>
	''' Adopts the responding searcher's port and routes its replies to the normal handler until
	''' Check swaps it in as mMessenger. The waiting license's request is sent first, then every
	''' other license that already has request text. All statuses are reset to NotYetInit.
	''' </summary>
	Public Sub SearchingForPort_Found(searchMessenger As Connect2ServerMessenger)
		PortNumber = searchMessenger.mPortNumber
		mFoundMessenger = searchMessenger
		AddHandler mFoundMessenger.NewMessageReceived, AddressOf mMessenger_NewMessageReceived
		If waitLicense IsNot Nothing Then
			mFoundMessenger.Send(waitLicense.RequestMsg, Nothing)
		End If
		Dim lic As License
		For Each lic In License.LicenseCollection(mLicense_MY)
			lic.Status = License.ServerStatus.NotYetInit
			If lic IsNot waitLicense AndAlso lic.RequestMsg <> "" Then
				mFoundMessenger.Send(lic.RequestMsg, Nothing)
			End If
		Next
		requestCount = 0
		SearchingForPort_Clear()
		RaiseEvent NewPortFound()
	End Sub

	Private Sub SearchingForPort_Clear()
		If mSearchersForPort IsNot Nothing Then
			For Each searcher As Connect2ServerMessenger In mSearchersForPort
				' The found searcher is kept open, since it becomes the next mMessenger.
				If searcher IsNot mFoundMessenger Then
					searcher.Disconnect()
				End If
			Next
			mSearchersForPort.Clear()
			mSearchersForPort = Nothing
		End If
	End Sub

	Public Function Check(License As License, Optional showConnecting As Boolean = False) As Boolean
		Dim options As LicenseOptions = License.mOptions
		' A scan is still pending, so it is re-run; the 5-second throttle limits how often it
		' actually restarts.
		If mSearchersForPort IsNot Nothing Then
			SearchingForPort()
		End If
		If mFoundMessenger IsNot Nothing Then
			If mMessenger IsNot Nothing Then
				mMessenger.Disconnect()
			End If
			mMessenger = mFoundMessenger
			' Assigning a WithEvents field wires its Handles methods automatically, so the manual
			' handler is removed to avoid handling each reply twice.
			RemoveHandler mFoundMessenger.NewMessageReceived, AddressOf mMessenger_NewMessageReceived
			mFoundMessenger = Nothing
		ElseIf mMessenger Is Nothing Then
			mMessenger = New Connect2ServerMessenger(Me)
		End If
		Dim result As Boolean = license_Check(options.iCode)
		' requestTime marks the first request of a burst, and elapsed is measured from it. A reply
		' resets requestCount to 0 in the message handler.
		If requestCount = 0 Then
			requestTime = Now
		End If
		Dim elapsed As Integer = CInt((Now - requestTime).TotalSeconds)
		Dim userName, computerName As String
		Dim changed As Boolean
		Dim code As String
		If result Then
			If elapsed > const_timetostartSearch1 AndAlso requestCount > const_counttostartSearch1 Then
				requestCount = 0
				SearchingForPort()
			Else
				requestCount += 1
			End If
		ElseIf elapsed > const_timetostartSearch0 AndAlso requestCount > const_counttostartSearch0 Then
			requestCount = 0
			SearchingForPort()
		Else
			requestCount += 1
		End If
		' More than 5 requests without a reply downgrade server-given statuses, for example
		' LicenseOK to OldLicenseOK and LicensesAreLocked to RunOutOfLicense.
		If requestCount > 5 Then
			changed = False
			Select Case License.Status
				Case AlviRio.License.ServerStatus.LicenseOK
					License.Status = AlviRio.License.ServerStatus.OldLicenseOK
					changed = True
				Case AlviRio.License.ServerStatus.NoLicense
					License.Status = AlviRio.License.ServerStatus.NoOldLicense
					changed = True
				Case AlviRio.License.ServerStatus.RunOutOfLicense
					License.Status = AlviRio.License.ServerStatus.NoOldLicense
					changed = True
				Case AlviRio.License.ServerStatus.LicensesAreLocked
					License.Status = AlviRio.License.ServerStatus.RunOutOfLicense
					License.lockedTimePending = 0
					changed = True
				Case AlviRio.License.ServerStatus.NotYetInit
			End Select
			If changed Then
				AlviRio.License.networkLicenseChangedRaise(Nothing, License)
			End If
		End If
		mMessenger.Connect(PortNumber)
		If mdebugComputerName Is Nothing Then
			computerName = Environment.MachineName
		Else
			computerName = mdebugComputerName
		End If
		If mdebugUserName Is Nothing Then
			userName = Environment.UserName
		Else
			userName = mdebugUserName
		End If
		' Request text is built once per license: product name, code, product version, machine and
		' user, separated by CRLF. A non-zero iCode_Version turns code "X" with version 2 into
		' "X.2".
		If License.RequestMsg = "" Then
			code = options.iCode
			If options.iCode_Version <> 0 Then
				code = code & "." & options.iCode_Version.ToString()
			End If
			License.RequestMsg = options.ProductName & vbCrLf & code & vbCrLf & options.ProductVersion.ToString() & vbCrLf & computerName & vbCrLf & userName
		End If
		mMessenger.Send(License.RequestMsg, Nothing)
		result = license_Check(options.iCode)
		' The modal box closes itself after 5000 ms unless a reply or a disconnect changes that.
		' license_Check is then run again to pick up any reply that arrived meanwhile.
		If License.NetworkStatus <> AlviRio.License.ServerStatus.LicenseOK Then
			If showConnecting Then
				freezeNotification = True
				waitForm = New frmConnecting()
				waitForm.mConnect2Server = Me
				waitForm.CloseAfter = 5000
				waitLicense = License
				Dim shownForm As frmConnecting = waitForm
				shownForm.ShowDialog()
				' A reply closes the box and clears waitForm; a time-out leaves it set, so it is
				' cleared here, and the closed modal box is disposed either way.
				waitForm = Nothing
				shownForm.Dispose()
				freezeNotification = False
				BlueBoxShown()
				result = license_Check(options.iCode)
			End If
		End If
		Return result
	End Function

	''' <summary>
	''' The two control messages are handled first. Any other message is read as product, code and
	''' reply lines, plus the hour limit and the offline days when the reply is the grant token.
	''' </summary>
	Private Sub mMessenger_NewMessageReceived(Msg As String, key2reply As KeyValuePair(Of Integer, String)) Handles mMessenger.NewMessageReceived
		Dim lines() As String = Msg.Split(New String() {vbCrLf}, StringSplitOptions.None)
		Dim code As String = ""
		If Msg = "82354SDKIHE09235se340965" Then
			ReturnAllLicenses()
			Return
		End If
		If Msg Like "New Port: *" Then
			ReturnAllLicenses()
			' Whatever follows ": " becomes the new port, so "New Port: 05" gives prefix & "05".
			' The flag makes the Disconnected handler skip its scan.
			PortNumber = MyPasswords.const_portnumber_prefix & Msg.Substring(Msg.IndexOf(": ") + 2).Trim()
			IsSwitchingPort = True
			mMessenger.Disconnect()
			Return
		End If
		Dim productName As String = lines(0)
		code = lines(1)
		Dim reply As String = lines(2)
		' Any license reply ends the unanswered-request count and stops an ongoing port scan.
		requestCount = 0
		SearchingForPort_Clear()
		' A version suffix is dropped, so "X.2" is looked up as "X".
		If code.Contains(".") Then
			code = code.Substring(0, code.IndexOf("."))
		End If
		Dim lic As License = Nothing
		Dim oldStatus As License.ServerStatus
		Try
			lic = License.LicenseCollection(mLicense_MY)(code)
		Catch ex As Exception
			Return
		End Try
		lic.lockedTimePending = 0
		md_Commons.SetDecimalSymbol()
		oldStatus = lic.Status
		Dim value As Double, maxHours As Double, downAllow As Double
		If reply <> "A1003264Db93434fA410" Then
			' -4 and -5 have their own statuses, any other negative means no license, zero means
			' run out, and a positive value is kept as lockedTimePending; for example, 12.5 locks
			' with 12.5 pending.
			value = Double.Parse(reply)
			If value = -4 Then
				lic.Status = License.ServerStatus.LicenseAreLockedByUserAtOtherPC
			ElseIf value = -5 Then
				lic.Status = License.ServerStatus.OldLevelLicenseFound
			ElseIf value < 0 Then
				lic.Status = License.ServerStatus.NoLicense
			ElseIf value > 0 Then
				lic.Status = License.ServerStatus.LicensesAreLocked
				lic.lockedTimePending = value
			ElseIf value = 0 Then
				lic.Status = License.ServerStatus.RunOutOfLicense
			End If
		Else
			Try
				' Missing or unparsable fields leave 0, which means no hour limit and no offline
				' allowance.
				maxHours = Double.Parse(lines(3))
				downAllow = Double.Parse(lines(4))
			Catch ex As Exception
			End Try
			lic.Status = License.ServerStatus.LicenseOK
			lic.ServerDownAllow = downAllow
			lic.MaxHoursToUse = maxHours
			If maxHours > 0 Then
				lic.StartUsageTime = Now
				lic.RunCountAfter = 0
			End If
			' Offline allowances are counted from this latest grant.
			thatDate = Now
			mExitReplyKey = key2reply
		End If
		If oldStatus <> lic.Status Then
			License.networkLicenseChangedRaise(lic.mOptions.ProductName & ": " & lic.NetworkStatus2Text(), lic)
		End If
		If waitLicense IsNot Nothing AndAlso waitLicense.mOptions.iCode = code Then
			close_frmWait_CrossThread()
		End If
	End Sub

	''' <summary>
	''' While the wait box is open, a dropped connection restarts the port scan and gives the box
	''' 5000 ms more.
	''' </summary>
	Private Sub mMessenger_Disconnected() Handles mMessenger.Disconnected
		If IsSwitchingPort Then
			IsSwitchingPort = False
			Return
		End If
		If waitForm IsNot Nothing Then
			SearchingForPort()
			waitForm.DefaultMessage = "Searching for Port at "
			waitForm.mConnect2Server = Me
			waitForm.CloseAfter += 5000
		End If
	End Sub

	Friend Property freezeNotification As Boolean
		Get
			Return _freezeNotification
		End Get
		Set(value As Boolean)
			_freezeNotification = value
		End Set
	End Property

	''' <summary>
	''' When called off the UI thread, it re-enters itself on the form's thread through Invoke.
	''' Visible is rechecked there before waitLicense and waitForm are cleared.
	''' </summary>
	Private Sub close_frmWait_CrossThread()
		If waitForm IsNot Nothing AndAlso waitForm.Visible Then
			If waitForm.InvokeRequired Then
				Dim callback As New RaiseEvent1Callback(AddressOf close_frmWait_CrossThread)
				waitForm.Invoke(callback, New Object() {})
				Return
			End If
			If waitForm.Visible Then
				waitLicense = Nothing
				waitForm.Close()
				waitForm = Nothing
			End If
		End If
	End Sub

	Private Delegate Sub RaiseEvent1Callback()
End Class
