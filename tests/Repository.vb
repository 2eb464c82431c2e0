' A copy of the sample update repository (stubs/repository), served over HTTP on 127.0.0.1.
Public Class Repository
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' The port is found free when the object is built and is bound again only when Listener
    ''' starts.
    ''' </summary>
    Public ReadOnly Url As String = UnusedUrl()
    Private ReadOnly Listener As New Net.HttpListener

    Public Sub New()
        Dim sample As String = AppDomain.CurrentDomain.BaseDirectory
        ' The search climbs from the test binaries toward the root; TrimEnd is needed because
        ' GetDirectoryName of a path ending in a slash returns that same folder.
        While Not Directory.Exists(Path.Combine(sample, "stubs/repository"))
            sample = Path.GetDirectoryName(sample.TrimEnd("/"c))
        End While
        sample = Path.Combine(sample, "stubs/repository")
        For Each file As String In Directory.GetFiles(sample, "*", SearchOption.AllDirectories)
            ' The copy keeps each file's path relative to the sample, which begins with a slash.
            Dim copy As String = Folder + file.Substring(sample.Length)
            Directory.CreateDirectory(Path.GetDirectoryName(copy))
            IO.File.Copy(file, copy)
        Next
        Listener.Prefixes.Add(Url)
        Listener.Start()
        Dim serve As New Threading.Thread(AddressOf ServeFiles) With {.IsBackground = True}
        serve.Start()
    End Sub

    ' The address of a port where nothing answers.
    Public Shared Function UnusedUrl() As String
        ' Port 0 lets the system pick a free port; stopping the probe frees it, so nothing answers
        ' there afterwards.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Return "http://127.0.0.1:" & port & "/"
    End Function

    Private Sub ServeFiles()
        While Listener.IsListening
            Dim context As Net.HttpListenerContext
            Try
                ' Once Dispose stops the listener, GetContext throws and the serving thread ends.
                context = Listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            ' The unescaped URL path maps straight onto the copied folder, so names with escaped
            ' characters still match.
            Dim file As String = Folder + Uri.UnescapeDataString(context.Request.Url.AbsolutePath)
            If IO.File.Exists(file) Then
                Dim content As Byte() = IO.File.ReadAllBytes(file)
                context.Response.ContentLength64 = content.Length
                context.Response.OutputStream.Write(content, 0, content.Length)
            Else
                ' A missing file gets a 404, which the launcher logs with "(404)".
                context.Response.StatusCode = 404
            End If
            context.Response.Close()
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Stop()
        Directory.Delete(Folder, True)
    End Sub
End Class
