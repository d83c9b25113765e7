''' <summary>
''' Helpers around the install location of this library.
''' </summary>
Public Module PlainHelper
    ''' <summary>
    ''' The folder that holds madalib.dll, taken from the assembly's CodeBase, or "" when it cannot
    ''' be resolved.
    ''' </summary>
    Public Function GetInstallPath() As String
        Try
            Return IO.Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath)
        Catch
            Return ""
        End Try
    End Function
End Module
