' Stand-in for the CMS and the RMS Relay, the servers RMS WINMOR logs in to; the real ones can't be
' had. A plain server on 127.0.0.1. Usage: "CMS.exe <telnet password> [inbox folder] [outbox folder]".
' Port 8772 (telnet): "#" gets "#"; otherwise a Callsign and Password login, then a plain message
' exchange: proposals from the station are accepted and their messages stored in the inbox folder,
' and each file in the outbox folder is offered to the station and sent once it accepts.
' Port 8775 (database): "#" gets "#"; every query is refused, so no keycode is ever confirmed.

Module CMS

    Private strPassword As String
    Private strInbox As String
    Private strOutbox As String

    Sub Main(strArgs As String())
        strPassword = If(strArgs.Length > 0, strArgs(0), "")
        strInbox = Path.GetFullPath(If(strArgs.Length > 1, strArgs(1), "Inbox"))
        strOutbox = Path.GetFullPath(If(strArgs.Length > 2, strArgs(2), "Outbox"))
        Directory.CreateDirectory(strInbox)
        Directory.CreateDirectory(strOutbox)
        Dim objDatabase As New TcpListener(IPAddress.Loopback, 8775)
        objDatabase.Start()
        Dim thrDatabase As New Thread(Sub() AcceptLoop(objDatabase, AddressOf ServeDatabase))
        thrDatabase.IsBackground = True
        thrDatabase.Start()
        Dim objTelnet As New TcpListener(IPAddress.Loopback, 8772)
        objTelnet.Start()
        Console.WriteLine("CMS stand-in listening on 127.0.0.1:8772 and 127.0.0.1:8775")
        AcceptLoop(objTelnet, AddressOf ServeTelnet)
    End Sub

    Private Sub AcceptLoop(objListener As TcpListener, objServe As Action(Of TcpClient))
        Do
            Dim objClient As TcpClient = objListener.AcceptTcpClient()
            Dim thrClient As New Thread(Sub()
                                            Try
                                                objServe(objClient)
                                            Catch
                                            End Try
                                            objClient.Close()
                                        End Sub)
            thrClient.IsBackground = True
            thrClient.Start()
        Loop
    End Sub

    Private Sub Send(objStream As Stream, strText As String)
        Dim bytText As Byte() = Latin1(strText)
        objStream.Write(bytText, 0, bytText.Length)
    End Sub

    Private Function Latin1(strText As String) As Byte()
        Return Text.Encoding.GetEncoding(28591).GetBytes(strText)
    End Function

    Private Function ReadLine(objStream As Stream) As String
        Dim sbdLine As New Text.StringBuilder
        Do
            Dim intByte As Integer = objStream.ReadByte()
            If intByte < 0 Then Return Nothing
            If intByte = 13 Then Return sbdLine.ToString
            If intByte <> 10 Then sbdLine.Append(ChrW(intByte))
        Loop
    End Function

    Private Function ReadByte(objStream As Stream) As Integer
        Dim intByte As Integer = objStream.ReadByte()
        If intByte < 0 Then Throw New EndOfStreamException
        Return intByte
    End Function

    'A probe sends "#" at once; any other client is left to speak after the server
    Private Function IsProbe(objClient As TcpClient) As Boolean
        If Not objClient.Client.Poll(500000, SelectMode.SelectRead) Then Return False
        If objClient.GetStream().ReadByte() <> AscW("#"c) Then Return False
        Send(objClient.GetStream(), "#" & vbCr)
        Return True
    End Function

    Private Sub ServeDatabase(objClient As TcpClient)
        If IsProbe(objClient) Then Exit Sub
        Dim objStream As Stream = objClient.GetStream()
        Send(objStream, CStr(New Random().Next(100000, 999999999)))
        Dim sbdHeader As New Text.StringBuilder
        Do While sbdHeader.Length < 33
            sbdHeader.Append(ChrW(ReadByte(objStream)))
        Loop
        For intIndex As Integer = 1 To CInt(sbdHeader.ToString.Substring(2, 7))
            ReadByte(objStream)
        Next
        Dim strRefusal As String = "Request refused by the CMS stand-in"
        Send(objStream, "00" & Format(strRefusal.Length, "0000000") & strRefusal)
        Thread.Sleep(500)
    End Sub

    Private Sub ServeTelnet(objClient As TcpClient)
        If IsProbe(objClient) Then Exit Sub
        Dim objStream As Stream = objClient.GetStream()
        Send(objStream, "Callsign :" & vbCr)
        Dim strCallsign As String = ReadLine(objStream)
        Send(objStream, "Password :" & vbCr)
        Dim strLogin As String = ReadLine(objStream)
        If strCallsign Is Nothing Or strLogin Is Nothing OrElse strLogin.Split(" "c)(0) <> strPassword Then
            Send(objStream, "*** Login refused" & vbCr)
            Exit Sub
        End If
        Send(objStream, "[CMS-1.0-B2FHM$]" & vbCr & "CMS>" & vbCr)
        Dim lstProposals As New List(Of String)
        Dim lstOffered As New List(Of String)
        Do
            Dim strLine As String = ReadLine(objStream)
            If strLine Is Nothing Then Exit Sub
            If strLine.StartsWith("FC ") Then
                lstProposals.Add(strLine)
            ElseIf strLine.StartsWith("F>") Then
                ' Every pending proposal is answered "Y" without checking the checksum on the F>
                ' line, which the B2F protocol has the receiver verify before answering.
                Send(objStream, "FS " & New String("Y"c, lstProposals.Count) & vbCr)
                For Each strProposal As String In lstProposals
                    File.WriteAllBytes(Path.Combine(strInbox, strProposal.Split(" "c)(2) & ".b2f"), ReceiveMessage(objStream))
                Next
                lstProposals.Clear()
                lstOffered = Offer(objStream)
            ElseIf strLine.StartsWith("FS ") Then
                Dim strAnswers As String = strLine.Substring(3).Trim
                'The program turns to binary just after it relays the answer; a network would take longer than this
                Thread.Sleep(300)
                For intIndex As Integer = 0 To lstOffered.Count - 1
                    If intIndex < strAnswers.Length AndAlso (strAnswers(intIndex) = "Y"c Or strAnswers(intIndex) = "+"c) Then
                        SendMessage(objStream, lstOffered(intIndex))
                    End If
                Next
                lstOffered.Clear()
            ElseIf strLine = "FF" Then
                lstOffered = Offer(objStream, True)
                If lstOffered.Count = 0 Then Exit Sub
            End If
        Loop
    End Sub

    'Proposes each outbox file; with nothing to send, ends the exchange with FF, or FQ after the station's FF
    Private Function Offer(objStream As Stream, Optional blnStationDone As Boolean = False) As List(Of String)
        Dim lstFiles As New List(Of String)(Directory.GetFiles(strOutbox))
        If lstFiles.Count = 0 Then
            Send(objStream, If(blnStationDone, "FQ", "FF") & vbCr)
            Return lstFiles
        End If
        Dim sbdBlock As New Text.StringBuilder
        For Each strFile As String In lstFiles
            Dim strMID As String = Path.GetFileNameWithoutExtension(strFile)
            Dim intLength As Long = New FileInfo(strFile).Length
            ' B2F gives a message's uncompressed then compressed size here; both are the file
            ' length, and the file is sent as stored, with no compression step.
            sbdBlock.Append("FC EM " & strMID & " " & intLength & " " & intLength & " 0" & vbCr)
        Next
        Dim intSum As Integer
        For Each bytByte As Byte In Latin1(sbdBlock.ToString)
            intSum += bytByte
        Next
        Send(objStream, sbdBlock.ToString & "F> " & Hex((-intSum) And &HFF).PadLeft(2, "0"c) & vbCr)
        Return lstFiles
    End Function

    'A message: SOH, header length, title NUL, offset NUL; STX blocks of length and data; EOT and checksum
    Private Function ReceiveMessage(objStream As Stream) As Byte()
        Do While ReadByte(objStream) <> 1
        Loop
        For intIndex As Integer = 1 To ReadByte(objStream)
            ReadByte(objStream)
        Next
        Dim objData As New MemoryStream
        Do
            Dim intType As Integer = ReadByte(objStream)
            If intType = 4 Then
                ' The checksum byte after EOT is read and thrown away, not verified as B2F has the
                ' receiver do.
                ReadByte(objStream)
                Return objData.ToArray
            End If
            Dim intLength As Integer = ReadByte(objStream)
            If intLength = 0 Then intLength = 256
            For intIndex As Integer = 1 To intLength
                objData.WriteByte(CByte(ReadByte(objStream)))
            Next
        Loop
    End Function

    Private Sub SendMessage(objStream As Stream, strFile As String)
        Dim bytData As Byte() = File.ReadAllBytes(strFile)
        Dim strTitle As String = Path.GetFileNameWithoutExtension(strFile)
        Dim objBlock As New MemoryStream
        objBlock.WriteByte(1)
        objBlock.WriteByte(CByte(strTitle.Length + 3))
        objBlock.Write(Latin1(strTitle & ChrW(0) & "0" & ChrW(0)), 0, strTitle.Length + 3)
        Dim intSum As Integer
        For intStart As Integer = 0 To bytData.Length - 1 Step 250
            Dim intLength As Integer = Math.Min(250, bytData.Length - intStart)
            objBlock.WriteByte(2)
            objBlock.WriteByte(CByte(intLength))
            objBlock.Write(bytData, intStart, intLength)
            For intIndex As Integer = intStart To intStart + intLength - 1
                intSum += bytData(intIndex)
            Next
        Next
        objBlock.WriteByte(4)
        objBlock.WriteByte(CByte((-intSum) And &HFF))
        objStream.Write(objBlock.ToArray, 0, CInt(objBlock.Length))
        File.Delete(strFile)
    End Sub

End Module
