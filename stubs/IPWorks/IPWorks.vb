' Replacement for outside code: the nsoftware IPWorks components (Ipport, Udpport, Ftp) and the
' IPWorksZip Zip component, which no package registry serves. A small working stand-in on
' System.Net sockets, FtpWebRequest and System.IO.Compression, holding only the members that
' RMS WINMOR calls. Text and bytes map one to one: a byte is the character of the same code.

Namespace nsoftware.IPWorks

    Public Class IpportConnectedEventArgs
        Inherits EventArgs
        Public StatusCode As Integer
        Public Description As String
    End Class

    Public Class IpportDisconnectedEventArgs
        Inherits EventArgs
        Public StatusCode As Integer
        Public Description As String
    End Class

    Public Class IpportReadyToSendEventArgs
        Inherits EventArgs
    End Class

    Public Class IpportDataInEventArgs
        Inherits EventArgs
        Public TextB As Byte()

        Public ReadOnly Property Text As String
            Get
                Return Latin1.GetString(TextB)
            End Get
        End Property
    End Class

    Friend Module Latin1
        Public Function GetString(bytData As Byte()) As String
            Dim chrData(bytData.Length - 1) As Char
            For intIndex As Integer = 0 To bytData.Length - 1
                chrData(intIndex) = ChrW(bytData(intIndex))
            Next
            Return New String(chrData)
        End Function

        Public Function GetBytes(strText As String) As Byte()
            Dim bytData(strText.Length - 1) As Byte
            For intIndex As Integer = 0 To strText.Length - 1
                bytData(intIndex) = CByte(AscW(strText(intIndex)) And &HFF)
            Next
            Return bytData
        End Function
    End Module

    ''' <summary>A TCP client whose received data is raised from a background reader.</summary>
    Public Class Ipport
        Implements IDisposable

        Public Event OnConnected(sender As Object, e As IpportConnectedEventArgs)
        Public Event OnDisconnected(sender As Object, e As IpportDisconnectedEventArgs)
        Public Event OnReadyToSend(sender As Object, e As IpportReadyToSendEventArgs)
        Public Event OnDataIn(sender As Object, e As IpportDataInEventArgs)

        Public RemoteHost As String = ""
        Public RemotePort As Integer
        Public AcceptData As Boolean = True
        ''' <summary>
        ''' Linger and KeepAlive are stored but never applied to the socket, unlike IPWorks, where
        ''' they set the connection's linger and keep-alive behaviour.
        ''' </summary>
        Public Linger As Boolean = True
        Public KeepAlive As Boolean
        ''' <summary>
        ''' In IPWorks a Timeout of 0 makes calls return at once without blocking; here Connect
        ''' instead waits without limit.
        ''' </summary>
        Public Timeout As Integer = 60
        Public EOL As String = ""
        Public BytesSent As Integer

        Private objClient As TcpClient
        Private objStream As NetworkStream
        Private blnDisposed As Boolean

        Public Property Connected As Boolean
            Get
                Return objClient IsNot Nothing AndAlso objClient.Connected
            End Get
            Set(value As Boolean)
                If value Then
                    Connect(RemoteHost, RemotePort)
                Else
                    Disconnect()
                End If
            End Set
        End Property

        Public Function Config(strSetting As String) As String
            ' The setting is ignored and "" is returned, whereas IPWorks applies or reads the
            ' named configuration setting.
            Return ""
        End Function

        Public Sub Connect(strHost As String, intPort As Integer)
            Disconnect()
            RemoteHost = strHost
            RemotePort = intPort
            Dim objNew As New TcpClient(AddressFamily.InterNetwork)
            Dim objResult As IAsyncResult = objNew.BeginConnect(strHost, intPort, Nothing, Nothing)
            Dim intWait As Integer = If(Timeout > 0, Timeout * 1000, -1)
            If Not objResult.AsyncWaitHandle.WaitOne(intWait) Then
                objNew.Close()
                Throw New SocketException(CInt(SocketError.TimedOut))
            End If
            objNew.EndConnect(objResult)
            objNew.NoDelay = True
            objClient = objNew
            objStream = objNew.GetStream()
            Dim thrReader As New Thread(AddressOf ReadLoop)
            thrReader.IsBackground = True
            thrReader.Start(objNew)
            RaiseEvent OnConnected(Me, New IpportConnectedEventArgs With {.StatusCode = 0, .Description = "OK"})
            RaiseEvent OnReadyToSend(Me, New IpportReadyToSendEventArgs)
        End Sub

        Public Sub Disconnect()
            Dim objOld As TcpClient = objClient
            objClient = Nothing
            objStream = Nothing
            If objOld IsNot Nothing Then objOld.Close()
        End Sub

        Public WriteOnly Property DataToSend As String
            Set(value As String)
                DataToSendB = Latin1.GetBytes(value)
            End Set
        End Property

        Public WriteOnly Property DataToSendB As Byte()
            Set(value As Byte())
                If objStream Is Nothing Then Throw New InvalidOperationException("Not connected")
                SyncLock objStream
                    objStream.Write(value, 0, value.Length)
                End SyncLock
                BytesSent = value.Length
            End Set
        End Property

        Public Sub SendLine(strText As String)
            DataToSend = strText & If(EOL = "", vbCrLf, EOL)
        End Sub

        Private Sub ReadLoop(objState As Object)
            Dim objOwn As TcpClient = CType(objState, TcpClient)
            Dim bytBuffer(8191) As Byte
            Dim lstLine As New List(Of Byte)
            Try
                Dim objOwnStream As NetworkStream = objOwn.GetStream()
                Do
                    Dim intRead As Integer = objOwnStream.Read(bytBuffer, 0, bytBuffer.Length)
                    If intRead <= 0 Then Exit Do
                    ' With AcceptData False the bytes already read are discarded, while IPWorks
                    ' stops reading, so the data waits and arrives once AcceptData is True again.
                    If Not AcceptData Or blnDisposed Then Continue Do
                    If EOL = "" Then
                        Dim bytChunk(intRead - 1) As Byte
                        Array.Copy(bytBuffer, bytChunk, intRead)
                        RaiseDataIn(bytChunk)
                    Else
                        Dim bytEOL As Byte() = Latin1.GetBytes(EOL)
                        For intIndex As Integer = 0 To intRead - 1
                            lstLine.Add(bytBuffer(intIndex))
                            If EndsWith(lstLine, bytEOL) Then
                                lstLine.RemoveRange(lstLine.Count - bytEOL.Length, bytEOL.Length)
                                RaiseDataIn(lstLine.ToArray)
                                lstLine.Clear()
                            End If
                        Next
                    End If
                Loop
            Catch
            End Try
            If objClient Is objOwn Then
                Disconnect()
                If Not blnDisposed Then RaiseEvent OnDisconnected(Me, New IpportDisconnectedEventArgs With {.StatusCode = 0, .Description = "Closed"})
            End If
        End Sub

        'A fault in a handler is the caller's own; the connection goes on
        Private Sub RaiseDataIn(bytData As Byte())
            Try
                RaiseEvent OnDataIn(Me, New IpportDataInEventArgs With {.TextB = bytData})
            Catch
            End Try
        End Sub

        Private Shared Function EndsWith(lstData As List(Of Byte), bytEnd As Byte()) As Boolean
            If lstData.Count < bytEnd.Length Then Return False
            For intIndex As Integer = 1 To bytEnd.Length
                If lstData(lstData.Count - intIndex) <> bytEnd(bytEnd.Length - intIndex) Then Return False
            Next
            Return True
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            blnDisposed = True
            Disconnect()
        End Sub

    End Class

    ''' <summary>Sends each DataToSend as one datagram to RemoteHost:RemotePort.</summary>
    Public Class Udpport
        Implements IDisposable

        Public RemoteHost As String = ""
        Public RemotePort As Integer
        Public AcceptData As Boolean = True
        Private objClient As UdpClient

        ''' <summary>
        ''' This Udpport only sends: nothing receives datagrams and AcceptData is unused, unlike the
        ''' IPWorks Udpport, which raises DataIn for incoming packets.
        ''' </summary>
        Public Property Active As Boolean
            Get
                Return objClient IsNot Nothing
            End Get
            Set(value As Boolean)
                If value And objClient Is Nothing Then
                    objClient = New UdpClient(AddressFamily.InterNetwork)
                ElseIf Not value Then
                    Dim objOld As UdpClient = Interlocked.Exchange(objClient, Nothing)
                    If objOld IsNot Nothing Then objOld.Close()
                End If
            End Set
        End Property

        Public WriteOnly Property DataToSend As String
            Set(value As String)
                If objClient Is Nothing Then Throw New InvalidOperationException("Not active")
                Dim bytData As Byte() = Latin1.GetBytes(value)
                objClient.Send(bytData, bytData.Length, RemoteHost, RemotePort)
            End Set
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            Active = False
        End Sub

    End Class

    Public Enum FtpTransferModes
        tmDefault = 0
        tmASCII = 1
        tmBinary = 2
    End Enum

    Public Class FtpEndTransferEventArgs
        Inherits EventArgs
        Public Direction As Integer
    End Class

    Public Class FtpErrorEventArgs
        Inherits EventArgs
        Public ErrorCode As Integer
        Public Description As String
    End Class

    ''' <summary>An FTP client on FtpWebRequest; backslashes in paths are taken as separators.</summary>
    Public Class Ftp
        Implements IDisposable

        Public Event OnEndTransfer(sender As Object, e As FtpEndTransferEventArgs)
        Public Event OnError(sender As Object, e As FtpErrorEventArgs)

        Public Passive As Boolean = True
        Public TransferMode As FtpTransferModes
        Public User As String = ""
        Public Password As String = ""
        Public RemoteHost As String = ""
        Public RemotePort As Integer = 21
        Public RemotePath As String = ""
        Public RemoteFile As String = ""
        Public LocalFile As String = ""

        Private Function Request(strMethod As String, strFile As String) As FtpWebRequest
            Dim strPath As String = (RemotePath.Replace("\", "/").Trim("/"c) & "/" & strFile).Trim("/"c)
            Dim objRequest As FtpWebRequest = CType(WebRequest.Create("ftp://" & RemoteHost & ":" & RemotePort & "/" & strPath), FtpWebRequest)
            objRequest.Method = strMethod
            objRequest.Credentials = New NetworkCredential(User, Password)
            objRequest.UsePassive = Passive
            objRequest.UseBinary = TransferMode <> FtpTransferModes.tmASCII
            ' Each request opens its own connection with its own login, so Logon only checks that
            ' the server answers and Logoff has nothing to close, unlike IPWorks, which keeps one
            ' logged-in control connection until Logoff.
            objRequest.KeepAlive = False
            Return objRequest
        End Function

        Private Function Run(strMethod As String, strFile As String) As Byte()
            Try
                Using objResponse As WebResponse = Request(strMethod, strFile).GetResponse(), objData As New MemoryStream
                    objResponse.GetResponseStream().CopyTo(objData)
                    Return objData.ToArray
                End Using
            Catch ex As WebException
                RaiseEvent OnError(Me, New FtpErrorEventArgs With {.Description = ex.Message})
                ' The WebException is rethrown as it is and ErrorCode stays 0, whereas IPWorks
                ' methods throw IPWorksException carrying an error code.
                Throw
            End Try
        End Function

        Public Sub Logon()
            Run(WebRequestMethods.Ftp.PrintWorkingDirectory, "")
        End Sub

        Public Function FileExists() As Boolean
            Dim strNames As String = Latin1.GetString(Run(WebRequestMethods.Ftp.ListDirectory, ""))
            Return Array.IndexOf(strNames.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries), RemoteFile) >= 0
        End Function

        Public Sub Download()
            File.WriteAllBytes(LocalFile, Run(WebRequestMethods.Ftp.DownloadFile, RemoteFile))
            RaiseEvent OnEndTransfer(Me, New FtpEndTransferEventArgs With {.Direction = 1})
        End Sub

        Public Sub Logoff()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace

Namespace nsoftware.IPWorksZip

    ''' <summary>Reads a zip archive and extracts its entries by name.</summary>
    Public Class Zip
        Implements IDisposable

        Public ArchiveFile As String = ""
        Public ExtractToPath As String = ""
        Private lstNames As New List(Of String)

        Public Sub Scan()
            lstNames.Clear()
            Using objArchive As Compression.ZipArchive = Compression.ZipFile.OpenRead(ArchiveFile)
                For Each objEntry As Compression.ZipArchiveEntry In objArchive.Entries
                    lstNames.Add(objEntry.FullName)
                Next
            End Using
        End Sub

        Public ReadOnly Property FileCount As Integer
            Get
                Return lstNames.Count
            End Get
        End Property

        Public Function FileDecompressedName(intIndex As Integer) As String
            Return lstNames(intIndex)
        End Function

        Public Sub Extract(strName As String)
            Using objArchive As Compression.ZipArchive = Compression.ZipFile.OpenRead(ArchiveFile)
                Dim strTarget As String = Path.Combine(ExtractToPath, strName)
                Directory.CreateDirectory(Path.GetDirectoryName(strTarget))
                'A folder entry (its name ends in "/") only makes the folder
                If Not strName.EndsWith("/") Then Compression.ZipFileExtensions.ExtractToFile(objArchive.GetEntry(strName), strTarget, True)
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
