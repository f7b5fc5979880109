''' <summary>
''' Covers the Registration dialog, the choice of CMS site and the database link's replies. OK
''' stores the callsign, password, keycode and grid square in the INI file, and
''' ApplicationProperties.GetProperties reads them back, while Cancel stores nothing. The CMS tests
''' set the shared relay settings of SELSALORServers before a Main form or a new SELSALORServers
''' picks a site, then close that global instance. DatabaseAccessTests aims the private port of
''' WLWAccess at a thread that serves three connections.
''' </summary>
Public Class RegistrationTests

    <Fact>
    Public Sub OkStoresTheRegistrationWhichIsReadBack()
        Dim strFolder As String = NewProgramFolder()
        Dim dlgRegistration As New Registration
        dlgRegistration.Show()
        Assert.Equal("K1ABC", dlgRegistration.txtBaseCallsign.Text)
        ' Entered in lower case, yet W2ABC is expected back, so either OK or the reload
        ' upper-cases it.
        dlgRegistration.txtBaseCallsign.Text = "w2abc"
        dlgRegistration.txtPassword.Text = "newpass"
        dlgRegistration.txtKeycode.Text = "9999"
        dlgRegistration.txtSiteGridSquare.Text = "FN31PR"
        dlgRegistration.btnOK.PerformClick()

        ' The globals are blanked and the INI file reopened, so the values can only come from
        ' disk.
        strBaseCallsign = ""
        strSiteGridSquare = ""
        objINIFile = New INIFile(strFolder & "RMS WINMOR.ini")
        ApplicationProperties.GetProperties()
        Assert.Equal({"W2ABC", "newpass", "9999", "FN31PR"}, {strBaseCallsign, strPassword, strKeycode, strSiteGridSquare})
    End Sub

    <Fact>
    Public Sub CancelChangesNothing()
        Dim strFolder As String = NewProgramFolder()
        Dim dlgRegistration As New Registration
        dlgRegistration.Show()
        dlgRegistration.txtBaseCallsign.Text = "W2ABC"
        dlgRegistration.btnCancel.PerformClick()

        Assert.Equal("K1ABC", strBaseCallsign)
        ' Cancel leaves the global as it was and creates no INI file.
        Assert.False(File.Exists(strFolder & "RMS WINMOR.ini"))
    End Sub

End Class

<Collection("CMS")>
Public Class CMSSearchTests

    Private Function SiteShown(blnUseRMSRelay As Boolean) As String
        NewProgramFolder()
        SELSALORServers.UseRMSRelay = blnUseRMSRelay
        SELSALORServers.RMSRelayAddress = "127.0.0.1"
        ' Left Nothing so that TestSELSALORSites creates the instance, which the callers then
        ' close.
        objSELSALORServers = Nothing
        Dim frmMain As New Main
        CallPrivate(frmMain, "TestSELSALORSites")
        Return frmMain.lblCMSSiteUsed.Text
    End Function

    <Fact>
    Public Sub FindsTheCMSThroughTheRMSRelaySetting()
        Assert.Equal("RMS Relay 127.0.0.1", SiteShown(True))
        objSELSALORServers.Close()
    End Sub

    <Fact>
    Public Sub FindsACMSSiteByItsName()
        ' Without the relay, a CMS host name is shown, such as CMS site3.cms.example.
        Assert.Matches("^CMS site[1-4]\.cms\.example$", SiteShown(False))
        objSELSALORServers.Close()
    End Sub

    <Fact>
    Public Sub AnRMSRelayThatStopsAnsweringFailsOverToACMSSite()
        NewProgramFolder()
        SELSALORServers.UseRMSRelay = True
        SELSALORServers.RMSRelayAddress = "127.0.0.2"
        Dim objRelay As New TcpListener(IPAddress.Parse("127.0.0.2"), 8772)
        objRelay.Start()
        objSELSALORServers = New SELSALORServers
        Try
            'The relay answers the first test, then stops
            objRelay.AcceptTcpClient().Close()
            Assert.Equal("127.0.0.2", objSELSALORServers.GetCurrentCMSSite())
            objRelay.Stop()
            Assert.True(WaitFor(Function() objSELSALORServers.GetCurrentCMSSite().EndsWith(".cms.example"), 60))
        Finally
            objRelay.Stop()
            objSELSALORServers.Close()
        End Try
    End Sub

    <Fact>
    Public Sub NoCMSIsShownAsNoCMS()
        SELSALORServers.UseRMSRelay = False
        Dim frmMain As New Main
        ' Only the D No entry is queued, and UpdateConnectionLabels shows it as No CMS.
        queMainDisplay.Clear()
        queMainDisplay.Enqueue("D No")
        CallPrivate(frmMain, "UpdateConnectionLabels")
        Assert.Equal("No CMS", frmMain.lblCMSSiteUsed.Text)
    End Sub

    <Fact>
    Public Sub TheKeycodeCheckIsRefusedThroughTheCMSAndTheRMSRelay()
        Dim strFolder As String = NewProgramFolder()
        SELSALORServers.UseRMSRelay = False
        objSELSALORServers = New SELSALORServers
        Assert.True(WaitFor(Function() objSELSALORServers.IsCMSAvailable()))
        Assert.False(VerifyKeycode("K1ABC", "1234"))
        objSELSALORServers.Close()

        SELSALORServers.UseRMSRelay = True
        SELSALORServers.RMSRelayAddress = "127.0.0.1"
        objSELSALORServers = New SELSALORServers
        Assert.False(VerifyKeycode("K1ABC", "1234"))
        Assert.Contains("Keycode could not be verified", Events())
        ' A refused keycode leaves the Installation Code empty.
        Assert.Equal("", objINIFile.GetString("Site Properties", "Installation Code", ""))
        objSELSALORServers.Close()
    End Sub

End Class

Public Class DatabaseAccessTests

    'The database server played on a port of the test's own: each connection gets a challenge, then
    'the echo of its query, and the third a record longer than its length field
    Private Sub Serve(objListener As TcpListener)
        For intQuery As Integer = 1 To 3
            Using objClient As TcpClient = objListener.AcceptTcpClient(), objStream As NetworkStream = objClient.GetStream()
                objStream.Write(Latin1("12345"), 0, 5)
                Dim bytQuery(8191) As Byte
                Dim intRead As Integer = objStream.Read(bytQuery, 0, bytQuery.Length)
                ' The first 33 bytes of the query are dropped and the rest is echoed, so a 40-byte
                ' query leaves 7 characters.
                Dim strText As String = Latin1(bytQuery.Take(intRead).ToArray).Substring(33)
                ' A record is 08, then a seven-digit length, then the text. For a 7-character text
                ' this gives 080000007 followed by the text. The third connection always claims
                ' length 1, so its record is longer than it says.
                Dim strRecord As String = "08" & Format(If(intQuery = 3, 1, strText.Length), "0000000") & strText
                objStream.Write(Latin1(strRecord), 0, strRecord.Length)
                ' Shutting down the send side ends the reply. The read then waits until the client
                ' sends or closes, and only after that is the next connection accepted.
                objClient.Client.Shutdown(SocketShutdown.Send)
                objStream.Read(bytQuery, 0, bytQuery.Length)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub QueriesFollowOneAnotherAndARecordLongerThanItsLengthFails()
        Dim objListener As New TcpListener(IPAddress.Loopback, 0)
        objListener.Start()
        Dim thrServer As New Thread(Sub() Serve(objListener)) With {.IsBackground = True}
        thrServer.Start()
        Dim objAccess As New WLWAccess("K1ABC")
        ' The private objIpport property is fetched by reflection and aimed at the listener, whose
        ' port was chosen by the system because 0 was given.
        Dim objPort As nsoftware.IPWorks.Ipport = CType(GetType(WLWAccess).GetProperty("objIpport", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(objAccess), nsoftware.IPWorks.Ipport)
        objPort.RemoteHost = "127.0.0.1"
        objPort.RemotePort = CType(objListener.LocalEndpoint, IPEndPoint).Port
        Try
            Assert.True(objAccess.IsHostResponding())
            Assert.True(objAccess.IsHostResponding())
            ' The third reply carries the short length field, so IsHostResponding gives False.
            Assert.False(objAccess.IsHostResponding())
        Finally
            objAccess.Close()
            objListener.Stop()
        End Try
    End Sub

End Class
