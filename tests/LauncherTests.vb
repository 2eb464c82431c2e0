' Each test runs the built launcher against a sample repository; they share the install folder, so they run one at a time.
Public Class LauncherTests
    ''' <summary>
    ''' Install is an absolute path ending in a slash, so the tests reach installed files by plain
    ''' concatenation with names such as beta/settings.ini.
    ''' </summary>
    Private Const Install As String = Launcher.Install

    <Fact>
    Public Sub FreshInstallLaysOutBothEnvironmentsAndStartsTheClient()
        Using repo As New Repository, app As New Launcher(repo.Url)
            ' A log of 1,100,000 bytes is planted before the run, and the launcher must cut it to
            ' between 1 and 100,000 bytes for the range check below to pass.
            File.WriteAllText(Path.Combine(app.Folder, "velrirex_installer.log"), New String("x"c, 1100000))
            app.Run()
            ' Beta keeps assets.zip and also gets it extracted into assets/, with its COM file
            ' under com/, while pro keeps component.dll at its root.
            For Each file As String In {"quaralia.version", "beta/VelrirexClient.exe", "beta/VelrirexClient.exe.config", "beta/data/readme.txt",
                                        "beta/settings.ini", "beta/com/component.dll", "beta/assets.zip", "beta/assets/sky.txt",
                                        "pro/VelrirexClient.exe", "pro/settings.ini", "pro/component.dll", "pro/common.txt"}
                Assert.True(IO.File.Exists(Install + file), file)
            Next
            Assert.True(Directory.Exists(Install + "beta/logs"))
            ' beta/common.txt must match the common repository's file, so the common site feeds
            ' the beta environment as well.
            Assert.Equal(File.ReadAllText(repo.Folder + "/common/common.txt"), File.ReadAllText(Install + "beta/common.txt"))
            ' The settings lines are joined by vbLf, and pro's file must name its own environment
            ' first.
            Assert.StartsWith("[client]" + vbLf + "environment=pro", File.ReadAllText(Install + "pro/settings.ini"))
            ' No .tmp file may be left anywhere under the install once the run has ended.
            Assert.Empty(Directory.GetFiles(Install, "*.tmp", SearchOption.AllDirectories))
            Assert.InRange(New FileInfo(Path.Combine(app.Folder, "velrirex_installer.log")).Length, 1, 100000)
            Assert.True(app.ClientStarted())
        End Using
    End Sub

    <Fact>
    Public Sub SecondRunIsUpToDateAndDownloadsNothing()
        Using repo As New Repository, app As New Launcher(repo.Url)
            app.Run()
            ' Without clearing, the first run's "Try to download" lines would still be in the log
            ' and fail the check below.
            app.ClearLogs()
            app.Run()
            Assert.Contains("Velrirex is up to date... Have a nice flight", app.Log)
            Assert.DoesNotContain("Try to download", app.Log)
            Assert.True(app.ClientStarted())
            ' Only the background environment out of date.
            File.Delete(Install + "pro/settings.ini")
            app.Run()
            ' Deleting only pro's settings.ini must still trigger a fetch, so the up-to-date check
            ' covers both environments.
            Assert.True(File.Exists(Install + "pro/settings.ini"))
        End Using
    End Sub

    <Fact>
    Public Sub FirstRunMakesShortcutsRemovesTheOldBetaOneAndRegistersComFiles()
        Using repo As New Repository, app As New Launcher(repo.Url)
            ' Launcher sets HOME to its working folder, so this Desktop is the one the launcher
            ' cleans and fills.
            Dim oldLink As String = Path.Combine(app.Folder, "Desktop/Velrirex old.lnk")
            Dim makeOldLink = Sub()
                                  Dim link As IWshRuntimeLibrary.IWshShortcut = New IWshRuntimeLibrary.WshShell().CreateShortcut(oldLink)
                                  ' The target points into the beta folder with a Windows path,
                                  ' which marks it as an old beta shortcut to remove.
                                  link.TargetPath = "C:\drarezo\velrirex5\beta\quaralia.exe"
                                  link.Save()
                              End Sub
            makeOldLink()
            app.Run()
            Assert.False(File.Exists(oldLink))
            Dim target As String = New Shell32.Shell().NameSpace(app.Folder + "/Desktop").ParseName("Velrirex BETA.lnk").GetLink.Path
            ' The target is stored with backslashes; turning them into slashes lets GetFullPath
            ' resolve it as an absolute path under the install.
            Assert.Equal(Install + "beta/quaralia.exe", Path.GetFullPath(target.Replace("\", "/")))
            Dim registered As String() = File.ReadAllLines(Path.Combine(app.Folder, "regsvr32.log"))
            ' The regsvr32 found first on PATH logs its arguments joined by spaces, so each line
            ' is the silent switch followed by the file's Windows-style path.
            Assert.Contains("/s \drarezo\velrirex5\beta\com\component.dll", registered)
            Assert.Contains("/s \drarezo\velrirex5\pro\component.dll", registered)
            ' A fresh old link made after the first run must survive the next run, so the removal
            ' happens only on a first install.
            makeOldLink()
            app.Run()
            Assert.True(File.Exists(oldLink))
        End Using
    End Sub

    <Fact>
    Public Sub ForcedVersionWinsAndTheMirrorServesWhenSite1DoesNotAnswer()
        Using repo As New Repository, mirror As New Repository, app As New Launcher(repo.Url)
            ' lastversion.txt says 9.9, but forceversion_beta 1.0 must win, so the download comes
            ' from beta/1.0.
            File.WriteAllText(repo.Folder + "/beta/lastversion.txt", "9.9")
            app.Configure("forceversion_beta", "1.0")
            ' Each Configure call replaces that key's add element and rewrites
            ' quaralia.exe.config, so pro's first site now points at a port where nothing answers.
            app.Configure("site1_pro", Repository.UnusedUrl() + "pro/")
            app.Configure("site2_pro", mirror.Url + "pro/")
            app.Run()
            ' The two spaces after "download" must match the logged text exactly.
            Assert.Contains("Try to download  " + repo.Url + "beta/1.0/VelrirexClient.exe", app.Log)
            Assert.Contains("Try to download  " + mirror.Url + "pro/2.0/VelrirexClient.exe", app.Log)
            Assert.True(app.ClientStarted())
        End Using
    End Sub

    <Fact>
    Public Sub NoRepositoryAnsweringShowsTheCriticalMessage()
        Using app As New Launcher(Repository.UnusedUrl())
            Assert.True(app.RunUntilLogged("No update repository is available"))
        End Using
        Using repo As New Repository, app As New Launcher(repo.Url)
            ' Only beta's two sites are dead here, while pro and common answer, and that is
            ' already enough for the critical message.
            app.Configure("site1_beta", Repository.UnusedUrl() + "beta/")
            app.Configure("site2_beta", Repository.UnusedUrl() + "beta/")
            Assert.True(app.RunUntilLogged("No update repository is available"))
        End Using
    End Sub

    <Fact>
    Public Sub InstallFoldersThatCannotBeMadeShowTheFolderCreationError()
        Using app As New Launcher(Repository.UnusedUrl())
            ' The file is written after the Launcher is built, because its constructor removes
            ' /drarezo; a plain file there stops the install folders from being created.
            File.WriteAllText("/drarezo", "")
            Assert.True(app.RunUntilLogged("Failed to create Install folders"))
        End Using
    End Sub

    <Fact>
    Public Sub FailedDownloadIsShownAndWaitsForClose()
        Using repo As New Repository, app As New Launcher(repo.Url)
            ' Beta's 1.0 settings.ini is missing, so the server answers 404 and the launcher must
            ' stay open with the error.
            File.Delete(repo.Folder + "/beta/1.0/settings.ini")
            Assert.True(app.RunUntilLogged("(404)"))
            ' ClientStarted polls for five seconds, and the client must never start after a failed
            ' beta download.
            Assert.False(app.ClientStarted())
        End Using
        ' A failed download of the background environment does not keep the launcher from ending.
        Using repo As New Repository, app As New Launcher(repo.Url)
            ' Run still asserts exit code 0, so pro's missing file must not make the launcher
            ' fail.
            File.Delete(repo.Folder + "/pro/2.0/settings.ini")
            app.Run()
            Assert.True(app.ClientStarted())
        End Using
    End Sub

    <Fact>
    Public Sub UpdateExtractsZipsOverOldFilesAndFetchesClientConfigOnlyWhenItsConfigVersionDiffers()
        Using repo As New Repository, app As New Launcher(repo.Url)
            Dim filelist As String = repo.Folder + "/beta/1.0/filelist.xml"
            ' Changing the zip entry from update="no" to version="2" makes the second run extract
            ' it again over the altered sky.txt.
            File.WriteAllText(filelist, File.ReadAllText(filelist).Replace("<zip update=""no"">", "<zip version=""2"">"))
            app.Run()
            File.WriteAllText(Install + "beta/assets/sky.txt", "old")
            Dim betaConfig As String = Install + "beta/VelrirexClient.exe.config", proConfig As String = Install + "pro/VelrirexClient.exe.config"
            ' Lowering beta's config value from 3 to 2 makes its config version differ, so the
            ' repository's copy must replace it.
            File.WriteAllText(betaConfig, File.ReadAllText(betaConfig).Replace("value=""3""", "value=""2"""))
            ' Pro's config only gains a comment and keeps its version, so it must come through
            ' unchanged.
            Dim kept As String = File.ReadAllText(proConfig) + "<!-- kept -->"
            File.WriteAllText(proConfig, kept)
            ' Deleting both settings.ini files forces both environments through an update on the
            ' next run.
            File.Delete(Install + "beta/settings.ini")
            File.Delete(Install + "pro/settings.ini")
            app.Run()
            Assert.Equal(File.ReadAllText(repo.Folder + "/beta/1.0/VelrirexClient.exe.config"), File.ReadAllText(betaConfig))
            Assert.Equal(kept, File.ReadAllText(proConfig))
            Assert.StartsWith("Sample asset", File.ReadAllText(Install + "beta/assets/sky.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub CustomerLogoBesideTheProgramDoesNotStopTheStart()
        Using repo As New Repository, app As New Launcher(repo.Url)
            Using logo As New Drawing.Bitmap(40, 20)
                ' The PNG is saved beside quaralia.exe in the working folder, where the launcher
                ' looks for a customer logo.
                logo.Save(Path.Combine(app.Folder, "custlogo.png"), Drawing.Imaging.ImageFormat.Png)
            End Using
            app.Run()
            Assert.True(app.ClientStarted())
        End Using
    End Sub
End Class
