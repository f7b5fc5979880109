Option Compare Text

Imports nsoftware.IPWorks
Imports System.Threading
''' <summary>
''' Tracks which of four CMS sites (or the RMS Relay) to use for a connection. A background Cycle
''' thread refreshes the per-site availability flags, and the IO code reads them through
''' GetCurrentCMSSite and GetNextCMSSite.
''' </summary>
Public Class SELSALORServers

  Public Shared UseRMSRelay As Boolean
  Public Shared RMSRelayAddress As String
  ''' <summary>
  ''' Site host names, used at indices 1 to 4 only; index 0 is left empty so that
  ''' intCurrentSiteIndex = 0 can mean "no site chosen".
  ''' </summary>
  Private strCMSSites() As String
  ''' <summary>
  ''' Availability flag per site, indexed like strCMSSites. Only ServerTest sets a flag True;
  ''' ServerTest and GetNextCMSSite set it False. All flags start False, so no site is offered until
  ''' the first background check succeeds.
  ''' </summary>
  Private blnCMSState(4) As Boolean
  ''' <summary>
  ''' Set once the relay fails its test; from then on every lookup falls through to the CMS site
  ''' list.
  ''' </summary>
  Private blnRMSRelayBypass As Boolean = False
  Private intCurrentSiteIndex As Integer = 0
  ''' <summary>
  ''' Starts far above both thresholds so the first Cycle pass starts the site checks at once;
  ''' TestServers resets it to the same value to force an early check.
  ''' </summary>
  Private intTicks As Integer = 9999
  Private dicIPAddresses As New Generic.Dictionary(Of String, String)
  Private thrCycle As System.Threading.Thread
  Private thrServer_1 As System.Threading.Thread
  Private thrServer_2 As System.Threading.Thread
  Private thrServer_3 As System.Threading.Thread
  Private thrServer_4 As System.Threading.Thread
  Private thrRMSRelay As System.Threading.Thread

  ''' <summary>
  ''' Stops only the Cycle thread; a site-check thread that is already running finishes on its own.
  ''' </summary>
  Public Sub Close()
    If thrCycle IsNot Nothing Then
      thrCycle.Abort()
    End If
  End Sub

  ''' <summary>
  ''' Background loop started by the constructor. It first waits for as long as the relay answers,
  ''' then runs the four site checks on a tick counter with one tick per 10-second sleep.
  ''' </summary>
  Private Sub Cycle()

    If UseRMSRelay Then
      blnRMSRelayBypass = TestServer(RMSRelayAddress) = False
    End If


    'While the RMS Relay answers, it is retested, so that the CMS sites take over when it stops
    Do While UseRMSRelay And blnRMSRelayBypass = False
      ' Once this loop exits because the relay failed, Cycle never returns to it, so the relay is
      ' not retested by this thread.
      Thread.Sleep(10000)
      blnRMSRelayBypass = TestServer(RMSRelayAddress) = False
    Loop


    Try
      Do
        intTicks += 1
        If IsCMSAvailable = True Then
          ' Ticks run 91, 92 and so on, so with the 10-second sleep a check starts about every 910
          ' seconds; the shorter threshold below gives about 130 seconds.
          If intTicks > 90 Then '15 minutes when the CMS link is working
            If blnDebugLog Then queLogs.Enqueue("CCMS site check started in SELSALORServers.Cycle")
            intTicks = 0
            ' Each ServerN thread clears its own field when it finishes, so a site whose previous
            ' check is still running is skipped rather than tested twice.
            If thrServer_1 Is Nothing Then
              thrServer_1 = New System.Threading.Thread(AddressOf Server_1)
              thrServer_1.Start()
            End If
            If thrServer_2 Is Nothing Then
              thrServer_2 = New System.Threading.Thread(AddressOf Server_2)
              thrServer_2.Start()
            End If
            If thrServer_3 Is Nothing Then
              thrServer_3 = New System.Threading.Thread(AddressOf Server_3)
              thrServer_3.Start()
            End If
            If thrServer_4 Is Nothing Then
              thrServer_4 = New System.Threading.Thread(AddressOf Server_4)
              thrServer_4.Start()
            End If
          End If
        Else
          If intTicks > 12 Then '2 minutes when the CMS link is not working
            If blnDebugLog Then queLogs.Enqueue("CCMS site check started in SELSALORServers.Cycle")
            intTicks = 0
            If thrServer_1 Is Nothing Then
              thrServer_1 = New System.Threading.Thread(AddressOf Server_1)
              thrServer_1.Start()
            End If
            If thrServer_2 Is Nothing Then
              thrServer_2 = New System.Threading.Thread(AddressOf Server_2)
              thrServer_2.Start()
            End If
            If thrServer_3 Is Nothing Then
              thrServer_3 = New System.Threading.Thread(AddressOf Server_3)
              thrServer_3.Start()
            End If
            If thrServer_4 Is Nothing Then
              thrServer_4 = New System.Threading.Thread(AddressOf Server_4)
              thrServer_4.Start()
            End If
          End If
        End If
        Thread.Sleep(10000)
      Loop
    Catch ex As Exception
      ' Close aborts this thread, so the abort exception is filtered out and only other failures
      ' are logged.
      If Err.Description.IndexOf("Thread was being aborted") = -1 Then
        queLogs.Enqueue("B[SELSALORServers.Cycle] " & ex.Message & vbNewLine & ex.StackTrace)
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Returns at once while the relay is in use. Otherwise, for each site currently flagged up, it
  ''' retests the current site and, failing that, asks GetNextCMSSite to rotate to another live
  ''' site, which also clears the flags of sites that fail.
  ''' </summary>
  Public Function IsCMSAvailable() As Boolean

    'This procedure should only be called to check for a connection to the CMS server.  It should never be called by 
    '   and IO procedure.  For performance reasons, only the CMS state is tested here and it is assumed the CMS site
    '   that was used previously is still available. IO procedures should continuously cycle thru the CMYSites return
    '   from the GetNextCMSSite procedure, hoping one will connect.  The RMS Relay should not be called by
    '   IO procedures to permit failover is an RMS Relay fails.

    If UseRMSRelay And blnRMSRelayBypass = False Then
      Return True
    End If

    For intIndex As Integer = 1 To 4
      If blnCMSState(intIndex) Then
        If TestServer(GetCurrentCMSSite) Then
          Return True
        Else
          If GetNextCMSSite() <> "" Then
            Return True
          End If
        End If
      End If
    Next
    Return False

  End Function

  ''' <summary>
  ''' Unlike IsCMSAvailable, this opens a fresh test connection to the relay on every call, so it
  ''' can take up to the 20-second test timeout.
  ''' </summary>
  Public Function IsUsingRMSRelay() As Boolean
    Return UseRMSRelay And TestServer(RMSRelayAddress)
  End Function

  Public Function GetCurrentCMSSite() As String
    'This procedure is used by IO procedures to open a CMS connection.  It uses the current site from the cycle list,
    '   so it doesn't need to test the site before returning.

    If UseRMSRelay And blnRMSRelayBypass = False Then
      Return RMSRelayAddress

    Else
      If intCurrentSiteIndex = 0 Then Return ""
      Return strCMSSites(intCurrentSiteIndex)
    End If


  End Function

  ''' <summary>
  ''' Returns the relay while it is in use. Otherwise it rotates round the sites and returns the
  ''' first one that is flagged up and passes TestServer.
  ''' </summary>
  Public Function GetNextCMSSite() As String
    'This procedure is used by IO procedures to open a CMS connection.  It increments thru the CMS list until finding
    '  a sites that it thinks is available.  If it doesn't find any available sites, it returns "" so as not to hold
    '  up the IO procedures.  The RMS Relay should not be called by IO procedures since failover is not possible and
    '  no password is provided for Level 3 security.

    If UseRMSRelay And blnRMSRelayBypass = False Then
      Return RMSRelayAddress
    Else
      ' Five steps make a full circle plus a return to the start, so the current site gets one
      ' more try. For example, starting at index 2 it visits 3, 4, 1, 2, 3. Sites already flagged
      ' down are skipped without a network test.
      For intLoop As Integer = 1 To 5
        intCurrentSiteIndex += 1
        If intCurrentSiteIndex > 4 Then intCurrentSiteIndex = 1
        If blnCMSState(intCurrentSiteIndex) Then
          If TestServer(strCMSSites(intCurrentSiteIndex)) Then
            Return strCMSSites(intCurrentSiteIndex)
          Else
            blnCMSState(intCurrentSiteIndex) = False
          End If
        End If
      Next
      ' Resetting to 0 makes GetCurrentCMSSite return "" until a later call finds a live site.
      intCurrentSiteIndex = 0
      Return ""
    End If

  End Function

  Public Sub New()

    dicIPAddresses.Clear()
    dicIPAddresses.Add("cms.example", "203.0.113.1")
    dicIPAddresses.Add("site1.cms.example", "203.0.113.2")
    dicIPAddresses.Add("site2.cms.example", "203.0.113.3")
    dicIPAddresses.Add("site3.cms.example", "203.0.113.4")
    dicIPAddresses.Add("site4.cms.example", "203.0.113.5")

    ReDim strCMSSites(4)
    strCMSSites(1) = "site1.cms.example"
    strCMSSites(2) = "site2.cms.example"
    strCMSSites(3) = "site3.cms.example"
    strCMSSites(4) = "site4.cms.example"


    ' The constructor starts the background Cycle thread, so simply creating an instance begins
    ' the relay and site polling.
    thrCycle = New System.Threading.Thread(AddressOf Cycle)
    thrCycle.Start()

  End Sub

  ''' <summary>
  ''' Thread bodies for the four site checks. Each one clears its thread field on exit, even after
  ''' an exception, so that Cycle can start it again.
  ''' </summary>
  Private Sub Server_1()
    Try
      ServerTest(1)
    Catch ex As Exception
      queLogs.Enqueue("B[SELSALORServer.Server_1] " & ex.Message & vbNewLine & ex.StackTrace)
    End Try
    thrServer_1 = Nothing
  End Sub
  Private Sub Server_2()
    Try
      ServerTest(2)
    Catch ex As Exception
      queLogs.Enqueue("B[SELSALORServer.Server_2] " & ex.Message & vbNewLine & ex.StackTrace)
    End Try
    thrServer_2 = Nothing
  End Sub
  Private Sub Server_3()
    Try
      ServerTest(3)
    Catch ex As Exception
      queLogs.Enqueue("B[SELSALORServer.Server_3] " & ex.Message & vbNewLine & ex.StackTrace)
    End Try
    thrServer_3 = Nothing
  End Sub
  Private Sub Server_4()
    Try
      ServerTest(4)
    Catch ex As Exception
      queLogs.Enqueue("B[SELSALORServer.Server_4] " & ex.Message & vbNewLine & ex.StackTrace)
    End Try
    thrServer_4 = Nothing
  End Sub

  ''' <summary>
  ''' Two-stage check. The TCP port must answer the "#" handshake within about 8.1 s (81 polls, 100
  ''' ms apart), then the HTTP port within about 8.9 s (89 polls). Only when both pass is the site
  ''' flagged up; any other path flags it down.
  ''' </summary>
  Private Function ServerTest(ByVal intIndex As Integer) As Boolean

    ' A host name that does not contain this domain is never tested and is always flagged down.
    If strCMSSites(intIndex).IndexOf("cms.example") <> -1 Then

      'test the TCP port
      Dim blnTCP As Boolean
      Dim intLoop As Integer
      ' The handshake runs through SELSALORServerTest's events; this loop only polls its Success
      ' flag.
      Dim objTest As SELSALORServerTest = New SELSALORServerTest(strCMSSites(intIndex), 8772)
      For intLoop = 0 To 80
        If objTest.Success Then
          blnTCP = True
          Exit For
        End If
        Thread.Sleep(100)
      Next
      objTest.Close()

      If blnTCP Then
        'test the HTTP port
        intLoop = 0
        objTest = New SELSALORServerTest(strCMSSites(intIndex), 8775)
        For intLoop = 0 To 88
          If objTest.Success Then
            objTest.Close()
            blnCMSState(intIndex) = True
            Return True
          End If
          Thread.Sleep(100)
        Next
        objTest.Close()
      End If
    End If
    blnCMSState(intIndex) = False
    Return Nothing

  End Function

  ''' <summary>
  ''' The check is simply whether a connection to port 8772 can be opened within the absolute
  ''' 20-second timeout; no data is exchanged. Any exception counts as failure, and the component is
  ''' disposed on both paths.
  ''' </summary>
  Public Function TestServer(ByVal strIPAddress As String) As Boolean

    Dim objSELSALORServerTest As nsoftware.IPWorks.Ipport = Nothing

    Try
      objSELSALORServerTest = New Ipport
      objSELSALORServerTest.Config("AbsoluteTimeout=True")
      objSELSALORServerTest.Timeout = 20

      objSELSALORServerTest.Connect(strIPAddress, 8772)
    Catch
      If objSELSALORServerTest IsNot Nothing Then objSELSALORServerTest.Dispose()
      objSELSALORServerTest = Nothing
      Return False
    End Try

    If objSELSALORServerTest IsNot Nothing Then objSELSALORServerTest.Disconnect()
    If objSELSALORServerTest IsNot Nothing Then objSELSALORServerTest.Dispose()
    objSELSALORServerTest = Nothing

    Return True

  End Function

  ''' <summary>
  ''' Makes the next Cycle pass, within about 10 seconds, start the site checks whatever the tick
  ''' count was.
  ''' </summary>
  Public Sub TestServers()
    intTicks = 9999
  End Sub

End Class

''' <summary>
''' One-shot probe: it connects in the constructor, sends "#" followed by a carriage return when the
''' port is ready, and reports Success once a reply beginning with "#" arrives. Callers poll Success
''' and then call Close.
''' </summary>
Public Class SELSALORServerTest

  Private WithEvents objIPPort As Ipport
  Private blnSuccess As Boolean = False

  Public Sub New(ByVal strHost As String, ByVal intPort As Integer)
    ' A failed connect is swallowed here, so the only sign of it to callers is that Success stays
    ' False.
    Try
      objIPPort = New Ipport
      objIPPort.Config("AbsoluteTimeout=True")
      objIPPort.Timeout = 20
      objIPPort.Connect(strHost, intPort)
    Catch
      blnSuccess = False
    End Try
  End Sub

  Public ReadOnly Property Success() As Boolean
    Get
      Return blnSuccess
    End Get
  End Property

  Public Sub Close()

    If objIPPort IsNot Nothing Then
      objIPPort.Disconnect()
      objIPPort.Dispose()
    End If

  End Sub

  ''' <summary>
  ''' A non-zero status means the connect failed; success is cleared and the link dropped so the
  ''' polling caller runs out its loop.
  ''' </summary>
  Private Sub Connected(ByVal s As Object, ByVal e As IpportConnectedEventArgs) Handles objIPPort.OnConnected
    If e.StatusCode <> 0 Then
      blnSuccess = False
      objIPPort.Disconnect()
    End If
  End Sub

  Private Sub ReadyToSend(ByVal s As Object, ByVal e As IpportReadyToSendEventArgs) Handles objIPPort.OnReadyToSend
    objIPPort.DataToSend = "#" & vbCr
  End Sub

  Private Sub DataIn(ByVal s As Object, ByVal e As IpportDataInEventArgs) Handles objIPPort.OnDataIn
    If e.Text.StartsWith("#") Then
      blnSuccess = True
    End If
  End Sub

End Class

''' <summary>
''' Client for a request/response protocol. Each call opens a fresh connection, receives a
''' challenge, sends one framed request and waits for one framed reply. PostRequest blocks the
''' caller while the OnDataIn and ProcessResponse event handlers advance the shared flags.
''' </summary>
Public Class WLWAccess

  Private WithEvents objIpport As Ipport
  Private tmrTCP As System.Timers.Timer
  Private blnStart As Boolean
  Private blnQueryTimeout As Boolean
  Private blnAborted As Boolean
  Private blnComplete As Boolean
  Private blnReturn As Boolean
  Private intReturn As Integer
  Private strReturn As String
  Private strCallsign As String
  Private strRegisteredCallsign As String
  Private strRecordType As String
  Private strPendingSQL As String
  Private strChallenge As String
  Private strErrorResponse As String
  Private strStringToSend As String
  Private aryRows As ArrayList
  ''' <summary>
  ''' Derived only from the callsign, so it is computed once here and reused for every challenge
  ''' response.
  ''' </summary>
  Private lngMask As Long

  Public Sub New(ByVal strNewCallsign As String)

    'Set the callsign
    strCallsign = strNewCallsign

    'Generate and cache the Secure Login hash mask
    Dim chrCharacters() As Char = strCallsign.ToCharArray
    Dim lngChar As Long = 0
    For Each chrCharacter As Char In chrCharacters
      lngChar += Asc(chrCharacter)
    Next
    ' Sum of the character codes times 1 + 4963 + 782386. For the callsign "AB": 65 + 66 = 131,
    ' and 131 * 787350 = 103142850.
    lngMask = lngChar + (lngChar * 4963) + (lngChar * 782386)

    objIpport = New Ipport

    objIpport.RemoteHost = "cms.example"
    objIpport.RemotePort = 8775
    objIpport.Timeout = 180
    objIpport.Linger = True

    ' Data events are wired here with AddHandler; no Handles clause names OnDataIn, so each event
    ' reaches the handler once.
    AddHandler objIpport.OnDataIn, AddressOf OnDataIn

    tmrTCP = New Timers.Timer
    AddHandler tmrTCP.Elapsed, AddressOf OnTCPTimer
    ' The default two-minute limit; PostRequest overwrites the interval on every request.
    tmrTCP.Interval = 120000
    tmrTCP.Enabled = False
  End Sub

  ''' <summary>
  ''' Setting blnAborted makes any PostRequest wait loop that is running exit on its next one-second
  ''' check.
  ''' </summary>
  Public Sub Close()
    blnAborted = True
    If Not IsNothing(objIpport) Then
      objIpport.Dispose()
    End If
  End Sub

  ''' <summary>
  ''' Round-trips the text "OK" through an echo request with its 20-second limit; any raised error
  ''' is reported as False.
  ''' </summary>
  Public Function IsHostResponding() As Boolean
    Try
      Return ExecuteEcho("OK") = "OK"
    Catch
      Return False
    End Try
  End Function

  Public Function GetLastError() As String
    Return strErrorResponse
  End Function

  Public ReadOnly Property IsLinkInProgress() As Boolean
    Get
      If objIpport Is Nothing Then
        Return False
      Else
        Return objIpport.Connected
      End If
    End Get
  End Property

  Public Function ExecuteNonQuery(ByVal strSQL As String) As Integer
    ' Only non-SELECT statements are sent as record type 02. The outbound buffer is enlarged when
    ' the text exceeds 1000 characters, so a 5000-character statement gets a 6000-byte buffer.
    If Not strSQL.ToUpper.StartsWith("SELECT ") Then
      If strSQL.Length > 1000 Then
        objIpport.Config("OutBufferSize=" & (strSQL.Length + 1000).ToString)
      End If
      strRecordType = "02"
      strPendingSQL = strSQL

      Try
        PostRequest(120000)
      Catch
        ' Any error from PostRequest is re-raised under number 32032, with the original
        ' description kept.
        Err.Raise(32032, , Err.Description)
      End Try

      ' intReturn stays -1 unless ProcessResponse stored a result, so -1 means the server replied
      ' with an error record.
      If intReturn <> -1 Then
        Return intReturn
      End If
      Err.Raise(32001, , "[32001] " & strErrorResponse)

    Else
      Err.Raise(32002, , "Function limited to INSERT, REPLACE, UPDATE, and DELETE SQL statements")
    End If
  End Function

  Public Function ExecuteQuery(ByVal strSQL As String, ByRef aryResponse As ArrayList) As Integer
    Dim strErrorMessage As String = ""

    If strSQL.ToUpper.StartsWith("SELECT ") Then
      objIpport.Config("InBufferSize=8192")
      ' The caller's list is kept by reference; ProcessResponse clears and refills it, so the rows
      ' arrive in the ArrayList passed in.
      aryRows = aryResponse
      strRecordType = "04"
      strPendingSQL = strSQL

      PostRequest(120000)

      If intReturn <> -1 Then
        Return intReturn
      End If
      strErrorMessage = "[32005] " & strErrorResponse
    Else
      strErrorMessage = "[32006] Function limited to SELECT SQL statements"
    End If

    If strErrorMessage <> "" Then
      Err.Raise(32000, , strErrorMessage)
    Else
      Return intReturn
    End If
  End Function

  Public Function ExecuteExistsQuery(ByVal strSQL As String) As Boolean
    strRecordType = "05"
    strPendingSQL = strSQL

    PostRequest(120000)

    If intReturn <> -1 Then
      ' The server's count is turned into a Boolean: any non-zero value means a matching row
      ' exists.
      Return intReturn <> 0
    End If
    Err.Raise(32007, , "[32007] " & strErrorResponse)
  End Function

  Public Function ExecuteEcho(ByVal strText As String) As String
    strRecordType = "08"
    strPendingSQL = strText
    PostRequest(20000)
    If intReturn <> -1 Then
      Return strReturn
    Else
      Err.Raise(32008, , "[32008] " & strErrorResponse)
    End If
    Return ""
  End Function

  Public Function FillDataSet(ByVal strSQL As String, Optional ByVal strTableName As String = "Records") As DataSet
    'This function is a convenient encapsulation of the initialization code required to
    'return data for a query in a preformatted DataSet.  It is useful, but limited.
    'It includes only the rows in the first rowset, and all returned fields are treated as text

    Dim aryRows As New ArrayList
    Dim dstReturn As DataSet
    Dim intLoop1 As Integer
    Dim strRow() As String
    Dim intFields As Integer

    ' Returns Nothing when the query yields no rows. The column count is taken from the first row,
    ' and the columns are named "0", "1" and so on.
    If ExecuteQuery(strSQL, aryRows) < 1 Then
      Return Nothing
    End If

    Try
      intFields = CType(aryRows(0), String()).Length
      dstReturn = New DataSet
      dstReturn.Tables.Add(strTableName)
      'This sets the fields in the datatable
      For intLoop1 = 0 To intFields - 1
        dstReturn.Tables(0).Columns.Add(intLoop1.ToString)
      Next
      'This loads the translated data into the rows
      For Each strRow In aryRows
        ' Only the first field is date-checked; a value that parses as a date is rewritten as text
        ' in year/month/day hour:minute form.
        If IsDate(strRow(0)) Then
          strRow(0) = Format(CDate(strRow(0)), "yyyy/MM/dd HH:mm")
        End If
        dstReturn.Tables(0).Rows.Add(CType(strRow, Object()))
      Next
      Return dstReturn
    Catch
      Err.Raise(32028, , "[WLWAccess.FillDataSet] " & Err.Description)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Resets the per-request state, then forces a new connection; the reply handling happens in
  ''' OnDataIn. It waits in one-second steps until ProcessResponse sets complete or aborted, or
  ''' until the timer raises blnQueryTimeout.
  ''' </summary>
  Private Function PostRequest(Optional ByVal intInterval As Integer = 120000) As Boolean
    blnQueryTimeout = False
    tmrTCP.Interval = intInterval
    tmrTCP.Start()

    strErrorResponse = ""
    intReturn = -1

    blnStart = True
    blnAborted = False
    blnComplete = False

    Try
      ' The connection is dropped before reconnecting so that every request starts with a new
      ' challenge from the server.
      objIpport.Disconnect()
      objIpport.Connected = True
    Catch
      tmrTCP.Stop()
      strErrorResponse = "[45001] " & Err.Description
      ' A failed connect disposes the Ipport through Close before the error is raised.
      Close()
      Err.Raise(34007, , "[34007] " & strErrorResponse)
      Return False
    End Try

    blnQueryTimeout = False
    Do Until blnComplete Or blnAborted
      Thread.Sleep(1000)
      ' The timer fires on another thread and only sets a flag, so a timeout is noticed up to a
      ' second late.
      If blnQueryTimeout Then
        blnQueryTimeout = False
        If objIpport.Connected Then
          objIpport.Disconnect()
        End If
        Thread.Sleep(100)
        strErrorResponse = "Complete=" & blnComplete.ToString & " Aborted=" & blnAborted.ToString & " QueryTimeout=" & blnQueryTimeout.ToString & " RecordType=" & strRecordType & " "
        Err.Raise(34008, , "[34008] " & strErrorResponse)
        Return False
      End If
    Loop

    tmrTCP.Stop()
    Return blnComplete
  End Function

  ''' <summary>
  ''' Stops itself so that each request gets at most one timeout signal.
  ''' </summary>
  Private Sub OnTCPTimer(ByVal s As Object, ByVal e As System.Timers.ElapsedEventArgs)
    tmrTCP.Stop()
    blnQueryTimeout = True
  End Sub

  ''' <summary>
  ''' Returns a 12-digit response: the numeric challenge Mod 930249781, combined with lngMask by
  ''' Xor. A challenge that is zero or not numeric gives twelve zeros.
  ''' </summary>
  Private Function GetChallengeResponse() As String

    'Calculate the secure login response value
    If IsNumeric(strChallenge) Then
      Dim lngChallenge As Long = CLng(strChallenge)

      If lngChallenge = 0 Then Return "000000000000" 'This probably shouldn't ever occur, but just in case...
      Return Format((lngChallenge Mod 930249781) Xor lngMask, "000000000000")
    Else
      Return "000000000000"
    End If
  End Function

  Private Sub SendTextQuery()
    ' Request frame: a 2-character record type, the payload length as 7 digits, the callsign
    ' padded to 12, the 12-digit challenge response, then the payload. Echoing "OK" as "AB" gives
    ' "08", then "0000002", then "AB" padded to 12, then the response, then "OK".
    Dim strOutbound As String = strRecordType & Format(strPendingSQL.Length, "0000000") & strCallsign.PadRight(12) & GetChallengeResponse() & strPendingSQL
    SendPacket(strOutbound)
  End Sub

  Private Function SendPacket(ByVal strBuffer As String) As Boolean
    Dim intBytesSent As Integer
    Try
      objIpport.DataToSend = strBuffer
    Catch
      Return False
    End Try

    intBytesSent = objIpport.BytesSent

    ' A short send is recorded in strErrorResponse and reported as False; SendTextQuery ignores
    ' the result, so the request then waits on its timeout.
    If intBytesSent < strBuffer.Length Then
      strErrorResponse = "TCP/IP transmission failure " & intBytesSent.ToString & "/" & strBuffer.Length.ToString
      Return False
    End If
    Return True
  End Function

  ''' <summary>
  ''' The Static locals keep their values between events, so one reply can be built up from several
  ''' data chunks. The first chunk after connecting is the challenge, and a later chunk must then
  ''' carry the 9-character header that gives the reply's length.
  ''' </summary>
  Private Sub OnDataIn(ByVal s As Object, ByVal e As IpportDataInEventArgs)
    Static sbuResponse As New System.Text.StringBuilder
    Static intLength As Integer
    Static intCount As Integer

    Dim strBuffer As String = e.Text
    ' Ignores stray data after a reply has been handled, until PostRequest clears the flags for
    ' the next request.
    If blnComplete And Not blnAborted Then
      Exit Sub
    End If

    If blnStart Then
      blnStart = False
      strChallenge = strBuffer
      intLength = 0
      intCount = 0
      sbuResponse.Length = 0
      Try
        SendTextQuery()
        Exit Sub
      Catch
        blnAborted = True
        CloseTCPPort()
      End Try
    ElseIf intLength = 0 Then
      If (strBuffer.Length >= 9) AndAlso IsNumeric(strBuffer.Substring(2, 7)) Then
        ' The length field counts only the payload, so 9 is added for the header. For example,
        ' "02" then "0000003" then "123" makes a 12-character frame.
        intLength = CInt(strBuffer.Substring(2, 7)) + 9
      Else
        strErrorResponse = "[45004] Format error in received record"
        blnAborted = True
        CloseTCPPort()
      End If
    End If

    sbuResponse.Append(strBuffer)
    intCount += strBuffer.Length
    ' A frame is processed only when the received count hits the declared size exactly;
    ' overshooting aborts the request.
    If intCount > intLength Then
      blnAborted = True
      strErrorResponse = "[45005] Record length does not match record size field"
      CloseTCPPort()
    ElseIf intCount = intLength Then
      ProcessResponse(sbuResponse.ToString)
    End If
  End Sub

  ''' <summary>
  ''' Dispatches on the 2-character record type. Error records set blnAborted; the known result
  ''' types store their value and set blnComplete. A header matching none of these sets neither
  ''' flag, so PostRequest waits for its timer.
  ''' </summary>
  Private Sub ProcessResponse(ByVal strResponse As String)
    Dim strHeader As String = strResponse.Substring(0, 2)
    Dim strDatabaseRow() As String
    Dim strRecords() As String
    Dim strRecord As String

    Select Case strHeader
      Case "00"
        strErrorResponse = "[45006] " & strResponse.Substring(9)
        blnReturn = False
        intReturn = -1
        blnAborted = True
      Case "02"
        intReturn = CInt(strResponse.Substring(9))
        blnComplete = True
      Case "03"
        intReturn = CInt(strResponse.Substring(9))
        blnComplete = True
      Case "04"
        aryRows.Clear()
        If strResponse.Length > 9 Then
          ' Rows are separated by Chr(2) and fields by Chr(1), and each row is stored as a String
          ' array.
          strRecords = strResponse.Substring(9).Split(New Char() {Chr(2)})
          For Each strRecord In strRecords
            strDatabaseRow = strRecord.Split(Chr(1))
            aryRows.Add(strDatabaseRow)
          Next
        End If
        intReturn = aryRows.Count
        blnComplete = True
      Case "05"
        intReturn = CInt(strResponse.Substring(9))
        blnComplete = True
      Case "08"
        strReturn = strResponse.Substring(9)
        intReturn = 0
        blnComplete = True
    End Select
    ' Each reply ends the connection, which matches PostRequest reconnecting for every request.
    CloseTCPPort()
  End Sub

  Private Sub CloseTCPPort()
    If objIpport.Connected Then
      objIpport.Disconnect()
    End If
  End Sub

End Class
