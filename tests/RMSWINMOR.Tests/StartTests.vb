Imports System.IO.Compression

Public Class StartTests

    <Fact>
    Public Sub StartMakesFoldersReadsTheIniFileLogsOpenedAndSavesTheWindowOnExit()
        Using objFolder As New StartupFolder
            StartAndExit(objFolder.Folder)
        End Using
    End Sub

    Private Sub StartAndExit(strFolder As String)
        File.WriteAllText(strFolder & "RMS WINMOR.ini", "[Site Properties]" & vbCrLf & "Width=1000" & vbCrLf)

        Dim frmMain As New Main
        frmMain.Show()

        For Each strSub As String In {"Data", "Logs", "Messages", "Temp"}
            Assert.True(Directory.Exists(strFolder & strSub), strSub)
        Next
        'Mono scales the restored size with the form's font and centres the window
        Assert.InRange(frmMain.Width, 1000, 1300)
        ' The log file is named by the UTC date, as in "RMS WINMOR 20240101.log" style with
        ' yyyyMMdd, and the Opened line can appear after Show returns, so it is polled for up to
        ' WaitFor's default of 20 seconds.
        Dim strLog As String = strFolder & "Logs/RMS WINMOR " & Format(Date.UtcNow, "yyyyMMdd") & ".log"
        Assert.True(WaitFor(Function() File.Exists(strLog) AndAlso File.ReadAllText(strLog).Contains("RMS WINMOR 1.0.0.0 Opened")))

        ' The width after Mono's scaling is what Close should write back; GetInteger's default of
        ' 0 makes a missing key fail the comparison.
        Dim intWidth As Integer = frmMain.Width
        frmMain.Close()
        Assert.Equal(intWidth, New INIFile(strFolder & "RMS WINMOR.ini").GetInteger("Site Properties", "Width", 0))
    End Sub

    <Fact>
    Public Sub ARestartsApplicationExitClosesTheRadioAndEndsTheLogsThreadAfterTheClosedLine()
        Using objFolder As New StartupFolder
            Dim frmMain As New Main
            frmMain.Show()
            ' The Logs thread is a private field of the global objLogs, read by reflection so the
            ' test can join it after the exit.
            Dim thrLogs As Thread = CType(GetType(Logs).GetField("thrLogs", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(objLogs), Thread)
            Dim lstFrames As List(Of Byte()) = NewRadioViaTNC("Icom HF Marine Radios", "01")

            'Main runs in a message loop, as in the program, which also takes up the quit that
            'Application.Exit posts
            Dim tmrExit As New Windows.Forms.Timer With {.Interval = 100}
            ' The timer stops itself before calling Application.Exit, so the quit is posted only
            ' once.
            AddHandler tmrExit.Tick, Sub()
                                         tmrExit.Stop()
                                         Application.Exit()
                                     End Sub
            tmrExit.Start()
            ' Run blocks until Application.Exit ends the message loop, and the program's exit
            ' handling runs inside it.
            Application.Run(frmMain)
            ' The radio is a global, cleared here so no later test in this process uses this
            ' test's radio.
            objRadio = Nothing

            ' Join returns False if the Logs thread is still running after 10 seconds.
            Assert.True(thrLogs.Join(10000))
            ' Latin1 maps each byte to one character, so any one frame sent to the radio must
            ' carry REMOTE,OFF.
            Assert.Contains(lstFrames, Function(bytFrame) Latin1(bytFrame).Contains("REMOTE,OFF"))
            Assert.Contains("RMS WINMOR 1.0.0.0 Closed", File.ReadAllText(objFolder.Folder & "Logs/RMS WINMOR " & Format(Date.UtcNow, "yyyyMMdd") & ".log"))
        End Using
    End Sub

    <Fact>
    Public Sub GridSquaresAreKeptAcrossAnExitAndAStart()
        Using objFolder As New StartupFolder
            KeepGridSquares(objFolder.Folder)
        End Using
    End Sub

    Private Sub KeepGridSquares(strFolder As String)
        ' The startup folder need not have a Data folder yet, and WriteAllText does not create
        ' one.
        Directory.CreateDirectory(strFolder & "Data")
        File.WriteAllText(strFolder & "Data/Grid Squares.txt", "W1AW FN31PR" & vbCrLf)

        Dim frmMain As New Main
        frmMain.Show()
        ' The file already holds W1AW, so both the entry loaded at start and the one added while
        ' running must be written back by Close.
        AddGridSquare("K2XYZ", "FN20AA")
        frmMain.Close()

        Dim strSaved As String = File.ReadAllText(strFolder & "Data/Grid Squares.txt")
        Assert.Contains("W1AW FN31PR", strSaved)
        Assert.Contains("K2XYZ FN20AA", strSaved)
    End Sub

    <Fact>
    Public Sub SupportFileIsUnpackedToTheProgramAndDataFoldersAndDeleted()
        ' NewProgramFolder points the program's folder globals at a fresh temporary folder, where
        ' the support file is built and then unpacked.
        Dim strFolder As String = NewProgramFolder()
        Dim strZip As String = strFolder & "RMS WINMOR Support.zip"
        Using objZip As ZipArchive = ZipFile.Open(strZip, ZipArchiveMode.Create)
            ' An entry whose name ends in a slash is a folder, so the archive holds an empty Docs
            ' folder as well as a file inside it.
            objZip.CreateEntry("Docs/")
            For Each strName As String In {"Helper.dll", "Docs/Guide.txt", "Banner.txt"}
                Using objWriter As New StreamWriter(objZip.CreateEntry(strName).Open())
                    objWriter.Write("contents of " & strName)
                End Using
            Next
        End Using

        ' Main is never shown; only the unpacking method runs, after which the .dll must be in the
        ' program folder, the other files under Data with their subfolders kept, and the zip gone.
        Call New Main().ProcessSupportFile(strZip)

        Assert.Equal("contents of Helper.dll", File.ReadAllText(strFolder & "Helper.dll"))
        Assert.Equal("contents of Banner.txt", File.ReadAllText(strFolder & "Data/Banner.txt"))
        Assert.Equal("contents of Docs/Guide.txt", File.ReadAllText(strFolder & "Data/Docs/Guide.txt"))
        Assert.False(File.Exists(strZip))
    End Sub

End Class

Public Class HousekeepingTests

    <Fact>
    Public Sub OldLogFilesArePurgedAndOtherFilesKept()
        Dim strFolder As String = NewProgramFolder()
        ' With one week kept, old.log at 8 days is past the limit, old.zip at 30 days is kept
        ' because it is not a .log, and new.log is current.
        intLogsTTLWeeks = 1
        For Each strName As String In {"old.log", "old.zip", "new.log"}
            File.WriteAllText(strLogDirectory & strName, "x")
        Next
        File.SetLastWriteTime(strLogDirectory & "old.log", Now.AddDays(-8))
        File.SetLastWriteTime(strLogDirectory & "old.zip", Now.AddDays(-30))

        Dim frmMain As New Main
        Dim thrPoll As New Thread(Sub() CallPrivate(frmMain, "PollThread")) With {.IsBackground = True}
        thrPoll.Start()
        Dim blnPurged As Boolean = WaitFor(Function() Not File.Exists(strLogDirectory & "old.log"), 10)
        ' Setting blnClosing lets the poll loop end, so the background thread does not keep
        ' working into later tests.
        GetType(Main).GetField("blnClosing", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(frmMain, True)

        Assert.True(blnPurged)
        Assert.True(File.Exists(strLogDirectory & "old.zip"))
        Assert.True(File.Exists(strLogDirectory & "new.log"))
    End Sub

    <Fact>
    Public Sub HeardCallsignsAreKeptFor48HoursNewestFirst()
        NewProgramFolder()
        ' The log is kept for 48 hours, so an entry 1 hour old stays and one 49 hours old is
        ' dropped.
        Dim strRecent As String = Format(Date.UtcNow.AddHours(-1), "yyyy/MM/dd HH:mm")
        Dim strOld As String = Format(Date.UtcNow.AddHours(-49), "yyyy/MM/dd HH:mm")
        File.WriteAllText(strLogDirectory & "Callsigns Heard.log",
                          strRecent & " W2NEW (FN20AA)" & vbCrLf & strRecent & " K2XYZ ()" & vbCrLf & strOld & " W1OLD ()" & vbCrLf)

        ' Hearing K2XYZ again replaces its older line rather than adding a second, and puts it
        ' first with the new grid square, leaving two lines.
        OnCallsignHeard("MONCALL K2XYZ (FN20BB)")

        Dim strLines() As String = File.ReadAllLines(strLogDirectory & "Callsigns Heard.log")
        Assert.Equal(2, strLines.Length)
        Assert.EndsWith(" K2XYZ (FN20BB)", strLines(0))
        Assert.EndsWith(" W2NEW (FN20AA)", strLines(1))
        Assert.Equal("FN20BB", GetGridSquare("K2XYZ"))

        'The same station heard again, its callsign in lowercase
        OnCallsignHeard("MONCALL k2xyz (FN20CC)")
        Assert.Equal("FN20CC", GetGridSquare("K2XYZ"))
    End Sub

End Class
