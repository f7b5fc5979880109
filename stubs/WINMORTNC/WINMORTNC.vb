' Stand-in for the WINMOR TNC program, the sound-card modem that RMS WINMOR starts and drives: a
' host program and a device, which is not rebuilt. This plain program lets the project's code run.
' Usage: "WINMOR TNC.exe <address> <command port>". It listens on the command port (lines ended by
' CR, each answered by its reply lines and "CMD"), on the data port (command port + 1) and on a
' radio port (command port + 2), where a test or a telnet client plays the remote station: its
' first line is its callsign, and after that bytes pass both ways between it and the data port.

Module WINMORTNC

    Private objCommandLock As New Object
    Private objCommand As Stream
    Private objData As Stream
    Private objStation As TcpClient
    Private blnListen As Boolean = True
    Private intBandwidth As Integer = 1600
    Private intBytesIn, intBytesOut As Integer
    Private strRegistrationFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WINMOR TNC.reg")

    Sub Main(strArgs As String())
        Dim objAddress As IPAddress = IPAddress.Parse(If(strArgs.Length > 0, strArgs(0), "127.0.0.1"))
        Dim intPort As Integer = If(strArgs.Length > 1, CInt(strArgs(1)), 8500)
        Dim objCommandListener As New TcpListener(objAddress, intPort)
        Dim objDataListener As New TcpListener(objAddress, intPort + 1)
        Dim objRadioListener As New TcpListener(objAddress, intPort + 2)
        objCommandListener.Start()
        objDataListener.Start()
        objRadioListener.Start()
        StartThread(Sub() AcceptLoop(objDataListener, AddressOf ServeData))
        StartThread(Sub() AcceptLoop(objRadioListener, AddressOf ServeStation))
        AcceptLoop(objCommandListener, AddressOf ServeCommands)
    End Sub

    Private Sub StartThread(objStart As ThreadStart)
        Dim thrNew As New Thread(objStart)
        thrNew.IsBackground = True
        thrNew.Start()
    End Sub

    Private Sub AcceptLoop(objListener As TcpListener, objServe As Action(Of TcpClient))
        Do
            Dim objClient As TcpClient = objListener.AcceptTcpClient()
            objClient.NoDelay = True
            StartThread(Sub()
                            Try
                                objServe(objClient)
                            Catch
                            End Try
                        End Sub)
        Loop
    End Sub

    Private Sub Report(strLine As String)
        SyncLock objCommandLock
            If objCommand Is Nothing Then Exit Sub
            Dim bytLine As Byte() = Text.Encoding.ASCII.GetBytes(strLine & vbCr)
            Try
                objCommand.Write(bytLine, 0, bytLine.Length)
            Catch
            End Try
        End SyncLock
    End Sub

    Private Function ReadLine(objStream As Stream) As String
        Dim sbdLine As New Text.StringBuilder
        Do
            Dim intByte As Integer = objStream.ReadByte()
            If intByte < 0 Then Return If(sbdLine.Length > 0, sbdLine.ToString, Nothing)
            If intByte = 13 Then Return sbdLine.ToString
            If intByte <> 10 Then sbdLine.Append(ChrW(intByte))
        Loop
    End Function

    Private Sub ServeCommands(objClient As TcpClient)
        SyncLock objCommandLock
            objCommand = objClient.GetStream()
        End SyncLock
        Report("CMD")
        Do
            Dim strLine As String = ReadLine(objClient.GetStream())
            If strLine Is Nothing Then Exit Do
            strLine = strLine.Trim
            If strLine = "" Then Continue Do
            Dim strWords As String() = strLine.Split(New Char() {" "c}, 2)
            Dim strCommand As String = strWords(0).ToUpper
            Dim strValue As String = If(strWords.Length > 1, strWords(1).Trim, "")
            Select Case strCommand
                ' ROBUST is accepted and ignored in this stub, whereas the real TNC switches its
                ' robust mode with it.
                Case "ROBUST"
                    Continue Do
                Case "DISCONNECT"
                    'A graceful disconnect first sends what the data port has queued
                    StartThread(Sub()
                                    Thread.Sleep(500)
                                    EndStation()
                                End Sub)
                    Continue Do
                Case "DIRTYDISCONNECT"
                    EndStation()
                Case "CLOSE"
                    Report("CMD")
                    Thread.Sleep(200)
                    Environment.Exit(0)
                Case "VERSION"
                    Report("VERSION " & Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString)
                Case "STATE"
                    Report("STATE " & If(objStation Is Nothing, "Disconnected", "IRS"))
                Case "BUFFERS"
                    ReportBuffers()
                Case "BUSY"
                    ' BUSY is always answered FALSE in this stub, whereas the real TNC reports
                    ' what its busy detector hears on the channel.
                    Report("BUSY FALSE")
                Case "LISTEN"
                    If strValue <> "" Then blnListen = CBool(strValue)
                    Report("LISTEN " & blnListen.ToString.ToUpper)
                Case "BW"
                    If strValue <> "" Then intBandwidth = CInt(strValue)
                    Report("BW " & intBandwidth.ToString)
                Case "ISREGISTERED"
                    Report("ISREGISTERED " & File.Exists(strRegistrationFile).ToString.ToUpper)
                Case "SAVEREGISTRATION"
                    File.WriteAllText(strRegistrationFile, strValue)
                Case "SPEEDTEST"
                    Report("SPEEDTEST " & SpeedTest())
            End Select
            Report("CMD")
        Loop
        SyncLock objCommandLock
            objCommand = Nothing
        End SyncLock
    End Sub

    Private Function SpeedTest() As String
        'Times a block of multiply-adds such as a modem's filters run
        Dim objWatch As Stopwatch = Stopwatch.StartNew()
        Dim dblSum As Double
        For intIndex As Integer = 1 To 2000000
            dblSum += Math.Sin(intIndex) * 0.5
        Next
        Return CInt(2000000 / Math.Max(1, objWatch.ElapsedMilliseconds)).ToString & "_operations/ms"
    End Function

    Private Sub ReportBuffers()
        Report("BUFFERS 0 " & intBytesIn.ToString & " 0 " & intBytesOut.ToString & " " & (intBytesIn + intBytesOut).ToString)
    End Sub

    Private Sub ServeData(objClient As TcpClient)
        Dim objOwn As Stream = objClient.GetStream()
        objData = objOwn
        Dim bytBuffer(4095) As Byte
        Try
            Do
                Dim intRead As Integer = objData.Read(bytBuffer, 0, bytBuffer.Length)
                If intRead <= 0 Then Exit Do
                Dim objTo As TcpClient = objStation
                If objTo Is Nothing Then Continue Do
                Report("PTT TRUE")
                objTo.GetStream().Write(bytBuffer, 0, intRead)
                Report("PTT FALSE")
                intBytesOut += intRead
                ReportBuffers()
            Loop
        Catch
        End Try
        If objData Is objOwn Then objData = Nothing
    End Sub

    Private Sub ServeStation(objClient As TcpClient)
        If Not blnListen Or objStation IsNot Nothing Then
            objClient.Close()
            Exit Sub
        End If
        Dim objStream As Stream = objClient.GetStream()
        Dim strCallsign As String = ReadLine(objStream)
        If strCallsign Is Nothing Then Exit Sub
        objStation = objClient
        Dim strStationCallsign As String = strCallsign.Trim.ToUpper
        intBytesIn = 0
        intBytesOut = 0
        objData = Nothing
        Report("NEWSTATE IRS")
        Report("CONNECTED " & strStationCallsign & " " & intBandwidth.ToString)
        Dim bytBuffer(4095) As Byte
        Try
            Do
                Dim intRead As Integer = objStream.Read(bytBuffer, 0, bytBuffer.Length)
                If intRead <= 0 Then Exit Do
                'The program opens the data port once it is told of the connection
                For intWait As Integer = 1 To 100
                    If objData IsNot Nothing Then Exit For
                    Thread.Sleep(50)
                Next
                objData.Write(bytBuffer, 0, intRead)
                intBytesIn += intRead
                ReportBuffers()
            Loop
        Catch
        End Try
        EndStation(objClient)
    End Sub

    'Ends the given station, or the one connected now
    Private Sub EndStation(Optional objWhich As TcpClient = Nothing)
        Dim objOld As TcpClient = objStation
        If objOld Is Nothing OrElse (objWhich IsNot Nothing AndAlso objWhich IsNot objOld) Then Exit Sub
        If Interlocked.CompareExchange(objStation, Nothing, objOld) IsNot objOld Then Exit Sub
        objOld.Close()
        Report("NEWSTATE Disconnecting")
        Report("NEWSTATE Disconnected")
        Report("DISCONNECTED")
    End Sub

End Module
