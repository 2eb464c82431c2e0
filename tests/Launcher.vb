' Runs the built launcher as a user runs it: mono with MONO_IOMAP=all, in a working folder of its own
' (which is also HOME, with a Desktop), with its own quaralia.exe.config, against repositories served on 127.0.0.1.
Public Class Launcher
    Implements IDisposable

    Public Const Install As String = "/drarezo/velrirex5/"
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly Config As New Xml.XmlDocument
    Private Process As Process

    Public Sub New(url As String)
        RemoveInstall()
        Directory.CreateDirectory(Folder + "/Desktop")
        For Each file As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            If file.EndsWith(".dll") OrElse file.EndsWith("quaralia.exe") Then IO.File.Copy(file, Path.Combine(Folder, Path.GetFileName(file)))
        Next
        Config.LoadXml("<configuration><appSettings /></configuration>")
        For Each env As String In {"beta", "pro"}
            Configure("site1_" + env, url + env + "/")
            Configure("site2_" + env, url + env + "/")
        Next
        Configure("site1_common", url + "common/")
    End Sub

    Public Sub Configure(key As String, value As String)
        Dim setting As Xml.XmlElement = Config.CreateElement("add")
        setting.SetAttribute("key", key)
        setting.SetAttribute("value", value)
        Dim settings As Xml.XmlNode = Config.SelectSingleNode("/configuration/appSettings")
        Dim old As Xml.XmlNode = settings.SelectSingleNode("add[@key='" + key + "']")
        If old IsNot Nothing Then settings.RemoveChild(old)
        settings.AppendChild(setting)
        Config.Save(Path.Combine(Folder, "quaralia.exe.config"))
    End Sub

    Public ReadOnly Property Log As String
        Get
            Dim file As String = Path.Combine(Folder, "velrirex_installer.log")
            Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
        End Get
    End Property

    ' The client stand-in writes VelrirexClient.log in the working folder when it starts.
    Public Function ClientStarted() As Boolean
        For i As Integer = 1 To 50
            If IO.File.Exists(Path.Combine(Folder, "VelrirexClient.log")) Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    Public Sub ClearLogs()
        IO.File.Delete(Path.Combine(Folder, "velrirex_installer.log"))
        IO.File.Delete(Path.Combine(Folder, "VelrirexClient.log"))
    End Sub

    Private Sub Start()
        Dim info As New ProcessStartInfo("mono", "quaralia.exe") With {.WorkingDirectory = Folder, .UseShellExecute = False}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("HOME") = Folder
        info.EnvironmentVariables("PATH") = AppDomain.CurrentDomain.BaseDirectory + ":" + Environment.GetEnvironmentVariable("PATH")
        Process = Process.Start(info)
    End Sub

    ' Kill returns before the process has ended; a second Kill of it throws.
    Private Sub Kill()
        Process.Kill()
        Process.WaitForExit()
    End Sub

    ' Runs the launcher until it ends by itself.
    Public Sub Run()
        Start()
        If Not Process.WaitForExit(60000) Then Kill()
        Assert.True(Process.HasExited AndAlso Process.ExitCode = 0, "the launcher did not end by itself" + vbLf + Log)
    End Sub

    ' Runs the launcher until the text is logged; true when it is then still waiting for the user.
    Public Function RunUntilLogged(text As String) As Boolean
        Start()
        Dim deadline As Date = Now.AddSeconds(60)
        While Not Log.Contains(text) AndAlso Now < deadline AndAlso Not Process.HasExited
            Threading.Thread.Sleep(100)
        End While
        Threading.Thread.Sleep(2000)
        Dim waiting As Boolean = Log.Contains(text) AndAlso Not Process.HasExited
        If Not Process.HasExited Then Kill()
        Return waiting
    End Function

    Public Shared Sub RemoveInstall()
        If Directory.Exists("/drarezo") Then Directory.Delete("/drarezo", True)
        IO.File.Delete("/drarezo")
        ' Mono has no Start Menu folder: the launcher's start-menu shortcuts land at the root.
        For Each link As String In Directory.GetFiles("/", "Velrirex*.lnk")
            IO.File.Delete(link)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Process IsNot Nothing AndAlso Not Process.HasExited Then Kill()
        Directory.Delete(Folder, True)
        RemoveInstall()
    End Sub
End Class
