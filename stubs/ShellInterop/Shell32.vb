' Stand-in for the COM library "Microsoft Shell Controls And Automation" (Shell32), which this machine has not.
' Only the members that quaralia calls. It reads back the shortcut files that IWshShortcut.Save writes.
Namespace Shell32

    Public Class Shell
        Public Function [Namespace](vDir As Object) As Folder
            Return New Folder(CStr(vDir))
        End Function
    End Class

    Public Class Folder
        Private ReadOnly Path As String

        Friend Sub New(Path As String)
            Me.Path = Path
        End Sub

        Public Function ParseName(bName As String) As FolderItem
            Dim file As String = IO.Path.Combine(Path, bName)
            If Not IO.File.Exists(file) Then Return Nothing
            Return New FolderItem(file)
        End Function
    End Class

    Public Class FolderItem
        Private ReadOnly Path As String

        Friend Sub New(Path As String)
            Me.Path = Path
        End Sub

        Public ReadOnly Property GetLink As ShellLinkObject
            Get
                Return New ShellLinkObject(Path)
            End Get
        End Property
    End Class

    Public Class ShellLinkObject
        Public ReadOnly Property Path As String = ""

        Friend Sub New(file As String)
            For Each line As String In IO.File.ReadAllLines(file)
                If line.StartsWith("TargetPath=") Then Path = line.Substring("TargetPath=".Length)
            Next
        End Sub
    End Class

End Namespace
