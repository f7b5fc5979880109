''' <summary>
''' Runs a whole B2F session through the TNC. A Station on port 8620 signs on as K2XYZ and receives
''' the banner, the signon text and the remaining time. It proposes one message and sends its block,
''' takes the message waiting in the outbox of the CMSServer fixture, and ends with FF and FQ. The
''' CMS inbox, the main display and the daily roster are then checked, and a second session with
''' 1800 already logged that day is refused.
''' </summary>
<Collection("CMS")>
Public Class SessionTests

    Private ReadOnly objCMS As CMSServer

    Public Sub New(objServer As CMSServer)
        objCMS = objServer
    End Sub

    'One B2F message: SOH, header, STX block, EOT and checksum
    Private Shared Function MessageBlock(strTitle As String, bytData As Byte()) As Byte()
        ' The title length is given plus 3, counting the two NULs and the 0 that follow the title.
        Dim lstBlock As New List(Of Byte) From {1, CByte(strTitle.Length + 3)}
        lstBlock.AddRange(Latin1(strTitle & ChrW(0) & "0" & ChrW(0)))
        lstBlock.Add(2)
        ' CByte limits one block to 255 data bytes, which the 200-byte messages fit.
        lstBlock.Add(CByte(bytData.Length))
        lstBlock.AddRange(bytData)
        lstBlock.Add(4)
        ' The checksum is the low byte of the negated byte sum. For bytes 0 to 199 the sum is
        ' 19900, which is 188 mod 256, so the checksum is 68.
        lstBlock.Add(CByte((-bytData.Sum(Function(b) CInt(b))) And &HFF))
        Return lstBlock.ToArray
    End Function

    <Fact>
    Public Sub ASessionRelaysMessagesBothWaysAndIsChargedToTheDailyRoster()
        NewProgramFolder()
        File.WriteAllText(strDataDirectory & "Banner.txt", "Welcome to the test site")
        SELSALORServers.UseRMSRelay = True
        SELSALORServers.RMSRelayAddress = "127.0.0.1"
        objSELSALORServers = New SELSALORServers
        Dim bytToCMS As Byte() = Enumerable.Range(0, 200).Select(Function(i) CByte(i)).ToArray
        Dim bytFromCMS As Byte() = Enumerable.Range(0, 200).Select(Function(i) CByte(255 - i)).ToArray
        File.WriteAllBytes(Path.Combine(objCMS.Outbox, "FROMCMS1.b2f"), bytFromCMS)
        OpenTNC(8620)

        Using objStation As New Station(8620, "K2XYZ")
            ' Each wait message appends Events(), so a failing step shows what the program logged.
            Assert.True(WaitFor(Function() objStation.Received.Contains("CMS>")), "step 1: " & Events())
            Assert.Contains(strSignonText & " (FN42AA)", objStation.Received)
            Assert.Contains("Welcome to the test site", objStation.Received)
            Assert.Contains("30 Minutes remaining", objStation.Received)

            objStation.Send("[Test-1.0-B2FHM$]" & vbCr & "; K1ABC-5 DE K2XYZ (FN20AA)" & vbCr)
            objStation.Send("FC EM TOCMS1 200 200 0" & vbCr & "F> 00" & vbCr)
            Assert.True(WaitFor(Function() objStation.Received.Contains("FS Y")), "step 2: " & Events())
            objStation.Send(MessageBlock("To CMS", bytToCMS))
            Assert.True(WaitFor(Function() objStation.Received.Contains("FC EM FROMCMS1")), "step 3: " & Events())
            objStation.Send("FS Y" & vbCr)
            Assert.True(WaitFor(Function() objStation.Received.Contains(Latin1(bytFromCMS))), "step 4: " & Events())
            objStation.Send("FF" & vbCr)
            Assert.True(WaitFor(Function() objStation.Received.Contains("FQ")), "step 5: " & Events())
            Assert.True(WaitFor(Function() Events().Contains("G ***  Session:"), 30))
        End Using

        Assert.Equal(bytToCMS, File.ReadAllBytes(Path.Combine(objCMS.Inbox, "TOCMS1.b2f")))
        Assert.Contains("C FN20AA", MainDisplay())
        Dim strRoster As String = strLogDirectory & "DailyRoster " & Format(Date.UtcNow, "yyyyMMdd") & ".log"
        Assert.StartsWith("K2XYZ, ", File.ReadAllText(strRoster))

        'A second session past the daily limit is ended
        File.WriteAllText(strRoster, "K2XYZ, " & TimestampEx() & ", 1800" & vbCrLf)
        Using objStation As New Station(8620, "K2XYZ")
            Assert.True(WaitFor(Function() objStation.Received.Contains("Daily time limit exceeded")), "step 6: " & Events())
            Assert.True(WaitFor(Function() objStation.Closed))
        End Using
        CloseTNC()
        objSELSALORServers.Close()
    End Sub

End Class
