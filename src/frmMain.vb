Imports Chilkat
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.IO
Imports System.Net

Public Class frmMain
    Private Class NoCacheWebClient
        Inherits WebClient

        Protected Overrides Function GetWebRequest(address As Uri) As WebRequest
            Dim request = MyBase.GetWebRequest(address)
            ' TryCast returns Nothing for a non-HTTP request, and such a request is returned
            ' unchanged.
            Dim httpWebRequest = TryCast(request, HttpWebRequest)

            If httpWebRequest IsNot Nothing Then
                httpWebRequest.CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)
                httpWebRequest.Headers(HttpRequestHeader.CacheControl) = "no-cache, no-store, must-revalidate"
                httpWebRequest.Headers(HttpRequestHeader.Pragma) = "no-cache"
                httpWebRequest.Headers(HttpRequestHeader.Expires) = "0"
            End If

            Return request
        End Function
    End Class

    ''' <summary>
    ''' Both URLs are read from the application config's appSettings. If a key is missing the field
    ''' is Nothing, and the Contains call used to build the request URL throws; the caller's Catch
    ''' then shows that as an "Update failed" status.
    ''' </summary>
    Private ReadOnly updateUrl As String = System.Configuration.ConfigurationManager.AppSettings("updateUrl")
    Private ReadOnly CheckUrl As String = System.Configuration.ConfigurationManager.AppSettings("CheckUrl")
    ''' <summary>
    ''' downloadStartTime and lastBytesReceived hold the previous progress sample.
    ''' DownloadProgressChanged reads and then overwrites them, and CheckForUpdatesAsync resets them
    ''' before each download.
    ''' </summary>
    Private downloadStartTime As Date
    Private lastBytesReceived As Long
    Private isUpdating As Boolean
    ''' <summary>
    ''' Server version string for the current run. ExtractUpdate converts it again to check the
    ''' extracted executable, and then writes it to version.txt.
    ''' </summary>
    Private expectedRelease As String

    ''' <summary>
    ''' The Chilkat bundle is unlocked before any Zip object is used. If unlocking fails, the
    ''' handler exits and no automatic check runs, but the button stays enabled.
    ''' </summary>
    Private Async Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        cmdUpdateCheck.Enabled = True

        Dim glob As New [Global]()
        Dim success As Boolean = glob.UnlockBundle("YOUR_CHILKAT_UNLOCK_CODE")
        If (success <> True) Then
            Debug.WriteLine(glob.LastErrorText)
            Exit Sub
        End If

        Dim status As Integer = glob.UnlockStatus
        If (status = 2) Then
            Debug.WriteLine("Unlocked using purchased unlock code.")
        Else
            Debug.WriteLine("Unlocked in trial mode.")
        End If

        Debug.WriteLine(glob.LastErrorText)

        ' Awaiting inside an Async Sub returns control to the message loop, so the form is shown
        ' while the check runs.
        Await CheckForUpdatesAsync()
    End Sub

    ''' <summary>
    ''' Steps run in a fixed order: wait for the earlier process to exit, fetch the server version,
    ''' validate its format, download update.zip, then extract, verify and install. Exceptions from
    ''' the steps before ExtractUpdate land in the Catch, which shows the message and re-enables the
    ''' button. ExtractUpdate catches its own errors.
    ''' </summary>
    Public Async Function CheckForUpdatesAsync() As Task
        ' A call that arrives while a run is in progress returns at once and does nothing.
        If isUpdating = True Then
            Exit Function
        End If

        isUpdating = True
        cmdUpdateCheck.Enabled = False
        Try

            Await WaitForMainProgramAsync()

            ' Use a background thread for time-consuming tasks
            expectedRelease = Await Task.Run(Function() GetLatestVersion())

            ' Called here only to validate the string. A malformed server version throws before
            ' anything is downloaded, and the returned Version is discarded.
            ReleaseFileVersion(expectedRelease)

            ProgressBar1.Value = 0

            lblDownloadSpeed.Text = "Speed: 0 B/s"
            lblFileSize.Text = "File Size: -"
            ' Seeds the first speed interval, so the first progress event measures from this
            ' moment.
            downloadStartTime = DateTime.Now
            lastBytesReceived = 0

            ' A failed or cancelled download throws here, so ExtractUpdate is skipped.
            Await DownloadUpdateAsync()
            ExtractUpdate()
        Catch ex As Exception
            ' Handle exceptions and provide user feedback
            Dim errorMessage As String = "Update failed: " & ex.Message
            lblStatus.Text = errorMessage
            cmdUpdateCheck.Enabled = True
            Cursor.Current = Cursors.Default
        Finally
            isUpdating = False
        End Try
    End Function

    ''' <summary>
    ''' Downloads updateUrl into update.zip beside the executable. A TaskCompletionSource turns
    ''' WebClient's event-based DownloadFileAsync into an awaitable task.
    ''' </summary>
    Private Async Function DownloadUpdateAsync() As Task
        Cursor.Current = Cursors.WaitCursor
        lblStatus.Text = "Downloading update..."
        Dim updateFilePath As String = System.IO.Path.Combine(Application.StartupPath, "update.zip")

        Try
            ' ลบไฟล์ update.zip เดิมออกก่อน
            If File.Exists(updateFilePath) Then
                File.Delete(updateFilePath)
            End If
        Catch ex As Exception
            ' หากไฟล์ถูกใช้งานอยู่หรือไม่สามารถลบได้ให้ข้ามไป
        End Try
        ' A millisecond Unix timestamp is added as the t parameter, so each request URL is
        ' distinct. It is joined with & when the URL already has a query, otherwise with ?. For
        ' example, u.zip becomes u.zip?t=<ms> and u.zip?a=1 becomes u.zip?a=1&t=<ms>.
        Dim downloadUrlNoCache As String = updateUrl & If(updateUrl.Contains("?"), "&", "?") & "t=" & DateTimeOffset.UtcNow.ToUnixTimeMilliseconds().ToString()

        ' Completed by the DownloadFileCompleted handler. Cancellation makes a cancelled task, so
        ' Await throws TaskCanceledException; an error is rethrown by Await; success yields True.
        ' The TrySet methods ignore any second completion.
        Dim tcs As New TaskCompletionSource(Of Boolean)()

        ' The Using block keeps the client alive until Await returns, so it is disposed only after
        ' the download has finished.
        Using webClient As New NoCacheWebClient()
            ' WebClient raises these events through the synchronization context captured when
            ' DownloadFileAsync is called, here the UI thread. That is why the handler can update
            ' controls directly.
            AddHandler webClient.DownloadProgressChanged, AddressOf DownloadProgressChanged
            AddHandler webClient.DownloadFileCompleted, Sub(s, e)
                                                            If e.Cancelled Then
                                                                tcs.TrySetCanceled()
                                                            ElseIf e.Error IsNot Nothing Then
                                                                tcs.TrySetException(e.Error)
                                                            Else
                                                                tcs.TrySetResult(True)
                                                            End If
                                                        End Sub
            webClient.DownloadFileAsync(New Uri(downloadUrlNoCache), updateFilePath)
            Await tcs.Task
        End Using

        lblStatus.Text = "Download complete."
        Cursor.Current = Cursors.Default
    End Function

    ''' <summary>
    ''' Speed is measured per interval between consecutive progress events: bytes received since the
    ''' last event divided by the time since it. For example, 65,536 more bytes after 0.5 s gives
    ''' 131,072 B/s, which is shown as "128 KB/s".
    ''' </summary>
    Private Sub DownloadProgressChanged(sender As Object, e As DownloadProgressChangedEventArgs)
        ProgressBar1.Value = e.ProgressPercentage

        ' Calculate download speed and update the label
        Dim currentTime As DateTime = DateTime.Now
        Dim elapsedTime As TimeSpan = currentTime - downloadStartTime
        Dim bytesPerSecond As Double = 0
        ' Two events in the same clock tick give zero elapsed time. Speed then stays 0 instead of
        ' dividing by zero.
        If elapsedTime.TotalSeconds > 0 Then bytesPerSecond = (e.BytesReceived - lastBytesReceived) / elapsedTime.TotalSeconds
        lblDownloadSpeed.Text = $"Speed: {FormatBytes(bytesPerSecond)}/s"

        ' Display file size
        lblFileSize.Text = $"File Size: {FormatBytes(e.TotalBytesToReceive)}"

        downloadStartTime = currentTime ' Update start time for the next interval
        lastBytesReceived = e.BytesReceived
    End Sub
    ''' <summary>
    ''' Extracts update.zip into an "update" staging folder and checks that the expected executable
    ''' exists there. It also checks that the executable's file version equals the one derived from
    ''' the server string. Only then does it copy the staging tree over the application folder and
    ''' record the version in version.txt. After extraction it calls RestartApplication, which
    ''' decides what to do from the status text set here.
    ''' </summary>
    Private Sub ExtractUpdate()
        ' Use the application's startup path as the target directory
        Dim targetDirectory As String = Application.StartupPath
        Dim stagingDirectory As String = System.IO.Path.Combine(targetDirectory, "update")

        Try
            ' Create a new Zip object
            Dim zip As New Zip()
            Dim success As Boolean

            ' Specify the path to the update.zip file in the application's startup path
            success = zip.OpenZip(System.IO.Path.Combine(targetDirectory, "update.zip"))

            ' Check if the zip was opened successfully
            If (success <> True) Then
                Application.DoEvents()
                Debug.WriteLine(zip.LastErrorText)

                lblStatus.Text = zip.LastErrorText
                Exit Sub
            End If

            lblStatus.Text = "Extraction Update."
            ' Unzip the contents into the staging directory, checked before they go into the target directory
            If Directory.Exists(stagingDirectory) Then Directory.Delete(stagingDirectory, True)
            ' Unzip returns a negative count on failure. A zero count takes the success branch and
            ' then fails the executable check.
            Dim numFilesUnzipped As Integer = zip.Unzip(stagingDirectory)

            ' Check if the unzip operation was successful
            If numFilesUnzipped < 0 Then
                Application.DoEvents()
                Debug.WriteLine(zip.LastErrorText)
                lblStatus.Text = zip.LastErrorText
                zip.CloseZip()
            Else
                Application.DoEvents()
                zip.CloseZip()
                Dim updatedExecutablePath As String = System.IO.Path.Combine(stagingDirectory, "CyvivelProject V 2.0.0.exe")
                ' FileNotFoundException derives from IOException, so this lands in the IOException
                ' catch below. InvalidDataException does not, so a version mismatch reaches the
                ' general catch.
                If Not File.Exists(updatedExecutablePath) Then
                    Throw New FileNotFoundException("ไม่พบไฟล์โปรแกรมหลังอัปเดต")
                End If

                Dim versionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(updatedExecutablePath)
                ' The Version is rebuilt from the four file-version parts so it can be compared
                ' with ReleaseFileVersion's result. A server string "V YYYY-MM-DD.N" must match
                ' file version YYYY.MM.DD.N.
                Dim fileVersion As New Version(versionInfo.FileMajorPart, versionInfo.FileMinorPart, versionInfo.FileBuildPart, versionInfo.FilePrivatePart)
                If fileVersion <> ReleaseFileVersion(expectedRelease) Then
                    Throw New InvalidDataException("เวอร์ชันไฟล์โปรแกรมในชุดอัปเดตไม่ตรงกับเซิร์ฟเวอร์ กรุณาติดต่อผู้ดูแล")
                End If

                ' Files are copied only after both checks pass. Files with the same name are
                ' overwritten, and files that exist only in the target are kept.
                DirectoryCopy(stagingDirectory, targetDirectory, True)
                Directory.Delete(stagingDirectory, True)
                ' Written without a byte-order mark. GetCurrentVersion reads this file back.
                File.WriteAllText(System.IO.Path.Combine(targetDirectory, "version.txt"), expectedRelease, New System.Text.UTF8Encoding(False))

                lblStatus.Text = "Extraction complete."

                Debug.WriteLine("Success!")

                ' update.zip is deleted only on this success path. Every failure leaves it in
                ' place.
                DeleteUpdateZip(targetDirectory)
            End If

        Catch ex As IOException
            ' Handle IO exceptions (file access issues)
            lblStatus.Text = "Error during extraction: " & ex.Message
        Catch ex As Exception
            ' Handle other exceptions
            lblStatus.Text = "An unexpected error occurred: " & ex.Message
        End Try
        ' Reached after the unzip branches and after either catch. The OpenZip failure path
        ' returns before this point, so that case gets no restart prompt.
        Cursor.Current = Cursors.Default
        RestartApplication()
    End Sub

    ''' <summary>
    ''' Recursive copy: files at this level first, then each subdirectory into a folder of the same
    ''' name under the destination. Missing destinations are created along the way.
    ''' </summary>
    Private Sub DirectoryCopy(ByVal sourceDirPath As String, ByVal destDirPath As String, ByVal overwrite As Boolean)
        Dim dir As New DirectoryInfo(sourceDirPath)
        Dim subdirs As DirectoryInfo() = dir.GetDirectories()

        If Not Directory.Exists(destDirPath) Then
            Directory.CreateDirectory(destDirPath)
        End If

        Dim files As FileInfo() = dir.GetFiles()
        For Each file As FileInfo In files
            Dim destFilePath As String = Path.Combine(destDirPath, file.Name)
            file.CopyTo(destFilePath, overwrite)
            lblStatus.Text = "Copy file : " & file.Name
            ' DoEvents lets the status label repaint between files, because the copy runs on the
            ' UI thread.
            Application.DoEvents()
        Next

        For Each subdir As DirectoryInfo In subdirs
            Dim destSubDirPath As String = Path.Combine(destDirPath, subdir.Name)
            DirectoryCopy(subdir.FullName, destSubDirPath, overwrite)
        Next
    End Sub

    ''' <summary>
    ''' Success is judged by comparing the status label with the exact text ExtractUpdate sets on
    ''' success, so that text must stay identical in both places. Either answer in the message box
    ''' exits the application; Yes first starts the updated executable from the application folder.
    ''' </summary>
    Private Sub RestartApplication()
        cmdUpdateCheck.Enabled = True

        If lblStatus.Text = "Extraction complete." Then
            If MsgBox("อัพเดทโปรแกรมสำเร็จ ต้องการเปิดโปรแกรมใช่หรือไม่ ?", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = vbYes Then
                Process.Start(System.IO.Path.Combine(Application.StartupPath, "CyvivelProject V 2.0.0.exe"))
                Application.Exit()
            Else
                Application.Exit()
            End If
        Else
            cmdUpdateCheck.Enabled = True
        End If
    End Sub

    Private Sub DeleteUpdateZip(directory As String)
        ' Delete the update.zip file from the specified directory
        Try
            Dim updateFilePath As String = System.IO.Path.Combine(directory, "update.zip")
            If IO.File.Exists(updateFilePath) Then
                IO.File.Delete(updateFilePath)
            End If
        Catch ex As Exception
            lblStatus.Text = "Error deleting update.zip: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Returns the trimmed contents of version.txt. When the file is missing or unreadable it sets
    ''' the status text and returns an empty string.
    ''' </summary>
    Private Function GetCurrentVersion() As String
        ' Read the current version from a file
        Try
            ' Assuming the current version is stored in a text file named "version.txt"
            Dim currentVersionFilePath As String = System.IO.Path.Combine(Application.StartupPath, "version.txt")
            If File.Exists(currentVersionFilePath) Then
                Return File.ReadAllText(currentVersionFilePath).Trim()
            Else
                lblStatus.Text = "Version file not found."
                Return String.Empty
            End If
        Catch ex As Exception
            lblStatus.Text = "Error getting current version: " & ex.Message
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Divides by 1024 until the value is below 1024 or the largest unit, TB, is reached, then
    ''' shows up to two decimals. For example, 1,572,864 becomes 1536 KB and then "1.5 MB".
    ''' </summary>
    Private Function FormatBytes(bytes As Double) As String
        If bytes < 0 Then bytes = 0
        Dim sizes As String() = {"B", "KB", "MB", "GB", "TB"}
        Dim order As Integer = 0

        While bytes >= 1024 AndAlso order < sizes.Length - 1
            order += 1
            bytes = bytes / 1024
        End While

        Return $"{bytes:0.##} {sizes(order)}"
    End Function


    ''' <summary>
    ''' Runs on a thread-pool thread through Task.Run, so it touches no controls. It fetches
    ''' CheckUrl with the same timestamp parameter and returns the JSON "version" property as text.
    ''' A missing property makes ToString throw, and that exception is logged and rethrown like any
    ''' other.
    ''' </summary>
    Private Function GetLatestVersion() As String
        Using webClient As New NoCacheWebClient()
            Try
                Dim checkUrlNoCache As String = CheckUrl & If(CheckUrl.Contains("?"), "&", "?") & "t=" & DateTimeOffset.UtcNow.ToUnixTimeMilliseconds().ToString()
                Dim responseVersion As String = webClient.DownloadString(checkUrlNoCache)
                Dim jsonObject As JObject = JObject.Parse(responseVersion)
                Dim versionValue As String = jsonObject("version").ToString()
                Return versionValue
            Catch ex As Exception
                ' Handle exceptions and provide user feedback
                Console.WriteLine("Error getting latest version: " & ex.Message)
                ' Throw without an operand keeps the original stack trace, and
                ' CheckForUpdatesAsync's Catch shows the message.
                Throw
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Accepts either no arguments, in which case it returns at once, or exactly "--wait-pid"
    ''' followed by a positive integer; anything else throws. With a process id, it waits up to 30
    ''' seconds for that process to exit before anything is downloaded or replaced.
    ''' </summary>
    Private Async Function WaitForMainProgramAsync() As Task
        Dim args = Environment.GetCommandLineArgs()

        If args.Length = 1 Then
            Return
        End If

        Dim waitProcessId As Integer
        If args.Length <> 3 OrElse args(1) <> "--wait-pid" OrElse
                Not Integer.TryParse(args(2), waitProcessId) OrElse waitProcessId <= 0 Then
            Throw New InvalidOperationException("พารามิเตอร์เริ่มอัปเดตไม่ถูกต้อง")
        End If

        Dim mainProcess As Process
        Try
            ' GetProcessById throws ArgumentException when no process has that id, so there is
            ' nothing to wait for.
            mainProcess = Process.GetProcessById(waitProcessId)
        Catch ex As ArgumentException
            Return
        End Try

        Using mainProcess
            ' SpinUntil polls HasExited on a pool thread for up to 30,000 ms and returns False on
            ' timeout. A timeout becomes the error shown to the user.
            Dim exited = Await Task.Run(Function() System.Threading.SpinWait.SpinUntil(Function() mainProcess.HasExited, 30000))
            If Not exited Then
                Throw New InvalidOperationException("โปรแกรมเดิมยังเปิดอยู่ กรุณาปิดโปรแกรมแล้วกดอัปเดตอีกครั้ง")
            End If
        End Using
    End Function

    ''' <summary>
    ''' Parses "V YYYY-MM-DD" with an optional ".N" of one to five digits into Version(YYYY, MM, DD,
    ''' N), with N defaulting to 0. The \A and \z anchors reject any surrounding text, and
    ''' TryParseExact then rejects impossible dates such as month 13 or day 30 of February.
    ''' </summary>
    Private Function ReleaseFileVersion(value As String) As Version
        Dim match = System.Text.RegularExpressions.Regex.Match(If(value, "").Trim(), "\AV (\d{4})-(\d{2})-(\d{2})(?:\.(\d{1,5}))?\z")
        If Not match.Success Then
            Throw New InvalidDataException("รูปแบบเวอร์ชันบนเซิร์ฟเวอร์ไม่ถูกต้อง")
        End If

        Dim releaseDate As Date
        If Not Date.TryParseExact(match.Groups(1).Value & "-" & match.Groups(2).Value & "-" & match.Groups(3).Value,
                                  "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture,
                                  System.Globalization.DateTimeStyles.None, releaseDate) Then
            Throw New InvalidDataException("วันที่เวอร์ชันไม่ถูกต้อง")
        End If

        Return New Version(CInt(match.Groups(1).Value),
                          CInt(match.Groups(2).Value),
                          CInt(match.Groups(3).Value),
                          If(match.Groups(4).Success, CInt(match.Groups(4).Value), 0))
    End Function

    Private Async Sub cmdUpdateCheck_Click(sender As Object, e As EventArgs) Handles cmdUpdateCheck.Click
        Await CheckForUpdatesAsync()
    End Sub
End Class
