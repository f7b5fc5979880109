''' <summary>
''' Tests the Scheduler, the Radio dialog and ChannelsReport through shared state.
''' Scheduler.Intervals holds the channels that the dialog saves to the INI file and that
''' GetSavedIntervals loads back. RefreshThisHoursChannel picks the interval covering the current
''' UTC hour, tuning the radio to its frequency and giving its mode to the TNC. ChannelsReport sends
''' the intervals as UDP datagrams to port 8778, where ListenForReports listens after resetting all
''' six intervals.
''' </summary>
Public Class ScheduleTests

    <Fact>
    Public Sub TheDialogSavesTheScheduleWhichIsLoadedAgainAndClosingHidesIt()
        Dim strFolder As String = NewProgramFolder()
        Dim dlgScheduler As New Scheduler
        dlgScheduler.Show()
        dlgScheduler.txtHertz(1).Text = "14103500"
        dlgScheduler.cmbMode(1).Text = "500"
        dlgScheduler.nudStartHour(1).Value = 6
        dlgScheduler.nudStopHour(1).Value = 18
        ' Set beforehand so the test can see that Update clears it as well as hiding the dialog.
        blnDialogOpen = True
        dlgScheduler.btnUpdate.PerformClick()

        Assert.False(dlgScheduler.Visible)
        Assert.False(dlgScheduler.IsDisposed)
        Assert.False(blnDialogOpen)
        ' The interval is blanked before the reload, so its values can only come from the saved
        ' file.
        Scheduler.Intervals(1) = New Scheduler.Interval
        objINIFile = New INIFile(strFolder & "RMS WINMOR.ini")
        Scheduler.GetSavedIntervals()
        Assert.Equal(14103500, Scheduler.Intervals(1).Hertz)
        Assert.Equal("500", Scheduler.Intervals(1).Mode)
        Assert.Equal({6, 18}, {Scheduler.Intervals(1).StartHour, Scheduler.Intervals(1).StopHour})
    End Sub

    <Fact>
    Public Sub TheCurrentHoursIntervalGoesOnTheRadioAndTheTNC()
        NewProgramFolder()
        Dim intHour As Integer = Date.UtcNow.Hour
        Scheduler.Intervals(1) = New Scheduler.Interval With {.Hertz = 0, .Mode = "1600"}
        ' Interval 2 starts an hour ahead, and interval 3 runs from an hour back to an hour ahead,
        ' wrapping past midnight. At 23 UTC, interval 3 covers 22 to 0 and interval 2 covers 0 to
        ' 1, so only interval 3 holds the current hour.
        Scheduler.Intervals(2) = New Scheduler.Interval With {.Hertz = 7103500, .Mode = "1600", .StartHour = (intHour + 1) Mod 24, .StopHour = (intHour + 2) Mod 24}
        Scheduler.Intervals(3) = New Scheduler.Interval With {.Hertz = 14103500, .Mode = "500", .StartHour = (intHour + 23) Mod 24, .StopHour = (intHour + 1) Mod 24}
        Dim lstFrames As List(Of Byte()) = NewRadioViaTNC("Icom Amateur Radios", "94")
        OpenTNC(8630)

        Scheduler.RefreshThisHoursChannel()

        Assert.Equal(3, intCurrentInterval)
        Assert.Equal(14103500, intFrequency)
        Assert.Contains(BitConverter.ToString(Latin1("#TRX T ")) & "-FE-FE-94-F1-05-00-20-10-14-00-FD", lstFrames.Select(Function(bytFrame) BitConverter.ToString(bytFrame)))
        ' The TNC bandwidth follows the 500 mode of the chosen interval only after a delay, hence
        ' the wait.
        Assert.True(WaitFor(Function() objWINMOR.Bandwidth = 500))
        Assert.Contains("B 14103.5 kHz|G WINMOR 500", MainDisplay())
        CloseTNC()
    End Sub

    <Fact>
    Public Sub AnIcomMarineRadioIsTunedWithADecimalPointUnderACommaLocale()
        NewProgramFolder()
        Dim lstFrames As List(Of Byte()) = NewRadioViaTNC("Icom HF Marine Radios", "01")
        Dim objCulture As Globalization.CultureInfo = Thread.CurrentThread.CurrentCulture
        ' de-DE writes decimals with a comma, so the expected 7.102000 shows that the frequency is
        ' formatted with a point. It is also 1500 Hz below the 7103500 asked for.
        Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            objRadio.SetFrequency(7103500)
        Finally
            Thread.CurrentThread.CurrentCulture = objCulture
        End Try
        Assert.Contains(lstFrames, Function(bytFrame) Latin1(bytFrame).StartsWith("$PICOA,90,01,RXF,7.102000*"))
    End Sub

    <Fact>
    Public Sub TheRadioDialogSavesItsSettings()
        Dim strFolder As String = NewProgramFolder()
        Dim dlgRadio As New Radio()
        dlgRadio.Show()
        dlgRadio.cmbModel.Text = "Kenwood Radios"
        dlgRadio.cmbControlBaud.Text = "19200"
        dlgRadio.btnUpdate.PerformClick()

        objINIFile = New INIFile(strFolder & "RMS WINMOR.ini")
        Assert.Equal("Kenwood Radios", objINIFile.GetString("WINMOR", "Model", ""))
        Assert.Equal(19200, objINIFile.GetInteger("WINMOR", "Control Baud", 0))
    End Sub

    <Fact>
    Public Sub TheRadioDialogsCloseButtonLeavesTheFormThatOpenedItEnabled()
        NewProgramFolder()
        Dim dlgScheduler As New Scheduler
        dlgScheduler.Show()
        objRadio = New Radio()
        ' The timer clicks Close half a second after btnRadio opens the dialog. This ends the
        ' dialog so the asserts can check that the Scheduler is enabled again.
        Dim tmrClose As New Windows.Forms.Timer With {.Interval = 500}
        AddHandler tmrClose.Tick, Sub()
                                      tmrClose.Stop()
                                      objRadio.btnClose.PerformClick()
                                  End Sub
        tmrClose.Start()

        dlgScheduler.btnRadio.PerformClick()

        Assert.False(objRadio.Visible)
        Assert.True(dlgScheduler.Enabled)
        dlgScheduler.Dispose()
    End Sub

End Class

Public Class ReportTests

    ''' <summary>Sets the schedule to these intervals, the rest empty, and listens on the reports port.</summary>
    Private Shared Function ListenForReports(ParamArray objIntervals() As Scheduler.Interval) As UdpClient
        NewProgramFolder()
        ' Each slot past those given is reset to an empty 1600 interval, so no channel is left
        ' over from an earlier test.
        For i As Integer = 1 To 6
            Scheduler.Intervals(i) = If(i <= objIntervals.Length, objIntervals(i - 1), New Scheduler.Interval With {.Mode = "1600"})
        Next
        objWINMOR = New WINMOR()
        Dim objListener As New UdpClient(New IPEndPoint(IPAddress.Loopback, 8778))
        objListener.Client.ReceiveTimeout = 40000
        Return objListener
    End Function

    <Fact>
    Public Sub TheSchedulesChannelsAreReportedAndRemoved()
        Dim lstDatagrams As New List(Of String)
        Using objListener As UdpClient = ListenForReports(
                New Scheduler.Interval With {.Hertz = 14103500, .Mode = "1600", .StartHour = 0, .StopHour = 12},
                New Scheduler.Interval With {.Hertz = 14103520, .Mode = "1600", .StartHour = 12, .StopHour = 23},
                New Scheduler.Interval With {.Hertz = 7103500, .Mode = "500", .StartHour = 0, .StopHour = 6})
            Dim objReport As New ChannelsReport
            Do
                lstDatagrams.Add(Latin1(objListener.Receive(Nothing)))
            Loop Until lstDatagrams.Last.StartsWith("03")
            objReport.RemoveChannels()
            lstDatagrams.Add(Latin1(objListener.Receive(Nothing)))
            objReport.Close()
        End Using

        ' The 14103500 and 14103520 intervals, both in mode 1600, come out as one datagram listing
        ' both hour ranges. The 500 interval gets a datagram of its own, and the two modes appear
        ' as 22 and 21.
        Assert.Contains("02'K1ABC-5', 'K1ABC', 'FN42AA', 14103500, 22, 0, 100, 25, 0, 000, '0-12,12-23', 1", lstDatagrams)
        Assert.Contains("02'K1ABC-5', 'K1ABC', 'FN42AA', 7103500, 21, 0, 100, 25, 0, 000, '0-6', 1", lstDatagrams)
        ' The last two datagrams must be the 03 that ends the loop and the 04 sent by
        ' RemoveChannels.
        Assert.Equal({"03K1ABC-5", "04K1ABC-5"}, lstDatagrams.Skip(lstDatagrams.Count - 2))
    End Sub

    <Fact>
    Public Sub RemovingTheChannelsStopsAReportUnderWay()
        Dim lstDatagrams As New List(Of String)
        Using objListener As UdpClient = ListenForReports(New Scheduler.Interval With {.Hertz = 14103500, .Mode = "1600", .StartHour = 0, .StopHour = 12})
            Dim objReport As New ChannelsReport
            Assert.StartsWith("02", Latin1(objListener.Receive(Nothing)))
            objReport.RemoveChannels()
            objListener.Client.ReceiveTimeout = 10000
            Try
                Do
                    lstDatagrams.Add(Latin1(objListener.Receive(Nothing)))
                Loop
            Catch ex As SocketException
            End Try
            objReport.Close()
        End Using

        ' After RemoveChannels is called mid-report, no further 02 or 03 arrives. Only two 04
        ' datagrams come before the 10-second receive timeout throws.
        Assert.Equal({"04K1ABC-5", "04K1ABC-5"}, lstDatagrams)
    End Sub

End Class
