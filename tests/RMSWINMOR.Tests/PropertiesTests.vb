''' <summary>
''' Tests the Properties dialog and the TNC start-up through the program's globals. Properties is
''' filled in and updated, then a fresh INIFile and WINMOR read the saved devices, port and site
''' settings back. TNCTests open the TNC, check its version event and registration file, and close
''' it. They also run the main form's speed test, show-TNC and disconnect menu handlers against a
''' simulated station.
''' </summary>
Public Class PropertiesTests

    <Fact>
    Public Sub UpdateSavesTheSitePropertiesAndTheDevicesWhichWINMORReadsBack()
        Dim strFolder As String = NewProgramFolder()
        objWINMOR = New WINMOR()
        Dim dlgProperties As New Properties
        dlgProperties.Show()
        Assert.Equal(1, dlgProperties.cmbCapture.Items.Count)
        Assert.Equal(1, dlgProperties.cmbPlayback.Items.Count)
        Assert.Equal("K1ABC-5", dlgProperties.txtMyCallsign.Text)

        dlgProperties.cmbCapture.SelectedIndex = 0
        dlgProperties.cmbPlayback.SelectedIndex = 0
        dlgProperties.txtSignonText.Text = "Test Site"
        dlgProperties.nudMaxConnectTime.Value = 60
        dlgProperties.nudCommandPort.Value = 8700
        dlgProperties.btnUpdate.PerformClick()

        ' A new INIFile and WINMOR read from disk, so the asserts check what btnUpdate wrote
        ' rather than values still held in memory.
        objINIFile = New INIFile(strFolder & "RMS WINMOR.ini")
        Dim objRead As New WINMOR()
        Assert.Equal("Stand-in Microphone-d2", objRead.CaptureDevice)
        Assert.Equal("Stand-in Speakers-b1", objRead.PlaybackDevice)
        Assert.Equal(8700, objRead.TCPPort)
        Assert.Equal("Test Site", objINIFile.GetString("Site Properties", "Signon Text", ""))
        Assert.Equal(60, objINIFile.GetInteger("Site Properties", "Daily User Time Limit", 0))
    End Sub

End Class

<Collection("CMS")>
Public Class TNCTests

    <Fact>
    Public Sub OpenSetsUpTheTNCShowsItsVersionAndCloseEndsIt()
        NewProgramFolder()
        'The process id saved by an earlier run now belongs to another program
        Dim objOther As Process = Process.Start(New ProcessStartInfo("sleep", "60") With {.UseShellExecute = False})
        objINIFile.WriteInteger("WINMOR TNC", "Process Id", objOther.Id)
        OpenTNC(8600)
        Dim intProcessId As Integer = intTNCProcessId
        Assert.Contains("G *** TNC Version ", Events())
        Assert.True(File.Exists(strExecutionDirectory & "WINMOR TNC.reg"))
        ' OpenTNC must leave alone the unrelated process whose id it found saved under Process Id.
        Assert.False(objOther.HasExited)
        objOther.Kill()

        CloseTNC()
        ' Once CloseTNC returns, no running process may still have the id that OpenTNC recorded.
        Assert.True(Process.GetProcesses().All(Function(p) p.Id <> intProcessId))
    End Sub

    <Fact>
    Public Sub MenuCommandsRunTheSpeedTestShowTheTNCAndDisconnectAStation()
        NewProgramFolder()
        SELSALORServers.UseRMSRelay = True
        SELSALORServers.RMSRelayAddress = "127.0.0.1"
        objSELSALORServers = New SELSALORServers
        OpenTNC(8610)
        Dim frmMain As New Main

        CallPrivate(frmMain, "mnuSpeedTest_Click", Nothing, EventArgs.Empty)
        Assert.True(WaitFor(Function() Events().Contains("P +++ DSP speed test results: ")))

        CallPrivate(frmMain, "mnuShowTNC_Click", Nothing, EventArgs.Empty)
        Assert.Equal("True", New INIFile(strExecutionDirectory & "RMS WINMOR.ini").GetString("WINMOR TNC", "Show TNC", ""))

        Using objStation As New Station(8610, "K2XYZ")
            Assert.True(WaitFor(Function() blnConnected))
            ' With a station connected, the disconnect menu must close the station's link and a
            ' Session line must reach the events.
            CallPrivate(frmMain, "mnuDisconnect_Click", Nothing, EventArgs.Empty)
            Assert.True(WaitFor(Function() objStation.Closed))
            Assert.True(WaitFor(Function() Events().Contains("Session:")))
        End Using

        Dim dlgAbout As New About
        Assert.Equal("RMS WINMOR version 1.0.0.0", dlgAbout.lblProduct.Text)
        Assert.StartsWith("WINMOR TNC version ", dlgAbout.lblTNCVersion.Text)
        CloseTNC()
        objSELSALORServers.Close()
    End Sub

End Class
