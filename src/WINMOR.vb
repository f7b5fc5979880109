Option Compare Text

''' <summary>
''' Starts and stops the WINMOR TNC process and drives it through a line-mode command port at
''' TCPPort and a data port at TCPPort + 1. It passes session data between the data port and a
''' TelnetLink.
''' </summary>
Public Class WINMOR

    Private dttSessionStart As DateTime         'Time link was last made, used to timeout max length sessions
    Private dttSessionEnd As DateTime           'Time of last disconnect
    Private WithEvents objIPPortData As nsoftware.IPWorks.Ipport
    Private WithEvents objIPPortCommands As nsoftware.IPWorks.Ipport
    Private objTelnetLink As TelnetLink
    Private WithEvents tmrOneSecond As System.Timers.Timer
    Private WithEvents tmrDisconnectDelay As System.Timers.Timer    '10 second delay following disconnect request, allows data link to clear before disconnect
    Public Busy As Boolean
    Public CaptureDevice As String
    Public MorseCodeID As Boolean
    Public MyCallsign As String = ""
    Public PlaybackDevice As String
    Public RemoteCallsign As String
    Public ShowTNC As Boolean
    Public PTTLine As String                    'Name of the PTT control line
    Public PTTPort As String                    'Name of the PTT serial port
    Public PTTPortBaud As Integer               'Baud rate of the serial PTT port
    Private blnClosingWINMOR As Boolean         'Flag used to prevent double threading into close logic on shutdown
    Private blnCmd As Boolean = True            'Flag set when command response received
    Private blnDisable As Boolean = False       'Flag set when closing the session, cleared after new start
    Private blnIsRegistered As Boolean          'Flag set when TNC initialization should include IsRegistered
    Private blnInitialResponse As Boolean       'Flag set when initial response to IsRegistered is detected - first after TNC is restarted
    Private blnListening As Boolean             'Flag set when the WINMOR TNC is listening for new sessions
    Private blnNeedRestart As Boolean           'Flag used to signal needed restart from the OnOneSecond of logic that launches from another thread
    Private blnOnLine As Boolean                'Flag set after winmor is setup, used to signal need for re-initialization when setup is changed
    Private blnRequestState As Boolean          'Flag set after winmor is listen to request state information
    Public Bandwidth As Integer                 'WINMOR link bandwidth
    Public DriveLevel As Integer                'Radio transmit drive level
    Public FaultDescription As String           'Used to track any TNC faults
    Public IcomAddress As String
    Public TCPPort As Integer                   'TCP Port that WINMOR is listening on - set in INI
    Public TNCAddress As String                 'IP Address of the WINMOR TNC

        Public Sub Close()

            'Closes the command port
            'Attempts to close the WINMOR TNC EXE if it is open.
            'Saves its Process Id to the INI if the close attempt is unsuccessful.

            Dim blnRunning As Boolean
            Dim intSafety As Integer
            Dim objAProcess As Process
            Dim objProcess As Process
            Dim objProcesses() As Process

            ' The TelnetLink is closed before the TNC, so no session data is passed after the TNC
            ' is told to close.
            If Not objTelnetLink Is Nothing Then
                objTelnetLink.Close()
            End If

            If blnDebugLog Then queLogs.Enqueue("CWINMOR TNC Closing")

            ' The TNC is asked to close itself and given 2 seconds before any kill.
            TNCCommand("Close")

            System.Threading.Thread.Sleep(2000)

            ' Set only after the Close command has been sent, because TNCCommand still needs the
            ' port to be live.
            blnClosingWINMOR = True
            blnOnLine = False

            'First see if the process id was valid and 'WINMOR TNC.exe' is running

            objProcesses = Process.GetProcesses()

            ' The saved id is checked against the running processes before GetProcessById is
            ' called on it.
            For Each objProcess In objProcesses
                If objProcess.Id = intTNCProcessId Then
                    blnRunning = True
                    Exit For
                End If
            Next

            If blnRunning Then

                'Kill it! Kill it now!

                Try
                    objAProcess = Process.GetProcessById(intTNCProcessId)
                    objAProcess.Kill()
                    Do
                        System.Threading.Thread.Sleep(100)  'Gives the close time to complete
                        If objAProcess.HasExited Then
                            'confirmation it was killed - reset the process id variable
                            intTNCProcessId = -1
                            objINIFile.WriteInteger("WINMOR TNC", "Process Id", -1)
                            objINIFile.Flush()
                            If blnDebugLog Then queLogs.Enqueue("CWINMOR TNC Closed")
                            Exit Do
                        End If
                        ' The limit of 100000 passes at 100 ms each allows roughly 10000 seconds
                        ' of waiting.
                        intSafety += 1      'Safety limit on waiting for the close to complete
                        If intSafety > 100000 Then Exit Do
                    Loop
                Catch
                    'There was a problem in the kill process - serious - should never see this
                End Try
            Else
                'The process wasn't running - probably closed by the user.  Reset the process id to avoid killing the wrong process
                ' later if the Windows Id gets recycled.

                objINIFile.WriteInteger("WINMOR TNC", "Process Id", -1)
                ' Clearing the stored id means a later Open or Close will not act on a recycled
                ' Windows process id.
                objINIFile.Flush()
            End If

            If blnDebugLog Then queLogs.Enqueue("CClosing objIPPortCommands in WINMOR.Close")

            If Not objIPPortData Is Nothing Then
                ' Disposing the port removes its event handlers before the reference is cleared.
                objIPPortData.Dispose()            'Shut it down and remove the events...
                objIPPortData = Nothing
            End If

            If Not objIPPortCommands Is Nothing Then
                objIPPortCommands.Dispose()            'Shut it down and remove the events...
                objIPPortCommands = Nothing
            End If

        End Sub

    Public Sub DisconnectFromTNC()

        'Disconnects the RMS_WINMOR application while leaving the WINMOR TNC open
        'for other applications to share the TNC.

        blnDisable = True                       'So we can hang up without any "grace" delay...
        blnCmd = True                           'Fail command so retry logic doesn't kick in...

        If Not objIPPortData Is Nothing Then
            objIPPortData.Disconnect()
            objIPPortData = Nothing
        End If

        If Not objIPPortCommands Is Nothing Then
            objIPPortCommands.Disconnect()
            objIPPortCommands = Nothing
        End If

    End Sub

        Public Sub DelayedDisconnectRequest()

            'We attempt to give all traffic time to clear the link before sending the disconnect command...

            tmrDisconnectDelay.Start()

        End Sub

        Public Sub DisconnectRequest()

            'Allows a graceful link disconnect

            TNCCommand("Disconnect")

        End Sub

        Private Sub GetProperties()

            CaptureDevice = objINIFile.GetString("WINMOR TNC", "Capture Device", "")         'audio capture device
            PlaybackDevice = objINIFile.GetString("WINMOR TNC", "Playback Device", "")       'audio playback device

            MorseCodeID = objINIFile.GetBoolean("WINMOR TNC", "Morse Code ID", True)        'CW ID enable
            ' The default callsign is the base callsign with "-5" appended.
            MyCallsign = objINIFile.GetString("WINMOR TNC", "My Callsign", strBaseCallsign & "-5")
            ShowTNC = objINIFile.GetBoolean("WINMOR TNC", "Show TNC", False)                'Show the virtual console
            ' Defaults to 8500, which puts the data port at 8501.
            TCPPort = objINIFile.GetInteger("WINMOR TNC", "TCP Port", 8500)                 'Command port of the WINMOR TNC, the data port is the next port
            TNCAddress = objINIFile.GetString("WINMOR TNC", "TNC Address", "127.0.0.1")     'Address of the WINMOR TNC

        End Sub

        Public Sub LinkAbort()

            ' Sent when a session times out. Unlike Disconnect, this command waits for a CMD reply
            ' in TNCCommand.
            TNCCommand("DIRTYDISCONNECT")      'Force abort of any protocol state in the TNC
            System.Threading.Thread.Sleep(100)

        End Sub

    Public Sub New()

        'Read in any options for the WINMOR TNC

        GetProperties()

    End Sub

    Private Sub NewTNCState(ByVal strNewState As String)

        'Displays the current TNC state.

        Dim strState As String

        Select Case strNewState
            Case "ConnectPending"
                ' OnPending is called only for the ConnectPending state.
                Call OnPending()
                strState = "Connection pending - Connection frame not yet accepted"
            Case "Offline"
                strState = "Off line - Not listening for new connections..."
            Case "Disconnected"
                strState = "Disconnected - Listening for connection requests"
            Case "Connecting"
                strState = "Connecting - Sending repeated connect requests"
            Case "ISS"
                strState = "Connected - In sending state"
            Case "ISSModeShift"
                strState = "Connected - Shifting to receive state"
            Case "IRS"
                strState = "Connected - In receiving state"
            Case "IRSModeShift"
                strState = "Connected - Shifting to transmit state"
            Case "IRStoISS"
                strState = "Connected - In state transition"
            Case "Disconnecting"
                strState = "Disconnecting from the remote station"
            Case Else
                strState = "-----"
        End Select

        ' While the TNC is not listening, the quiet period text replaces the state text.
        If blnListening Then
            queMainStatus.Enqueue(strState)
        Else
            queMainStatus.Enqueue("Quiet period - Not listening for new connections...")
        End If

    End Sub

        Private Sub OnCommandResponse(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportDataInEventArgs) Handles objIPPortCommands.OnDataIn

            'Builds the command response into an array separated by " " from the original command...
            'Picks up commands sent from the TNC, second word in the array

            Dim intPtr As Integer
            Dim strCommand() As String
            Dim strResponse As String

            strResponse = e.Text.Trim

            ' Blank lines are ignored, so strCommand(0) always holds text.
            If strResponse = "" Then Exit Sub                               'Ignore blank strings

            ' The response is uppercased before it is split. Select Case uses Option Compare Text,
            ' so state names such as "ConnectPending" in NewTNCState and ShowTNC still match the
            ' uppercased words.
            strCommand = strResponse.ToUpper.Split(" "c)     'Format into command/response array

            ' PTT responses are the only ones left out of the debug log.
            If blnDebugLog And Not strCommand(0) = "PTT" Then queLogs.Enqueue("D" & strResponse.ToUpper)

            ' Only multi-word responses reach this branch, so strCommand(1) always exists inside
            ' it. Single-word responses such as CMD and DISCONNECTED are handled in the Else
            ' branch.
            If strCommand.Length > 1 Then

                Select Case strCommand(0)
                    Case "PTT"
                        objScheduler.PTT(strCommand(1))
                    Case "NEWSTATE"
                        NewTNCState(strCommand(1))
                        'Mark the end of the session
                        If strCommand(1).ToUpper.IndexOf("DISCONNECTING") <> -1 Or strCommand(1).ToUpper.IndexOf("SENDID") <> -1 Then
                            dttSessionEnd = Now
                        End If
                    Case "CONNECTED"
                        OnTNCConnected(strCommand(1))
                    Case "LISTEN"
                        ' Converts "TRUE" or "FALSE" to Boolean. Any other text throws an
                        ' InvalidCastException here.
                        blnListening = CType(strCommand(1), Boolean)
                        If blnListening Then blnRequestState = True
                    Case "BUSY"
                        If strCommand(1) = "TRUE" Then
                            queMainDisplay.Enqueue("H Busy")
                        Else
                            queMainDisplay.Enqueue("H Free")
                        End If
                    Case "BW"
                        ' Throws if the bandwidth field is not numeric.
                        Bandwidth = CType(strCommand(1), Integer)
                    Case "FAULT"
                        ' Uses the original response rather than the uppercased split, so the
                        ' fault text keeps its case. For example, "FAULT Sound card error" gives
                        ' "Sound card error".
                        intPtr = strResponse.IndexOf(" "c)                           'Locate first " " - text includes "FAULT"
                        FaultDescription = strResponse.Substring(intPtr + 1)         'Text starts after the first blank
                        queEvents.Enqueue("R *** " & strResponse & vbCrLf)
                    Case "MONCALL"
                        OnCallsignHeard(strResponse)
                    Case "BUFFERS"
                        OnNewBufferStatus(strResponse)                              'Data we use - send it on...
                    Case "ISREGISTERED"
                        blnIsRegistered = CType(strCommand(1), Boolean)             'Update response flag
                        blnInitialResponse = True                                   'Flag first time after TNC is opened
                    Case "SPEEDTEST"
                        OnSpeedTest(strCommand(1))
                    Case "STATE"
                        ShowState(strCommand(1))
                    Case "VERSION"
                        strTNCVersion = strCommand(1)
                        queEvents.Enqueue("G *** TNC Version " & strTNCVersion & vbCrLf)

                End Select

            Else

                Select Case strCommand(0)
                    Case "CMD"
                        ' A bare CMD ends the wait in TNCCommand and in OpenCommandPort.
                        blnCmd = True
                    Case "DISCONNECTED"
                        ' Only acts while a link is up, so a repeated DISCONNECTED does not log a
                        ' second statistics line.
                        If blnConnected Then OnTNCDisconnected()
                End Select

            End If

        End Sub

        Private Sub OnCommandPortConnected(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportConnectedEventArgs) Handles objIPPortCommands.OnConnected

            'nothing to do...

        End Sub
        Private Sub OnCommandPortDisconnected(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportDisconnectedEventArgs) Handles objIPPortCommands.OnDisconnected

            'nothing to do...

        End Sub

        Private Sub OnDataIn(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportDataInEventArgs) Handles objIPPortData.OnDataIn

            ' Incoming data is discarded while no TelnetLink exists.
            If Not objTelnetLink Is Nothing Then
                objTelnetLink.DataFromTNC(e.TextB)
            End If

        End Sub

        Private Sub OnDataPortConnected(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportConnectedEventArgs) Handles objIPPortData.OnConnected

            'nothing to do...

        End Sub

        Private Sub OnDataPortDisconnected(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportDisconnectedEventArgs) Handles objIPPortData.OnDisconnected

            'nothing to do...

        End Sub

    'Monitors link buffers and throughput
        Private Sub OnNewBufferStatus(ByVal strResponse As String)

            dttActivity = Now       'Use to monitor for link idle timeout

            Dim strSplit() As String

            strSplit = strResponse.Split(New Char() {" "c})

            ' A BUFFERS line needs six fields: BUFFERS, in queued, in confirmed, out queued, out
            ' confirmed and BPM. For example, "BUFFERS 0 1200 50 800 600" shows "In 0/1200" and
            ' "Out 50/800", and gives 2000 session bytes. CInt throws on a non-numeric field.
            If strSplit.Length > 5 Then                                                             'Some response
                intDataInQueued = CInt(strSplit(1))
                intDataInConfirmed = CInt(strSplit(2))
                intDataOutQueued = CInt(strSplit(3))
                intDataOutConfirmed = CInt(strSplit(4))
                intTotalSessionBytes = intDataInConfirmed + intDataOutConfirmed
                queMainDisplay.Enqueue("E In " & intDataInQueued.ToString & "/" & intDataInConfirmed.ToString)
                queMainDisplay.Enqueue("F Out " & intDataOutQueued.ToString & "/" & intDataOutConfirmed.ToString)
                intBPM = CInt(strSplit(5))
                ' The peak is reset to 0 in OnTNCConnected, so it covers only the current session.
                If intBPM > intPeakBPM Then intPeakBPM = intBPM
                queMainDisplay.Enqueue("J BPM " & intPeakBPM.ToString & "/" & intBPM.ToString)
            End If

        End Sub

        Private Sub OnOneSecond() Handles tmrOneSecond.Elapsed

            'Used to provide a methodical way to restart RMS_WINMOR at the top of the minute...
            Static intLastMinute As Integer = Now.Minute

            ' blnNeedRestart is a request flag. The restart runs here on the timer thread, and
            ' this timer is stopped first.
            If blnNeedRestart Then
                blnNeedRestart = False                  'This should cause the WINMOR to remove all handlers and then exit...
                tmrOneSecond.Stop()                     'Turn off our timer...
                If blnDebugLog Then queLogs.Enqueue("CRestart TNC called from OnOneSecond")
                Restart()                               'Schedules restart in next run.
                Exit Sub
            End If

            ' intLastMinute starts at the minute of the first tick, so this block first runs when
            ' the minute next changes.
            If intLastMinute <> Now.Minute Then         'Cycles every minute
                intLastMinute = Now.Minute              'Reset for the next cycle
                ' A CODEC command is sent once a minute unless a dialog is open.
                If Not blnDialogOpen Then TNCCommand("CODEC") 'Used to detect when the TNC comes online
                If blnConnected Then
                    ' The session is aborted once it has run more than intSecondsRemainingToday
                    ' plus 600 seconds. For example, with 1200 seconds remaining it is cut after
                    ' 1800 seconds, or 30 minutes. The check runs only when the minute changes, so
                    ' the abort can come up to about a minute late.
                    If Now.Subtract(dttSessionStart).TotalSeconds > (intSecondsRemainingToday + 600) Then
                        queEvents.Enqueue("R *** Session Timeout for " & RemoteCallsign & "@ " & Timestamp() & vbCrLf)
                        LinkAbort()
                    End If
                End If
            End If

            ' State is requested once after each LISTEN True response.
            If blnRequestState Then
                blnRequestState = False                 'Don't re-request unless we've received the listen event (ie. Just restarted)
                TNCCommand("State")                     'Get the TNC's current state
            End If

        End Sub

        Private Sub OnPending()

            'Called whenever the TNC is in the pending state - usually due to lack of response on an outbound connection

        End Sub

        Private Sub OnSpeedTest(ByVal strResult As String)

            queEvents.Enqueue("P +++ DSP speed test results: " & strResult & vbCrLf)

        End Sub

        Private Sub OnTNCConnected(ByVal strRemoteCallsign As String)

            'This event is thrown when a new link is established.

            If blnDisable Then Exit Sub             'Should only occur if we are shutting down

            blnConnected = True

            ' Autoupdate is blocked for the length of a session and allowed again in
            ' OnTNCDisconnected.
            If Not objAutoupdate Is Nothing Then objAutoupdate.blnAutoupdateOk = False
            dttActivity = Now                       'Use to monitor for link idle timeout
            intPeakBPM = 0                          'Track peak BPM thruput
            intTotalSessionBytes = 0               'Running total of bytes during session
            dttSessionStart = Now                   'Used to timeout max length sessions
            dttSessionEnd = dttSessionStart         'Differs after session end

            queLogs.Enqueue("ABLANK")

            ' Any data port from an earlier session is dropped before a new one is created, so
            ' only one data link feeds objTelnetLink.
            If Not objIPPortData Is Nothing Then
                objIPPortData.Disconnect()
                objIPPortData.Dispose()
            End If

            OnCallsignHeard("MONCALL " & strRemoteCallsign & " ()")         'Fake moncall for callsign heard

            If blnDebugLog Then queLogs.Enqueue("CConnecting objIPPortData to port " & (TCPPort + 1).ToString & " in WINMOR.OnTNCConnected")

            If blnDebugLog Then queLogs.Enqueue("CNew remote callsign: " & strRemoteCallsign.ToUpper)

            objIPPortData = New nsoftware.IPWorks.Ipport

            Try
                With objIPPortData
                    .Linger = True                          'Ensures we send all buffered data before closing the link
                    .KeepAlive = True                       'Should prevent unexepected loss of TCP link
                    .AcceptData = True                      'Ready to receive data
                    ' The data port is always on localhost at the command port plus one. For
                    ' example, 8500 gives 8501. TNCAddress is not used here.
                    .Connect("127.0.0.1", TCPPort + 1)                'Open up a link to the WINMOR TNC data port
                End With
            Catch
                queLogs.Enqueue("B[WINMOR.Open] Unable to open TCP/IP port - 127.0.0.1:" & (TCPPort + 1).ToString & " - restarting")
                queLogs.Enqueue("B[WINMOR.Open] " & Err.Description)
                If blnDebugLog Then queLogs.Enqueue("CRestart TNC called from WINMOR.OnTNCConnected")
                Restart()
                Exit Sub
            End Try

            blnCmd = True                        'Clear any outstanding command...

            queEvents.Enqueue("Clear")          'This event is linked to the GUI and clears the event log when an new session starts so we see session only

            RemoteCallsign = strRemoteCallsign

            queMainDisplay.Enqueue("A " & RemoteCallsign)
            queMainDisplay.Enqueue("E In 0/0")
            queMainDisplay.Enqueue("F Out 0/0")
            queMainDisplay.Enqueue("J ---")
            queEvents.Enqueue("G *** Connected to " & RemoteCallsign & vbCrLf)              'Show link information

            'See if Telnet server available.  If not, display message and disconnect...

            If Not objSELSALORServers.IsCMSAvailable Then
                Dim strMessage As String
                strMessage = MyCallsign & " cannot accept connections at this time - Disconnecting"
                queEvents.Enqueue("A " & strMessage & vbCrLf)
                TNCData(strMessage & Chr(13))
                DisconnectRequest()
                Exit Sub
            End If

            ' An existing TelnetLink is kept rather than replaced.
            If objTelnetLink Is Nothing Then
                If blnDebugLog Then queLogs.Enqueue("CNew TelnetLink class instantiated from WINMOR.OnTNCConnected")
                objTelnetLink = New TelnetLink(RemoteCallsign)         'Open our login link
            End If

        End Sub

        Private Sub OnTNCDisconnected()

            Dim dblConnectMinutes As Double         'Length of the session in minutes
            Dim strStatsLine As String              'Used to build summary line for events and log

            blnConnected = False
            ' dttSessionEnd equals dttSessionStart until a DISCONNECTING or SENDID state is seen.
            ' Until then the current time is used as the end.
            If dttSessionEnd <> dttSessionStart Then
                dblConnectMinutes = dttSessionEnd.Subtract(dttSessionStart).TotalMinutes            'Calculate link length
            Else
                dblConnectMinutes = Now.Subtract(dttSessionStart).TotalMinutes
            End If

            ' The average is total bytes divided by minutes. For example, 6000 bytes over 12.5
            ' minutes gives 480 Bytes/min. The reported peak is the larger of the peak BPM and
            ' that average.
            strStatsLine = "***  Session:" & Format(dblConnectMinutes, "##0.0") & " min; Avg Thruput: " & CInt(intTotalSessionBytes / dblConnectMinutes).ToString & " Bytes/min;  1 Min Peak Thruput: " & CInt(Math.Max(intPeakBPM, intTotalSessionBytes / dblConnectMinutes)).ToString & " Bytes/min"

            queEvents.Enqueue("G " & strStatsLine & vbCrLf)                                                    'Update events window
            queLogs.Enqueue("A" & strStatsLine)                                                               'Send to log

            If Not objAutoupdate Is Nothing Then objAutoupdate.blnAutoupdateOk = True

            If Not objTelnetLink Is Nothing Then
                If blnDebugLog Then queLogs.Enqueue("CobjTelnet.Close called in WINMOR.OnTNCDisconnected")
                objTelnetLink.Close()
                objTelnetLink = Nothing
            End If

            If Not objIPPortData Is Nothing Then
                If blnDebugLog Then queLogs.Enqueue("CDisconnecting objIPPortData in WINMOR.OnTNCDisconnected")
                objIPPortData.Disconnect()
                objIPPortData.Dispose()
                objIPPortData = Nothing
            End If

        End Sub

        Public Function Open() As Boolean

            blnClosingWINMOR = False                        'Set it on Startup
            tmrOneSecond = New System.Timers.Timer
            tmrOneSecond.Interval = 1000
            tmrOneSecond.AutoReset = True
            tmrOneSecond.Start()

            'Create the delay timer - delay to prevent immediately dropping the phone connection...

            tmrDisconnectDelay = New System.Timers.Timer
            tmrDisconnectDelay.Interval = 10000       'Ten second delay
            tmrDisconnectDelay.Enabled = False

            'Check to make sure the WINMOR TNC is present...

            If Not My.Computer.FileSystem.FileExists(strExecutionDirectory & "WINMOR TNC.exe") Then
                MsgBox("The WINMOR TNC.exe is not found in the program directory...", MsgBoxStyle.Information)
                Close()
                Return False
            End If

            intTNCProcessId = objINIFile.GetInteger("WINMOR TNC", "Process Id", -1)

            ' A TNC process id saved by an earlier run is killed before a new TNC is started, so
            ' two TNCs do not compete for the same ports; only while the id still names a process
            ' of the TNC's saved name, as another program may have the id now.
            If intTNCProcessId <> -1 Then
                Try
                    Dim objProcess As Process
                    objProcess = Process.GetProcessById(intTNCProcessId)          'Attempt to launch a connection to this process
                    If Not IsNothing(objProcess) AndAlso objProcess.ProcessName = objINIFile.GetString("WINMOR TNC", "Process Name", "") Then
                        objProcess.Kill()                                                   'Stop it if it is running....
                        System.Threading.Thread.Sleep(1000)                                 'Give it a little time to stop
                    End If
                Catch
                    'Shouldn't ever happen since the process has already been started...
                End Try
            End If

            intTNCProcessId = -1                                      'Set initially to invalid pId

            Try
                ' The TNC gets its address and command port on the command line. Shell returns the
                ' new process id.
                intTNCProcessId = Shell(strExecutionDirectory & "WINMOR TNC.exe " & TNCAddress & " " & TCPPort.ToString, AppWinStyle.NormalFocus, False)
            Catch
                queLogs.Enqueue("B[WINMOR.Open] Unable to start 'WINMOR TNC.exe' - Closing")   'Usually can't find the file or can't permit it to run
                Main.Close()
                Return False
            End Try

            ' A failed start is only logged here. OpenCommandPort then fails after its 10 second
            ' limit.
            If intTNCProcessId <= 0 Then
                queLogs.Enqueue("B[WINMOR.Open] Unable to start 'WINMOR TNC.exe' - Closing")   'Usually can't find the file or can't permit it to run
            Else
                objINIFile.WriteInteger("WINMOR TNC", "Process Id", intTNCProcessId)
                Try
                    objINIFile.WriteString("WINMOR TNC", "Process Name", Process.GetProcessById(intTNCProcessId).ProcessName)
                Catch
                End Try
                objINIFile.Flush()
            End If

            Dim strPTTPort As String
            strPTTPort = objINIFile.GetString("WINMOR", "PTT Port", "External")
            ' Option Compare Text makes this comparison case-insensitive.
            blnVOX = strPTTPort = "External"                                         'VOX when PTT is handled externally

            'Now open the command port and get the ball rolling...
            'By opening the command port we trigger the WINMOR TNC to open up its data port at TCPPort + 1, program assumes that this will open
            'promptly...

            If Not OpenCommandPort() Then
                Return False
            End If

            If Not SetTNCProperties() Then         'Attempt to setup the TNC Properties
                queLogs.Enqueue("B[WINMOR.Open] TNC failed to initialize - restarting")
                Restart()
                Return False
            End If

            TNCCommand("Robust True")     'Enable Robust mode
            ' blnOnLine is set only after the whole setup has succeeded.
            blnOnLine = True                        'Now trap setup changes and take action....

            Return TNCCommand("CODEC TRUE")                         'Fire the ball

        End Function

        Private Function OpenCommandPort() As Boolean

            'Opens up the WINMOR TNC command port and initializes the TNC

            Dim dttStart As DateTime = Now        'Track timeout

            objIPPortCommands = New nsoftware.IPWorks.Ipport

            ' Retries the connection until 10 seconds have passed since the first attempt.
            Do While Now.Subtract(dttStart).TotalSeconds < 10       'While we are not timed out...

                Try
                    With objIPPortCommands
                        .Linger = True                                  'Ensures we send all buffered data before closing the link
                        .KeepAlive = True                               'Should prevent unexepected loss of TCP link
                        .AcceptData = True                              'Ready to receive data, when ready set .connected = True
                        .EOL = Chr(13)                                  'Operate in line mode
                        .RemoteHost = "127.0.0.1"                         'WINMOR TNC is an API using only localhost connections
                        .RemotePort = TCPPort                        'Remote TCP port of the WINMOR TNC
                        .Connected = False                             'Close the port first
                        System.Threading.Thread.Sleep(10)
                        ' Cleared just before connecting, so the first CMD from the TNC signals
                        ' that the port is ready.
                        blnCmd = False                                  'Will be set by the CMD response when port ready
                        .Connected = True                               'Open up the port
                        System.Threading.Thread.Sleep(100)              'Short delay to make sure first command gets through
                    End With
                Catch
                End Try

                Do While objIPPortCommands.Connected                'Make sure we have a command link before going on....

                    If Now.Subtract(dttStart).TotalSeconds > 10 Then   'Time limit
                        queLogs.Enqueue("B[WINMOR.OpenCommandPort]  CMD Response 10 sec Timeout")                'will end in error
                        Return False
                    End If

                    If blnCmd Then Return True

                    System.Threading.Thread.Sleep(50)                       'Give it a bit of time to go through the initialization process before checking again.

                Loop

                ' After a dropped connection, Linger is turned off and there is a 500 ms pause
                ' before the next attempt.
                If Not objIPPortCommands.Connected Then
                    objIPPortCommands.Linger = False                        'Try to abort the TCP connection
                    System.Threading.Thread.Sleep(500)
                End If

            Loop

            queLogs.Enqueue("B[WINMOR.OpenCommandPort]  Could not open WINMOR TNC port " & TCPPort.ToString & " before 10 sec Timeout")
            Return False

        End Function


        Public Sub Robust(ByVal blnState As Boolean)

            TNCCommand("Robust " & blnState.ToString)

        End Sub

    Private Function SetTNCProperties() As Boolean

        'Provide the TNC with its initial configuration
        'Use this routine to pick up any setup changes...
        blnOnLine = False                       'False during setup

        If Not blnDebugLog Then

            If Not TNCCommand("Log False") Then Return False
            If Not TNCCommand("DebugLog False") Then Return False

        Else

            If Not TNCCommand("Log True") Then Return False
            If Not TNCCommand("DebugLog True") Then Return False

        End If

        If Not TNCCommand("CODEC False") Then Return False
        If Not TNCCommand("MYC " & MyCallsign) Then Return False

        'Conduct TNC registration test

        If Not TNCCommand("IsRegistered") Then Return False      'Returns True if we've stored a WINMOR key against our callsign

        If Not blnIsRegistered Then
            Dim strKey As String
            strKey = GenerateWinmorKey(MyCallsign)                         'Get the key
            If Not TNCCommand("SaveRegistration " & strKey) Then Return False           'Store it on this installation
        End If

        If Not TNCCommand("Capture " & CaptureDevice) Then Return False
        If Not TNCCommand("Playback " & PlaybackDevice) Then Return False
        If Not TNCCommand("GridSquare " & strSiteGridSquare.ToUpper) Then Return False
        If MorseCodeID Then
            If Not TNCCommand("CWID True") Then Return False
        Else
            If Not TNCCommand("CWID False") Then Return False
        End If

        If Not TNCCommand("Autobreak True") Then Return False
        If Not TNCCommand("Autobreak True") Then Return False

        If Not TNCCommand("Busylock False") Then Return False
        If Not TNCCommand("DebugLog " & blnDebugLog.ToString) Then Return False

        If Not TNCCommand("Version") Then Return False

        'Check the current status...

        If Not TNCCommand("State") Then Return False
        If Not TNCCommand("Buffers") Then Return False
        If Not TNCCommand("Mode") Then Return False
        If Not TNCCommand("Busy") Then Return False

        ' blnVOX comes from Open, which sets it before this routine runs.
        If Not TNCCommand("VOX " & blnVOX.ToString) Then Return False        'Used by CW ID
        If Not TNCCommand("Show " & ShowTNC.ToString) Then Return False      'Used to show or hide the virtual console

        Return True                                                         'We survived

    End Function

    Private Sub ShowState(ByVal strResponse As String)

        'Displays the current TNC state in the main status box

        Dim strState As String

        Select Case strResponse
            Case "Offline"
                strState = "Off line - Not listening for new connections..."
            Case "Disconnected"
                strState = "Disconnected - Listening for connection requests"
            Case "ConnectPending"
                strState = "Connection pending - Connection frame not yet accepted"
            Case "Connecting"
                strState = "Connecting - Sending repeated connect requests"
            Case "ISS"
                strState = "Connected - In sending state"
            Case "ISSModeShift"
                strState = "Connected - Shifting to receive state"
            Case "IRS"
                strState = "Connected - In receiving state"
            Case "IRSModeShift"
                strState = "Connected - Shifting to transmit state"
            Case "IRStoISS"
                strState = "Connected - In state transition"
            Case "Disconnecting"
                strState = "Disconnecting from the remote station"
            Case Else
                strState = "-----"
        End Select

        queMainStatus.Enqueue(strState)

    End Sub

        Public Function TNCCommand(ByVal strCommand As String) As Boolean

            'Sends a command to the TNC through the WINMOR command port at TCPPort
            'Sets the blnCmd variable flag to False so we can check for completion.

            Dim dttTimeout As DateTime

            ' Returns True without sending while a restart is under way or the port is gone, so
            ' callers that check the result do not stop their own sequence.
            If blnRestarting Then Return True
            If objIPPortCommands Is Nothing Then Return True        'Ignore commands that can't be delivered...

            ' blnCmd is cleared before sending, so a CMD left over from an earlier command cannot
            ' be taken as the reply to this one.
            blnCmd = False

            If Not objIPPortCommands.Connected Then
                Restart()
                Return True
            End If

            If blnDebugLog Then queLogs.Enqueue("D" & strCommand.ToLower)

            Try
                objIPPortCommands.SendLine(strCommand)
            Catch
                queLogs.Enqueue("B[TNCCommand B] TCP command port failed: " & Err.Description)
                queLogs.Enqueue("B[TNCCommand B] Restarting RMS WINMOR")
                If blnDebugLog Then queLogs.Enqueue("CRestart TNC called from WINMOR.TNCCommand B")
                Restart()
                Return False
            End Try

            'Wait until cmd confirmation is detected before proceeding

            System.Threading.Thread.Sleep(10)                    'Give the WINMOR TNC some time to process the command

            ' These three commands get no CMD reply from the TNC, so blnCmd is set here and the
            ' caller does not wait. Option Compare Text makes these comparisons case-insensitive.
            ' Robust builds its text from Boolean.ToString, which gives "True" or "False", so it
            ' matches.
            If strCommand = "Disconnect" Or strCommand = "Robust True" Or strCommand = "Robust False" Then   'Frame not acknolwedged in a reply...
                blnCmd = True
                Return True
            End If

            ' Waits up to 10 seconds for CMD. On timeout the TNC is restarted and False is
            ' returned, which ends SetTNCProperties at the first failing command.
            dttTimeout = Now.AddSeconds(10)

            Do
                System.Threading.Thread.Sleep(10)                      'Wait for response...
                If blnCmd Then Return True                            'Come back when response is detected
                If dttTimeout < Now Then                           'Bail out if no response within 10 sec
                    queLogs.Enqueue("BTNC Command '" & strCommand & "' timed out - restarting the TNC")
                    If blnDebugLog Then queLogs.Enqueue("CRestart TNC called from WINMOR.TNCCommand C")
                    Restart()
                    Return False
                End If
            Loop

        End Function

    Public Sub TNCData(ByVal bytData() As Byte)

        'Sends data bytes to the TNC

        Try
            dttActivity = Now               'Monitor link for activity
            ' Any failure, including a missing data port, triggers a restart.
            objIPPortData.DataToSendB = bytData
            ' Adds to the local out-queued count, which the next BUFFERS report overwrites.
            intDataOutQueued += bytData.Length
        Catch
            queLogs.Enqueue("B[TNCData, Byte] Err: " & Err.Description)          'Send to log
            If blnDebugLog Then queLogs.Enqueue("CRestart TNC called from WINMOR.TNCData, byte")
            Restart()
        End Try

    End Sub

    Public Sub TNCData(ByVal strData As String)

        'Sends data to the TNC on the DataPort

        Try
            ' Unlike the byte overload, this one does not update dttActivity.
            objIPPortData.DataToSend = strData
            intDataOutQueued += strData.Length
        Catch
            queLogs.Enqueue("B[TNCData, String] Err: " & Err.Description)          'Send to log
            If blnDebugLog Then queLogs.Enqueue("CRestart TNC called from WINMOR.TNCData, string")
            Restart()
        End Try

    End Sub

    Private Sub tmrDisconnectDelay_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrDisconnectDelay.Elapsed

        ' time to go into delayed disconnect

        TNCCommand("Disconnect")
        ' System.Timers.Timer repeats by default, so it is disabled after the first tick. The
        ' Disconnect is then sent only once per DelayedDisconnectRequest.
        tmrDisconnectDelay.Enabled = False

    End Sub

End Class
