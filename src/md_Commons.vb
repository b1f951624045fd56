''' <summary>
''' Helpers shared by the license classes and forms.
''' </summary>
Module md_Commons

    Friend ReadOnly Property MessageBoxTitle As String
        Get
            Return MyPasswords.AlviRio_Name & " License"
        End Get
    End Property

    Friend Sub MessageBoxShow(ByVal text As String, Optional ByVal owner As IWin32Window = Nothing)
        MessageBox.Show(owner, text, MessageBoxTitle)
    End Sub

    ''' <summary>
    ''' Makes "." the decimal separator of the current thread, so "2.5" parses as two and a half.
    ''' </summary>
    Friend Sub SetDecimalSymbol()
        Dim culture = CType(Threading.Thread.CurrentThread.CurrentCulture.Clone(), Globalization.CultureInfo)
        culture.NumberFormat.NumberDecimalSeparator = "."
        Threading.Thread.CurrentThread.CurrentCulture = culture
    End Sub

    ''' <summary>
    ''' The volume serial number of the drive; "" means the system drive, the one holding ProgramData.
    ''' </summary>
    Friend Function DriveSerialNumber(ByVal drive As String) As Integer
        If drive = "" Then drive = IO.Path.GetPathRoot(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData))
        Return CreateObject("Scripting.FileSystemObject").GetDrive(drive).SerialNumber
    End Function

    Friend Function IsAdminElevated() As Boolean
        Dim principal As New Security.Principal.WindowsPrincipal(Security.Principal.WindowsIdentity.GetCurrent())
        Return principal.IsInRole(Security.Principal.WindowsBuiltInRole.Administrator)
    End Function
End Module
