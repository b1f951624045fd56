' Stand-in for the CAD host's application object that an add-on passes as LicenseOptions.AcadAppCOM:
' the host window's handle and an active document whose model space holds Count objects, both set
' by the caller.
Public Class AcadApplication
    Public HWND As Long
    Public ActiveDocument As New AcadDocument
End Class

Public Class AcadDocument
    Public Modelspace As New AcadModelSpace
End Class

Public Class AcadModelSpace
    Public Count As Integer
End Class
