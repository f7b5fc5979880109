Option Compare Text
Imports RMS_WINMOR.Scheduler

Public Class ChannelsReport
    ''' <summary>
    ''' Background thread running UpdateRMSChannelsThread. Close and RemoveChannels abort and join
    ''' it before touching objUdpport, which the thread also uses.
    ''' </summary>
    Private thrReport As System.Threading.Thread
    ''' <summary>
    ''' Shared UDP port. The thread creates it when it is Nothing and disposes it after each hourly
    ''' pass.
    ''' </summary>
    Private objUdpport As nsoftware.IPWorks.Udpport
    Private strRecord As String
    ''' <summary>
    ''' One-shot timer that delays the first report by 20 seconds after construction.
    ''' </summary>
    Private WithEvents tmrStart As System.Timers.Timer

    Public Sub Close()
        Try
            ' Aborting and then joining waits for the thread to end before the port is disposed;
            ' errors during shutdown are ignored.
            If Not thrReport Is Nothing Then thrReport.Abort()
            If Not thrReport Is Nothing Then thrReport.Join()
            If Not objUdpport Is Nothing Then
                objUdpport.Dispose()
                objUdpport = Nothing
            End If
        Catch
        End Try
    End Sub

    Private Sub OnStart(ByVal s As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrStart.Elapsed
        ' Runs as a background thread, so it does not keep the process alive.
        thrReport = New System.Threading.Thread(AddressOf UpdateRMSChannelsThread)
        thrReport.IsBackground = True
        thrReport.Start()
    End Sub

    Public Sub New()
        tmrStart = New System.Timers.Timer
        tmrStart.AutoReset = False
        tmrStart.Interval = 20000
        tmrStart.Start()
    End Sub

    ''' <summary>
    ''' Stops the hourly reporting, then sends "04" plus the WINMOR callsign twice, five seconds
    ''' apart, on a new port. If the port cannot be opened, nothing is sent. The port stays open
    ''' afterwards until Close disposes it.
    ''' </summary>
    Public Sub RemoveChannels()

        If Not thrReport Is Nothing Then thrReport.Abort()
        If Not thrReport Is Nothing Then thrReport.Join()
        thrReport = Nothing

        If Not objUdpport Is Nothing Then
            objUdpport.Dispose()
            objUdpport = Nothing
        End If

        Try
            objUdpport = New nsoftware.IPWorks.Udpport
            objUdpport.RemoteHost = "reports.stationnet.example"
            objUdpport.RemotePort = 8778
            objUdpport.Active = True
        Catch  ' Suppress UDPPort open errors
            Exit Sub
        End Try

        Dim strMessage As String = "04" & objWINMOR.MyCallsign
        Try
            objUdpport.DataToSend = strMessage
            System.Threading.Thread.Sleep(5000)
            objUdpport.DataToSend = strMessage
            System.Threading.Thread.Sleep(1000)
        Catch
            queLogs.Enqueue("B[ChannelsReport.RemoveChannels] " & Err.Description)
        End Try

    End Sub

    ''' <summary>
    ''' Each hour, builds the channel list from the scheduler intervals and sends it by UDP, then
    ''' closes the port and sleeps. The loop ends only when the thread is aborted.
    ''' </summary>
    Private Sub UpdateRMSChannelsThread()
        Do
            Dim blnUpdateOk As Boolean
            If objUdpport Is Nothing Then
                Try
                    objUdpport = New nsoftware.IPWorks.Udpport
                    objUdpport.RemoteHost = "reports.stationnet.example"
                    objUdpport.RemotePort = 8778
                    objUdpport.Active = True
                    blnUpdateOk = True
                Catch
                    blnUpdateOk = False
                End Try
            End If

            Dim ColRMSEntries As New Dictionary(Of String, String)
            Dim i As Integer

            ' A zero first interval is taken as not yet loaded, so the saved intervals are read
            ' before the check below.
            If Intervals(1).Hertz = 0 Then
                queLogs.Enqueue("B[ChannelsReport.UpdateRMSChannelsThread] Interval(1).Hz=0, GetSavedIntervals")
                GetSavedIntervals()
            End If

            ' Sending goes ahead only when interval 1 is above 1.8 MHz; otherwise the pass only
            ' logs and skips sending.
            If Intervals(1).Hertz > 1800000 Then

                ' Remove and rebuild all channels
                For i = 1 To 6
                    Dim IntervalThis As Scheduler.Interval = Intervals(i)
                    ' Intervals 1 to 6 are scanned, and those at or below 1.8 MHz are skipped.
                    If IntervalThis.Hertz > 1800000 Then

                        ' Rounds the frequency to the nearest 100 Hz: 7,101,460 / 100 = 71,014.6,
                        ' which rounds to 71,015, and times 100 gives "7101500".
                        Dim strHz As String = CInt(100 * System.Math.Round(IntervalThis.Hertz / 100)).ToString
                        Dim strMode As String
                        ' Mode "1600" maps to code 22 and any other mode to 21, giving a key such
                        ' as "7101500.22".
                        If IntervalThis.Mode = "1600" Then strMode = "22" Else strMode = "21"

                        Dim strFrequency As String = strHz & "." & strMode
                        Dim strHours As String = IntervalThis.StartHour & "-" & IntervalThis.StopHour

                        ' Intervals sharing a frequency and mode are merged, so hours "0-6" and
                        ' "12-18" become "0-6,12-18".
                        If Not ColRMSEntries.ContainsKey(strFrequency) Then
                            ColRMSEntries.Add(strFrequency, strHours)
                        Else
                            Dim strValue = ColRMSEntries.Item(strFrequency)
                            ColRMSEntries.Remove(strFrequency)
                            strValue = strValue & "," & strHours
                            ColRMSEntries.Add(strFrequency, strValue)
                        End If
                    End If
                Next

                ' Do an update now and an update 5 seconds from now
                For intTimesToUpdate = 1 To 2
                    ' The outer loop sends the whole set of channel records twice, with a
                    ' five-second sleep after each pass.
                    For Each strKey In ColRMSEntries.Keys
                        Dim strArrFreqModes() As String = strKey.Split("."c)
                        Dim strHours As String = ColRMSEntries.Item(strKey)

                        Dim intChannelSource As Integer
                        ' The source code is 1, 3 or 4 by callsign kind; on the first record it
                        ' stays 0 when none of the checks match.
                        If IsValidHamCallsign(strBaseCallsign) Then
                            intChannelSource = 1
                        ElseIf IsValidMARSCallsign(strBaseCallsign) Then
                            intChannelSource = 3
                        ElseIf IsValidUKCadetCallsign(strBaseCallsign) Then
                            intChannelSource = 4
                        End If

                        If Not objWINMOR Is Nothing AndAlso Not objUdpport Is Nothing Then
                            If Not objUdpport.Active Then objUdpport.Active = True

                            ' Record fields in order: WINMOR callsign, base callsign, grid square,
                            ' rounded Hz, mode code, fixed values, merged hours and source code.
                            Dim strMessage As String = "02'" & objWINMOR.MyCallsign & "', '" & strBaseCallsign & "', '" & _
                            strSiteGridSquare & "', " & strArrFreqModes(0) & ", " & strArrFreqModes(1) & ", 0, 100, 25, 0, 000, '" & _
                            strHours & "', " & intChannelSource.ToString

                            Try
                                objUdpport.DataToSend = strMessage
                            Catch
                                queLogs.Enqueue("B[ChannelsReport.UpdateRMSChannelsThread A] " & Err.Description)
                            End Try
                        End If

                    Next
                    System.Threading.Thread.Sleep(5000)
                Next

                Try
                    If Not objWINMOR Is Nothing AndAlso Not objUdpport Is Nothing Then
                        ' After all records, "03" plus the WINMOR callsign is sent, two seconds
                        ' after the last pass.
                        Dim strMessage As String = "03" & objWINMOR.MyCallsign
                        System.Threading.Thread.Sleep(2000)
                        Try
                            objUdpport.DataToSend = strMessage
                        Catch
                            queLogs.Enqueue("B[ChannelsReport.UpdateRMSChannelsThread C] " & Err.Description)
                        End Try
                    End If
                Catch
                End Try
            Else
                queLogs.Enqueue("B[ChannelsReport.UpdateRMSChannelsThread] Interval(1).Hz=0, Abort Channels update")

            End If

            ' The port is released after each pass and recreated at the top of the next one.
            If Not objUdpport Is Nothing Then objUdpport.Dispose()
            objUdpport = Nothing
            ' Sleeps one hour (3,600,000 ms) before the next report.
            System.Threading.Thread.Sleep(60 * 60 * 1000)
        Loop
    End Sub

End Class
