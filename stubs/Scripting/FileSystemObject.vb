' Stand-in for the Windows Scripting.FileSystemObject, which Mono lacks: only GetDrive(path).SerialNumber,
' read as the file system id that statfs reports for the volume holding the path.
Imports System.Runtime.InteropServices

<ComVisible(True), ProgId("Scripting.FileSystemObject")>
Public Class FileSystemObject
    Public Function GetDrive(ByVal path As String) As Drive
        Return New Drive(path)
    End Function
End Class

Public Class Drive
    <DllImport("libc", SetLastError:=True)>
    Private Shared Function statfs(ByVal path As String, ByVal buf As Byte()) As Integer
    End Function

    Private ReadOnly mPath As String

    Friend Sub New(ByVal path As String)
        mPath = path
    End Sub

    ' struct statfs on 64-bit Linux: seven 8-byte counters, then f_fsid.
    Public ReadOnly Property SerialNumber As Integer
        Get
            Dim buf(255) As Byte
            If statfs(mPath, buf) <> 0 Then Throw New IO.DriveNotFoundException(mPath)
            Return BitConverter.ToInt32(buf, 56)
        End Get
    End Property
End Class
