<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The update job through frmMain, in-process, against the stub update server and the stand-in main program.
Public Class UpdateTests
    Implements IDisposable

    Private Const Port As Integer = 18481
    Private Const MainExe As String = "CyvivelProject V 2.0.0.exe"
    Private ReadOnly outputFolder As String = Application.StartupPath
    Private ReadOnly package As String = Path.Combine(Application.StartupPath, "package")
    Private ReadOnly workFolder As String = Path.Combine(Path.GetTempPath(), "autoupdate-tests-" & Guid.NewGuid().ToString("N"))
    Private server As Process

    ' The server's version for the stand-in's file version year.month.day.build, in the form ReleaseFileVersion reads.
    Private Function PackageVersion() As String
        Dim info As FileVersionInfo = FileVersionInfo.GetVersionInfo(Path.Combine(package, MainExe))
        Return $"V {info.FileMajorPart:0000}-{info.FileMinorPart:00}-{info.FileBuildPart:00}.{info.FilePrivatePart}"
    End Function

    Private Sub StartServer(folder As String, version As String)
        server = Process.Start(New ProcessStartInfo("mono", $"""{Path.Combine(outputFolder, "UpdateServer.exe")}"" {Port} ""{folder}"" ""{version}""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        server.StandardOutput.ReadLine()
    End Sub

    Private Function Run(fileName As String, arguments As String) As Integer
        Using p As Process = Process.Start(New ProcessStartInfo(fileName, arguments) With {.UseShellExecute = False})
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function

    Private Function ShowForm() As frmMain
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim form As New frmMain()
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ' Runs the update job as the button does; a question shown is answered with answer. Returns the status shown with the question.
    Private Function RunUpdate(form As frmMain, answer As DialogResult) As String
        Dim status As String = Nothing
        Using timer As New System.Windows.Forms.Timer() With {.Interval = 200}
            AddHandler timer.Tick, Sub()
                                       For Each other As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                           If other IsNot form Then
                                               status = form.Controls("lblStatus").Text
                                               other.DialogResult = answer
                                           End If
                                       Next
                                   End Sub
            timer.Start()
            Dim job As Task = form.CheckForUpdatesAsync()
            Dim deadline As Date = Date.Now.AddSeconds(30)
            While Not job.IsCompleted AndAlso Date.Now < deadline
                Application.DoEvents()
                Thread.Sleep(10)
            End While
        End Using
        Return status
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If server IsNot Nothing Then server.Kill() : server.WaitForExit()
        For Each form As Form In Application.OpenForms.Cast(Of Form).ToArray()
            form.Dispose()
        Next
        Application.DoEvents()
        For Each name As String In {MainExe, "version.txt", "update.zip", "notes.txt"}
            File.Delete(Path.Combine(outputFolder, name))
        Next
        If Directory.Exists(workFolder) Then Directory.Delete(workFolder, True)
        If Directory.Exists(Path.Combine(outputFolder, "update")) Then Directory.Delete(Path.Combine(outputFolder, "update"), True)
        Run("pkill", $"-f ""{MainExe}""")
    End Sub

    <Fact>
    Public Sub OpensIdleWhileTheLicenceIsRefused()
        Dim form As frmMain = ShowForm()
        For i As Integer = 1 To 50
            Application.DoEvents()
            Thread.Sleep(10)
        Next

        Assert.NotNull(form.Icon)
        Assert.Equal(5, form.Controls.Count)
        Assert.True(form.Controls("cmdUpdateCheck").Enabled)
        Assert.Equal("Status", form.Controls("lblStatus").Text)
        Assert.Equal(0, CType(form.Controls("ProgressBar1"), ProgressBar).Value)
        Assert.False(File.Exists(Path.Combine(outputFolder, "update.zip")))
    End Sub

    <Fact>
    Public Sub UpdateReplacesTheMainProgramAndAsksToOpenIt()
        StartServer(package, PackageVersion())
        File.WriteAllText(Path.Combine(outputFolder, MainExe), "the old main program")
        Dim form As frmMain = ShowForm()
        Dim fileSize As Control = form.Controls("lblFileSize")
        Dim progress As ProgressBar = form.Controls("ProgressBar1")

        Dim status As String = RunUpdate(form, DialogResult.No)

        Assert.Equal("Extraction complete.", status)
        Assert.StartsWith("File Size: ", fileSize.Text)
        Assert.Equal(100, progress.Value)
        Assert.Equal(File.ReadAllBytes(Path.Combine(package, MainExe)), File.ReadAllBytes(Path.Combine(outputFolder, MainExe)))
        Assert.Equal(PackageVersion(), File.ReadAllText(Path.Combine(outputFolder, "version.txt")))
        Assert.False(File.Exists(Path.Combine(outputFolder, "update.zip")))
        Assert.True(form.IsDisposed)
    End Sub

    ' No server, a version in another form, a date that does not exist: the job stops before the download and shows why.
    <Theory>
    <InlineData(Nothing, "Connection refused")>
    <InlineData("2.0.0", "รูปแบบเวอร์ชันบนเซิร์ฟเวอร์ไม่ถูกต้อง")>
    <InlineData("V 2026-02-30", "วันที่เวอร์ชันไม่ถูกต้อง")>
    Public Sub VersionNotGivenOrMalformedFailsTheUpdate(version As String, cause As String)
        If version IsNot Nothing Then StartServer(package, version)
        Dim form As frmMain = ShowForm()

        Assert.Null(RunUpdate(form, DialogResult.No))
        Assert.StartsWith("Update failed: ", form.Controls("lblStatus").Text)
        Assert.Contains(cause, form.Controls("lblStatus").Text)
        Assert.True(form.Controls("cmdUpdateCheck").Enabled)
        Assert.False(File.Exists(Path.Combine(outputFolder, "update.zip")))
    End Sub

    ' A package whose exe has another version than the server's, and one without the exe: the program folder keeps what it had.
    <Theory>
    <InlineData(True, "An unexpected error occurred: ")>
    <InlineData(False, "Error during extraction: ")>
    Public Sub PackageThatDoesNotMatchTheServerIsNotInstalled(withExe As Boolean, expected As String)
        Directory.CreateDirectory(workFolder)
        File.WriteAllText(Path.Combine(workFolder, "notes.txt"), "update notes")
        If withExe Then File.Copy(Path.Combine(package, MainExe), Path.Combine(workFolder, MainExe))
        StartServer(workFolder, "V 2000-01-01")
        File.WriteAllText(Path.Combine(outputFolder, MainExe), "the old main program")
        Dim form As frmMain = ShowForm()

        Assert.Null(RunUpdate(form, DialogResult.No))
        Assert.StartsWith(expected, form.Controls("lblStatus").Text)
        Assert.True(form.Controls("cmdUpdateCheck").Enabled)
        Assert.False(File.Exists(Path.Combine(outputFolder, "version.txt")))
        Assert.Equal("the old main program", File.ReadAllText(Path.Combine(outputFolder, MainExe)))
        Assert.False(File.Exists(Path.Combine(outputFolder, "notes.txt")))
    End Sub

    <Fact>
    Public Sub YesOpensTheMainProgramFromTheProgramFolder()
        StartServer(package, PackageVersion())

        Assert.Equal("Extraction complete.", RunUpdate(ShowForm(), DialogResult.Yes))
        Assert.Equal(0, Run("timeout", "20 xdotool search --sync --name ""Main program stand-in"""))
    End Sub

    ' The real AutoUpdate.exe, started by the main program with its process id, updates only once that process has ended.
    <Fact>
    Public Sub WaitPidUpdatesOnlyAfterThatProcessHasEnded()
        StartServer(package, PackageVersion())
        Directory.CreateDirectory(workFolder)
        For Each file As String In Directory.GetFiles(outputFolder, "*.dll").Concat({Path.Combine(outputFolder, "AutoUpdate.exe")})
            IO.File.Copy(file, Path.Combine(workFolder, Path.GetFileName(file)))
        Next
        File.Copy(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile, Path.Combine(workFolder, "AutoUpdate.exe.config"))
        Dim versionFile As String = Path.Combine(workFolder, "version.txt")
        Dim mainProgram As Process = Process.Start("sleep", "60")
        Dim updater As Process = Process.Start("mono", $"""{Path.Combine(workFolder, "AutoUpdate.exe")}"" --wait-pid {mainProgram.Id}")
        Try
            Assert.Equal(0, Run("timeout", "20 xdotool search --sync --name ^AutoUpdate$ sleep 1 key --window %1 space"))
            Thread.Sleep(3000)
            Assert.False(File.Exists(versionFile))

            mainProgram.Kill()
            mainProgram.WaitForExit()
            Dim deadline As Date = Date.Now.AddSeconds(20)
            While Not File.Exists(versionFile) AndAlso Date.Now < deadline
                Thread.Sleep(100)
            End While
            Assert.Equal(PackageVersion(), File.ReadAllText(versionFile))
        Finally
            updater.Kill()
            updater.WaitForExit()
            If Not mainProgram.HasExited Then mainProgram.Kill()
        End Try
    End Sub
End Class
