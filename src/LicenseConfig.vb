' Keeps settings in a standalone .config file, opened through ConfigurationManager either beside
' the path given by MyPasswords.LicenseConfigPath or, when that path does not exist, beside the
' running assembly. GetConfig hands out one cached instance per key, and the private constructor
' loads the file through pReadSettings. Every named setting reads and writes through the default
' indexed property, which goes to the appSettings section of the loaded Configuration. Changes
' stay in memory until Config_Save writes them. The file path does not depend on the key, so every
' cached instance opens the same file.
Imports System.ComponentModel
Imports System.Configuration
Imports System.IO


Public Class LicenseConfig

    ''' <summary>
    ''' Instances keyed by the license object, or by "Default"; created lazily by GetConfig.
    ''' </summary>
    Friend Shared mCollection As Dictionary(Of Object, LicenseConfig)

    ''' <summary>
    ''' Returns the cached instance for the key, building and storing one on the first request. A
    ''' missing argument falls back to MyPasswords.mLicense_MY, and then to the string "Default", so
    ''' calls without any key share one instance. Keys use the dictionary's default equality, so two
    ''' equal strings map to the same entry.
    ''' </summary>
    Shared Function GetConfig(Optional mLicenseMY As Object = Nothing) As LicenseConfig
        If mLicenseMY Is Nothing Then mLicenseMY = MyPasswords.mLicense_MY

        If mCollection Is Nothing Then mCollection = New Dictionary(Of Object, LicenseConfig)
        If mLicenseMY Is Nothing Then mLicenseMY = "Default"

        If mCollection.ContainsKey(mLicenseMY) Then
            GetConfig = mCollection(mLicenseMY)
        Else
            Dim n As New LicenseConfig
            mCollection.Add(mLicenseMY, n)
            GetConfig = n
        End If
    End Function

    ''' <summary>
    ''' Private, so instances come only from GetConfig. Loading happens at once, so a new instance
    ''' already has config set unless creating the file failed.
    ''' </summary>
    Private Sub New()
        pReadSettings()
    End Sub
#Region "Read & Write Application config settings"

    ''' <summary>
    ''' Stays Nothing until pReadSettings opens a file. While it is Nothing, the indexer returns
    ''' Nothing on read and ignores writes.
    ''' </summary>
    Private Property config As Configuration = Nothing

    ''' <summary>
    ''' Opens the configuration once and keeps it, so later calls do nothing. When updatefromthefile
    ''' is True, the cached object is dropped and reread from disk, which discards unsaved changes.
    ''' </summary>
    Public Sub pReadSettings(Optional updatefromthefile As Boolean = False)
        If updatefromthefile Then config = Nothing
        If config Is Nothing Then
            Dim pfilename As String
            Dim mExist As Boolean = False
            Dim mf As String = MyPasswords.LicenseConfigPath
            ' OpenExeConfiguration takes the executable path and appends .config itself, so a
            ' configured path ending in .config (any case) is cut back, e.g. "lic.exe.config"
            ' becomes "lic.exe".
            If mf.ToUpper.EndsWith(".CONFIG") Then mf = mf.Substring(0, mf.Length - ".CONFIG".Length)
            ' Only the base path is tested. If it is missing, the running assembly's location is
            ' used instead.
            mExist = File.Exists(mf)
            If Not mExist Then
                Dim assembly = System.Reflection.Assembly.GetExecutingAssembly
                mf = Path.Combine(assembly.Location)
            End If
            pfilename = mf & ".config"
            mExist = File.Exists(pfilename)
            ' A missing file is written as an empty configuration element and then opened. The
            ' catch below also jumps back here when opening an existing file fails; on that path
            ' mExist is True, so the My.Settings defaults are not copied in.
            If Not mExist Then
pCreateNew:
1:
                Dim sb As New Text.StringBuilder
                sb.AppendLine("<?xml version=""1.0"" encoding=""utf-8"" ?>")
                sb.AppendLine("<configuration>")
                sb.AppendLine("</configuration>")
                Try
                    File.WriteAllText(pfilename, sb.ToString)
                    config = ConfigurationManager.OpenExeConfiguration(mf)
                Catch ex As Exception
                    md_Commons.MessageBoxShow("Error raises when creating the config file: " & ex.Message & vbNewLine & pfilename)
                    Exit Sub
                End Try
                ' Seeds a new file from the application's My.Settings values. These writes stay in
                ' memory only until Config_Save.
                If Not mExist Then
                    'write also the defaults from old settings
                    Me.Config_ServerAddress = My.Settings.ServerAddress
                    Me.Config_PortNumber = My.Settings.PortNumber
                    Me.Config_starter_licenses = My.Settings.starter_licenses
                End If
                Exit Sub
            End If
            Try
                config = ConfigurationManager.OpenExeConfiguration(mf)
                ' An existing file with no ServerAddress entry gets the same My.Settings defaults,
                ' also unsaved here.
                If Me.Config_ServerAddress Is Nothing Then
                    'write also the defaults from old settings
                    Me.Config_ServerAddress = My.Settings.ServerAddress
                    Me.Config_PortNumber = My.Settings.PortNumber
                    Me.Config_starter_licenses = My.Settings.starter_licenses
                End If
            Catch
                GoTo pCreateNew
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Default property, so Me("key") anywhere in the class reads or writes an appSettings entry.
    ''' Reading a missing key gives Nothing. Setting a missing key adds it, and setting an existing
    ''' key replaces its value.
    ''' </summary>
    Default Friend Property Config_GetSetting(key As String) As String
        'http://www.blackbeltcoder.com/Articles/net/working-with-app-config-settings
        Get
            If config Is Nothing Then Return Nothing
            Dim keyValue As KeyValueConfigurationElement = config.AppSettings.Settings(key)
            If Not keyValue Is Nothing Then
                Return keyValue.Value
            End If
            Return Nothing
        End Get
        Set(value As String)
            If Not config Is Nothing Then
                Dim keyValue As KeyValueConfigurationElement = config.AppSettings.Settings(key)
                If keyValue Is Nothing Then
                    keyValue = New KeyValueConfigurationElement(key, value)
                    config.AppSettings.Settings.Add(keyValue)
                Else
                    keyValue.Value = value
                End If
            End If
        End Set
    End Property

#End Region

#Region "Available Settings"
    Public Property Config_ServerAddress As String
        Get
            Return Me("ServerAddress")
        End Get
        Set(value As String)
            Me("ServerAddress") = value
        End Set
    End Property
    Public Property Config_PortNumber As String
        Get
            Return Me("PortNumber")
        End Get
        Set(value As String)
            Me("PortNumber") = value
        End Set
    End Property
    Friend Property Config_starter_licenses As String
        Get
            Return Me("starter_licenses")
        End Get
        Set(value As String)
            Me("starter_licenses") = value
        End Set
    End Property
    ''' <summary>
    ''' #  apps which will be installed during the create network license
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Config_PendingApps_ForSetupNetworkLicense As String
        Get
            Return Me("NetworkApps")
        End Get
        Set(value As String)
            Me("NetworkApps") = value
        End Set
    End Property
    ''' <summary>
    ''' Writes all pending appSettings changes to disk. An error whose message contains "been
    ''' changed" is dropped silently, leaving those changes unsaved; other errors are shown in a
    ''' message box.
    ''' </summary>
    Sub Config_Save()
        Try
            config.Save()
        Catch ex As Exception
            If Not ex.Message.Contains("been changed") Then
                md_Commons.MessageBoxShow("Error raises when save the License configuration: " & ex.Message)
            End If
        End Try


    End Sub
#End Region
#Region "Dimension related with the expiration"
    ''' <summary>
    ''' Spaces become underscores in the key name, e.g. "Report Tool" gives "LastN_Report_Tool".
    ''' </summary>
    Private Function LastN_Varname(appname As String) As String
        Return "LastN_" & appname.Replace(" ", "_")
    End Function
    Private Function NCount_Varname(appname As String) As String
        Return "NCount_" & appname.Replace(" ", "_")
    End Function
    ''' <summary>
    ''' Defines # of the single day to start Expiration Notifications 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property DaysLeftToStartExpirationNotification As Byte
        Get
            Try
                ' A missing or unparsable value throws here, because Byte.Parse rejects Nothing
                ' and anything outside 0-255. The value is then reset to 7 and the file is saved
                ' at once, so this getter can write to disk.
                Return Byte.Parse(Me("DayLeftToStartExpirationNotification"))
            Catch ex As Exception
                Me("DayLeftToStartExpirationNotification") = 7
                Me.Config_Save()
                Return 7
            End Try
        End Get
        Set(value As Byte)
            Me("DayLeftToStartExpirationNotification") = value.ToString
        End Set
    End Property
    ''' <summary>
    ''' Defines how many expiration notifications were shown
    ''' </summary>
    ''' <param name="appname"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property ExpirationNotificationCount(appname As String) As Byte
        Get
            Dim mvarname As String = NCount_Varname(appname)
            Try
                ' Any parse failure, including a key never set, counts as 0 notifications shown;
                ' that 0 is not stored.
                Return Byte.Parse(Me(mvarname))
            Catch ex As Exception
                Return 0
            End Try
        End Get
        Set(value As Byte)
            Dim mvarname As String = NCount_Varname(appname)
            Me(mvarname) = value.ToString
        End Set
    End Property
    ''' <summary>
    ''' Defines the last date/time when show the expiration notification
    ''' </summary>
    ''' <param name="appname"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property LastExpirationNotification(appname As String) As Date
        Get
            Dim mvarname As String = LastN_Varname(appname)
            Try
                Dim culture As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
                ' Read with the invariant culture in the same pattern the setter writes, with
                ' hyphens between the time parts. A missing or malformed value returns Nothing,
                ' which for Date is the earliest possible date.
                Return Date.ParseExact(Me(mvarname), "yyyy-MM-dd HH-mm-ss", culture)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(value As Date)
            Dim mvarname As String = LastN_Varname(appname)
            Me(mvarname) = value.ToString("yyyy-MM-dd HH-mm-ss")
        End Set
    End Property
#End Region

#Region "Settings related about program Suppress_Notification"
    'disable/enable notification
    Public Property NoNotification As Boolean
        Get
            ' Returns True while the License flag is on, whatever is stored. Otherwise the stored
            ' text is matched with Like "T*", so "True" from Boolean.ToString counts, while
            ' Nothing or "False" does not.
            Return License.frmActivateApps_Is_On_Suppress_Notification OrElse
                Me("NoNotification") Like "T*"
        End Get
        Set(value As Boolean)
            Me("NoNotification") = value.ToString
        End Set
    End Property
    ''' <summary>
    ''' Uses the same stored key as NoNotification but ignores the License flag.
    ''' </summary>
    Public Property NoNotification1 As Boolean
        Get
            Return Me("NoNotification") Like "T*"
        End Get
        Set(value As Boolean)
            Me("NoNotification") = value.ToString
        End Set
    End Property

    Public Property LastNotification As Date
        Get
            Try
                Dim culture As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
                Return Date.ParseExact(Me("LastNotification"), "yyyy-MM-dd HH-mm-ss", culture)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(value As Date)
            Me("LastNotification") = value.ToString("yyyy-MM-dd HH-mm-ss")
        End Set
    End Property

    Public Property NotificationMinInterval As TimeSpan
        Get
            Dim m1 As TimeSpan
            Try
                m1 = TimeSpan.Parse(Me("NotificationMinInterval"))
            Catch ex As Exception

            End Try
            ' A missing or unparsable value leaves m1 at zero, and a stored zero is treated the
            ' same way. Either one becomes 4 hours, set in memory but not saved. A negative span
            ' is kept.
            If m1.TotalMinutes = 0 Then
                m1 = New TimeSpan(4, 0, 0) '4 hrs
                Me("NotificationMinInterval") = m1.ToString
            End If
            Return m1
        End Get
        Set(value As TimeSpan)
            Me("NotificationMinInterval") = value.ToString
        End Set
    End Property

    Public Property AllAppsDownloadMinInterval As TimeSpan
        Get
            Dim m1 As TimeSpan
            Try
                m1 = TimeSpan.Parse(Me("AllAppsDownloadMinInterval"))
            Catch ex As Exception

            End Try
            ' Anything under 240 minutes, including missing or negative values, is raised to 4
            ' hours. For example, a stored 01:00:00 reads back as 04:00:00. The result is written
            ' back on every read.
            If m1.TotalMinutes < 240 Then
                m1 = New TimeSpan(4, 0, 0) '4 hrs
            End If
            Me("AllAppsDownloadMinInterval") = m1.ToString

            Return m1
        End Get
        Set(value As TimeSpan)
            Me("AllAppsDownloadMinInterval") = value.ToString
        End Set
    End Property
#End Region

End Class
