Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' A vendor descriptor read from a License_MY file of Name=Value lines, for example
''' "Password=...", "Name=...", "Email=...", "PortNumberPrefix=568".
''' </summary>
Public Class License_MY
    Public Password As String
    Public Name As String
    Public Email As String
    Public AllAppsTxtDownloadLink As String
    Public RegistryPath As String
    Public RegistryKeyGroupName As String
    Public PortNumberPrefix As String
    Public PortNumberMaxRange As String
    Public MatchAppsNameShouldOmitThisText As String
    Public PackageCompanyDetailWildcard As String
    Friend FilePath As String
End Class

''' <summary>
''' The active vendor descriptor and the values, ids and keys that depend on it. With no descriptor
''' loaded (mLicense_MY Nothing) the built-in vendor and password serve.
''' </summary>
Module MyPasswords
    Private Const DefaultPassword As String = "<DEFAULT_PASSWORD>"
    Friend Const const_Licensed As String = "Licensed"

    Friend mLicense_MYs As New Dictionary(Of String, Object) From {{DefaultPassword, Nothing}}
    Friend mLicense_MY As Object
    Friend const_Password As String = DefaultPassword

    Friend Function Load_License_MY_FromFile(ByVal filepath As String) As Boolean
        Dim obj As New License_MY With {.FilePath = filepath}
        Try
            For Each line In IO.File.ReadAllLines(filepath)
                Dim p = line.IndexOf("=")
                If p > 0 Then CallByName(obj, line.Substring(0, p).Trim, CallType.Let, line.Substring(p + 1).Trim)
            Next
        Catch
            Return False
        End Try
        Load_License_MY(obj)
        Return True
    End Function

    ''' <summary>
    ''' A password seen before keeps its first descriptor, because configs, servers and license
    ''' collections are cached by it.
    ''' </summary>
    Friend Sub Load_License_MY(ByVal obj As Object)
        Dim pass As String = obj.Password
        If Not mLicense_MYs.ContainsKey(pass) Then mLicense_MYs.Add(pass, obj)
        Switch_License_My(pass)
    End Sub

    ''' <summary>
    ''' An unknown password changes nothing.
    ''' </summary>
    Friend Sub Switch_License_My(ByVal pass As String)
        If pass Is Nothing OrElse Not mLicense_MYs.ContainsKey(pass) Then Return
        mLicense_MY = mLicense_MYs(pass)
        const_Password = pass
        License.After_License_MY_Loaded()
    End Sub

    Friend Function Get_const_Password_WithoutSwitch(ByVal obj As Object) As String
        If obj Is Nothing Then Return DefaultPassword
        Return obj.Password
    End Function

    Friend Function GetLicenseMYFilePath(ByVal obj As Object) As String
        If obj Is Nothing Then obj = mLicense_MY
        Dim descriptor = TryCast(obj, License_MY)
        If descriptor Is Nothing Then Return Nothing
        Return descriptor.FilePath
    End Function

    ''' <summary>
    ''' The active descriptor's value, or the built-in one when no descriptor is loaded or it leaves
    ''' the value out.
    ''' </summary>
    Private Function VendorValue(ByVal name As String, ByVal builtIn As String) As String
        If mLicense_MY Is Nothing Then Return builtIn
        Dim value As String = CallByName(mLicense_MY, name, CallType.Get)
        If value Is Nothing Then Return builtIn
        Return value
    End Function

    Friend ReadOnly Property AlviRio_Name As String
        Get
            Return VendorValue("Name", "FENROTOR World")
        End Get
    End Property
    Friend ReadOnly Property AlviRio_Email As String
        Get
            Return VendorValue("Email", "info@alvirio.com")
        End Get
    End Property
    Friend ReadOnly Property AllAppsTxtDownloadLink As String
        Get
            Return VendorValue("AllAppsTxtDownloadLink", "")
        End Get
    End Property
    Friend ReadOnly Property MatchAppsNameShouldOmitThisText As String
        Get
            Return VendorValue("MatchAppsNameShouldOmitThisText", "")
        End Get
    End Property
    Friend ReadOnly Property const_Package_CompanyDetail_Wildcard As String
        Get
            Return VendorValue("PackageCompanyDetailWildcard", "FENROTOR World*")
        End Get
    End Property
    Friend ReadOnly Property RegistryPath As String
        Get
            Return VendorValue("RegistryPath", "Software\FENROTOR World")
        End Get
    End Property
    Friend ReadOnly Property RegistryKeyGroupName As String
        Get
            Return VendorValue("RegistryKeyGroupName", "Licenses")
        End Get
    End Property
    Friend ReadOnly Property const_portnumber_prefix As String
        Get
            Return VendorValue("PortNumberPrefix", "567")
        End Get
    End Property
    Friend ReadOnly Property const_portnumber_maxRange As Integer
        Get
            Return CInt(VendorValue("PortNumberMaxRange", "10"))
        End Get
    End Property
    ''' <summary>
    ''' A descriptor loaded from a file keeps its settings in "&lt;file&gt;.config"; "" selects the
    ''' library's own config.
    ''' </summary>
    Friend ReadOnly Property LicenseConfigPath As String
        Get
            Dim path = GetLicenseMYFilePath(Nothing)
            If path Is Nothing Then Return ""
            Return path
        End Get
    End Property

    ''' <summary>
    ''' "info@example.com" gives "https://example.com".
    ''' </summary>
    Friend Function WebPageFromEmail() As String
        Return "https://" & AlviRio_Email.Substring(AlviRio_Email.IndexOf("@") + 1)
    End Function

    Friend ReadOnly Property Logo As Bitmap
        Get
            Return My.Resources.Logo
        End Get
    End Property

    Friend Sub LogoClick()
        Try
            Process.Start(New ProcessStartInfo(WebPageFromEmail()) With {.UseShellExecute = True})
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Puts the active vendor's name, web page and e-mail into the label's text in place of the
    ''' built-in ones, then links the e-mail and the web page (LinkData "webpage").
    ''' </summary>
    Friend Sub SetLinks(ByVal label As LinkLabel)
        Dim email = AlviRio_Email, webPage = WebPageFromEmail()
        Dim s = label.Text.Replace("FENROTOR World", AlviRio_Name)
        s = Regex.Replace(s, "https?://\S+", webPage)
        label.Text = Regex.Replace(s, "[\w.+-]+@[\w.-]+\w", email)
        label.Links.Clear()
        If label.Text.Contains(email) Then label.Links.Add(label.Text.IndexOf(email), email.Length, email)
        If label.Text.Contains(webPage) Then label.Links.Add(label.Text.IndexOf(webPage), webPage.Length, "webpage")
    End Sub

    Private Function HashText(ByVal s As String) As String
        Using sha As SHA256 = SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(s))).Replace("-", "")
        End Using
    End Function

    ''' <summary>
    ''' The Device Code: this machine's name and system drive serial, hashed to "XXXX-XXXX-XXXX-XXXX".
    ''' </summary>
    Friend Function ComputerID() As String
        Dim h = HashText(Environment.MachineName & "|" & Hex(DriveSerialNumber("")))
        Return h.Substring(0, 4) & "-" & h.Substring(4, 4) & "-" & h.Substring(8, 4) & "-" & h.Substring(12, 4)
    End Function

    Friend Function ComputerID_SingleLicense_Old(ByVal UseComputerNameAsID As Boolean) As String
        If UseComputerNameAsID Then Return Environment.MachineName
        Return Hex(DriveSerialNumber(""))
    End Function

    Friend Function KeyGen(ByVal deviceText As String, ByVal iCode As String, ByVal iCode_Version As Integer) As String
        Return HashText(deviceText & "|" & UCase(iCode) & "|" & iCode_Version & "|" & const_Password).Substring(0, 25)
    End Function

    Friend Function CheckKeyGen(ByVal key As String, ByVal iCode As String, ByVal iCode_Version As Integer, ByVal deviceText As String) As Boolean
        If deviceText Is Nothing Then deviceText = ComputerID()
        Return UCase(key) = KeyGen(deviceText, iCode, iCode_Version)
    End Function

    Friend Function KeyGen_Old(ByVal deviceText As String, ByVal iCode As String) As String
        Return HashText(deviceText & UCase(iCode) & const_Password).Substring(0, 16)
    End Function
End Module
