' Stand-in for regsvr32.exe, which registers COM files on Windows; there is no COM here.
' It records each registration it is asked for, as a line in regsvr32.log in its working folder.
Module Program
    Sub Main(args As String())
        IO.File.AppendAllText("regsvr32.log", String.Join(" ", args) + Environment.NewLine)
    End Sub
End Module
