' Stand-in for the vendor's helper program "License For Apps.exe", which the library starts for
' notifications, deactivation and elevation: it appends the arguments it was started with, one
' line per start and separated by tabs, to "License For Apps.log" beside itself, then exits.
Module Program
    Sub Main(ByVal args As String())
        Dim log = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "License For Apps.log")
        IO.File.AppendAllText(log, String.Join(vbTab, args) & vbLf)
    End Sub
End Module
