Option Compare Text

Imports System.IO

Public Class Autoupdate
    ''' <summary>
    ''' FTP client used by DownloadFile. It is recreated for each download and released when the
    ''' download ends, and its OnEndTransfer and OnError events are handled below.
    ''' </summary>
    Private WithEvents objFTP As nsoftware.IPWorks.Ftp
    ''' <summary>
    ''' One-shot timer (AutoReset is off) that drives every update check; the Elapsed handler
    ''' restarts it with the next interval.
    ''' </summary>
    Private WithEvents tmrAutoupdate As System.Timers.Timer
    Private thrAutoupdate As System.Threading.Thread
    ''' <summary>
    ''' When False, a timer tick still posts the version record but does no download or move, and
    ''' the next tick comes after five minutes instead of two hours.
    ''' </summary>
    Public blnAutoupdateOk As Boolean = True
    ''' <summary>
    ''' Set by Close; MoveDownloadedFiles checks it so files are not swapped into place and no
    ''' restart is requested during shutdown.
    ''' </summary>
    Private blnAutoupdateClosing As Boolean
    ''' <summary>
    ''' Set False before each download and True by EndTransfer; DownloadFile polls it to learn that
    ''' the transfer finished.
    ''' </summary>
    Private blnDownloadComplete As Boolean
    Private strBaseCallsign As String
    Private strExecutionDirectory As String = Application.StartupPath & "\"
    Private strLogPath As String = Application.StartupPath & "\Logs"
    Private strFtpPath As String = "/Autoupdate/" & Application.ProductName & "/"
    ''' <summary>
    ''' Fields of the downloaded .dat file split on "|": element 0 is the available version and
    ''' element 1 is the "?"-separated list of file names to fetch.
    ''' </summary>
    Private strVersionData() As String

    ''' <summary>
    ''' Runs one check-and-download pass, the same steps the timer handler runs, and logs any
    ''' exception to the autoupdate log.
    ''' </summary>
    Private Sub AutoupdateThread()
        ' Runs from a path containing "Source" do no checking.
        If strExecutionDirectory.IndexOf("Source") <> -1 Then Exit Sub

        Try
            Dim strVersion As String = GetVersionData()
            If IsNewVersion(strVersion) Then
                If blnAutoupdateOk Then DownloadNewFiles()
            End If
        Catch
            WriteAutoupdateLog("EXCEPTION: " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a timer thread. It announces the installed version, then, if updates are allowed,
    ''' checks the server, downloads a newer release, and reschedules itself.
    ''' </summary>
    Private Sub AutoupdateTimerEvent(ByVal s As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrAutoupdate.Elapsed
        PostVersionRecord()
        If blnAutoupdateOk Then
            ' Stops any running update thread and pauses two seconds before starting a fresh
            ' check.
            If Not thrAutoupdate Is Nothing Then
                thrAutoupdate.Abort()
                thrAutoupdate = Nothing
                System.Threading.Thread.Sleep(2000)
            End If

            ' Returning here skips the rescheduling below, so with AutoReset off the timer does
            ' not fire again.
            If strExecutionDirectory.IndexOf("Source") <> -1 Then Exit Sub

            Try
                Dim strVersion As String = GetVersionData()
                If IsNewVersion(strVersion) Then
                    If blnAutoupdateOk Then DownloadNewFiles()
                End If
            Catch
                ' Exceptions from any step land here, including those from a .dat file with no
                ' file list, which DownloadNewFiles reads as element 1.
                WriteAutoupdateLog("EXCEPTION: " & Err.Description)
            End Try

            ' Next check in two hours: 2 × 60 × 60 × 1000 = 7,200,000 ms.
            tmrAutoupdate.Interval = 2 * 60 * 60 * 1000
            tmrAutoupdate.Start()
        Else
            ' Updates are disabled, so the next look comes in five minutes (300,000 ms).
            tmrAutoupdate.Interval = 5 * 60 * 1000
            tmrAutoupdate.Start()
        End If
    End Sub

    ''' <summary>
    ''' Stopping the timer prevents new checks, and the flag keeps a download already under way from
    ''' being moved into place.
    ''' </summary>
    Public Sub Close()
        tmrAutoupdate.Stop()
        blnAutoupdateClosing = True
    End Sub

    ''' <summary>
    ''' Fetches one remote file to strLocalPath. Returns True only when the file exists on the
    ''' server and the transfer ends within five minutes; a missing file, a timeout or an exception
    ''' returns False.
    ''' </summary>
    Private Function DownloadFile(ByVal strRemotePath As String, ByVal strRemoteFile As String, ByVal strLocalPath As String) As Boolean
        ' Any client left from an earlier call is disposed, so each download starts with fresh
        ' settings.
        If Not objFTP Is Nothing Then objFTP.Dispose()
        objFTP = New nsoftware.IPWorks.Ftp

        Try
            objFTP.Passive = True
            objFTP.TransferMode = nsoftware.IPWorks.FtpTransferModes.tmBinary
            objFTP.User = "Autoupdate"
            objFTP.Password = "<FTP_PASSWORD>"
            objFTP.RemoteHost = "ftp.updateserver.example"
            objFTP.RemotePort = 8777
            objFTP.LocalFile = strLocalPath
            objFTP.RemoteFile = strRemoteFile
            objFTP.RemotePath = strRemotePath
            objFTP.Logon()

            ' Checks for the file before downloading, so a missing file fails at once instead of
            ' waiting out the timeout.
            If Not objFTP.FileExists Then
                objFTP.Logoff()
                objFTP.Dispose()
                objFTP = Nothing
                Return False
            End If

            blnDownloadComplete = False
            objFTP.Download()
            ' datEnd marks the start time. The loop polls every 100 ms and gives up once the start
            ' is more than five minutes in the past.
            Dim datEnd As Date = Now
            Do Until blnDownloadComplete
                If datEnd < Now.AddMinutes(-5) Then
                    objFTP.Dispose()
                    Return False
                End If

                System.Threading.Thread.Sleep(100)
            Loop

            objFTP.Logoff()
            objFTP.Dispose()
            objFTP = Nothing
            Return True
        Catch
            objFTP.Dispose()
            objFTP = Nothing
            ' Resetting the completion flag keeps a later call from seeing a stale True.
            blnDownloadComplete = False
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Downloads every listed file into an empty Autoupdate staging folder. The set is moved into
    ''' place only if all downloads succeed; otherwise the staging folder is removed and nothing
    ''' changes.
    ''' </summary>
    Private Sub DownloadNewFiles()
        ' Clearing leftovers ensures the staging folder holds only this release's files.
        If My.Computer.FileSystem.DirectoryExists(strExecutionDirectory & "Autoupdate") Then
            My.Computer.FileSystem.DeleteDirectory(strExecutionDirectory & "Autoupdate", FileIO.DeleteDirectoryOption.DeleteAllContents)
        End If

        My.Computer.FileSystem.CreateDirectory(strExecutionDirectory & "Autoupdate")

        Dim strArrFiles() As String = strVersionData(1).Split("?"c)

        For Each strFile In strArrFiles
            ' A name with a path would be written outside the program folder, so the update is dropped
            If strFile.IndexOfAny("\/:".ToCharArray) <> -1 OrElse Not DownloadFile("\Autoupdate\" & Application.ProductName, strFile, strExecutionDirectory & "Autoupdate\" & strFile) Then
                My.Computer.FileSystem.DeleteDirectory(strExecutionDirectory & "Autoupdate", FileIO.DeleteDirectoryOption.DeleteAllContents)
                Exit Sub
            End If
        Next

        MoveDownloadedFiles(strArrFiles)
    End Sub

    ''' <summary>
    ''' Raised by the FTP client when a transfer ends; this is what releases the wait loop in
    ''' DownloadFile.
    ''' </summary>
    Private Sub EndTransfer(ByVal sender As Object, ByVal e As nsoftware.IPWorks.FtpEndTransferEventArgs) Handles objFTP.OnEndTransfer
        blnDownloadComplete = True
    End Sub

    ''' <summary>
    ''' Converts each character to one byte through its Asc code; an empty string gives an empty
    ''' array.
    ''' </summary>
    Public Function GetBytes(ByVal strText As String) As Byte()
        Dim BytRet(strText.Length - 1) As Byte

        For intCount = 0 To BytRet.Length - 1
            BytRet(intCount) = CByte(Asc(strText.Substring(intCount, 1)))
        Next

        Return BytRet
    End Function

    ''' <summary>
    ''' Downloads the program's .dat file and keeps its fields in strVersionData. It returns the
    ''' version field, or an empty string when the download or the read fails.
    ''' </summary>
    Private Function GetVersionData() As String
        Try
            Dim strProgramName As String = Application.ProductName

            ' Removing any old copy first makes sure the text read below comes from this download.
            If File.Exists(strExecutionDirectory & strProgramName & ".dat") Then File.Delete(strExecutionDirectory & strProgramName & ".dat")
            If DownloadFile(strFtpPath, strProgramName & ".dat", strExecutionDirectory & strProgramName & ".dat") = False Then Return ""
            strVersionData = My.Computer.FileSystem.ReadAllText(strExecutionDirectory & strProgramName & ".dat").Split("|"c)
            File.Delete(strExecutionDirectory & strProgramName & ".dat")

            Return strVersionData(0)
        Catch
            Return ""
        End Try
    End Function

    Private Function IsNewVersion(ByVal strVersion As String) As Boolean
        If strVersion = "" Then Return False
        Dim i As Integer
        Dim blnNewVersion As Boolean
        Dim MyVersion() As String = Application.ProductVersion.Split("."c)
        Dim AvailableVersion() As String = strVersion.Split("."c)

        Try
            For i = 0 To MyVersion.Length - 1
                If CInt(AvailableVersion(i)) > CInt(MyVersion(i)) Then
                    blnNewVersion = True
                    Exit For
                ElseIf CInt(AvailableVersion(i)) < CInt(MyVersion(i)) Then
                    blnNewVersion = False
                    Exit For
                End If
            Next i
        Catch
            blnNewVersion = False
        End Try

        Return blnNewVersion
    End Function

    ''' <summary>
    ''' Moves the staged files to their final places by extension and logs each one. It then deletes
    ''' the staging folder and requests a restart through Globals.blnAutoupdateRestart.
    ''' </summary>
    Private Sub MoveDownloadedFiles(ByVal strFiles() As String)
        If Not blnAutoupdateOk Or blnAutoupdateClosing Then Exit Sub ' Do not move downloaded files to the execution folder if auto update is disabled, or program shutdown is in progress.

        Try
            If Not My.Computer.FileSystem.DirectoryExists(strExecutionDirectory & "Data") Then My.Computer.FileSystem.CreateDirectory(strExecutionDirectory & "Data")
            For Each strFile As String In strFiles
                ' .txt, .doc and .stx files go to the Data subfolder, replacing any file of the
                ' same name there.
                If strFile.ToLower.EndsWith(".txt") Or strFile.ToLower.EndsWith(".doc") Or strFile.ToLower.EndsWith(".stx") Then
                    If My.Computer.FileSystem.FileExists(strExecutionDirectory & "Data\" & strFile) Then My.Computer.FileSystem.DeleteFile(strExecutionDirectory & "Data\" & strFile)
                    My.Computer.FileSystem.MoveFile(strExecutionDirectory & "Autoupdate\" & strFile, strExecutionDirectory & "Data\" & strFile)
                    WriteAutoupdateLog(strExecutionDirectory & "Data\" & strFile & " Downloaded")
                ElseIf strFile.ToLower.EndsWith(".exe") Then
                    ' The current executable is kept as name.exe.old, replacing any older backup,
                    ' before the new one is moved in.
                    If My.Computer.FileSystem.FileExists(strExecutionDirectory & strFile & ".old") Then My.Computer.FileSystem.DeleteFile(strExecutionDirectory & strFile & ".old")
                    If My.Computer.FileSystem.FileExists(strExecutionDirectory & strFile) Then My.Computer.FileSystem.RenameFile(strExecutionDirectory & strFile, strFile & ".old")
                    My.Computer.FileSystem.MoveFile(strExecutionDirectory & "Autoupdate\" & strFile, strExecutionDirectory & strFile)
                    WriteAutoupdateLog(strExecutionDirectory & strFile & " Downloaded")
                Else
                    If My.Computer.FileSystem.FileExists(strExecutionDirectory & strFile) Then My.Computer.FileSystem.DeleteFile(strExecutionDirectory & strFile)
                    My.Computer.FileSystem.MoveFile(strExecutionDirectory & "Autoupdate\" & strFile, strExecutionDirectory & strFile)
                    WriteAutoupdateLog(strExecutionDirectory & strFile & " Downloaded")
                End If
            Next

            My.Computer.FileSystem.DeleteDirectory(strExecutionDirectory & "Autoupdate", FileIO.DeleteDirectoryOption.DeleteAllContents)

            If Not blnAutoupdateClosing Then Globals.blnAutoupdateRestart = True
        Catch
            ' Errors whose message contains "aborted" are not logged; all others go to queLogs.
            If Err.Description.IndexOf("aborted") = -1 Then
                queLogs.Enqueue("B[Autoupdate.MoveDowloadedFiles] " & Err.Description)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The 1 ms one-shot timer makes the first check run almost at once on a timer thread, so
    ''' construction does not wait on the network.
    ''' </summary>
    Public Sub New(ByVal strCallsign As String)
        strBaseCallsign = strCallsign
        tmrAutoupdate = New System.Timers.Timer
        tmrAutoupdate.AutoReset = False
        tmrAutoupdate.Interval = 1
        tmrAutoupdate.Start()

        ' The log folder must exist before WriteAutoupdateLog appends to files in it.
        If Not Directory.Exists(strLogPath) Then Directory.CreateDirectory(strLogPath)
        WriteAutoupdateLog("Autoupdate monitor started")
    End Sub

    Private Sub OnFTPException(ByVal sender As Object, ByVal e As nsoftware.IPWorks.FtpErrorEventArgs) Handles objFTP.OnError
        WriteAutoupdateLog("FTP EXCEPTION: " & e.Description)
    End Sub

    ''' <summary>
    ''' Sends "00,&lt;base callsign&gt;,&lt;product&gt;,&lt;version&gt;" by UDP twice, five seconds
    ''' apart, then closes the port. Any error is ignored, and the caller is blocked for about six
    ''' seconds.
    ''' </summary>
    Public Sub PostVersionRecord()
        Try
            Dim udpAutoupdate As New nsoftware.IPWorks.Udpport
            With udpAutoupdate
                .RemoteHost = "reports.stationnet.example"
                .RemotePort = 8778
                .AcceptData = False
                .Active = True
            End With

            udpAutoupdate.DataToSend = "00," & strBaseCallsign & "," & Application.ProductName & "," & Application.ProductVersion
            System.Threading.Thread.Sleep(5000)
            udpAutoupdate.DataToSend = "00," & strBaseCallsign & "," & Application.ProductName & "," & Application.ProductVersion
            System.Threading.Thread.Sleep(1000)
            udpAutoupdate.Active = False
            udpAutoupdate.Dispose()
        Catch
        End Try
    End Sub

    Private Function TimestampEx() As String
        Return Format(DateTime.UtcNow, "yyyy/MM/dd HH:mm:ss")
    End Function

    Private Sub WriteAutoupdateLog(ByVal strData As String)
        Try
            ' One log file per UTC day, named with the date as yyyyMMdd. Each line is appended
            ' with a UTC timestamp, and write failures are ignored.
            Dim strLogFile As String = strExecutionDirectory & "\Logs\" & Application.ProductName & " Autoupdate " & Format(DateTime.UtcNow, "yyyyMMdd") & ".log"
            My.Computer.FileSystem.WriteAllText(strLogFile, TimestampEx() & "  " & strData & vbCrLf, True)
        Catch
        End Try
    End Sub

End Class
