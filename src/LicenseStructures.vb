' Holds per-product licensing settings and keeps a cached list of installed applications read from
' the registry's uninstall entries. LicenseOptions carries the product identity, trial
' configuration and network settings, and builds the dotted and dashed forms of iCode with its
' version. InstalledApp fills its list lazily: BestMatched scans on first use, and
' ScanInstalledApps reads the uninstall keys and hands each qualifying subkey to
' CreateInstalledApp, which appends to the shared list. Lists are cached per
' MyPasswords.const_Password value. LicenseMYSwitched must run after that value changes, so the
' shared list points at the matching cache entry, or is cleared so the next lookup rescans.
Imports System.ComponentModel
Imports Microsoft.Win32

Public Structure LicenseOptions
    Private _Free As Boolean
    Friend Property Free As Boolean
        Get
            Return _Free
        End Get
        Set(value As Boolean)
            _Free = value
        End Set
    End Property
    Public AppPath As String
    Public AcadAppCOM As Object
    Public iCode As String
    Public iCode_Version As Integer
    ''' <summary>
    ''' A nonzero version is appended after a dot, so iCode "AB" with version 3 gives "AB.3";
    ''' version 0 returns iCode alone.
    ''' </summary>
    Friend Function iCodeAndVersion() As String
        If iCode_Version Then
            iCodeAndVersion = iCode & "." & iCode_Version.ToString
        Else
            iCodeAndVersion = iCode
        End If
    End Function

    ''' <summary>
    ''' Same rule with dashes for registry key names: "AB" with version 3 gives "AB-3-", while
    ''' version 0 returns plain "AB" with no trailing dash.
    ''' </summary>
    Friend Function iCodeAndVersion_ForRegistryKeyname() As String
        If iCode_Version Then
            iCodeAndVersion_ForRegistryKeyname = iCode & "-" & iCode_Version.ToString & "-"
        Else
            iCodeAndVersion_ForRegistryKeyname = iCode
        End If
    End Function
    Public ProductName As String
    Public ProductVersion As Version
    Public SpecialKey As String
    Public TrialMode As Global.AlviRio.License.TrialMode
    Public TrialMode_UseLocalMachineRegKey As Boolean
    Public AlternativeMessage1 As String
    Public AlternativeMessage2 As String
    Public AlternativeMessage3 As String
    Private mTrialLimit As Integer
    Public Property TrialLimit As Integer
        Get
            ' A value of 0 means unset. The default is 700 for ModelSpaceCount mode and 30 for
            ' every other mode.
            If mTrialLimit = 0 Then
                If TrialMode = Global.AlviRio.License.TrialMode.ModelSpaceCount Then
                    mTrialLimit = 700
                Else
                    mTrialLimit = 30
                End If
            End If
            Return mTrialLimit
        End Get
        Set(value As Integer)
            mTrialLimit = value
            ' Reading back through the getter means that assigning 0 immediately stores the mode
            ' default, so a stored 0 never survives the setter.
            mTrialLimit = TrialLimit
        End Set
    End Property
    Public UseComputerNameAsID As Boolean
    Public IsPurchasedTrial As Boolean
    Public NoNetworkLicense As Boolean
    Public NoServer_MaxAttempt As Integer
    Public NoServer_MinAttemptInternal As Integer
    Public NoServer_FrozenAfterAttempts As Integer

    Friend AssocLicenseManagerApp As List(Of LicenseManagerApp)
    Friend AssocBundle As AppBundle

End Structure

Friend Class InstalledApp
    ''' <summary>
    ''' Each const_Password value keeps its own scan result here; mCollection is the entry for the
    ''' current value, or Nothing if that value has not been scanned yet.
    ''' </summary>
    Private Shared mCollections As New Dictionary(Of String, List(Of InstalledApp))
    Public Shared mCollection As List(Of InstalledApp)
    Public Property Name As String
    Public Property Publisher As String
    Public Property InstallationFolder As String
    Public Property UninstallCommand As String
    Public Property UninstallCommand_Silent As String
    Public Property CurrentVersion As String
    Public Property Icon As String
    Public iCode_Version As String
    ''' <summary>
    ''' Call this after const_Password changes. Setting mCollection to Nothing makes the next
    ''' BestMatched call rescan the registry for the new value.
    ''' </summary>
    Friend Shared Sub LicenseMYSwitched()
        If mCollections.ContainsKey(MyPasswords.const_Password) Then
            mCollection = mCollections(MyPasswords.const_Password)
        Else
            mCollection = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Only scores of 70 or more count, and the highest wins; on a tie the earlier entry is kept
    ''' because the comparison is strict. For example, scores 65, 82 and 82 pick the second app, and
    ''' no score reaching 70 returns Nothing.
    ''' </summary>
    Public Shared Function BestMatched(appname As String) As InstalledApp
        If mCollection Is Nothing Then
            ScanInstalledApps()
        End If
        Dim best As InstalledApp = Nothing
        Dim bestscore, sc As Double
        For Each ia In mCollection
            sc = CommonStrings.MatchTexts(appname, ia.Name, False, {MyPasswords.MatchAppsNameShouldOmitThisText})
            If sc >= 70 Then
                If best Is Nothing OrElse sc > bestscore Then
                    best = ia
                    bestscore = sc
                End If
            End If
        Next
        Return best
    End Function
    Public Shared Sub ScanInstalledApps()
        ' A rescan replaces both the shared list and the cache entry for the current key, so
        ' entries from any earlier scan are dropped.
        mCollection = New List(Of InstalledApp)
        mCollections(MyPasswords.const_Password) = mCollection
        Dim regUninstall As RegistryKey
        ' Pass 1 reads the native Uninstall key. Pass 2 reads the WOW6432Node view, but only in a
        ' 64-bit process; otherwise pass 2 reads nothing.
        Dim k64 As Integer = 1
        Do
            regUninstall = Registry.LocalMachine
            If k64 = 2 AndAlso Environment.Is64BitProcess Then
                Try
                    regUninstall = regUninstall.OpenSubKey("SOFTWARE\WOW6432Node\Microsoft\Windows\CurrentVersion\Uninstall", RegistryKeyPermissionCheck.ReadSubTree)
                Catch
                End Try
                If regUninstall Is Nothing Then
                    Try
                        regUninstall = regUninstall.OpenSubKey("SOFTWARE\WOW6432Node\Microsoft\Windows\CurrentVersion\Uninstall", RegistryKeyPermissionCheck.Default)
                    Catch
                    End Try
                End If
            ElseIf k64 = 1 Then
                Try
                    regUninstall = regUninstall.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", RegistryKeyPermissionCheck.ReadSubTree)
                Catch
                End Try
                If regUninstall Is Nothing Then
                    Try
                        regUninstall = regUninstall.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", RegistryKeyPermissionCheck.Default)
                    Catch
                    End Try
                End If
            Else
                regUninstall = Nothing
            End If
            If regUninstall IsNot Nothing Then
                For Each s In regUninstall.GetSubKeyNames()
                    ' Only subkeys whose names end in "is1" are turned into InstalledApp entries;
                    ' all other uninstall entries are ignored.
                    If s.EndsWith("is1") Then
                        CreateInstalledApp(regUninstall.OpenSubKey(s, RegistryKeyPermissionCheck.ReadSubTree))
                    End If
                Next
            End If
            k64 += 1
        Loop While k64 <= 2
    End Sub
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Each registry value is read in its own Try, so a failing read leaves only that property
    ''' unset. The app is added to mCollection only if the whole body completes; an exception that
    ''' escapes returns Nothing and adds nothing.
    ''' </summary>
    Private Shared Function CreateInstalledApp(subkey As RegistryKey) As InstalledApp
        Try
            Dim mi As New InstalledApp
            With mi
                Dim str As String = ""
                Try
                    str = subkey.GetValue("DisplayName")
                Catch ex As Exception
                End Try
                Try
                    .iCode_Version = subkey.GetValue("Comments")
                    If .iCode_Version = "" Then
                        .iCode_Version = "0"
                    Else
                        ' The text after the first "#" is parsed as an integer, so "Build #12"
                        ' gives "12". Missing or empty text, no "#", or a non-numeric tail all
                        ' give "0".
                        Dim i3 As Integer = .iCode_Version.IndexOf("#")
                        If i3 >= 0 Then
                            Try
                                .iCode_Version = CInt(.iCode_Version.Substring(i3 + 1)).ToString
                            Catch ex As Exception
                                .iCode_Version = "0"
                            End Try
                        Else
                            .iCode_Version = "0"
                        End If
                    End If
                Catch ex As Exception
                    .iCode_Version = "0"
                End Try

                ' The display name is cut at " version ", so "Foo version 2.1" is stored as "Foo".
                ' This keeps version text out of the name used for matching in BestMatched.
                If str.Contains(" version ") Then
                    Dim i As Integer = str.IndexOf(" version ")
                    str = str.Substring(0, i)
                End If
                mi.Name = str
                Try
                    .CurrentVersion = subkey.GetValue("DisplayVersion")
                Catch ex As Exception
                End Try
                Try
                    .Icon = subkey.GetValue("DisplayIcon")
                Catch ex As Exception
                End Try
                Try
                    .Publisher = subkey.GetValue("Publisher")
                Catch ex As Exception
                End Try
                Try
                    .InstallationFolder = subkey.GetValue("InstallLocation")
                Catch ex As Exception
                End Try
                Try
                    .UninstallCommand = subkey.GetValue("UninstallString")
                Catch ex As Exception
                End Try
                Try
                    .UninstallCommand_Silent = subkey.GetValue("QuietUninstallString")
                Catch ex As Exception
                End Try
            End With
            mCollection.Add(mi)
            Return mi
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
