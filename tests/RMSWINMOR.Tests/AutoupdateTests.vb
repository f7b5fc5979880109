Public Class AutoupdateTests

    <Fact>
    Public Sub ANewerVersionOnTheUpdateServerIsDownloadedMovedInPlaceAndRestarts()
        NewProgramFolder()
        Dim objFolder As New StartupFolder
        Dim strProgram As String = objFolder.Folder
        Dim strRoot As String = Path.Combine(Path.GetTempPath(), "ftproot-" & Guid.NewGuid.ToString("N"))
        Dim strRemote As String = Path.Combine(strRoot, "Autoupdate", "RMS WINMOR")
        Directory.CreateDirectory(strRemote)
        File.WriteAllText(Path.Combine(strRemote, "RMS WINMOR.dat"), "99.0.0.0|Update Notes.txt?Update Helper.dll")
        File.WriteAllText(Path.Combine(strRemote, "Update Notes.txt"), "notes")
        File.WriteAllText(Path.Combine(strRemote, "Update Helper.dll"), "helper")
        Dim objFTP As Process = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p 8777 -u Autoupdate -P ""<FTP_PASSWORD>"" -d """ & strRoot & """") With {.UseShellExecute = False, .RedirectStandardError = True})
        ' Cleared first so that the wait below only sees a restart asked for during this run.
        blnAutoupdateRestart = False
        Try
            Using objListener As New UdpClient(New IPEndPoint(IPAddress.Loopback, 8778))
                objListener.Client.ReceiveTimeout = 20000
                Dim objAutoupdate As New Autoupdate("K1ABC")
                Assert.Equal("00,K1ABC,RMS WINMOR,1.0.0.0", Latin1(objListener.Receive(Nothing)))
                Assert.True(WaitFor(Function() blnAutoupdateRestart, 60))
                objAutoupdate.Close()
            End Using
            Assert.Equal("notes", File.ReadAllText(strProgram & "Data/Update Notes.txt"))
            Assert.Equal("helper", File.ReadAllText(strProgram & "Update Helper.dll"))
        Finally
            objFTP.Kill()
            objFolder.Dispose()
            blnAutoupdateRestart = False
        End Try
    End Sub

End Class
