Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices


''' <summary>
''' Main installer window and worker logic in one form. On load it resolves the install folders and
''' server versions, then starts one thread for the "live" file list, which is the environment being
''' launched, and one for the "background" list, which is the other environment. Each thread
''' downloads its pending files one at a time and hands control back to the UI thread through
''' delegates and Invoke.
''' </summary>
Public Class main


    ''' <summary>
    ''' One entry from the server filelist.xml, merged with what is found on disk. parseNode fills
    ''' the server-side fields and populate_file_list adds installpath, serverfolder, background,
    ''' enviroment, localversion and exists. It is a value type, so each list holds copies and
    ''' changes to a loop variable do not reach the list.
    ''' </summary>
    Public Structure file
        Dim name As String
        Dim location As String
        Dim type As String
        ''' <summary>
        ''' When True, the file is registered silently with regsvr32 right after its download
        ''' completes.
        ''' </summary>
        Dim register As Boolean
        Dim isDir As Boolean
        Dim isZip As Boolean
        ''' <summary>
        ''' Value of the XML "version" attribute. It is compared against localversion to decide
        ''' whether a download is needed, and for "lnk" entries it is reused as the shortcut title.
        ''' </summary>
        Dim version As String
        ''' <summary>
        ''' FileVersion read from the installed file. It is set only for entries with no "type"
        ''' attribute whose file already exists, so it stays Nothing otherwise and such entries
        ''' always count as pending.
        ''' </summary>
        Dim localversion As String
        ''' <summary>
        ''' The text "no" suppresses re-downloading a file that already exists. A missing file is
        ''' still fetched.
        ''' </summary>
        Dim update As String
        Dim exists As Boolean
        Dim installpath As String
        ''' <summary>
        ''' Base URL the file is fetched from: either the common site folder or the site plus the
        ''' server version segment.
        ''' </summary>
        Dim serverfolder As String
        ''' <summary>
        ''' Selects which list the entry belongs to, and which wait flag the completion handler
        ''' raises for it.
        ''' </summary>
        Dim background As Boolean
        ''' <summary>
        ''' BETA when the entry was read for the "beta" install folder, RELEASE otherwise. It drives
        ''' the shortcut target folder and icon.
        ''' </summary>
        Dim enviroment As version
        Dim common As Boolean ' we will download from site1 common folder
    End Structure

    ''' <summary>
    ''' UNKNOWN exists only until Form1_Load maps it to BETA or RELEASE.
    ''' </summary>
    Public Enum version
        UNKNOWN
        BETA
        RELEASE
    End Enum
   

    ''' <summary>
    ''' Version segments taken from lastversion.txt or forced by config. Nothing or empty means the
    ''' filelist is read from the site root.
    ''' </summary>
    Private currentSvrVersion_beta As String = Nothing
    Private currentSvrVersion_pro As String = Nothing
    ''' <summary>
    ''' Chosen mirror base URLs. A Nothing value here means every mirror for that environment
    ''' failed, and Form1_Load then terminates.
    ''' </summary>
    Private current_site_pro As String = Nothing
    Private current_site_beta As String = Nothing
    Private filelist_live As List(Of file) = New List(Of file)
    Private filelist_background As List(Of file) = New List(Of file)
    ''' <summary>
    ''' Counts completed live downloads only. SetStatus uses it to place the overall progress bar.
    ''' </summary>
    Private DownloadedFiles As Integer = 0
    Private basedir As String = Nothing
    Private currentEnv As version = version.UNKNOWN
    ''' <summary>
    ''' Folder of the running executable, keeping the trailing backslash: InStrRev finds the last
    ''' "\" and Mid cuts there. For example, "D:\app\beta\setup.exe" becomes "D:\app\beta\". The log
    ''' file is written in this folder.
    ''' </summary>
    Private executablepath As String = Mid(Application.ExecutablePath, 1, InStrRev(Application.ExecutablePath, "\"))
    ''' <summary>
    ''' Raised by the background thread when it finishes, or when one of its downloads fails.
    ''' dlg_me_close spins on it before ending the process, so background work is not cut off.
    ''' </summary>
    Private installbackgroundends As Boolean = False
    ''' <summary>
    ''' Written only by IsAdmin, which Form1_Load calls only after createfolder fails. Otherwise it
    ''' keeps False and desktop shortcuts go to the per-user desktop.
    ''' </summary>
    Private User_is_admin As Boolean = False
    Private betalinkdeleted As Boolean = False
    Public Delegate Sub dlgClose(opacity As Double)

    Dim ptrmeclose As New dlgClose(AddressOf me_close)
    ''' <summary>
    ''' Number of pending live files. SetStatus divides the overall bar by it and skips that update
    ''' while it is zero.
    ''' </summary>
    Private filesToINstall As Integer = 0
    Private progressStep As Integer
    ''' <summary>
    ''' Handshake flags between an install thread and the download completion handler. The thread
    ''' clears its flag, starts the download, then polls every 20 ms until the handler sets it.
    ''' </summary>
    Private cango_background As Boolean = False
    Private cango_live As Boolean = False
    Private ptrDlgClose As New ShoBtClose(AddressOf showclose)
    Private PtrdelegateCrossSetStatus As New delegateSetStatus(AddressOf SetStatus)
    Private newversion As Boolean = True
    Private ptrLog As New dlgLog(AddressOf Privlog)

    Private Sub main_Activated(sender As Object, e As EventArgs) Handles Me.Activated

    End Sub

    ''' <summary>
    ''' Startup order matters: createfolder must set basedir, and GetCurentServerVersion must pick
    ''' sites and versions, before GetFileList can build paths and URLs. Only then are the two
    ''' install threads started.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles Me.Load
        log("executablepath=" + executablepath, "velrirex_installer.log", False)
        ' Because executablepath keeps its trailing backslash, this matches only an executable
        ' sitting directly in a folder named beta or pro.
        If executablepath.EndsWith("beta\") Then
            currentEnv = version.BETA
        ElseIf executablepath.EndsWith("pro\") Then
            currentEnv = version.RELEASE
        End If
        ' started from neither install folder: beta
        If currentEnv = version.UNKNOWN Then currentEnv = version.BETA
        log("currentEnv=" + currentEnv.ToString, "velrirex_installer.log", False)
        ' An optional custom logo beside the executable replaces the default image.
        If IO.File.Exists(My.Application.Info.DirectoryPath + "/custlogo.png") Then
            PictureBox1.Image = System.Drawing.Image.FromFile(My.Application.Info.DirectoryPath + "/custlogo.png")
            PictureBox3.Visible = True

        End If

        ' Both progress bars start at zero width, and Panel1 is docked visually to the bottom
        ' edge.
        Panel1.Top = Me.Height - Panel1.Height
        Panel1.Width = 0
        Panel2.Width = 0
        ' A failure while creating the folders is reported as missing rights when the user is not
        ' an administrator. In either case End terminates the whole process at once.
        If Not createfolder() Then
            If Not IsAdmin() Then
                log("User is not admin. Ask To restart", "velrirex_installer.log", False)
                MsgBox(My.Resources._require_admin, vbCritical, My.Resources._high_privileges_required)
                End
            Else
                log("Failed to create Install folders", "velrirex_installer.log", False)
                MsgBox(My.Resources._failed_folder_creation, vbCritical, My.Resources._critical_error)
                End
            End If
        End If
        log("=================================================================================================================", "velrirex_installer.log", False)
        log("Launcher is starting...", "velrirex_installer.log", False)

        GetCurentServerVersion()
        ' Both environments need a reachable site, because both file lists are fetched even though
        ' only one is launched.
        If current_site_pro Is Nothing OrElse current_site_beta Is Nothing Then
            log(My.Resources._all_repositories_unavailable, "velrirex_installer.log", True)
            MsgBox(My.Resources._all_repositories_unavailable, vbCritical, My.Resources._critical_error)
            End
        End If
        GetFileList()

        ' The two threads run concurrently and share the singleDownload handlers. Each waits only
        ' on its own cango flag, and the live thread eventually calls dlg_me_close, which waits
        ' for the background one.
        Dim install_background As New Threading.Thread(AddressOf install_backgrond)
        install_background.Start()
        Dim installLiveThread As New Threading.Thread(AddressOf install_live)
        installLiveThread.Start()

    End Sub
    ''' <summary>
    ''' Runs on the live install thread once its files are current. It starts the client from the
    ''' environment folder, fades the window, waits for the background thread and then ends the
    ''' process.
    ''' </summary>
    Private Sub dlg_me_close()


        ' basedir ends with "/", so this yields a path such as "<basedir>pro" that the
        ' "/VelrirexClient.exe" suffix completes.
        Dim strPath As String = basedir + "pro"
        If currentEnv = version.BETA Then
            strPath = basedir + "beta"
        End If

        Try
            Process.Start(strPath + "/VelrirexClient.exe")
            log(strPath + "/VelrirexClient.exe", "velrirex_installer.log", False)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        ' Invoke is synchronous, so each of the 101 steps from 100 down to 0 waits for the UI
        ' thread. That pacing is what makes the fade visible.
        For y As Integer = 100 To 0 Step -1
            Me.Invoke(ptrmeclose, y)
        Next
        ' End would kill the background thread mid-download, so the loop polls every 10 ms until
        ' that thread reports completion.
        While Not installbackgroundends
            Threading.Thread.Sleep(10)
        End While
        End




    End Sub
    ''' <summary>
    ''' Maps the 0 to 100 scale to the form's 0 to 1 opacity. At 0 the form is hidden instead of
    ''' staying as an invisible window.
    ''' </summary>
    Private Sub me_close(opacity As Double)
        Me.Opacity = opacity / 100
        If Me.Opacity <= 0 Then Me.Hide()
    End Sub

    ''' <summary>
    ''' Background install. A file is pending when it is not a directory, its local version differs
    ''' from the listed one or is unknown, it is not a shortcut, and either updates are allowed or
    ''' the file is missing.
    ''' </summary>
    Private Sub install_backgrond()
        ' Counts pending files whose names end in ".pdb". When this equals the total pending
        ' count, every pending file is a .pdb and the update is skipped. For example, 2 pending
        ' .pdb files out of 2 skips the update, while 2 out of 3 proceeds.
        Dim allreadyinstalled As Integer = filelist_background.Where(Function(el As file)
                                                                         If el.name.EndsWith(".pdb") Then
                                                                             If Not el.isDir Then
                                                                                 If el.localversion <> el.version Or (el.localversion Is Nothing) Then
                                                                                     If el.type <> "lnk" Then
                                                                                         If el.update <> "no" OrElse Not el.exists Then
                                                                                             Return True
                                                                                         End If
                                                                                     End If
                                                                                 End If
                                                                             End If

                                                                         End If

                                                                         Return False
                                                                     End Function).Count

        ' This local shadows the field of the same name, so the overall progress bar is sized by
        ' live files only.
        Dim filesToINstall As Integer = filelist_background.Where(Function(el As file)
                                                       If Not el.isDir Then
                                                           If el.localversion <> el.version Or (el.localversion Is Nothing) Then
                                                               If el.type <> "lnk" Then
                                                                   If el.update <> "no" OrElse Not el.exists Then
                                                                       Return True
                                                                   End If
                                                               End If
                                                           End If
                                                       End If

                                                       Return False
                                                   End Function).Count
        If filesToINstall = 0 OrElse allreadyinstalled = filesToINstall Then
            log("Background files are up to date. Go on ", "velrirex_installer.log", False)
            installbackgroundends = True
            Exit Sub
        End If
        log("Background files needs to be update...", "velrirex_installer.log", False)
        Threading.Thread.Sleep(1000)

        ' The same pending filter again. Entries run strictly one after another, because the loop
        ' blocks until the completion handler sets cango_background.
        For Each el As file In filelist_background.Where(Function(_el As file)
                                                             If Not _el.isDir Then
                                                                 If _el.localversion <> _el.version Or (_el.localversion Is Nothing) Then
                                                                     If _el.type <> "lnk" Then
                                                                         If _el.update <> "no" OrElse Not _el.exists Then
                                                                             Return True
                                                                         End If
                                                                     End If
                                                                 End If

                                                             End If
                                                             Return False
                                                         End Function)
            ' A fresh thread only starts the asynchronous download and returns. The actual
            ' completion is signalled later through the flag.
            Dim Task As New Threading.Thread(AddressOf singleDownload)
            cango_background = False
            Task.Start(el)
            While Not cango_background
                Threading.Thread.Sleep(20)
            End While
            If el.register Then
                Try

                    Dim start_info As New ProcessStartInfo("regsvr32.exe")
                    start_info.UseShellExecute = False
                    ' Path is installpath, then location if any, then name, with every "/" turned
                    ' into "\" and quoted. For example, location "bin" and name "a.dll" give " /s
                    ' "<installpath>\bin\a.dll"".
                    start_info.Arguments = " /s """ + Replace(el.installpath & IIf(el.location Is Nothing, "/", "/" + el.location + "/") & el.name, "/", "\") + """"
                    Dim reg As New Process With {.StartInfo = start_info}
                    ' The process is started and its handle released without waiting, so
                    ' registration may still be running when the next download begins. Any start
                    ' failure is swallowed.
                    reg.Start()
                    reg.Close()

                Catch ex As Exception

                End Try
            End If
        Next
        ' Second pass over every .exe.config entry, pending or not. The installed file's
        ' appSettings key "configversion" is compared with the listed version, and a mismatch
        ' forces a re-download.
        For Each el As file In filelist_background.Where(Function(_el As file)
                                                             If _el.name.EndsWith(".exe.config") Then
                                                                 Return True

                                                             End If

                                                             Return False
                                                         End Function)
            Dim xmlDoc As New Xml.XmlDocument
            ' The file is loaded from installpath plus name, without the location segment.
            xmlDoc.Load(Replace(el.installpath + "/" + el.name, "/", "\"))

            Dim xmlNL As Xml.XmlNodeList = xmlDoc.SelectNodes("/configuration/appSettings/*")

            For Each xmlNode As Xml.XmlNode In xmlNL
                If LCase(xmlNode.Name) = "add" Then
                    If xmlNode.Attributes("key") IsNot Nothing Then
                        If LCase(xmlNode.Attributes("key").Value) = "configversion" Then
                            If xmlNode.Attributes("value") IsNot Nothing Then
                                ' Only the installed value is lowercased, so a listed version
                                ' containing capitals never matches and triggers a download each
                                ' run.
                                If LCase(xmlNode.Attributes("value").Value) <> el.version Then
                                    Dim Task As New Threading.Thread(AddressOf singleDownload)
                                    cango_background = False
                                    Task.Start(el)
                                    While Not cango_background
                                        Threading.Thread.Sleep(20)
                                    End While
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Next
        ' Shortcuts are created only after all files are in place, because they point to the
        ' installed executables.
        createLinks(filelist_background)
        log("Background files are up to date... Fuck you everybody !", "velrirex_installer.log", False)
        Try
            ' Notifies the shell of a change so shortcut updates show up. Any exception from the
            ' call is ignored.
            SHChangeNotify(134217728, 0, IntPtr.Zero, IntPtr.Zero)

        Catch ex As Exception

        End Try

        ' Releases dlg_me_close, which is spinning on this flag before it ends the process.
        installbackgroundends = True
    End Sub

    ''' <summary>
    ''' Live install for the environment being launched. It follows the same steps as the background
    ''' install, but also drives the progress bars and finishes by launching the client.
    ''' </summary>
    Private Sub install_live()
        ' Unlike the background count, zip entries are excluded here, so a pending zip with a .pdb
        ' name still forces the update path.
        Dim allreadyinstalled As Integer = filelist_live.Where(Function(el As file)
                                                                   If el.name.EndsWith(".pdb") Then
                                                                       If Not el.isDir AndAlso Not el.isZip Then
                                                                           If el.localversion <> el.version Or (el.localversion Is Nothing) Then
                                                                               If el.type <> "lnk" Then
                                                                                   If el.update <> "no" OrElse Not el.exists Then
                                                                                       Return True
                                                                                   End If
                                                                               End If
                                                                           End If
                                                                       End If

                                                                   End If

                                                                   Return False
                                                               End Function).Count


        Dim files As List(Of file) = filelist_live.Where(Function(el As file)
                                                                       If Not el.isDir Then
                                                                           If el.localversion <> el.version Or (el.localversion Is Nothing) Then
                                                                               If el.type <> "lnk" Then
                                                                                   If el.update <> "no" OrElse Not el.exists Then
                                                                                       Return True
                                                                                   End If
                                                                               End If
                                                                           End If

                                                                       End If
                                                                       Return False
                                                                   End Function).ToList


        ' Assigns the shared field that SetStatus reads. It must be set before the first download
        ' reports progress.
        filesToINstall = filelist_live.Where(Function(el As file)
                                                 If Not el.isDir Then
                                                     If el.localversion <> el.version Or (el.localversion Is Nothing) Then
                                                         If el.type <> "lnk" Then
                                                             If el.update <> "no" OrElse Not el.exists Then
                                                                 Return True
                                                             End If
                                                         End If
                                                     End If

                                                 End If
                                                 Return False
                                             End Function).Count
        ' Nothing to fetch: a short staged status animation, then dlg_me_close launches the client
        ' and ends the process.
        If filesToINstall = 0 OrElse allreadyinstalled = filesToINstall Then
            log("Velrirex is up to date. ", "velrirex_installer.log", True)
            Threading.Thread.Sleep(300)
            log("Velrirex is up to date.. ", "velrirex_installer.log", True)
            Threading.Thread.Sleep(300)
            log("Velrirex is up to date... ", "velrirex_installer.log", True)
            Threading.Thread.Sleep(300)
            log("Velrirex is up to date... Have a nice flight ", "velrirex_installer.log", True)
            Threading.Thread.Sleep(300)
            dlg_me_close()
            Exit Sub
        End If
        log("Velrirex needs to be update...", "velrirex_installer.log", True)
        Threading.Thread.Sleep(1000)
        progressStep = (Me.Width - 46) / filesToINstall
        ' Each pending live file is downloaded in turn. DownloadedFiles grows as each one
        ' completes, which advances the overall bar.
        For Each el As file In filelist_live.Where(Function(_el As file)
                                                       If Not _el.isDir Then
                                                           If _el.localversion <> _el.version Or (_el.localversion Is Nothing) Then
                                                               If _el.type <> "lnk" Then
                                                                   If _el.update <> "no" OrElse Not _el.exists Then
                                                                       Return True
                                                                   End If
                                                               End If
                                                           End If
                                                       End If
                                                       Return False
                                                   End Function)
            Dim Task As New Threading.Thread(AddressOf singleDownload)
            cango_live = False
            Task.Start(el)
            While Not cango_live
                Threading.Thread.Sleep(20)
            End While
            If el.register Then
                Try
                    Dim start_info As New ProcessStartInfo("regsvr32.exe")
                    start_info.UseShellExecute = False

                    ' Same regsvr32 argument construction as the background install, with slashes
                    ' normalised to backslashes.
                    start_info.Arguments = " /s """ + Replace(el.installpath & IIf(el.location Is Nothing, "/", "/" + el.location + "/") & el.name, "/", "\") + """"

                    Dim reg As New Process With {.StartInfo = start_info}
                    reg.Start()
                    reg.Close()
                Catch ex As Exception

                End Try
            End If
        Next
        ' Forces a re-download of live .exe.config files whose installed configversion no longer
        ' matches the list.
        For Each el As file In filelist_live.Where(Function(_el As file)
                                                       If _el.name.EndsWith(".exe.config") Then
                                                           Return True

                                                       End If

                                                       Return False
                                                   End Function)
            Dim xmlDoc As New Xml.XmlDocument
            xmlDoc.Load(Replace(el.installpath + "/" + el.name, "/", "\"))

            Dim xmlNL As Xml.XmlNodeList = xmlDoc.SelectNodes("/configuration/appSettings/*")

            For Each xmlNode As Xml.XmlNode In xmlNL
                If LCase(xmlNode.Name) = "add" Then
                    If xmlNode.Attributes("key") IsNot Nothing Then
                        If LCase(xmlNode.Attributes("key").Value) = "configversion" Then
                            If xmlNode.Attributes("value") IsNot Nothing Then
                                If LCase(xmlNode.Attributes("value").Value) <> el.version Then
                                    Dim Task As New Threading.Thread(AddressOf singleDownload)
                                    cango_live = False
                                    Task.Start(el)
                                    While Not cango_live
                                        Threading.Thread.Sleep(20)
                                    End While
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Next
        createLinks(filelist_live)
        log("Velrirex is up to date. ", "velrirex_installer.log", True)
        Threading.Thread.Sleep(300)
        log("Velrirex is up to date.. ", "velrirex_installer.log", True)
        Threading.Thread.Sleep(300)
        log("Velrirex is up to date... ", "velrirex_installer.log", True)
        Threading.Thread.Sleep(300)
        log("Velrirex is up to date... Have a nice flight ", "velrirex_installer.log", True)
        Try
            SHChangeNotify(134217728, 0, IntPtr.Zero, IntPtr.Zero)

        Catch ex As Exception

        End Try
        ' Does not return in practice: dlg_me_close ends with End once the background thread is
        ' done.
        dlg_me_close()
    End Sub

    ''' <summary>
    ''' For each "lnk" entry, name is the target file inside the environment folder and version is
    ''' the shortcut title. One link goes to the all-users desktop for administrators or the user
    ''' desktop otherwise, and another always goes to the user's Start Menu.
    ''' </summary>
    Private Sub createLinks(filelist As List(Of file))
        For Each el As file In filelist.Where(Function(_el As file) _el.type = "lnk")
            If User_is_admin Then
                CreateShortCut(el.name, el.version, System.Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory) + "\", el.enviroment)
            Else
                CreateShortCut(el.name, el.version, System.Environment.GetFolderPath(Environment.SpecialFolder.Desktop) + "\", el.enviroment)

            End If
            CreateShortCut(el.name, el.version, System.Environment.GetFolderPath(Environment.SpecialFolder.StartMenu) + "\", el.enviroment)
        Next
    End Sub
    ''' <summary>
    ''' Starts one asynchronous download into "&lt;name&gt;.tmp" beside the final file and returns
    ''' immediately. The file structure is passed as user state, so the shared handlers know which
    ''' file and which list finished.
    ''' </summary>
    Private Sub singleDownload(f As file)
        Dim wclient As New WebClient()
        AddHandler wclient.DownloadProgressChanged, AddressOf downloader_DownloadProgressChanged
        AddHandler wclient.DownloadFileCompleted, AddressOf downloader_DownloadFileCompleted
        ' Resets the status line and the per-file bar for this file before any bytes arrive.
        CrossSetStatus(f.name, 0, 0, 0)
        ' IIf evaluates both branches, but with no location it appends Nothing, leaving just
        ' installpath. The trailing backslash is added below.
        Dim localdir As String = f.installpath & IIf(f.location Is Nothing, Nothing, "/" + f.location + "/")
        localdir = Replace(localdir, "/", "\")
        If Not localdir.EndsWith("\") Then localdir += "\"
        ' Creates missing subfolders, since the download cannot create them itself.
        If Not Directory.Exists(localdir) Then
            Directory.CreateDirectory(localdir)
        End If

        ' URL is serverfolder, then location, then name, with exactly one "/" inserted where
        ' missing. For example, base S with location "bin" and name "a.dll" gives "S/bin/a.dll".
        Dim serverURL As String = f.serverfolder
        If f.location IsNot Nothing Then
            If Not serverURL.EndsWith("/") Then serverURL += "/"
            serverURL += f.location
        End If
        If Not serverURL.EndsWith("/") Then serverURL += "/"
        serverURL += f.name
        log("Try to download  " + serverURL + " into " + localdir, "velrirex_installer.log", True)
        ' Writing to .tmp keeps the old file intact if the transfer fails. The completion handler
        ' swaps it in only on success.
        wclient.DownloadFileAsync(New Uri(serverURL), localdir + f.name + ".tmp", f)
    End Sub


    ''' <summary>
    ''' UserState is the file structure and its name is read late-bound. Progress values pass
    ''' straight through to the status line.
    ''' </summary>
    Private Sub downloader_DownloadProgressChanged(sender As Object, e As DownloadProgressChangedEventArgs)
        CrossSetStatus(e.UserState.name, e.ProgressPercentage, e.BytesReceived, e.TotalBytesToReceive)
    End Sub

    ''' <summary>
    ''' Completion handler for every download from both threads. On success it replaces the old
    ''' file, releases the waiting thread and extracts zips. On failure it reports the error and
    ''' stops that side.
    ''' </summary>
    Private Sub downloader_DownloadFileCompleted(sender As Object, e As ComponentModel.AsyncCompletedEventArgs)
        Dim f As file = e.UserState
        If e.Error Is Nothing Then
            Dim localdir As String = f.installpath & IIf(f.location Is Nothing, Nothing, "/" + f.location + "/")
            localdir = Replace(localdir, "/", "\")
            If Not localdir.EndsWith("\") Then localdir += "\"
            log("Deleting  " + localdir + f.name, "velrirex_installer.log", False)
            ' Deleting a file that does not exist does not throw, so first installs work too. The
            ' delete is needed because Move refuses an existing destination.
            IO.File.Delete(localdir + f.name)
            log("Renaming  " + localdir + f.name + ".tmp TO " + localdir + f.name, "velrirex_installer.log", False)
            IO.File.Move(localdir + f.name + ".tmp", localdir + f.name)

            log("Success download  " + f.serverfolder + "/" + f.location + "/" + f.name, "velrirex_installer.log", True)

            ' The waiting install loop is released here, before the zip extraction below has run.
            If f.background Then
                cango_background = True
            Else
                DownloadedFiles += 1
                cango_live = True
            End If
            If f.isZip Then
                log("Uncompress " + f.location + "/" + f.name, "velrirex_installer.log", True)
                Using zip As System.IO.Compression.ZipArchive = System.IO.Compression.ZipFile.OpenRead(localdir + f.name)
                    For Each entry As System.IO.Compression.ZipArchiveEntry In zip.Entries
                        ' Entries with a ".." segment are skipped, which keeps every extracted
                        ' path inside localdir.
                        If entry.FullName.Split("/"c, "\"c).Contains("..") Then Continue For
                        ' The directory part of the entry is created first. Entries ending in "/"
                        ' have an empty Name and only produce a folder. For example, "img/a.png"
                        ' creates "img/" and then extracts a.png with overwrite.
                        Directory.CreateDirectory(localdir + entry.FullName.Substring(0, entry.FullName.Length - entry.Name.Length))
                        If entry.Name <> "" Then System.IO.Compression.ZipFileExtensions.ExtractToFile(entry, localdir + entry.FullName, True)
                    Next
                End Using

            End If
        Else

            ' The "@filename" placeholder in the failure text is replaced with the server folder,
            ' location and name, shown in red.
            CrossSetStatus(Replace(My.Resources._failed, "@filename", f.serverfolder + f.location + " FILE= " + f.name), 0, 0, 0, False)
            log(e.Error.Message, "velrirex_installer.log", False)
            ' A live failure shows the close button, which is the only way out for the user. A
            ' background failure only marks the background side as ended.
            If Not f.background Then
                Me.Invoke(ptrDlgClose)
            Else
                installbackgroundends = True
            End If


        End If
    End Sub
    ''' <summary>
    ''' Runs on the UI thread through ptrDlgClose, after a live download fails.
    ''' </summary>
    Private Sub showclose()
        Button1.Visible = True
    End Sub
    Private Delegate Sub ShoBtClose()
    ''' <summary>
    ''' Packs the arguments for Label1.Invoke, which blocks the calling thread until SetStatus has
    ''' run on the UI thread. progress is declared as String, so the numeric percentage is converted
    ''' on the way in.
    ''' </summary>
    Public Sub CrossSetStatus(filename As String, progress As String, received As Integer, total As Integer, Optional success As Boolean = True)
        Dim x(4) As Object
        x(0) = filename
        x(1) = progress
        x(2) = received
        x(3) = total
        x(4) = success

        Label1.Invoke(PtrdelegateCrossSetStatus, x)
    End Sub
    Private Delegate Sub delegateSetStatus(filename As String, progress As String, received As Integer, total As Integer, success As Boolean)
    ''' <summary>
    ''' Runs on the UI thread only. It renders the status text and both bars, or a red error text
    ''' when success is False.
    ''' </summary>
    Private Sub SetStatus(filename As String, progress As String, received As Integer, total As Integer, success As Boolean)

        If success Then
            Label1.ForeColor = System.Drawing.Color.Black
            ' Byte counts are shown in thousands and rounded. For example, 153600 of 512000 bytes
            ' shows "154 of 512 Kb.".
            Label1.Text = My.Resources._downloading + " " + filename + " ( " & Math.Round(received / 1000) & " " + My.Resources._of + " " & Math.Round(total / 1000) & "  Kb.) " + progress + " % " + My.Resources._downloaded
            ' Per-file bar spans the form width minus 46 pixels, scaled by the percentage, which
            ' arrives as text and is converted back in the arithmetic.
            Panel2.Width = (Me.Width - 46) * progress / 100
            ' Overall bar: completed files plus the current one, plus the current file's share.
            ' With width 546, 4 files, DownloadedFiles 1 and 50%, this gives 500/4*2 + 500/4*0.5 =
            ' 312.5, stored as 312.
            If filesToINstall > 0 Then Panel1.Width = (Me.Width - 46) / filesToINstall * (DownloadedFiles + 1) + (Me.Width - 46) / filesToINstall * progress / 100
            Panel1.Refresh()
        Else
            Label1.Text = filename
            Label1.ForeColor = System.Drawing.Color.Red
            Panel1.Refresh()

        End If

    End Sub
    ''' <summary>
    ''' Downloads the filelist.xml for one environment and appends one entry per element to the live
    ''' or background list. It also records the local state of each file and creates listed folders
    ''' on disk.
    ''' </summary>
    Private Sub populate_file_list(currentSvrVersion As String, site As String, installationpath As String, background As Boolean)
        Dim Xmlfilelist As New Xml.XmlDocument
        ' An empty or Nothing version reads the filelist from the site root rather than from a
        ' version folder.
        If currentSvrVersion = "" Then
            Xmlfilelist.LoadXml(New WebClient().DownloadString(site + "filelist.xml"))
        Else
            Xmlfilelist.LoadXml(New WebClient().DownloadString(site + currentSvrVersion + "/filelist.xml"))
        End If

        ' Item(1) is the document's second child node, which is the root element when the file
        ' begins with an XML declaration. Each of its children must be an element, or the loop
        ' cast fails.
        For Each node As Xml.XmlElement In Xmlfilelist.ChildNodes.Item(1).ChildNodes
            Dim _file As file = parseNode(node)
            ' Files install under basedir plus "beta" or "pro", matching the folders createfolder
            ' made.
            _file.installpath = basedir + installationpath
            If _file.common Then
                _file.serverfolder = variables.site1_common
            Else
                ' Site URLs are concatenated directly with the version, so the site value must end
                ' with "/".
                _file.serverfolder = site + currentSvrVersion

            End If
            _file.background = background
            If installationpath = "beta" Then _file.enviroment = version.BETA Else _file.enviroment = version.RELEASE
            If Not _file.isDir Then
                ' Only untyped entries get a local version check. Typed entries such as shortcuts
                ' keep localversion Nothing.
                If _file.type Is Nothing Then
                    If IO.File.Exists(_file.installpath + "/" & IIf(_file.location Is Nothing, Nothing, _file.location + "/") & _file.name) Then
                        _file.localversion = FileVersionInfo.GetVersionInfo(_file.installpath + "/" & IIf(_file.location Is Nothing, Nothing, _file.location + "/") & _file.name).FileVersion
                        _file.exists = True ' verifico che esista per il fatto che il file zip del rintime init contiene un dll di version 1.0.x.x che nonn è il file vero e proprio
                    End If

                End If
            Else
                ' Listed directories are created here, while the list is built, rather than by the
                ' install threads.
                If Not Directory.Exists(_file.installpath + "/" + _file.name) Then Directory.CreateDirectory(_file.installpath + "/" + _file.name)
            End If
            If background Then filelist_background.Add(_file) Else filelist_live.Add(_file)
        Next
    End Sub

    ''' <summary>
    ''' The environment the executable is not running from is always the background list. Started
    ''' from pro, beta installs in the background and pro is live; started from beta, the roles
    ''' swap.
    ''' </summary>
    Private Sub GetFileList()
        populate_file_list(currentSvrVersion_beta, current_site_beta, "beta", currentEnv <> version.BETA)
        populate_file_list(currentSvrVersion_pro, current_site_pro, "pro", currentEnv = version.BETA)

    End Sub

    ''' <summary>
    ''' Builds an entry from one element: its text is the file name, and the element name "dir" or
    ''' "zip" marks a folder or an archive. Missing attributes leave fields at their defaults,
    ''' Nothing or False.
    ''' </summary>
    Private Function parseNode(node As Xml.XmlElement) As file
        Dim _file As file
        _file.name = node.InnerText
        If node.HasAttribute("location") Then
            _file.location = node.GetAttribute("location")
        End If
        If node.HasAttribute("type") Then
            _file.type = node.GetAttribute("type")
        End If
        If node.HasAttribute("register") Then
            ' The attribute text converts implicitly to Boolean. "True", "False" or a number work;
            ' any other text throws.
            _file.register = node.GetAttribute("register")
        End If
        If node.HasAttribute("version") Then
            _file.version = node.GetAttribute("version")
        End If
        If node.HasAttribute("update") Then
            _file.update = node.GetAttribute("update")
        End If
        If node.HasAttribute("common") Then
            _file.common = node.GetAttribute("common")
        End If
        If node.Name = "dir" Then
            _file.isDir = True
        End If
        If node.Name = "zip" Then
            _file.isZip = True
        End If

        Return _file
    End Function
    ''' <summary>
    ''' Resolves site and version for beta and then for pro. A "forceversion_*" app setting pins the
    ''' version to the first site. Otherwise lastversion.txt is tried on site1 and then site2, and
    ''' the site is recorded only after a successful read.
    ''' </summary>
    Private Sub GetCurentServerVersion()
        Dim serv As String = Nothing
        If System.Configuration.ConfigurationManager.AppSettings("forceversion_beta") IsNot Nothing Then
            currentSvrVersion_beta = System.Configuration.ConfigurationManager.AppSettings("forceversion_beta")
            current_site_beta = variables.site1_beta
        Else

            Try
                serv = New WebClient().DownloadString(variables.site1_beta + "lastversion.txt")
                current_site_beta = variables.site1_beta
            Catch er As Exception
                Try
                    serv = New WebClient().DownloadString(variables.site2_beta + "lastversion.txt")
                    current_site_beta = variables.site2_beta
                Catch ex As Exception

                End Try
            End Try

            ' The downloaded text is used as is, with no trimming, as a URL path segment.
            currentSvrVersion_beta = serv
            ' Cleared so the pro lookup starts fresh and cannot inherit the beta text.
            serv = Nothing
        End If
        If System.Configuration.ConfigurationManager.AppSettings("forceversion_pro") IsNot Nothing Then
            currentSvrVersion_pro = System.Configuration.ConfigurationManager.AppSettings("forceversion_pro")
            current_site_pro = variables.site1_pro
        Else

            Try
                serv = New WebClient().DownloadString(variables.site1_pro + "lastversion.txt")
                current_site_pro = variables.site1_pro
            Catch er As Exception
                Try
                    serv = New WebClient().DownloadString(variables.site2_pro + "lastversion.txt")
                    current_site_pro = variables.site2_pro

                Catch ex As Exception

                End Try
            End Try

            currentSvrVersion_pro = serv
        End If
    End Sub

    ''' <summary>
    ''' Uses the first fixed drive found: it ensures the beta and pro folders exist under a fixed
    ''' subpath of its root and sets basedir there. It returns False when there is no fixed drive or
    ''' any step throws, such as a permission error, which Form1_Load treats as fatal.
    ''' </summary>
    Private Function createfolder() As Boolean
        Try
            For Each d As DriveInfo In DriveInfo.GetDrives
                If d.DriveType = DriveType.Fixed Then
                    If Not Directory.Exists(d.RootDirectory.Name + "drarezo/velrirex5/beta/") Then Directory.CreateDirectory(d.RootDirectory.Name + "drarezo/velrirex5/beta/")
                    If Not Directory.Exists(d.RootDirectory.Name + "drarezo/velrirex5/pro/") Then Directory.CreateDirectory(d.RootDirectory.Name + "drarezo/velrirex5/pro/")
                    basedir = d.RootDirectory.Name + "drarezo/velrirex5/"

                    ' A marker file records that setup has run once. On first run, desktop links
                    ' to a fixed beta executable path are removed.
                    If Not IO.File.Exists(basedir + "quaralia.version") Then
                        IO.File.Create(basedir + "quaralia.version").Close()
                        CleanShortCut("C:\drarezo\velrirex5\beta\quaralia.exe")

                    End If

                    Return True
                End If
            Next
        Catch ex As Exception
            log(" Function createfolder -> " + ex.Message, "velrirex_installer.log", True)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Checks the current Windows identity for the built-in Administrators role and caches the
    ''' answer in User_is_admin for createLinks.
    ''' </summary>
    Private Function IsAdmin() As Boolean
        Dim identity As System.Security.Principal.WindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent()
        Dim principal As System.Security.Principal.WindowsPrincipal = New System.Security.Principal.WindowsPrincipal(identity)
        User_is_admin = principal.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator)
        Return User_is_admin
    End Function

    ''' <summary>
    ''' Any thread may log. The call is marshalled to the UI thread through Label1 and blocks until
    ''' written, which also keeps file appends from overlapping.
    ''' </summary>
    Private Sub log(message As String, filename As String, updatelabel As Boolean)
        Label1.Invoke(ptrLog, message, filename, updatelabel)
    End Sub
    Private Delegate Sub dlgLog(message As String, filename As String, updatelabel As Boolean)

    ''' <summary>
    ''' When the log grows past 1,000,000 bytes it is deleted and starts over. Each line holds the
    ''' current time, milliseconds, "-&gt;" and the message.
    ''' </summary>
    Public Sub Privlog(message As String, filename As String, updatelabel As Boolean)
        If updatelabel Then Label1.Text = message
        If My.Computer.FileSystem.FileExists(executablepath + filename) Then
            If My.Computer.FileSystem.GetFileInfo(executablepath + filename).Length > 1000000 Then
                My.Computer.FileSystem.DeleteFile(executablepath + filename)
            End If

        End If
        My.Computer.FileSystem.WriteAllText(executablepath + filename, Now.ToString + " " & Now.Millisecond & " ->" + message + vbCrLf, True)
    End Sub

    ''' <summary>
    ''' Resolves a .lnk file's target through the Shell32 COM objects. It returns an empty string
    ''' when the item cannot be found in its folder.
    ''' </summary>
    Private Function GetShortcutTargetFile(ByVal shortcutFilename As String) As String
        Dim pathOnly As String = Path.GetDirectoryName(shortcutFilename)
        Dim filenameOnly As String = Path.GetFileName(shortcutFilename)

        Dim shell As Shell32.Shell = New Shell32.Shell
        Dim folder As Shell32.Folder = shell.NameSpace(pathOnly)
        Dim folderItem As Shell32.FolderItem = folder.ParseName(filenameOnly)

        If folderItem IsNot Nothing Then
            Dim link As Shell32.ShellLinkObject = folderItem.GetLink
            Return link.Path
        End If

        Return String.Empty
    End Function
    ''' <summary>
    ''' Deletes every shortcut on the current user's desktop whose target string equals the given
    ''' path. All errors, including COM failures, are ignored.
    ''' </summary>
    Private Sub CleanShortCut(shortcutFilename As String)
        Try
            'Retrieve all *.lnk shortcut files in the given folder
            Dim lnkFiles As IO.FileInfo() = New IO.DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.Desktop)).GetFiles("*.lnk")

            For Each fi As IO.FileInfo In lnkFiles
                If GetShortcutTargetFile(fi.FullName) = shortcutFilename Then
                    fi.Delete()
                    betalinkdeleted = True
                End If
            Next
        Catch ex As Exception

        End Try

    End Sub

    Private Sub CreateShortCut(FileName As String, Title As String, directory As String, env As version)
        Try
            Dim RootDir As String = basedir
            Dim icon_name As String = Nothing
            If FileName = "quaralia.exe" Then

                If env = version.BETA Then

                    Title = Replace(Title, "@ENV@", "BETA")
                    icon_name = "beta.ico"
                Else
                    Title = Replace(Title, "@ENV@", "")
                    icon_name = "Release.ico"
                End If
            End If
            ' basedir already ends in "/", so RootDir becomes, for example, "C:\base/\pro\". The
            ' icon path below turns "/" into "\" and collapses "\\" to give "C:\base\pro\".
            If env = version.BETA Then
                RootDir += "\beta\"
            Else
                RootDir += "\pro\"
            End If
            Dim wshShell As IWshRuntimeLibrary.WshShell, wshShortcut As IWshRuntimeLibrary.IWshShortcut

            wshShell = New IWshRuntimeLibrary.WshShell

            ' The link file name is directory plus title, so an existing link with the same title
            ' is reused and overwritten on Save.
            wshShortcut = DirectCast(wshShell.CreateShortcut(directory + Title + ".lnk"), IWshRuntimeLibrary.IWshShortcut)

            'Assign the properties
            wshShortcut.TargetPath = Replace(RootDir + FileName, "/", "\")

            wshShortcut.WindowStyle = 1
            wshShortcut.Description = Title
            wshShortcut.WorkingDirectory = Replace(RootDir, "/", "\")
            ' Without a bundled icon, the target executable's first icon is used.
            If icon_name Is Nothing Then
                wshShortcut.IconLocation = Replace(Replace(RootDir + FileName, "/", "\"), "\\", "\") + ", 0"
            Else
                wshShortcut.IconLocation = Replace(Replace(RootDir, "/", "\"), "\\", "\") + "img\icons\" + icon_name + ", 0"
            End If
            wshShortcut.Arguments = String.Empty


            'Save this new shortcut in the selected folder!
            wshShortcut.Save()

            'Release the shortcut handle!
            wshShortcut = Nothing
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Shell32 notification entry point used after installs. Both item pointers are passed as zero.
    ''' </summary>
    <DllImport("Shell32.dll", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SHChangeNotify(ByVal wEventID As UInteger, ByVal uFlags As UInteger, ByVal dwItem1 As IntPtr, ByVal dwItem2 As IntPtr) As Integer
    End Function

    Private Sub Button1_Click(sender As Object, e As EventArgs)


    End Sub

    ''' <summary>
    ''' The close button is made visible only after a live download fails. Clicking it ends the
    ''' process immediately, background thread included.
    ''' </summary>
    Private Sub Button1_Click_1(sender As Object, e As EventArgs) Handles Button1.Click
        End
    End Sub
End Class
