''' <summary>
''' Base of the tests that change the UserPass.ini beside madalib.dll: it puts the file back after
''' each test.
''' </summary>
Public MustInherit Class UserPassTest
    Implements IDisposable

    Protected ReadOnly IniPath As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Mada).Assembly.Location), "UserPass.ini")
    Private ReadOnly Original As String = IO.File.ReadAllText(IniPath)

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        IO.File.WriteAllText(IniPath, Original)
    End Sub
End Class
