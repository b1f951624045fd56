Imports Microsoft.Win32

''' <summary>
''' Keeps two registry keys for one license, one under the local machine and one under the current
''' user. Each key has a flag that is set when the key could only be opened for reading. Writes go
''' only to keys that are open and writable.
''' </summary>
Friend Class LicenseRegKey

    Private _mLicense As License

    Public ReadOnly Property mLicense() As License
        Get
            Return Me._mLicense
        End Get
    End Property

    Friend regkey As RegistryKey = Nothing
    Friend mregkeyIsReadOnly As Boolean
    Friend regkey_cu As RegistryKey = Nothing
    Friend mregkey_cuIsReadOnly As Boolean

    ''' <summary>
    ''' -1 means the key name comes from the options' own iCode and version. 0 means the bare iCode
    ''' is used. A positive value N means iCode &amp; "-N-" is used, and no key is created under
    ''' that name.
    ''' </summary>
    Private custom_icodeversion As Integer = -1

    ''' <summary>
    ''' If the user value is missing, GetValue returns Nothing and SetValue throws. That error, like
    ''' any other here, is swallowed without a message.
    ''' </summary>
    Public Sub ElevateValue(keyname As String)
        'copy the value from the user to the localmachine regkey
        Try
            If Me.regkey IsNot Nothing AndAlso Not Me.mregkeyIsReadOnly Then
                Me.regkey.SetValue(keyname, Me.GetValue(keyname, True))
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' The local-machine write runs first. If it throws, the current-user write is skipped and the
    ''' message box is shown instead.
    ''' </summary>
    Public Sub SetValue(keyname As String, value As String)
        Try
            If Me.regkey IsNot Nothing AndAlso Not Me.mregkeyIsReadOnly Then
                Me.regkey.SetValue(keyname, value)
            End If
            If Me.regkey_cu IsNot Nothing AndAlso Not Me.mregkey_cuIsReadOnly Then
                Me.regkey_cu.SetValue(keyname, value)
            End If
        Catch ex As Exception
            md_Commons.MessageBoxShow("Can't save license information to the PC")
        End Try
    End Sub

    ''' <summary>
    ''' This deletes a subkey named keyname, not a value. DeleteSubKey throws when that subkey is
    ''' missing, which skips the current-user key and shows the message.
    ''' </summary>
    Public Sub DelValue(keyname As Object)
        Try
            If Me.regkey IsNot Nothing AndAlso Not Me.mregkeyIsReadOnly Then
                Me.regkey.DeleteSubKey(CStr(keyname))
            End If
            If Me.regkey_cu IsNot Nothing AndAlso Not Me.mregkey_cuIsReadOnly Then
                Me.regkey_cu.DeleteSubKey(CStr(keyname))
            End If
        Catch ex As Exception
            md_Commons.MessageBoxShow("Can't save license information to the PC")
        End Try
    End Sub

    ''' <summary>
    ''' Example: if the options version is 5 and 5 is passed, custom_icodeversion stays -1. If 0 is
    ''' passed, the bare iCode naming is used. AdminElevated ends up True only when the
    ''' local-machine key opened writable.
    ''' </summary>
    Public Sub New(Lic As License, Optional icodeversion As Integer = -1)

        If icodeversion <> Lic.mOptions.iCode_Version Then
            Me.custom_icodeversion = icodeversion
        End If

        Me._mLicense = Lic
        ' This must follow the assignment to _mLicense, because GenRegistryKeys reads
        ' mLicense.mOptions.
        Me.GenRegistryKeys()
        If Me.regkey IsNot Nothing AndAlso Not Me.mregkeyIsReadOnly Then

            mLicense.AdminElevated = True
        Else
            mLicense.AdminElevated = False
        End If
    End Sub

    ''' <summary>
    ''' A missing key, a missing value or any error gives Nothing. A non-string registry value is
    ''' converted with CStr.
    ''' </summary>
    Public Function GetValue(keyname As String, currentUser As Boolean) As String
        Try
            If currentUser Then
                If Me.regkey_cu IsNot Nothing Then
                    Return CStr(Me.regkey_cu.GetValue(keyname))
                End If
            Else
                If Me.regkey IsNot Nothing Then
                    Return CStr(Me.regkey.GetValue(keyname))
                End If
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Sub GenRegistryKeys()
        Dim o As LicenseOptions = mLicense.mOptions

        ' For a free license both keys stay Nothing, so reads give Nothing, writes do nothing and
        ' AdminElevated becomes False.
        If Not o.Free Then
            pGenRegistryKey(Me.regkey, Me.mregkeyIsReadOnly, True)
            pGenRegistryKey(Me.regkey_cu, Me.mregkey_cuIsReadOnly, False)
        End If
    End Sub

    ''' <summary>
    ''' The writable group key is tried first. If it cannot be had, the read-only group key is used
    ''' and isReadOnly is set before the license's own subkey is opened.
    ''' </summary>
    Private Sub pGenRegistryKey(ByRef regkey As RegistryKey, ByRef isReadOnly As Boolean, UseLocalMachine As Boolean)
        Dim regkeygroup As RegistryKey = Nothing
        isReadOnly = False
        regkey = Nothing
        Try
            regkeygroup = pGetRegistryGroupKey(UseLocalMachine, True)
        Catch ex2 As Exception

        End Try
        If regkeygroup Is Nothing Then
            isReadOnly = True
            Try
                regkeygroup = pGetRegistryGroupKey(UseLocalMachine)
            Catch ex2 As Exception

            End Try
        End If
        If regkeygroup IsNot Nothing Then
            Dim keyname As String = ""
            Dim s As String
            If custom_icodeversion >= 0 Then

                If custom_icodeversion = 0 Then
                    s = mLicense.mOptions.iCode  'this code is for version prior version 134 corresponding to xlicensev5.0.95
                Else
                    s = mLicense.mOptions.iCode & "-" & custom_icodeversion.ToString & "-"
                End If
            Else
                s = mLicense.mOptions.iCodeAndVersion_ForRegistryKeyname()
            End If

            ' The drive serial number is added in hex, which ties the key to the drive. Example:
            ' iCode "ABC" with custom version 3 gives "{ABC-3-" plus the hex serial plus "}".
            keyname = "{" & s & Hex(md_Commons.DriveSerialNumber("")) & "}"
            Try
                ' The subkey is created only when the group is writable and default naming is in
                ' use. Custom versions only open a key that already exists.
                If isReadOnly = False Then
                    If Me.custom_icodeversion < 0 Then
                        regkeygroup.CreateSubKey(keyname)
                    End If
                End If
            Catch ex2 As Exception

            End Try
            Try
                ' OpenSubKey returns Nothing when the subkey is missing. In that case the
                ' read-only attempt below also gets Nothing, leaving regkey as Nothing and
                ' isReadOnly as True.
                isReadOnly = False
                regkey = regkeygroup.OpenSubKey(keyname, RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex2 As Exception

            End Try

            If regkey Is Nothing Then
                Try
                    isReadOnly = True
                    regkey = regkeygroup.OpenSubKey(keyname, RegistryKeyPermissionCheck.ReadSubTree)
                Catch ex3 As Exception
                    regkey = Nothing
                End Try
            End If

        End If
    End Sub

    ''' <summary>
    ''' Walks root\RegistryPath\RegistryKeyGroupName. Each level is created first, with errors
    ''' ignored, and then opened with the requested rights. If a level cannot be opened, the next
    ''' call fails on Nothing and the function returns Nothing.
    ''' </summary>
    Private Shared Function pGetRegistryGroupKey(Optional UseLocalMachineRegKey As Boolean = False, Optional ForWrite As Boolean = False) As RegistryKey
        Dim regkey As RegistryKey
        Dim rights As RegistryKeyPermissionCheck
        If ForWrite Then
            rights = RegistryKeyPermissionCheck.ReadWriteSubTree
        Else
            rights = RegistryKeyPermissionCheck.ReadSubTree
        End If
        If UseLocalMachineRegKey Then
            Try
                regkey = Registry.LocalMachine

            Catch ex As Exception
                Return Nothing
            End Try
        Else
            Try
                regkey = Registry.CurrentUser
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        Try
            regkey.CreateSubKey(MyPasswords.RegistryPath, rights)
        Catch ex4 As Exception
        End Try

        Try
            regkey = regkey.OpenSubKey(MyPasswords.RegistryPath, rights)
        Catch ex7 As Exception
            Return Nothing
        End Try

        Try
            regkey.CreateSubKey(MyPasswords.RegistryKeyGroupName)
        Catch ex5 As Exception

        End Try

        Try
            regkey = regkey.OpenSubKey(MyPasswords.RegistryKeyGroupName, rights)
        Catch ex7 As Exception
            Return Nothing
        End Try
        Return regkey
    End Function


End Class
