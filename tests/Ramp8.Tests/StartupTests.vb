' Starts the real Ramp8.exe as a user does, with an APPDATA of its own, and waits for it to end by itself.
' Run through `bash run.sh test`, which serves the stub update server over HTTPS only, points www.updates.example
' at it and sets DISPLAY, XDG_CONFIG_HOME (Mono's trust of its certificate), MONO_IOMAP, MONO_BROWSER_ENGINE and MONO_PATH.
Public Class StartupTests
    Implements IDisposable

    ''' <summary>
    ''' Root climbs five folders up from the test's output folder; the Ramp8.exe path in Run and
    ''' Served are both built from it.
    ''' </summary>
    Private ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.."))
    Private ReadOnly Served As String = Path.Combine(Root, "stubs/update-server/www/install-R8")
    ''' <summary>
    ''' Each instance picks a random temp folder as APPDATA, so no test sees another's files;
    ''' Dispose deletes it with everything inside.
    ''' </summary>
    Private ReadOnly AppData As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly APF As String = Path.Combine(AppData, "Ramp8")

    Private Function Run() As String
        Dim Exe As String = Path.Combine(Root, "src/bin/Debug/net48/Ramp8.exe")
        ' Quoting the path keeps it one argument to mono even if it contains spaces.
        Dim Info As New ProcessStartInfo("mono", """" & Exe & """")
        Info.UseShellExecute = False
        Info.WorkingDirectory = Path.GetDirectoryName(Exe)
        ' Setting EnvironmentVariables only takes effect because UseShellExecute is False.
        Info.EnvironmentVariables("APPDATA") = AppData

        Using Proc As Process = Process.Start(Info)
            ' Waits at most 60000 ms (one minute); a process that is still running is killed
            ' before the assert fails, so it cannot outlive the test.
            Dim Ended As Boolean = Proc.WaitForExit(60000)
            If Not Ended Then Proc.Kill()
            Assert.True(Ended, "Ramp8 did not end by itself.")
            Assert.Equal(0, Proc.ExitCode)
        End Using
        ' Returns the progress log, in which the tests look for exact runs of lines joined by
        ' vbCrLf.
        Return File.ReadAllText(Path.Combine(APF, "Startup-Progress.txt"))
    End Function

    Private Function InApf(ByVal Name As String) As String
        Return Path.Combine(APF, Name)
    End Function

    Private Sub AssertServedAppInstalledAndStarted()
        ' A byte-for-byte match shows the served Ramp8-App.bin was copied to Ramp8-App.exe; a
        ' LocalVersion.txt equal to webversion.txt shows the app ran, since it writes that file.
        Assert.Equal(File.ReadAllBytes(Path.Combine(Served, "Ramp8-App.bin")), File.ReadAllBytes(InApf("Ramp8-App.exe")))
        Assert.Equal(File.ReadAllLines(Path.Combine(Served, "webversion.txt")), File.ReadAllLines(InApf("LocalVersion.txt")))
    End Sub

    <Fact>
    Public Sub FirstRunCreatesTheFolderInstallsAndStartsTheApp()
        Dim Progress As String = Run()

        Assert.True(File.Exists(InApf("Ramp8.exe.config")))
        Assert.False(File.Exists(InApf("Ramp8.exe")))
        AssertServedAppInstalledAndStarted()
        Assert.Contains("LocalVersion.txt Not Found." & vbCrLf & "New Ramp8-App.bin download required." & vbCrLf & "Download Ramp8-App.bin", Progress)
        Assert.Contains("Copy Ramp8-App.bin to Ramp8-App.exe Completed" & vbCrLf & "Shell to Ramp8-App.exe Started", Progress)
    End Sub

    <Fact>
    Public Sub OlderReleaseIsReplacedByTheServedOne()
        Directory.CreateDirectory(APF)
        ' Seeds release 8001 in the Rel=<release>, form that Form1 reads; the expected progress
        ' shows it read as 8001 and a download chosen.
        File.WriteAllText(InApf("LocalVersion.txt"), "Rel=8001,2016-08-31" & vbCrLf)
        File.WriteAllText(InApf("InstallErrorLog.txt"), "An old error.")

        Dim Progress As String = Run()

        Assert.Equal(File.ReadAllText(Path.Combine(Served, "webversion.txt")), File.ReadAllText(InApf("WebVersion.txt")))
        Assert.False(File.Exists(InApf("InstallErrorLog.txt")))
        Assert.Contains("Local Version = 8001" & vbCrLf & "Download Files = True", Progress)
        AssertServedAppInstalledAndStarted()
    End Sub

    <Fact>
    Public Sub CurrentReleaseIsStartedWithoutDownload()
        Directory.CreateDirectory(APF)
        ' With the served version and binary already in place, no Ramp8-App.bin should be
        ' downloaded.
        File.Copy(Path.Combine(Served, "webversion.txt"), InApf("LocalVersion.txt"))
        File.Copy(Path.Combine(Served, "Ramp8-App.bin"), InApf("Ramp8-App.exe"))

        Dim Progress As String = Run()

        Assert.Contains("Download Files = False", Progress)
        Assert.Contains("New Ramp8-App.bin download not required." & vbCrLf & "Shell to Ramp8-App.exe Started", Progress)
        Assert.False(File.Exists(InApf("Ramp8-App.bin")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(AppData, True)
    End Sub

End Class
