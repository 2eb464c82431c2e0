' Stand-in for VelrirexClient.exe, the client program that the launcher starts when its update is done.
' It only records that it was started, in VelrirexClient.log in its working folder.
Module Program
    Sub Main(args As String())
        IO.File.AppendAllText("VelrirexClient.log", Now.ToString("s") + " started from " + AppDomain.CurrentDomain.BaseDirectory + Environment.NewLine)
    End Sub
End Module
