' Stand-in for the COM library "Windows Script Host Object Model" (IWshRuntimeLibrary), which this machine has not.
' Only the members that quaralia calls. A shortcut is saved as a plain text file of Name=Value lines.
Namespace IWshRuntimeLibrary

    Public Class WshShell
        Public Function CreateShortcut(PathLink As String) As Object
            Return New IWshShortcut(PathLink)
        End Function
    End Class

    Public Class IWshShortcut
        Private ReadOnly FullName As String
        Public Property TargetPath As String
        Public Property Arguments As String
        Public Property WorkingDirectory As String
        Public Property IconLocation As String
        Public Property Description As String
        Public Property WindowStyle As Integer

        Friend Sub New(PathLink As String)
            FullName = PathLink
        End Sub

        Public Sub Save()
            IO.File.WriteAllLines(FullName, {
                "TargetPath=" + TargetPath,
                "Arguments=" + Arguments,
                "WorkingDirectory=" + WorkingDirectory,
                "IconLocation=" + IconLocation,
                "Description=" + Description})
        End Sub
    End Class

End Namespace
