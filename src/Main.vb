' Runs the main window: it brings the program up, keeps the display current while it runs, and
' shuts everything down on close. Main_Load prepares folders, logging and the INI file, then a
' timer starts OnStartup. OnStartup tests the servers, starts the poll thread and one-second
' timer, checks registration and settings, and opens the TNC. Other code talks to the window
' through the shared queues queEvents, queMainDisplay and queMainStatus, whose entries open with a
' one-letter code. OnOneSecond empties these queues on the UI thread. PollThread keeps its own
' timed checks until Main_FormClosing sets blnClosing.
Option Compare Text

Imports System.IO
Imports System.Threading
Imports nsoftware.IPWorksZip
Imports Microsoft.DirectX.DirectSound

Partial Public Class Main
    ''' <summary>
    ''' Holds a registration dialog only while it is showing; both mnuRegistration_Click and
    ''' Register set it back to Nothing as soon as ShowDialog returns.
    ''' </summary>
    Dim dlgRegistration As Registration
    Dim dlgSiteProperties As Properties

    ''' <summary>
    ''' Last grid square received in a "C" entry from queMainDisplay; a "K" entry clears it.
    ''' </summary>
    Dim strUserGridSquare As String

    ''' <summary>
    ''' Created and started once in OnStartup; this file never joins or aborts it, so the thread
    ''' ends only by leaving its own loop.
    ''' </summary>
    Dim thrPoll As Threading.Thread

    ''' <summary>
    ''' Set at the start of Main_FormClosing and read by PollThread on each pass, which is how the
    ''' poll loop learns to stop.
    ''' </summary>
    Dim blnClosing As Boolean

    ''' <summary>
    ''' Strips any suffix from the first hyphen on before comparing, so "CALL-10" becomes "CALL" and
    ''' is compared with strBaseCallsign. Option Compare Text makes the = comparison
    ''' case-insensitive. objWINMOR must already exist.
    ''' </summary>
    Private Function CallsignMatch() As Boolean
        If objWINMOR.MyCallsign.Contains("-") Then
            Return strBaseCallsign = objWINMOR.MyCallsign.Substring(0, objWINMOR.MyCallsign.IndexOf("-"))
        Else
            Return strBaseCallsign = objWINMOR.MyCallsign
        End If
    End Function

    ''' <summary>
    ''' Opens the scheduler, but not while connected. blnDialogOpen is raised and the TNC is told to
    ''' stop listening before the scheduler shows. If no scheduler exists yet, the flag goes back to
    ''' False because no window opened.
    ''' </summary>
    Private Sub lblFrequency_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblFrequency.Click

        If blnConnected Then
            MsgBox("Not while connected...", MsgBoxStyle.Exclamation)

        Else
            blnDialogOpen = True

            If Not objWINMOR Is Nothing Then
                objWINMOR.TNCCommand("Listen False")
            End If

            If objScheduler IsNot Nothing Then
                objScheduler.Show()

            Else
                blnDialogOpen = False

            End If

        End If

    End Sub

    ''' <summary>
    ''' On a normal close both this handler and Main_FormClosing call objLogs.Close.
    ''' </summary>
    Private Sub Main_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        objLogs.Close()

    End Sub

    Dim dlgFrequency As Frequency

    ''' <summary>
    ''' Shuts down in a fixed order. It sets blnClosing, disables the form, closes the radio, then
    ''' the TNC link, then the server, autoupdate and channel report objects. It then saves grid
    ''' squares, makes sure the TNC process is gone, saves window geometry and logs the close. The
    ''' whole body sits in one Try with an empty Catch, so a failure in any step skips the remaining
    ''' steps and goes straight to the final objLogs.Close.
    ''' </summary>
    Private Sub Main_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim blnTNCFound As Boolean
        Dim intTimeoutCounter As Integer
        Try
            If blnDebugLog Then queLogs.Enqueue("CMain_FormClosing() called - " & e.CloseReason.ToString)

            ' Set first so that PollThread's next check leaves its loop instead of working with
            ' objects that are being closed below.
            blnClosing = True

            rtbEventsDisplay.Clear()
            rtbEventsDisplay.BackColor = lblCallsign.BackColor

            lstRangeBearing.Items.Clear()
            lstRangeBearing.BackColor = lblCallsign.BackColor

            ' Disabling the form blocks menu clicks while the shutdown steps run.
            Me.Enabled = False

            If objRadio IsNot Nothing Then
                If blnDebugLog Then queLogs.Enqueue("CobjRadio.CloseRadio called in Main_FormClosing")

                objRadio.CloseRadio()

            End If

            '------------------------------------------------
            'Try to close WINMOR connection and TNC processes
            '------------------------------------------------

            If objWINMOR IsNot Nothing Then
                If blnDebugLog Then queLogs.Enqueue("CWINMOR.Close called in Main_FormClosing")

                objWINMOR.Close()
                ' Fixed four-second pause after Close and before the reference is dropped; the
                ' form stays disabled through it.
                Thread.Sleep(4000)
                objWINMOR = Nothing

            End If

            If objSELSALORServers IsNot Nothing Then
                If blnDebugLog Then queLogs.Enqueue("CobjSELSALORServers.Close called in Main_FormClosing")

                objSELSALORServers.Close()

            End If

            If objAutoupdate IsNot Nothing Then
                If blnDebugLog Then queLogs.Enqueue("CobjAutoupdate.Close called in Main_FormClosing")

                objAutoupdate.Close()

            End If

            If objChannelsReport IsNot Nothing Then
                If blnDebugLog Then queLogs.Enqueue("CobjChannelsReport.Close called in Main_FormClosing")

                objChannelsReport.Close()

            End If

            '------------------------------------------------
            'Save the grid squares
            '------------------------------------------------

            If blnDebugLog Then queLogs.Enqueue("CSaveGridSquares called in Main_FormClosing")

            SaveGridSquares()

            '---------------------------------------------------
            'Try to close the TNC process if not already closed
            ' Terminates the process if needed
            '---------------------------------------------------

            'Get a list of the Windows processes running on the system
            Dim arrProcesses() As Process = System.Diagnostics.Process.GetProcesses()

            'Cycle through the list of processes

            blnTNCFound = False

            ' Looks for the id stored in intTNCProcessId among all running processes. If the id
            ' was already reset to -1, or the process has exited, nothing matches and the kill
            ' step is skipped.
            For Each prsProcess As Process In arrProcesses
                If prsProcess.Id = intTNCProcessId Then
                    'WINMOR TNC process found running...

                    blnTNCFound = True

                    Exit For
                End If

            Next prsProcess

            'Try to close the WINMOR TNC Process
            If blnTNCFound Then
                ' Kills the TNC process, then polls HasExited every 100 ms and resets
                ' intTNCProcessId to -1 once it has exited. The counter caps the wait at 100000
                ' polls, which is 10000 seconds at 100 ms each. Any exception is swallowed,
                ' including the process exiting between the scan and GetProcessById.
                Try
                    'Get the Windows process for the WINMOR TNC using process ID
                    'variable registered when started...

                    Dim prsTNC As Process = Process.GetProcessById(intTNCProcessId)

                    'Kill the process

                    prsTNC.Kill()

                    Do
                        Threading.Thread.Sleep(100)

                        If prsTNC.HasExited = True Then
                            intTNCProcessId = -1

                            If blnDebugLog Then queLogs.Enqueue("CWINMOR TNC Closed")

                            Exit Do

                        End If

                        intTimeoutCounter = intTimeoutCounter + 1
                        If intTimeoutCounter > 100000 Then
                            Exit Do
                        End If

                    Loop

                Catch
                End Try

            End If

            '---------------------------------
            'Save Windows closing settings...
            '---------------------------------

            If Me.WindowState = FormWindowState.Normal Then
                ' Geometry is stored only in the Normal state, so closing while minimized or
                ' maximized keeps the last normal size and position for Main_Load to restore.
                objINIFile.WriteInteger("Site Properties", "Height", Me.Height)
                objINIFile.WriteInteger("Site Properties", "Left", Me.Left)
                objINIFile.WriteInteger("Site Properties", "Top", Me.Top)
                objINIFile.WriteInteger("Site Properties", "Width", Me.Width)

            End If

            objINIFile.Flush()

            '-------------------------------
            'Shutdown event logging services
            '-------------------------------

            queLogs.Enqueue("ABLANK")
            queLogs.Enqueue("ARMS WINMOR " & Application.ProductVersion & " Closed")

            If blnDebugLog Then queLogs.Enqueue("D*** Program Closed ***")


        Catch
        End Try

        ' Mono's Application.Exit, which a restart calls, raises FormClosing but not FormClosed:
        ' the logs thread, a foreground thread, is ended here once it has written the queue.
        objLogs.Close()

    End Sub

    ''' <summary>
    ''' Prepares folders, logging and the INI file, restores the saved window geometry and applies
    ''' any pending support archive. The rest of startup is left to tmrStartup and OnStartup, so the
    ''' form appears before the slower work runs. The main menu stays disabled until OnStartup
    ''' finishes.
    ''' </summary>
    Private Sub Main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        '----- Setup Windows trace listener ---- "

        Debug.Listeners.Add(New TextWriterTraceListener(System.Console.Out))

        Me.Cursor = Cursors.AppStarting

        mnuExitRemove.Enabled = False

        '---- Get application information for About box and status

        If Application.StartupPath.IndexOf("Source") = -1 Then
            ' IndexOf is case-sensitive and is not affected by Option Compare Text. A start path
            ' that does not contain "Source" counts as an installed run.
            strExecutionDirectory = Application.StartupPath & "\"

        Else
            ' blnInVSDevelopment also makes mnuTest visible just below.
            blnInVSDevelopment = True
            strExecutionDirectory = "C:\RMS\RMS WINMOR\"
        End If

        strDataDirectory = strExecutionDirectory & "Data\"

        If blnInVSDevelopment Then
            mnuTest.Visible = True
        Else
            mnuTest.Visible = False
        End If


        '----- See if data, logs and temp subdirectories exist and create if needed -----

        If Directory.Exists(strExecutionDirectory & "Data") = False Then
            ' Data, Logs, Messages and Temp are created under the execution directory when
            ' missing; CreateDirectory does nothing if the folder already exists.
            Directory.CreateDirectory(strExecutionDirectory & "Data")

        End If
        strDataDirectory = strExecutionDirectory & "Data\"

        If Directory.Exists(strExecutionDirectory & "Logs") = False Then
            Directory.CreateDirectory(strExecutionDirectory & "Logs")

        End If
        strLogDirectory = strExecutionDirectory & "Logs\"

        If Directory.Exists(strExecutionDirectory & "Messages") = False Then
            Directory.CreateDirectory(strExecutionDirectory & "Messages")

        End If

        If Directory.Exists(strExecutionDirectory & "Temp") = False Then
            Directory.CreateDirectory(strExecutionDirectory & "Temp")
        End If

        '----- Start the event logging services -----

        objLogs = New Logs

        ' In this file every log entry with a C or D code is guarded by blnDebugLog, while A
        ' entries are always queued.
        If blnDebugLog Then
            queLogs.Enqueue("CBLANK")
            queLogs.Enqueue("CVersion " & Application.ProductVersion)

        End If

        queLogs.Enqueue("ABLANK")
        queLogs.Enqueue("ARMS WINMOR " & Application.ProductVersion & " Opened")


        '----- Get the application properties from the INI file. ----- 

        objINIFile = New INIFile(strExecutionDirectory & "RMS WINMOR.ini")

        ' Runs after objINIFile is created; SaveGridSquares in Main_FormClosing is its
        ' counterpart.
        GetGridSquares()

        strProductName = Application.ProductName
        strProductVersion = Application.ProductVersion

        ' The defaults of 376 high, 620 wide, at 16,16 apply when the INI has no saved value; 376
        ' is also the minimum height that Main_Resize enforces.
        Me.Height = objINIFile.GetInteger("Site Properties", "Height", 376)
        Me.Left = objINIFile.GetInteger("Site Properties", "Left", 16)
        Me.Top = objINIFile.GetInteger("Site Properties", "Top", 16)
        Me.Width = objINIFile.GetInteger("Site Properties", "Width", 620)


        '----- Check for a support file -----
        Try
            ' A support archive left beside the program is unpacked before startup goes on.
            ' ProcessSupportFile deletes it only after every entry is extracted, so a failed run
            ' leaves it to be tried at the next start.
            If File.Exists(strExecutionDirectory & "\RMS WINMOR Support.zip") Then
                ' A queEvents entry is a colour code, a space, then the text; UpdateEventsQueue
                ' removes the first two characters before showing it.
                queEvents.Enqueue("G Processing support file RMS WINMOR Support.zip" & vbCr)

                ProcessSupportFile(strExecutionDirectory & "\RMS WINMOR Support.zip")

            End If

        Catch
            queLogs.Enqueue("B[Main.Load, Procces support file] " & Err.Description)

        End Try

        '----- Disable menu until registration has been processed -----
        mnuMain.Enabled = False

        '----- Display default frequency -----

        lblFrequency.Text = "-----"

        '----- Display a startup message -----

        queEvents.Enqueue("G *** RMS WINMOR version " & strProductVersion & " started" & vbCr)
        queEvents.Enqueue("G *** Searching for CMS sites" & vbCr)

        '----- Start the 2 second timer to call Sub OnStartup -----
        tmrStartup.Enabled = True

    End Sub

    ''' <summary>
    ''' Enforces a 450 by 376 minimum and fits the events box to the right of lblCallsign, with 10
    ''' px on its left and 5 px on its right. For example, client width 600 and a label width of 150
    ''' give Left 160 and Width 435, so the box ends at 595. Setting Width or Height here raises
    ''' Resize again, and that second pass finds the size within bounds.
    ''' </summary>
    Private Sub Main_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        'Exit if this is a minimize event

        If Me.WindowState = FormWindowState.Minimized Then Exit Sub

        If Me.Width < 450 Then Me.Width = 450
        If Me.Height < 376 Then Me.Height = 376

        rtbEventsDisplay.Top = lblCallsign.Top
        rtbEventsDisplay.Left = lblCallsign.Width + 10
        rtbEventsDisplay.Height = ClientSize.Height - sbrStatus.Height - mnuMain.Height - 5
        rtbEventsDisplay.Width = ClientSize.Width - lblCallsign.Width - 15

    End Sub

#Region "Main Menu Events"

    ''' <summary>
    ''' Disables itself so a second click cannot repeat the abort, then aborts the link and restarts
    ''' the program.
    ''' </summary>
    Private Sub mnuAbort_Click(ByVal s As System.Object, ByVal e As System.EventArgs) Handles mnuAbort.Click

        mnuAbort.Enabled = False

        objWINMOR.LinkAbort()

        If blnDebugLog Then queLogs.Enqueue("CRestart called from mnuAbort_Click")

        Globals.Restart()

    End Sub

    Private Sub mnuDisconnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDisconnect.Click

        If objWINMOR IsNot Nothing Then objWINMOR.TNCCommand("DISCONNECT")

    End Sub

    Private Sub mnuExit_Click(ByVal s As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click

        Me.Close()

    End Sub

    ''' <summary>
    ''' mnuExitRemove is disabled in Main_Load and enabled only near the end of OnStartup, after
    ''' objChannelsReport is created.
    ''' </summary>
    Private Sub mnuExitRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExitRemove.Click

        If objChannelsReport IsNot Nothing Then objChannelsReport.RemoveChannels()

        Me.Close()

    End Sub

    Private Sub mnuHelpAbout_Click(ByVal s As System.Object, ByVal e As System.EventArgs) Handles mnuHelpAbout.Click

        Dim dlgAbout As New About

        dlgAbout.ShowDialog()

    End Sub

    Private Sub mnuHelpContents_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpContents.Click

        Try
            Help.ShowHelp(Me, strExecutionDirectory & "\RMS WINMOR.chm", HelpNavigator.TableOfContents)

        Catch
            queLogs.Enqueue("B[Main.mnuHelpContents_Click] " & Err.Description)

        End Try

    End Sub

    Private Sub mnuHelpIndex_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpIndex.Click

        Try
            Help.ShowHelp(Me, strExecutionDirectory & "\RMS WINMOR.chm", HelpNavigator.Index)

        Catch
            queLogs.Enqueue("B[Main.mnuHelpIndex_Click] " & Err.Description)

        End Try

    End Sub

    ''' <summary>
    ''' Opens each chosen file with its associated application through Process.Start. An error on
    ''' one file stops the remaining files and is shown in a message box.
    ''' </summary>
    Private Sub mnuLogs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLogs.Click

        Try
            Dim dlgLogs As New OpenFileDialog
            dlgLogs.Title = "Select a Log File to View..."
            dlgLogs.InitialDirectory = strLogDirectory
            dlgLogs.Filter = "Log File(*.log; *.zip)|*.log;*.zip"
            dlgLogs.RestoreDirectory = True
            dlgLogs.Multiselect = True

            If dlgLogs.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Try
                    For Each strLogFile As String In dlgLogs.FileNames
                        Process.Start(strLogFile)
                    Next

                Catch
                    MsgBox(Err.Description, MsgBoxStyle.Information)

                End Try
            End If

        Catch
            queLogs.Enqueue("B[Main.mnuLogs_Click] " & Err.Description)

        End Try

    End Sub

    ''' <summary>
    ''' The program always restarts after the properties dialog, so new settings take effect through
    ''' a fresh startup. blnDialogOpen stays True and listening stays off until that restart.
    ''' </summary>
    Private Sub mnuProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuProperties.Click

        If blnConnected = False Then
            blnDialogOpen = True

            If Not objWINMOR Is Nothing Then
                objWINMOR.TNCCommand("Listen False")
            End If

            Dim dlgProperties As New Properties

            dlgProperties.ShowDialog()

            Globals.Restart()

        Else
            MsgBox("Not while connected...", MsgBoxStyle.Exclamation)

        End If

    End Sub

    ''' <summary>
    ''' Lets the sysop change registration while idle. Listening stops, the dialog runs and Register
    ''' checks the credentials again, closing the program on failure. If the callsign no longer
    ''' matches the TNC's, the properties dialog is offered once, and a second mismatch also closes
    ''' the program. Listening is turned back on only when objWINMOR exists and every check has
    ''' passed.
    ''' </summary>
    Private Sub mnuRegistration_Click(ByVal s As System.Object, ByVal e As System.EventArgs) Handles mnuRegistration.Click

        If Globals.blnConnected = False Then
            Globals.blnDialogOpen = True

            If Not objWINMOR Is Nothing Then
                objWINMOR.TNCCommand("Listen False")
            End If

            rtbEventsDisplay.Clear()

            ' UpdateStatusBar shows one queued message per tick, so clearing the queue first lets
            ' this message appear on the next tick.
            queMainStatus.Clear()
            queMainStatus.Enqueue("Accessing SELSALOR database for sysop records ...")

            '--- Run the dialog to set or change sysop name, password, keycode, etc. ---

            dlgRegistration = New Registration
            dlgRegistration.ShowDialog()
            dlgRegistration = Nothing

            blnDialogOpen = False

            '--- If no registration information on file, exit... ---

            If Not Register() Then
                If blnDebugLog Then queLogs.Enqueue("CClose called from mnuFileRegistration_Click A")

                Me.Close()

                Exit Sub

            End If

            '--- Check for change of station callsign from WINMOR startup ----

            If objWINMOR IsNot Nothing Then
                If Not CallsignMatch() Then
                    blnDialogOpen = True

                    dlgSiteProperties = New Properties

                    dlgSiteProperties.ShowDialog()

                    blnDialogOpen = False

                    If Not CallsignMatch() Then
                        If blnDebugLog Then queLogs.Enqueue("CClose called from mnuFileRegistration_Click B")

                        Me.Close()

                        Exit Sub

                    End If

                End If

                objWINMOR.TNCCommand("Listen True")

            End If

        Else
            MsgBox("Not while connected...", MsgBoxStyle.Exclamation)

        End If

    End Sub

    Private Sub mnuSchedule_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSchedule.Click

        If blnConnected = False Then
            blnDialogOpen = True

            If Not objWINMOR Is Nothing Then
                objWINMOR.TNCCommand("Listen False")
            End If

            objScheduler.Show()

        Else
            MsgBox("Not while connected...", MsgBoxStyle.Exclamation)

        End If

    End Sub

    ''' <summary>
    ''' blnToggle is Static, starts False and is never read from the INI. The first click after each
    ''' start therefore sends "Show True", whatever value was saved before.
    ''' </summary>
    Private Sub mnuShowTNC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuShowTNC.Click
        Static blnToggle As Boolean

        If blnToggle Then
            If Not objWINMOR Is Nothing Then
                objWINMOR.TNCCommand("Show False")
            End If

            objINIFile.WriteString("WINMOR TNC", "Show TNC", "False")


        Else
            If Not objWINMOR Is Nothing Then
                objWINMOR.TNCCommand("Show True")
            End If

            objINIFile.WriteString("WINMOR TNC", "Show TNC", "True")

        End If

        objINIFile.Flush()

        blnToggle = Not blnToggle

    End Sub

    ''' <summary>
    ''' Requests the test only when idle and when a TNC object exists; only the connected case shows
    ''' a message.
    ''' </summary>
    Private Sub mnuSpeedTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSpeedTest.Click

        If Not blnConnected Then
            If objWINMOR IsNot Nothing Then
                queEvents.Enqueue("P +++ DSP speed test in progress" & vbCrLf)
                objWINMOR.TNCCommand("Speedtest")

            End If
        Else
            MsgBox("Not while connected...", MsgBoxStyle.Exclamation)

        End If

    End Sub

    ''' <summary>
    ''' Visible only when Main_Load set blnInVSDevelopment.
    ''' </summary>
    Private Sub mnuTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTest.Click

        Restart()

    End Sub

#End Region

    ''' <summary>
    ''' UI-thread tick that drains queues filled elsewhere: events first, then connection labels,
    ''' then one status message, and it checks blnAutoupdateRestart every tick. The Static minute
    ''' starts at the current minute, so the per-minute work waits for the first change. For
    ''' example, a start at 10:15:40 first runs it at 10:16.
    ''' </summary>
    Private Sub OnOneSecond(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrOneSecond.Tick

        '----- Enable disconnect menu if appropriate -----
        mnuDisconnect.Enabled = blnConnected

        UpdateEventsQueue()

        UpdateConnectionLabels()

        UpdateStatusBar()

        '----- Restart due to autoupdate -----
        If blnAutoupdateRestart Then
            Globals.Restart()

        End If

        '------------------------------------------------------------------------
        'Do things once every minute but not on first pass...
        '------------------------------------------------------------------------

        Static intMinute As Integer = Now.Minute

        If intMinute <> Now.Minute Then
            intMinute = Now.Minute

            '------------------------------------------------------------------------
            'If not connected, update the appropriate channel
            '------------------------------------------------------------------------

            If Not blnConnected Then
                If objScheduler IsNot Nothing Then
                    ' Called on the Scheduler type, not on objScheduler; the Nothing test only
                    ' makes sure OnStartup has created a scheduler already.
                    Scheduler.RefreshThisHoursChannel()
                End If
            End If

        End If

    End Sub

#Region "Startup processing"

    ''' <summary>
    ''' The timer turns itself off first, so this runs once. objSELSALORServers is created in
    ''' TestSELSALORSites before the poll thread starts, which PollThread's five-minute retest
    ''' needs. The one-second timer starts before registration, so the queues are drained while
    ''' dialogs are open. objWINMOR must exist before its callsign and sound devices are checked,
    ''' and Open must succeed before the remaining objects are created and the menu is enabled.
    ''' </summary>
    Private Sub OnStartup(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrStartup.Tick
        tmrStartup.Enabled = False

        '------------------------------------------------------------------------
        'Get the application properties from INI file and database 
        '------------------------------------------------------------------------

        Call ApplicationProperties.GetProperties()

        UpdateEventsQueue()

        ' Blocks the UI thread for up to about 20 seconds while it waits for a CMS.
        TestSELSALORSites()

        objRangeBearing = New RangeBearing

        '----- Start the polling thread -----

        thrPoll = New Thread(AddressOf PollThread)
        thrPoll.Name = "Main Poll"

        thrPoll.Start()

        '----- Start the main 1 second tick processing -----

        tmrOneSecond.Start()

        Me.Cursor = Cursors.Default

        '------------------------------------------------------------------
        'Get Sysop record in order to establish connection information
        '------------------------------------------------------------------

        If Not VerifyKeycode(strBaseCallsign, strKeycode) Then

            ' Register is tried only when the stored keycode fails to verify. Close does not stop
            ' this method, so Exit Sub is needed to keep startup from going on.
            If Not Register() Then
                Me.Close()

                Exit Sub

            End If

        End If

        objRadio = New Radio()

        objWINMOR = New WINMOR()

        '------------------------------------------
        'Get site and TNC radio properties...
        '------------------------------------------

        If Not IsValidCallsign(objWINMOR.MyCallsign) Or objWINMOR.CaptureDevice = "" Or objWINMOR.PlaybackDevice = "" Or Not CallsignMatch() Then

            ' Incomplete or mismatched settings lead to the properties dialog and then a restart,
            ' so these checks run again at the next startup.
            dlgSiteProperties = New Properties

            dlgSiteProperties.ShowDialog()

            Globals.Restart()

            Exit Sub

        End If


        If objWINMOR Is Nothing Then objWINMOR = New WINMOR()

        ' If Open fails, startup stops here: the menu stays disabled and no autoupdate, channels
        ' report or scheduler object is made.
        If Not objWINMOR.Open Then
            Exit Sub

        End If

        '------------------------------------------------------------------------
        'Setup the proper source and target directories for autoupdate if needed
        '------------------------------------------------------------------------

        objAutoupdate = New Autoupdate(strBaseCallsign)

        objChannelsReport = New ChannelsReport

        ' The scheduler is made only once; saved intervals are loaded before the current hour's
        ' channel is refreshed.
        If objScheduler Is Nothing Then

            objScheduler = New Scheduler()

            Scheduler.GetSavedIntervals()

            Scheduler.RefreshThisHoursChannel()

        End If

        '----- Update the title bar with the callsign -----

        Me.Text = "RMS WINMOR - " & objWINMOR.MyCallsign

        Me.Refresh()

        mnuExitRemove.Enabled = True

        '--- Restore the range and bearing display ---

        RestoreRangeBearingDisplay()

        '----- Enable the menu -----

        mnuMain.Enabled = True
        ' Disconnect starts disabled; from here on OnOneSecond sets it from blnConnected on every
        ' tick.
        mnuDisconnect.Enabled = False

        mnuHelp.Enabled = True
        mnuLogs.Enabled = True
        mnuShowTNC.Enabled = True

        UpdateEventsQueue()

    End Sub

#End Region

    ''' <summary>
    ''' Background loop that makes one pass per second until blnClosing is set. While connected, it
    ''' restarts the program and leaves the loop once dttActivity is more than three minutes old, so
    ''' activity last seen at 10:00:00 triggers on the first pass after 10:03:00. It purges old logs
    ''' once a day and retests the servers every fifth minute. Exceptions that reach the outer Try
    ''' are ignored and the loop goes on.
    ''' </summary>
    Private Sub PollThread()
        Dim intTTLDays As Integer


        '--- Set the minute sentinal ----

        Static intMinute As Integer = Now.Minute

        '--- Set day of month sentinal ---

        Static intDay As Integer = 99

        '----- Loop through until application closing ---

        Do
            Try
                If blnClosing Then Exit Do

                If blnConnected Then
                    If dttActivity < Now.AddMinutes(-3) Then
                        dttActivity = Now

                        queLogs.Enqueue("ABLANK")
                        queLogs.Enqueue("A*** Restarting due to 3 minute activity timeout while connected")
                        queLogs.Enqueue("B[Main.PollThread] Restarting due to 3 minute activity timeout while connected")
                        queLogs.Enqueue("ABLANK")

                        If blnDebugLog Then queLogs.Enqueue("CRestart called from Main.PollThread A")

                        Restart()

                        Exit Do

                    End If
                End If

                '-----------------------------------------------------
                'Do things every day, not on startup, for application
                '-----------------------------------------------------

                If intDay <> Now.Day Then
                    ' intDay starts at 99, which no day of the month equals, so this block runs on
                    ' the first pass after startup and again whenever the date changes.
                    intDay = Now.Day

                    If blnClosing Then Exit Do

                    '-------------------------------------------------------------------
                    'Purge older files in the log directory
                    '-------------------------------------------------------------------
                    If blnDebugLog Then queLogs.Enqueue("CLog files purged in Main.PollThread")

                    ' With intLogsTTLWeeks at 2 the limit is 14 days. A file ending in ".log"
                    ' (case-sensitive) last written more than 14 days ago is deleted; .zip and
                    ' other files are kept.
                    intTTLDays = intLogsTTLWeeks * 7

                    If Directory.Exists(strLogDirectory) Then
                        For Each strFilename As String In Directory.GetFiles(strLogDirectory)
                            Try
                                If File.GetLastWriteTime(strFilename) < Now.AddDays(-intTTLDays) And strFilename.EndsWith(".log") Then
                                    File.Delete(strFilename)

                                End If

                            Catch ex As Exception
                                ' When closing, an error on a file ends the thread at once;
                                ' otherwise errors whose message contains "Aborted" go unlogged
                                ' and the scan moves on to the next file.
                                If blnClosing Then Exit Sub

                                If ex.Message.IndexOf("Aborted") = -1 Then
                                    queLogs.Enqueue("B[Main.PollThread A] " & strFilename & vbCrLf & ex.Message & vbCrLf & ex.StackTrace)

                                End If

                            End Try

                        Next

                    End If

                End If

                '----- This is done once every minute ------

                Try
                    If intMinute <> Now.Minute Then
                        intMinute = Now.Minute

                        If blnClosing Then Exit Do


                        '----- Test the CMS sites once every 5 minutes minutes ----------------

                        If intMinute Mod 5 = 0 Then
                            ' Fires on minutes 0, 5, 10 and so on, and only once in each, because
                            ' intMinute changes only when the clock minute does.
                            If Not objSELSALORServers.IsCMSAvailable Then
                                If blnDebugLog Then queLogs.Enqueue("CobjSELSALORServers.TestServers called from Main.PollThread")

                                objSELSALORServers.TestServers()

                            End If

                        End If

                    End If

                Catch ex As Exception
                    If blnClosing Then Exit Do

                    If ex.Message.IndexOf("Aborted") = -1 Then
                        queLogs.Enqueue("B[Main.PollThread C] " & ex.Message & vbCrLf & ex.StackTrace)
                        ' The message box is raised from this background thread. Unlike the
                        ' timeout branch, this path does not leave the loop after Restart.
                        MsgBox(ex.Message & vbCrLf & ex.StackTrace & vbCrLf & vbCrLf & "Check exception log...")

                        If blnDebugLog Then queLogs.Enqueue("CRestart called from Main.PollThread C")

                        Restart()

                    End If

                End Try

                System.Threading.Thread.Sleep(1000)

            Catch ex As Exception
                '--- Do nothing

            End Try

        Loop

    End Sub

#Region "Process support file"

    ''' <summary>
    ''' Unpacks a support archive with the IPWorks Zip component. Entries ending in .exe, .dll, .chm
    ''' or .ico go to the execution directory and every other named entry goes to the data
    ''' directory. The archive is deleted after the last entry is extracted. If any step throws, the
    ''' error is logged and the archive stays in place.
    ''' </summary>
    Public Sub ProcessSupportFile(ByVal strFilename As String)
        Dim intCount As Integer

        Try

            '----- First make sure the file has been uploaded and is complete --
            'It must end with a .zip extension as well

            If Not File.Exists(strFilename) Then
                Exit Sub

            End If

            ' String.EndsWith is case-sensitive and ignores Option Compare Text, so a name ending
            ' in ".ZIP" stops here.
            If Not strFilename.EndsWith(".zip") Then
                Exit Sub

            End If

            '----- Now process the file with ipworksZIP -----

            Dim zip As New nsoftware.IPWorksZip.Zip()

            zip.ArchiveFile = strFilename
            zip.Scan()

            ' The loop counts from 1 but FileDecompressedName takes a zero-based index; with three
            ' entries, indexes 0, 1 and 2 are read.
            For intCount = 1 To zip.FileCount
                Dim strFileToBeExtracted As String = zip.FileDecompressedName(intCount - 1)

                If strFileToBeExtracted <> "" Then

                    ' ToLower makes the extension test case-insensitive, so "HELP.CHM" goes to the
                    ' program folder.
                    If strFileToBeExtracted.ToLower.EndsWith(".exe") Or strFileToBeExtracted.ToLower.EndsWith(".dll") Or _
                           strFileToBeExtracted.ToLower.EndsWith(".chm") Or strFileToBeExtracted.ToLower.EndsWith(".ico") Then

                        zip.ExtractToPath = strExecutionDirectory

                        zip.Extract(strFileToBeExtracted)

                        queEvents.Enqueue("G *** Extracting file " & strFileToBeExtracted & " from support file" & vbCr)
                    Else

                        zip.ExtractToPath = strDataDirectory

                        zip.Extract(strFileToBeExtracted)

                        queEvents.Enqueue("G *** Extracting file " & strFileToBeExtracted & " from support file" & vbCr)
                    End If

                End If

            Next

            File.Delete(strFilename)

            zip.Dispose()

        Catch
            queLogs.Enqueue("B[ProcessSupportFile] " & Err.Description)

        End Try

    End Sub

#End Region

#Region "Station registration"

    'Gets pertient credentials needed to process RMS requests

    Private Function Register() As Boolean

        '----- Run the dialog to set or change sysop name, password, keycode, etc. ---

        If strBaseCallsign = "" Or strPassword = "" Or strKeycode = "" Then
            ' Register shows the dialog only when callsign, password or keycode is empty, then
            ' reads the same values again; any still empty gives False. A keycode that fails to
            ' verify gets one more dialog and one more VerifyKeycode before False. True means all
            ' three are set and the keycode verified, and blnKeycodeVerified holds the last
            ' result.
            dlgRegistration = New Registration()
            dlgRegistration.ShowDialog()
            dlgRegistration = Nothing

        End If

        '----- If no registration information on file, exit... ---

        If strBaseCallsign = "" Or strPassword = "" Or strKeycode = "" Then
            MsgBox("You must complete the registration to run this program...", MsgBoxStyle.Information)
            Return False
        End If

        '---- If keycode password invalid then change it... ----

        blnKeycodeVerified = VerifyKeycode(strBaseCallsign, strKeycode)

        If Not blnKeycodeVerified Then
            MsgBox("A valid keycode for " & strBaseCallsign & " is required to continue...", MsgBoxStyle.Information)
            dlgRegistration = New Registration()
            dlgRegistration.ShowDialog()
            dlgRegistration = Nothing
            blnKeycodeVerified = VerifyKeycode(strBaseCallsign, strKeycode)

            If Not blnKeycodeVerified Then
                MsgBox("Contact the SELSALOR Network Administrator for a valid keycode...", MsgBoxStyle.Information)

                Return False

            End If

        End If

        Return True

    End Function

#End Region

#Region "Range bearing processing"

    ''' <summary>
    ''' Adds one list item per line of the file written by SaveRangeBearingDisplay, stopping at the
    ''' first empty line or end of text. Every saved item ends in vbCrLf, so the final line break
    ''' ends with Nothing rather than an empty line.
    ''' </summary>
    Private Sub RestoreRangeBearingDisplay()
        Dim txtReader As StringReader
        Dim strText As String
        Dim strLine As String

        If My.Computer.FileSystem.FileExists(strDataDirectory & "Range Bearing Image.txt") Then
            strText = My.Computer.FileSystem.ReadAllText(strDataDirectory & "Range Bearing Image.txt")
            txtReader = New StringReader(strText)

            Do
                strLine = txtReader.ReadLine

                If strLine Is Nothing Then
                    Exit Do

                ElseIf strLine = "" Then
                    Exit Do

                End If

                lstRangeBearing.Items.Add(strLine)

            Loop

        End If

    End Sub

    ''' <summary>
    ''' Rewrites the whole file from the list, since append is False; write errors are ignored, so
    ''' the on-screen list works without the file.
    ''' </summary>
    Private Sub SaveRangeBearingDisplay()
        Dim sbText As New System.Text.StringBuilder
        Dim strLine As String

        For Each strLine In lstRangeBearing.Items
            sbText.Append(strLine & vbCrLf)

        Next

        Try
            My.Computer.FileSystem.WriteAllText(strDataDirectory & "Range Bearing Image.txt", sbText.ToString, False)

        Catch

        End Try

        System.Threading.Thread.Sleep(100)

    End Sub

    ''' <summary>
    ''' An invalid grid square, or "noGS" in any case under Option Compare Text, only reports the
    ''' callsign with empty parentheses. A valid square is stored, range and bearing from
    ''' strSiteGridSquare are computed, and the result goes to the end of the list. The first older
    ''' line containing the remote callsign is removed, then the oldest lines are dropped until 11
    ''' remain, so the list holds at most 12. For example, 14 unrelated lines lose 3, then the Add
    ''' makes 12.
    ''' </summary>
    Private Sub ShowRangeBearing(ByVal strGridSquare As String)
        Dim intX As Integer
        Dim strRangeBearing As String

        If strGridSquare = "noGS" Or Not IsValidGridSquare(strGridSquare) Then
            OnCallsignHeard("MONCALL " & objWINMOR.RemoteCallsign & " ()")

            Exit Sub

        End If

        OnCallsignHeard("MONCALL " & objWINMOR.RemoteCallsign & " (" & strGridSquare & ")")

        '---- Save the new grid square to the array and file ----

        AddGridSquare(objWINMOR.RemoteCallsign.ToUpper, strGridSquare)

        '--- Calculate the range and bearing between grid squares ---

        strRangeBearing = objRangeBearing.ComputeRangeAndBearing(strSiteGridSquare, strGridSquare)

        For intX = 0 To lstRangeBearing.Items.Count - 1
            ' IndexOf is a case-sensitive substring test on the whole line, and the loop stops
            ' after the first match.
            If CStr(lstRangeBearing.Items(intX)).IndexOf(objWINMOR.RemoteCallsign) <> -1 Then
                lstRangeBearing.Items.RemoveAt(intX)
                Exit For

            End If

        Next intX

        Do
            If lstRangeBearing.Items.Count <= 11 Then
                Exit Do

            End If

            lstRangeBearing.Items.RemoveAt(0)

        Loop

        lstRangeBearing.Items.Add(strRangeBearing)

        ' Save the range and bearing display

        SaveRangeBearingDisplay()

    End Sub

#End Region

    ''' <summary>
    ''' Creates the server checker once. It then waits up to 200 passes of 100 ms, about 20 seconds,
    ''' for IsCMSAvailable, and stops early when it turns True. GetNextCMSSite is called whether or
    ''' not a site was found. The result is posted as "D" entries and shown at once through
    ''' UpdateConnectionLabels and UpdateEventsQueue.
    ''' </summary>
    Private Sub TestSELSALORSites()
        Dim intLoops As Integer

        '----- Create an object for checking CMS site availibility so the freq can be changed in Inet property -----

        If objSELSALORServers Is Nothing Then
            If blnDebugLog Then queLogs.Enqueue("CNew SELSALORServers class instantiated from Main.TestSELSALORSites")

            objSELSALORServers = New SELSALORServers

        End If

        '------ Sleep to allow find CMS routine to find a server...

        Do
            intLoops = intLoops + 1
            If intLoops > 200 Then
                Exit Do
            End If

            If objSELSALORServers.IsCMSAvailable Then Exit Do

            Threading.Thread.Sleep(100)

        Loop

        objSELSALORServers.GetNextCMSSite()

        '----- Display the CMS status in the connection info box -----
        If objSELSALORServers.IsCMSAvailable Then
            queMainDisplay.Enqueue("D " & objSELSALORServers.GetCurrentCMSSite)

        Else
            queEvents.Enqueue("G *** No CMS connection found" & vbCr)

            queMainDisplay.Enqueue("D No")

        End If

        ' This second "D" entry is queued after the first, so when the relay is in use it sets the
        ' label last.
        If objSELSALORServers.IsUsingRMSRelay Then
            queEvents.Enqueue("P *** Using RMS Relay (" & SELSALORServers.RMSRelayAddress & ")" & vbCr)
            queMainDisplay.Enqueue("D " & objSELSALORServers.GetCurrentCMSSite)

        End If

        UpdateConnectionLabels()

        UpdateEventsQueue()

    End Sub

#Region "Update events, status and connection information display"

    ''' <summary>
    ''' Drains queMainDisplay on the UI thread. Each entry is a target code, a space and the value,
    ''' so "B 7.103" sets lblFrequency to "7.103". C entries also run ShowRangeBearing, K clears the
    ''' grid square and the mode label, and any other code is dropped.
    ''' </summary>
    Private Sub UpdateConnectionLabels()
        Dim strEvent As String

        '----- Get the next event in the queue -----
        Do
            If queMainDisplay.Count = 0 Then Exit Do

            strEvent = queMainDisplay.Dequeue.ToString

            Select Case strEvent.Chars(0)
                Case "A"
                    lblCallsign.Text = strEvent.Substring(2)

                Case "B"
                    lblFrequency.Text = strEvent.Substring(2)

                Case "C"
                    strUserGridSquare = strEvent.Substring(2)
                    ShowRangeBearing(strUserGridSquare)

                Case "D"
                    ' "-----" or "No" means no CMS. Otherwise the label depends on whether RMS
                    ' Relay is configured and whether it or a CMS is in use.
                    If strEvent.Substring(2) = "-----" Or strEvent.Substring(2) = "No" Then
                        lblCMSSiteUsed.Text = "No CMS"
                    ElseIf Not SELSALORServers.UseRMSRelay Then
                        lblCMSSiteUsed.Text = "CMS " & strEvent.Substring(2)
                    ElseIf objSELSALORServers.IsUsingRMSRelay Then
                        lblCMSSiteUsed.Text = "RMS Relay " & SELSALORServers.RMSRelayAddress
                    ElseIf objSELSALORServers.IsCMSAvailable Then
                        lblCMSSiteUsed.Text = "CMS " & strEvent.Substring(2)
                    Else
                        ' Reached when RMS Relay is configured but neither the relay nor a CMS is
                        ' in use. The red "R" event it queues is also written to the log by
                        ' UpdateEventsQueue.
                        lblCMSSiteUsed.Text = "Check RMS Relay"
                        queEvents.Enqueue("R *** Check RMS Relay" & vbCr)

                    End If

                Case "E"
                    lblReceivedBytes.Text = strEvent.Substring(2)

                Case "F"
                    lblTransmittedBytes.Text = strEvent.Substring(2)

                Case "G"
                    lblMode.Text = strEvent.Substring(2)

                Case "H"
                    lblBusy.Text = strEvent.Substring(2)

                Case "J"
                    lblWPM.Text = strEvent.Substring(2)

                Case "K"
                    strUserGridSquare = ""
                    lblMode.Text = "-----"

            End Select

        Loop
    End Sub

    ''' <summary>
    ''' Moves queued events into the rich text box, choosing a colour from the code: A blue, B
    ''' black, G green, P purple, R red, anything else black. A, B and unknown codes are also logged
    ''' as A entries, and R is logged as a B entry even when its text is empty. G and P are only
    ''' displayed. Removing two characters turns "G hello" into "hello", and a code with no text
    ''' shows nothing.
    ''' </summary>
    Private Sub UpdateEventsQueue()
        Dim blnAddToLog As Boolean

        Do
            If queEvents.Count = 0 Then Exit Do

            blnAddToLog = False

            Dim newColor As Color

            '----- Get the next event in the queue -----

            Dim strEvent As String = queEvents.Dequeue.ToString

            '----- Select a color based on type code in first byte -----

            Select Case strEvent.Chars(0)

                Case "A"
                    newColor = Color.Blue
                    blnAddToLog = True

                Case "B"
                    newColor = Color.Black
                    blnAddToLog = True

                Case "C"
                    rtbEventsDisplay.Clear()
                    ' Continue Do skips prefix removal and display, so any text after the C code
                    ' is ignored.
                    Continue Do

                Case "G"
                    newColor = Color.Green

                Case "P"
                    newColor = Color.Purple

                Case "R"
                    newColor = Color.Red
                    queLogs.Enqueue("B[Main.UpdateEventsQueue] " & strEvent.Substring(2).Trim)

                Case Else
                    newColor = Color.Black
                    blnAddToLog = True

            End Select

            '----- Remove the type code from the beginning of the string -----

            strEvent = strEvent.Substring(2)

            '----- Display the event in the window -----

            If strEvent = "" Then
                Continue Do

            End If

            '----- Check for log code and save the event to the log -----

            If blnAddToLog Then
                queLogs.Enqueue("A" & strEvent)

            End If

            Try
                ' SelectionColor is set with the caret at the end of the text, so AppendText uses
                ' that colour. A failure here is caught inside the loop, so the rest of the queue
                ' is still shown.
                rtbEventsDisplay.SelectionColor = newColor
                rtbEventsDisplay.SelectionStart = rtbEventsDisplay.Text.Length
                rtbEventsDisplay.AppendText(strEvent)

                rtbEventsDisplay.SelectionLength = strEvent.Length

                rtbEventsDisplay.Select()

                rtbEventsDisplay.SelectionLength = 0

                rtbEventsDisplay.Refresh()

            Catch
                '----- Ignore bumps in the road... ----
            End Try

        Loop

    End Sub

    ''' <summary>
    ''' Shows at most one queued message per one-second tick, so a backlog of three takes three
    ''' ticks to reach the last one. A message equal to the current text is used up without changing
    ''' the label.
    ''' </summary>
    Private Sub UpdateStatusBar()

        '----- Display the next message in the queue in the status bar

        If queMainStatus.Count = 0 Then Exit Sub

        Dim strNewStatusMessage As String = queMainStatus.Dequeue

        If strNewStatusMessage = lblStatus.Text Then Exit Sub

        lblStatus.Text = strNewStatusMessage

    End Sub


#End Region

End Class
