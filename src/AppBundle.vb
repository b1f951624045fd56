''' <summary>
''' A CAD app bundle: a "*.bundle" folder under Autodesk\ApplicationPlugins whose PackageContents.xml
''' names the vendor in CompanyDetails. Lists are cached per MyPasswords.const_Password.
''' </summary>
Friend Class AppBundle
    Private Shared mCollections As New Dictionary(Of String, List(Of AppBundle))
    Friend Shared Collection As List(Of AppBundle)

    Friend AppName As String
    Friend AppVersion As String
    Friend Path As String
    Friend AppStoreWebPage As String = ""
    Friend AssocLicense As License
    Friend AssocLicenseManagerApp As LicenseManagerApp

    Friend Shared Sub LicenseMYSwitched()
        If mCollections.ContainsKey(MyPasswords.const_Password) Then
            Collection = mCollections(MyPasswords.const_Password)
        Else
            Collection = Nothing
        End If
    End Sub

    Private Shared Function PackageFile(ByVal bundleFolder As String) As String
        Return IO.Path.Combine(bundleFolder, "PackageContents.xml")
    End Function

    ''' <summary>
    ''' Reads the per-user and the all-users plug-in folders. Bundles whose company name is not Like
    ''' the wildcard, or whose package file can't be read, are left out.
    ''' </summary>
    Friend Shared Sub InitAll(ByVal wildcard As String)
        Collection = New List(Of AppBundle)
        mCollections(MyPasswords.const_Password) = Collection
        For Each root In {Environment.SpecialFolder.ApplicationData, Environment.SpecialFolder.CommonApplicationData}
            Dim plugins = IO.Path.Combine(Environment.GetFolderPath(root), "Autodesk", "ApplicationPlugins")
            If Not IO.Directory.Exists(plugins) Then Continue For
            For Each folder In IO.Directory.GetDirectories(plugins, "*.bundle")
                Try
                    Dim package = XElement.Load(PackageFile(folder))
                    Dim company = package.Element("CompanyDetails")
                    If company IsNot Nothing AndAlso company.@Name Like wildcard Then
                        Collection.Add(New AppBundle With {.AppName = package.@Name, .AppVersion = package.@AppVersion, .Path = folder})
                    End If
                Catch
                End Try
            Next
        Next
    End Sub

    ''' <summary>
    ''' The store page is the package's OnlineDocumentation when it points at the Autodesk App Store.
    ''' </summary>
    Friend Shared Sub GetUpdateInfo()
        For Each bundle In Collection
            Try
                Dim page = XElement.Load(PackageFile(bundle.Path)).@OnlineDocumentation
                If page Like "*apps.autodesk.com*" Then bundle.AppStoreWebPage = page
            Catch
            End Try
        Next
    End Sub
End Class
