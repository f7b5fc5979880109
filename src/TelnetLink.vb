' Relays one radio session between the WINMOR TNC in Globals.objWINMOR and a CMS telnet server,
' reached through an IPWorks Ipport on port 8772. The constructor sends the sign-on line, checks
' the caller and enters ASCII state. The ASCII handler opens the telnet link and moves to
' TelnetConnected, where the daily time allowance is checked. Text from the TNC is cut into
' CR-terminated lines for ShadowProtocol, and telnet data arrives through OnDataIn; both sides
' watch B2F "FS" lines and switch enmShadowState into a binary state in which raw bytes bypass
' line handling. Connect time is kept per callsign in a dated DailyRoster log, which is read at
' connect and added to in Close. Under Option Compare Text, string = and <> ignore case, so "fq"
' matches "FQ", while StartsWith and IndexOf do not.
Option Compare Text

Public Class TelnetLink

    Public Enum ShadowStates
        Closing
        ASCII
        TelnetConnected
        FirstResponse
        BinaryToTNC
        BinaryFromTNC
    End Enum
    Public Enum Clients
        ASCII
        AirMail
        Paclink
        RMSExpress
        Outpost
    End Enum

    Private enmClientType As Globals.ClientType = Globals.ClientType.Simple
    ''' <summary>
    ''' Starts as Closing, the zero value of ShadowStates, so the constructor's
    ''' NewState(ShadowStates.ASCII) is not skipped by the same-state check; only NewState assigns
    ''' it.
    ''' </summary>
    Private enmShadowState As ShadowStates
    Private enmClient As Clients
    Private intBinaryBlockSize As Integer
    ''' <summary>
    ''' Starts at zero and is raised only in Close, so it holds this session's seconds, which
    ''' UpdateDailyRoster adds to the callsign's stored total.
    ''' </summary>
    Private intSecondsConnectedToday As Integer
    Private strCMSAddress As String
    Private strGridSquare As String = ""
    Private strHeader As String
    Private strLastCommand As String = ""
    Private strLoginCallsign As String = ""
    ''' <summary>
    ''' Fixed from the UTC date when the instance is created, so a session that runs past UTC
    ''' midnight keeps reading and writing the same DailyRoster file.
    ''' </summary>
    Private strRosterDate As String = Format(Date.UtcNow, "yyyyMMdd")
    Private strSubject As String
    Private blnB2 As Boolean
    Private blnFirstToday As Boolean = False
    Private blnInternalDisconnect As Boolean
    Private dttStartTime As DateTime
    Private objIPPort As nsoftware.IPWorks.Ipport
    ''' <summary>
    ''' Holds a partial line from the TNC between DataFromTNC calls and is created on first use.
    ''' </summary>
    Private sbdDataFromTNC As Text.StringBuilder

    ''' <summary>
    ''' Returns True for a valid callsign. Otherwise the error text has already gone to the TNC and
    ''' a disconnect was requested, so the caller only needs to stop.
    ''' </summary>
    Private Function CallsignLogin() As Boolean

        If Globals.IsValidCallsign(strLoginCallsign) Then
            Return True
        End If
        ErrorDisconnect("Unable to complete login. Invalid callsign: " + strLoginCallsign)
        Return False

    End Function

    Public Sub Close()

        If Not objIPPort Is Nothing Then
            If objIPPort.Connected Then 'endsession
                blnInternalDisconnect = True
                objIPPort.Disconnect()
            End If
            objIPPort = Nothing
        End If

        'update daily roster
        intSecondsConnectedToday += Now.Subtract(dttStartTime).TotalSeconds
        ' The seconds just added, measured from the constructor's start time, are saved to the
        ' roster; a failure is logged so that Close still completes.
        Try
            UpdateDailyRoster(strLoginCallsign, intSecondsConnectedToday)
        Catch ex As Exception
            Globals.queLogs.Enqueue("B[TelnetLink.Close] " & ex.Message & vbCrLf & ex.StackTrace)
        End Try

    End Sub

    Private Function ConnectToTelnet() As Boolean

        Dim intCount As Integer

        Try
            ' Any earlier port is disconnected and dropped, so the link restarts on a fresh Ipport
            ' with newly attached OnDataIn and OnDisconnected handlers.
            If Not objIPPort Is Nothing Then
                blnInternalDisconnect = True
                objIPPort.Disconnect()
                objIPPort = Nothing
            End If

            objIPPort = New nsoftware.IPWorks.Ipport
            AddHandler objIPPort.OnDataIn, AddressOf OnDataIn
            AddHandler objIPPort.OnDisconnected, AddressOf OnDisconnected

            Dim strServer As String = Globals.objSELSALORServers.GetNextCMSSite

            ' An empty server name means no CMS site is available. The new port is left
            ' unconnected, and the caller reports the failure.
            If strServer = "" Then Return False

            blnInternalDisconnect = False
            objIPPort.Connect(strServer, 8772)

            ' Connected is polled every 100 ms. Counts 0 through 200 give 201 checks, about 20
            ' seconds, before giving up.
            Do While intCount <= 200  '20 seconds
                If objIPPort.Connected Then Return True
                Threading.Thread.Sleep(100)
                intCount += 1
            Loop
            Return False

        Catch ex As Exception
            ' After logging, execution falls out of the function, which then returns False, the
            ' Boolean default.
            Globals.queLogs.Enqueue("B[TelnetLink.ConnectToTelnet] " & ex.Message & vbCrLf & ex.StackTrace)
        End Try

    End Function

    Public Sub DataFromTNC(ByVal bytFromTNC() As Byte)

        If sbdDataFromTNC Is Nothing Then sbdDataFromTNC = New Text.StringBuilder

        ' Outside BinaryFromTNC, bytes are appended and each CR flushes the line, without the CR,
        ' to ShadowProtocol. For example, bytes 'F', 'F', 13 deliver "FF", and anything after the
        ' CR waits for the next call. In BinaryFromTNC the bytes go unchanged to the telnet port,
        ' and any buffered partial line is left as it is.
        If enmShadowState <> ShadowStates.BinaryFromTNC Then  'Hold data and send it to TNC only on CR or when binary data is ready
            For Each bytData As Byte In bytFromTNC
                If bytData = 13 Then
                    ShadowProtocol(sbdDataFromTNC.ToString)
                    sbdDataFromTNC.Length = 0
                Else
                    sbdDataFromTNC.Append(Chr(bytData))
                End If
            Next
        Else
            If enmShadowState = ShadowStates.BinaryFromTNC Then 'Fastest way possible
                If Not objIPPort Is Nothing Then
                    If objIPPort.Connected Then
                        ' Bytes are dropped without notice when the port is gone or disconnected.
                        objIPPort.DataToSendB = bytFromTNC
                    End If
                End If
            End If
        End If

    End Sub

    Private Sub DataFromTelnet(ByVal bytData() As Byte)  ' Binary Data

        ' Outside BinaryToTNC, bytes collect in a Static builder kept per instance. Each chunk
        ' ending at a CR, with the CR included, goes to the string overload, which is why that
        ' overload trims. In BinaryToTNC the bytes go straight to the TNC, except an 8-byte chunk
        ' reading ";;;;;;" plus CRLF, which is dropped; intBinaryBlockSize counts the bytes passed
        ' on.
        If enmShadowState <> ShadowStates.BinaryToTNC Then
            'TO TNC, BINARY TO ASCII
            Static sbdBinaryToAscii As System.Text.StringBuilder = New System.Text.StringBuilder

            For Each bytChr As Byte In bytData
                sbdBinaryToAscii.Append(Chr(bytChr))
                If bytChr = 13 Then
                    DataFromTelnet(sbdBinaryToAscii.ToString)
                    sbdBinaryToAscii.Length = 0
                End If
            Next
        Else
            'TO TNC, BINARY TO BINARY
            If bytData.Length = 8 AndAlso Globals.GetString(bytData, 0, -1) = ";;;;;;" & vbCrLf Then Exit Sub
            intBinaryBlockSize += bytData.Length
            Globals.objWINMOR.TNCData(bytData)
        End If

    End Sub

    Private Sub DataFromTelnet(ByRef strFromTelnet As String) ' ASCII Data

        ' Telnet text is routed by state. Login prompts are answered in TelnetConnected, and
        ' ordinary lines are copied to the TNC in ASCII and FirstResponse. In BinaryFromTNC, a
        ' line not starting with ";" returns the link to ASCII and is then sent on.
        Select Case enmShadowState        'TO TNC, ASCII to ASCII
            Case ShadowStates.TelnetConnected
                ' The prompt is matched anywhere in the line and answered with the caller's login
                ' callsign, not the station's own.
                If strFromTelnet.IndexOf("Callsign") > -1 Then
                    Globals.queEvents.Enqueue("B " & strFromTelnet.TrimEnd & vbCrLf)
                    TelnetDataToSend(strLoginCallsign & Chr(13))
                    Globals.queEvents.Enqueue("A " & strLoginCallsign & vbCrLf)

                ElseIf strFromTelnet.IndexOf("Password") > -1 Then
                    Globals.queEvents.Enqueue("B " & strFromTelnet.TrimEnd & vbCrLf)

                    Dim strBW As String
                    ' A Bandwidth of exactly 500 sends "21"; any other value sends "22".
                    If Globals.objWINMOR.Bandwidth = 500 Then
                        strBW = "21"
                    Else
                        strBW = "22"
                    End If
                    ' The login line is the password, the station's own MyCallsign, the frequency
                    ' and the bandwidth code, separated by spaces. After it, ShadowProtocol
                    ' handles the caller's reply in FirstResponse.
                    Dim strLoginString As String = Globals.strHamTelnetPassword & " " & Globals.objWINMOR.MyCallsign & _
                        " " & Globals.intFrequency.ToString & " " & strBW
                    Globals.queEvents.Enqueue("A " & strLoginString & vbCrLf)
                    TelnetDataToSend(strLoginString + Chr(13))
                    NewState(ShadowStates.FirstResponse)

                End If

            Case ShadowStates.BinaryFromTNC

                If strFromTelnet.StartsWith(";") = False Then
                    NewState(ShadowStates.ASCII)
                    SendASCII(strFromTelnet)
                End If

            Case ShadowStates.ASCII, ShadowStates.FirstResponse

                ' Lines whose trimmed text starts with ";;;" are kept from the TNC. A server "FS "
                ' line holding "Y" or "!" is delivered first, then switches to BinaryFromTNC so
                ' that the TNC's following bytes pass straight through DataFromTNC.
                If strFromTelnet.Trim.StartsWith(";;;") = False Then SendASCII(strFromTelnet)
                If strFromTelnet.StartsWith("FS ") Then
                    If strFromTelnet.IndexOf("Y") <> -1 Or strFromTelnet.IndexOf("!") <> -1 Then NewState(ShadowStates.BinaryFromTNC)
                End If

        End Select

    End Sub

    Public Sub ErrorDisconnect(ByVal strErrorMessage As String)

        ' Both notices reach the TNC before the disconnect request, so the caller gets the reason;
        ' the request is skipped when no TNC object exists.
        Dim strFault As String = "*** " & strErrorMessage

        Globals.queLogs.Enqueue("B[LinkProtocol.ErrorDisconnect] " & strFault)
        SendASCII(strFault & Chr(13)) 'Send information about the failure and disconnect 
        SendASCII("*** Disconnecting" & Chr(13))

        If Not Globals.objWINMOR Is Nothing Then Globals.objWINMOR.DisconnectRequest()

    End Sub

    Private Sub ExtractGridSquare(ByVal strText As String)

        Try
            ' IndexOf finds the first "(" and the first ")". A ")" before the first "(" gives no
            ' grid square.
            Dim intLeft As Integer = strText.IndexOf("(")
            Dim intRight As Integer = strText.IndexOf(")")

            ' A "(" at index 0 is not accepted. Up to six characters between "(" and ")" are taken,
            ' e.g. "; X (ABCDEF)" gives "ABCDEF" and "; X (FN42) Y" gives "FN42".
            If intLeft > 0 And intRight > intLeft Then
                strGridSquare = strText.ToUpper.Substring(intLeft + 1, Math.Min(6, intRight - intLeft - 1))
                Globals.queMainDisplay.Enqueue("C " & strGridSquare)
            End If

        Catch
            ' Any failure clears the grid square, so callers treat it as not found.
            strGridSquare = ""
        End Try

    End Sub

    Private Function GetLocalBannerFile() As String
        Try
            If Not IO.File.Exists(Globals.strDataDirectory & "Banner.txt") Then Return ""
            Dim strData As String = My.Computer.FileSystem.ReadAllText(Globals.strDataDirectory & "Banner.txt")
            ' Truncation to 300 characters happens before the removals, so the banner returned can
            ' be shorter. The removed characters are ones this class parses elsewhere: "[" begins
            ' a SID, parentheses enclose grid squares and ">" appears in the F> line.
            If strData.Length > 300 Then
                strData = strData.Substring(0, 300)
            End If
            strData = strData.Replace(vbLf, "") ' remove line feeds from message
            strData = strData.Replace("[", "")
            strData = strData.Replace("]", "")
            strData = strData.Replace("(", "")
            strData = strData.Replace(")", "")
            strData = strData.Replace("{", "")
            strData = strData.Replace("}", "")
            strData = strData.Replace(">", "")
            Return strData
        Catch ex As Exception
            Globals.queLogs.Enqueue("B[TelnetLink.GetLocalBannerFile] " & ex.Message & vbCrLf & ex.StackTrace)
            Return ""
        End Try
    End Function

    Private Function GetDailyTimeLimit() As Integer 'if negative, not in Exceptions.txt
        Try
            ' Exceptions.txt holds "CALLSIGN, minutes" lines, and reading stops at the first blank
            ' line. A missing file returns -1; otherwise the result is never below
            ' intDefaultMaxConnectTime.
            If Not IO.File.Exists(Globals.strDataDirectory & "Exceptions.txt") Then Return -1
            Dim strdata As String = My.Computer.FileSystem.ReadAllText(Globals.strDataDirectory & "Exceptions.txt")

            Dim strReader As New System.IO.StringReader(strdata)
            Dim strLine As String
            Do
                strLine = strReader.ReadLine
                If strLine Is Nothing Then Exit Do
                If strLine = "" Then Exit Do
                Dim astrList() As String = strLine.Split(",")
                If astrList.Length > 1 Then
                    If IsNumeric(astrList(1).Trim) Then
                        ' A listed value below the default is raised to it, and a value CInt
                        ' cannot convert falls back to it. With a default of 60, "K1ABC, 30"
                        ' yields 60 and "K1ABC, 120" yields 120.
                        Dim intLimit As Integer = 5
                        Try
                            intLimit = CInt(astrList(1).Trim)
                            If intLimit < Globals.intDefaultMaxConnectTime Then intLimit = Globals.intDefaultMaxConnectTime
                        Catch ex As Exception
                            Globals.queLogs.Enqueue("B[TelnetLink.GetDailyTimeLimit A] " & ex.Message & vbCrLf & ex.StackTrace)
                            intLimit = Globals.intDefaultMaxConnectTime
                        End Try
                        ' Lines for other callsigns are still parsed, but only the first line
                        ' whose upper-cased first field equals strLoginCallsign is returned.
                        If astrList(0).Trim.ToUpper = strLoginCallsign Then
                            Return intLimit
                        End If
                    End If
                End If
            Loop

        Catch ex As Exception
            Globals.queLogs.Enqueue("B[TelnetLink.GetDailyTimeLimit B] " & ex.Message & vbCrLf & ex.StackTrace)
        End Try
        Return Globals.intDefaultMaxConnectTime

    End Function

    Public Function GetTimeRemaining() As Integer 'seconds
        ' Minutes become seconds before the roster time is subtracted: a 90-minute limit with 1800
        ' s used gives 5400 - 1800 = 3600. A negative limit, from a missing Exceptions.txt, uses
        ' the default. GetTimeUsed also sets blnFirstToday, which NewState reads right after this
        ' call.
        Dim intTimeLimit As Integer = GetDailyTimeLimit()
        If intTimeLimit < 0 Then Return (Globals.intDefaultMaxConnectTime * 60) - GetTimeUsed()
        Return (intTimeLimit * 60) - GetTimeUsed()
    End Function

    Private Function GetTimeUsed() As Integer 'seconds
        Dim strDailyRoster As String = ""
        Try
            ' A missing roster file is created empty and counts as the caller's first connection
            ' today. A read error leaves the roster text empty, with the same result.
            If IO.File.Exists(Globals.strLogDirectory & "DailyRoster " & strRosterDate & ".log") Then
                strDailyRoster = My.Computer.FileSystem.ReadAllText(Globals.strLogDirectory & "DailyRoster " & strRosterDate & ".log")
            Else
                IO.File.Create(Globals.strLogDirectory & "DailyRoster " & strRosterDate & ".log").Close()
                blnFirstToday = True
                Return 0
            End If
        Catch
        End Try

        Dim strReader As New System.IO.StringReader(strDailyRoster)

        Do
            Dim strLine As String = strReader.ReadLine
            If strLine Is Nothing Then Exit Do
            If strLine = "" Then Exit Do
            Dim astrList() As String = strLine.Split(",")
            If astrList.Length > 2 Then
                ' The first line whose first field matches gives the stored total from its third
                ' field; CInt raises an exception if that field is not a number.
                If astrList(0).Trim = strLoginCallsign Then
                    Return CInt(astrList(2).Trim) 'seconds
                End If
            End If
        Loop
        ' When there is no entry for this callsign, or a blank line comes before it, no time has
        ' been used yet.
        blnFirstToday = True
        Return 0  'on roster, no time yet
    End Function

    Public Sub New(ByVal strConnectedCallsign As String)

        ' The start time and current CMS site are taken first. The sign-on line with the site grid
        ' square is sent even if the callsign is then rejected.
        dttStartTime = Now
        strCMSAddress = Globals.objSELSALORServers.GetCurrentCMSSite
        blnInternalDisconnect = False


        If Globals.strSignonText <> "" Then
            SendASCII(Globals.strSignonText.Trim & " (" & Globals.strSiteGridSquare & ")" & Chr(13))
        Else
            SendASCII(Globals.objWINMOR.MyCallsign & " RMS WINMOR (" & Globals.strSiteGridSquare & ")" & Chr(13))
        End If

        strLoginCallsign = strConnectedCallsign.Trim.ToUpper
        If Not CallsignLogin() Then Exit Sub

        ' An empty current site means no CMS server, so the caller is told and disconnected
        ' without any telnet attempt. Otherwise, entering ASCII opens the telnet link inside
        ' NewState.
        If strCMSAddress = "" Then
            Globals.queMainDisplay.Enqueue("D No")
            SendASCII("Service currently unavailable..." & Chr(13))
            Globals.objWINMOR.DisconnectRequest()
            Exit Sub
        Else
            Globals.queMainDisplay.Enqueue("D " & strCMSAddress)
            enmClientType = Globals.ClientType.Simple
            NewState(ShadowStates.ASCII) 'ConnectToTelnet during ASCII state
        End If
 
    End Sub

    Private Sub NewState(ByVal enmNewState As ShadowStates)
        ' Static, so it is kept per instance. The telnet connection is attempted only the first
        ' time ASCII is entered; later returns to ASCII skip it.
        Static blnConnectToTelnetAttempted As Boolean

        ' Re-entering the current state does nothing, so the actions below run once per change.
        If enmShadowState = enmNewState Then Exit Sub

        enmShadowState = enmNewState

        Select Case enmShadowState
            Case ShadowStates.TelnetConnected
                Globals.objWINMOR.Robust(True)
                ' GetTimeRemaining must run before blnFirstToday is read, because GetTimeUsed sets
                ' that flag. Minutes shown use integer division, so 3599 s announces 59 minutes.
                ' The notice is skipped when the default limit is 1440 or more.
                Globals.intSecondsRemainingToday = GetTimeRemaining()

                If blnFirstToday Then
                    Dim strIntro As String = GetLocalBannerFile.Trim
                    If strIntro <> "" Then SendASCII(strIntro & vbCrLf)
                End If

                If Globals.intSecondsRemainingToday <= 0 Then
                    SendASCII("Daily time limit exceeded - disconnecting..." & Chr(13))
                    Globals.objWINMOR.DisconnectRequest()
                ElseIf Globals.intDefaultMaxConnectTime < 1440 Then
                    SendASCII((Globals.intSecondsRemainingToday \ 60).ToString & " Minutes remaining" & Chr(13))
                End If

            Case ShadowStates.ASCII   ' Connect normally through
                Globals.objWINMOR.Robust(True)
                
                If Not blnConnectToTelnetAttempted Then
                    blnConnectToTelnetAttempted = True
                    If Not ConnectToTelnet() Then
                        SendASCII("*** Connection to CMS failed - Try connecting again" & Chr(13))
                        Globals.objWINMOR.DisconnectRequest()
                    Else
                        ' On success this nested call leaves the state at TelnetConnected, so the
                        ' caller of NewState(ASCII) sees TelnetConnected afterwards.
                        NewState(ShadowStates.TelnetConnected)
                    End If
                End If

            Case ShadowStates.BinaryFromTNC
                ' Both binary states call Robust(False), while ASCII and TelnetConnected call
                ' Robust(True).
                Globals.objWINMOR.Robust(False)
                Globals.queEvents.Enqueue("G Receiving binary data..." & vbCrLf)
                Globals.queLogs.Enqueue("AReceiving binary data...")

            Case ShadowStates.BinaryToTNC
                Globals.objWINMOR.Robust(False)
                Globals.queEvents.Enqueue("G Sending binary data..." & vbCrLf)
                Globals.queLogs.Enqueue("ASending binary data...")

        End Select
    End Sub

    Private Sub OnDataIn(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportDataInEventArgs)

        ' e.TextB carries the received bytes, which go to the byte overload of DataFromTelnet.
        DataFromTelnet(e.TextB)

    End Sub

    Private Sub OnDisconnected(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportDisconnectedEventArgs)

        ' When the server drops the link, the grid square is cleared and the radio side is asked
        ' for a delayed disconnect.
        strGridSquare = ""
        Globals.objWINMOR.DelayedDisconnectRequest()

    End Sub

    Private Sub ParseSID(ByVal strFromTNC As String)

        ' The SID is upper-cased and split on "-". The third field must contain "B2F", or the TNC
        ' is told and the link closed; a SID with fewer than two dashes makes astrSID(2) raise an
        ' exception. The client type comes from the prefix of the original text and stays
        ' unchanged when no prefix matches.
        Dim strSID As String = strFromTNC.ToUpper
        Dim astrSID() As String = strSID.Split("-")

        If strFromTNC.StartsWith("[AirMail") Then
            enmClient = Clients.AirMail
        ElseIf strFromTNC.StartsWith("[Paclink") Then
            enmClient = Clients.Paclink
        ElseIf strFromTNC.StartsWith("[RMS Express") Then
            enmClient = Clients.RMSExpress
        ElseIf strFromTNC.StartsWith("[Outpost") Then
            enmClient = Clients.Outpost
        End If

        If astrSID(2).IndexOf("B2F") = -1 Then  'Not a B2F client?
            Globals.objWINMOR.TNCData("B2F protocol reguired" & Chr(13))
            Globals.objWINMOR.DisconnectRequest()
        End If

    End Sub

    Private Sub SendASCII(ByVal strOutput As String)
        Static blnEmptyStringSent As Boolean

        ' Whitespace-only output is sent once and then suppressed until a non-blank string goes
        ' out, so blank lines never reach the TNC twice in a row. Every output sent is also queued
        ' as an "A " event.
        If strOutput.Trim <> "" Then
            blnEmptyStringSent = False
        Else
            If blnEmptyStringSent = True Then Exit Sub
            blnEmptyStringSent = True
        End If

        Globals.queEvents.Enqueue("A " & strOutput)
        Globals.objWINMOR.TNCData(Globals.GetBytes(strOutput))

    End Sub

    Private Sub ShadowProtocol(ByVal strFromTNC As String)

        ' Each TNC line arrives without its CR, which is added back when forwarding. Lines
        ' arriving in TelnetConnected or Closing are not forwarded.
        Select Case enmShadowState
            Case ShadowStates.FirstResponse 'Telnet login stuff waiting for '; ' 

                If strFromTNC <> "" Then Globals.queEvents.Enqueue("B " & strFromTNC & Chr(13))
                TelnetDataToSend(strFromTNC & Chr(13))

                ' A caller reply starting with "; " ends the login. The grid square is taken once,
                ' recorded against the login callsign, and the link moves to ASCII.
                If strFromTNC.StartsWith("; ") Then
                    If strGridSquare = "" Then
                        ExtractGridSquare(strFromTNC)
                        If strGridSquare <> "" Then Globals.AddGridSquare(strLoginCallsign, strGridSquare)
                    End If
                    NewState(ShadowStates.ASCII)
                End If

            Case ShadowStates.ASCII   'Telnet login stuff and after each message is sent/received

                If strFromTNC.Trim <> "" Then Globals.queEvents.Enqueue("B " & strFromTNC & Chr(13))
                TelnetDataToSend(strFromTNC & Chr(13))
                ' An "FS " line from the TNC with "Y" or "!" switches to BinaryToTNC, so the
                ' following telnet bytes go straight to the TNC. "FF" and a five-character "F>"
                ' line keep the state, and "FQ" moves to Closing, after which TNC lines are no
                ' longer forwarded.
                If strFromTNC = "FF" Then
                    'Remain in state
                ElseIf strFromTNC.StartsWith("FS ") Then
                    'FS Y,YY,FFFFFF,FFFFFF,FFFFFF,!SYMBOL
                    If strFromTNC.IndexOf("Y") <> -1 Or strFromTNC.IndexOf("!") <> -1 Then
                        NewState(ShadowStates.BinaryToTNC)
                    End If
                ElseIf strFromTNC.StartsWith("F>") And strFromTNC.Length = 5 Then
                    'F><FCS> Probably OK to remain in this state.  Believed to interpret multiple CRs as an empty CR
                ElseIf strFromTNC = "FQ" Then
                    NewState(ShadowStates.Closing)
                End If

            Case ShadowStates.BinaryToTNC

                ' Blank lines and lines starting with ";" are dropped without forwarding. Any
                ' other line returns to ASCII and is sent to the server, and "FQ" then moves on to
                ' Closing.
                If strFromTNC.Trim = "" Then 'probably collision
                    Exit Sub
                ElseIf strFromTNC.StartsWith(";") Then 'collision
                    Exit Sub
                End If

                NewState(ShadowStates.ASCII)

                TelnetDataToSend(strFromTNC & Chr(13))
                If strFromTNC = "FF" Then

                ElseIf strFromTNC = "FQ" Then
                    NewState(ShadowStates.Closing)
                End If

        End Select

    End Sub

    Public Property State() As ShadowStates
        Get
            Return enmShadowState
        End Get
        Set(ByVal value As ShadowStates)
            ' Setting State goes through NewState, so it triggers the same side effects as
            ' internal changes.
            NewState(value)
        End Set
    End Property

    Private Sub TelnetDataToSend(ByVal strText As String)
        ' Text is dropped without notice when there is no port or it is not connected.
        If Not objIPPort Is Nothing Then
            If objIPPort.Connected Then
                objIPPort.DataToSend = strText
            End If
        End If
    End Sub

    Private Function UpdateDailyRoster(ByVal strCallsign As String, ByRef intSecondsUsedThisSession As Integer) As Boolean

        ' The roster is rewritten whole, and lines are copied only up to the first blank line. The
        ' callsign's line becomes its name, TimestampEx and the old seconds plus the session's
        ' seconds, so 600 stored and 300 this session give 900. With no entry, a new line holding
        ' only the session seconds is appended. A read failure returns False without writing, and
        ' a write failure is ignored.
        Try
            Dim blnUpdated As Boolean = False
            Dim intSeconds As Integer
            Dim strDailyRoster As String
            Try
                If My.Computer.FileSystem.FileExists(Globals.strLogDirectory & "DailyRoster " & strRosterDate & ".log") Then
                    strDailyRoster = My.Computer.FileSystem.ReadAllText(Globals.strLogDirectory & "DailyRoster " & strRosterDate & ".log")
                Else
                    strDailyRoster = ""
                End If
            Catch
                Return False
            End Try

            Dim strReader As New System.IO.StringReader(strDailyRoster)
            Dim sbdNewRoster As New Text.StringBuilder
            Dim strLine As String

            Do
                strLine = strReader.ReadLine
                If strLine Is Nothing Then Exit Do
                If strLine = "" Then Exit Do
                Dim astrList() As String = strLine.Split(",")

                ' The untrimmed first field is compared with the trimmed, upper-cased callsign,
                ' case-insensitively under Option Compare Text; every matching line is replaced.
                If astrList(0) = strCallsign.ToUpper.Trim Then
                    blnUpdated = True
                    intSeconds = CInt(astrList(2).Trim)
                    strLine = astrList(0).ToUpper.Trim & ", " & Globals.TimestampEx & ", " & (intSecondsUsedThisSession + intSeconds).ToString
                End If
                sbdNewRoster.Append(strLine & vbCrLf)
            Loop

            If blnUpdated = False Then
                sbdNewRoster.Append(strCallsign.ToUpper.Trim & ", " & Globals.TimestampEx & ", " & (intSecondsUsedThisSession + intSeconds).ToString & vbCrLf)
            End If

            Try
                My.Computer.FileSystem.WriteAllText(Globals.strLogDirectory & "DailyRoster " & strRosterDate & ".log", sbdNewRoster.ToString, False)
            Catch
            End Try

            Threading.Thread.Sleep(100) ' let file system update so next call gets correct total
            ' True means an existing entry was updated; False also covers a newly appended line.
            Return blnUpdated

        Catch ex As Exception
            Globals.queLogs.Enqueue("B[TelnetLink.UpdateDailyRoster] " & ex.Message & vbCrLf & ex.StackTrace)
            Return False
        End Try

    End Function

End Class
