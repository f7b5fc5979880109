' Shared set-up: a program folder of the tests' own, the program's globals pointed at it, the
' stand-ins started, and a radio station played on the TNC stand-in's radio port.

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module TestSupport

    Public ReadOnly OutputDirectory As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "/"

    Public Function NewProgramFolder() As String
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "rmswinmor-" & Guid.NewGuid.ToString("N")) & "/"
        Directory.CreateDirectory(strFolder & "Data")
        Directory.CreateDirectory(strFolder & "Logs")
        File.Copy(OutputDirectory & "WINMOR TNC.exe", strFolder & "WINMOR TNC.exe")
        strExecutionDirectory = strFolder
        strDataDirectory = strFolder & "Data/"
        strLogDirectory = strFolder & "Logs/"
        objINIFile = New INIFile(strFolder & "RMS WINMOR.ini")
        strBaseCallsign = "K1ABC"
        strPassword = "secret"
        strKeycode = "1234"
        strSiteGridSquare = "FN42AA"
        intDefaultMaxConnectTime = 30
        intLogsTTLWeeks = 2
        RangeBearing.strDistanceUnits = "Kilometers"
        blnConnected = False
        blnRestarting = False
        blnDialogOpen = False
        blnInVSDevelopment = True
        objWINMOR = Nothing
        objRadio = Nothing
        objScheduler = Nothing
        queEvents.Clear()
        queMainDisplay.Clear()
        queMainStatus.Clear()
        Return strFolder
    End Function

    Public Function WaitFor(objCondition As Func(Of Boolean), Optional intSeconds As Integer = 20) As Boolean
        Dim dttUntil As Date = Now.AddSeconds(intSeconds)
        Do Until objCondition()
            If Now > dttUntil Then Return False
            Thread.Sleep(50)
        Loop
        Return True
    End Function

    Public Function Events() As String
        Return String.Join("", Array.ConvertAll(queEvents.ToArray, Function(o) CStr(o)))
    End Function

    Public Function MainDisplay() As String
        Return String.Join("|", Array.ConvertAll(queMainDisplay.ToArray, Function(o) CStr(o)))
    End Function

    'Opens the TNC stand-in through WINMOR.Open on a port of the test's own
    Public Sub OpenTNC(intPort As Integer)
        objINIFile.WriteInteger("WINMOR TNC", "TCP Port", intPort)
        objINIFile.WriteString("WINMOR TNC", "Capture Device", "Stand-in Microphone-d2")
        objINIFile.WriteString("WINMOR TNC", "Playback Device", "Stand-in Speakers-b1")
        objWINMOR = New WINMOR()
        Assert.True(objWINMOR.Open())
    End Sub

    'Mono can't open a pseudo-terminal as a serial port, so the radio is reached through the TNC,
    'as in the program's other session types; the frames it sends are listed
    Public Function NewRadioViaTNC(strModel As String, strIcomAddress As String) As List(Of Byte())
        strCurrentSession = "Packet"
        objINIFile.WriteString("Packet", "Control Port", "Via TNC")
        objINIFile.WriteString("Packet", "Model", strModel)
        objINIFile.WriteString("Packet", "Icom Address", strIcomAddress)
        objRadio = New Radio()
        strCurrentSession = "WINMOR"
        Dim lstFrames As New List(Of Byte())
        AddHandler objRadio.RadioCommand, Sub(bytCommand) lstFrames.Add(bytCommand)
        Return lstFrames
    End Function

    'WINMOR.Close leaves its one-second timer running; in one test process that timer could still
    'restart the program, and so close the WINMOR of a later test
    Public Sub CloseTNC()
        If objWINMOR Is Nothing Then Exit Sub
        Dim tmrOneSecond As Timers.Timer = CType(GetType(WINMOR).GetProperty("tmrOneSecond", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(objWINMOR), Timers.Timer)
        tmrOneSecond.Stop()
        objWINMOR.Close()
        objWINMOR = Nothing
    End Sub

    Public Function CallPrivate(objTarget As Object, strMethod As String, ParamArray objArgs() As Object) As Object
        Return objTarget.GetType().GetMethod(strMethod, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(objTarget, objArgs)
    End Function

    Public Function Latin1(strText As String) As Byte()
        Return Array.ConvertAll(strText.ToCharArray, Function(c) CByte(AscW(c)))
    End Function

    Public Function Latin1(bytData As Byte()) As String
        Return New String(Array.ConvertAll(bytData, Function(b) ChrW(b)))
    End Function

End Module

''' <summary>
''' Main and Autoupdate work in the program folder, Application.StartupPath, which under the test
''' runner is the test host's folder: what a test makes there is removed afterwards.
''' </summary>
Public Class StartupFolder
    Implements IDisposable

    Public ReadOnly Folder As String = Application.StartupPath & "/"
    Private ReadOnly arrBefore As String() = Directory.GetFileSystemEntries(Folder)

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each strEntry As String In Directory.GetFileSystemEntries(Folder).Except(arrBefore)
            If Directory.Exists(strEntry) Then Directory.Delete(strEntry, True) Else File.Delete(strEntry)
        Next
    End Sub

End Class

''' <summary>A remote station on the TNC stand-in's radio port (command port + 2).</summary>
Public Class Station
    Implements IDisposable

    Private objClient As TcpClient
    Private lstReceived As New List(Of Byte)
    Public Closed As Boolean

    Public Sub New(intCommandPort As Integer, strCallsign As String)
        objClient = New TcpClient("127.0.0.1", intCommandPort + 2)
        Send(strCallsign & vbCr)
        Dim thrReader As New Thread(AddressOf ReadLoop) With {.IsBackground = True}
        thrReader.Start()
    End Sub

    Private Sub ReadLoop()
        Dim bytBuffer(4095) As Byte
        Try
            Do
                Dim intRead As Integer = objClient.GetStream().Read(bytBuffer, 0, bytBuffer.Length)
                If intRead <= 0 Then Exit Do
                SyncLock lstReceived
                    lstReceived.AddRange(bytBuffer.Take(intRead))
                End SyncLock
            Loop
        Catch
        End Try
        Closed = True
    End Sub

    Public ReadOnly Property Received As String
        Get
            SyncLock lstReceived
                Return Latin1(lstReceived.ToArray)
            End SyncLock
        End Get
    End Property

    Public Sub Send(strText As String)
        Send(Latin1(strText))
    End Sub

    Public Sub Send(bytData As Byte())
        objClient.GetStream().Write(bytData, 0, bytData.Length)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        objClient.Close()
    End Sub

End Class

''' <summary>The CMS stand-in, run once for the tests that need it, with inbox and outbox folders.</summary>
Public Class CMSServer
    Implements IDisposable

    Public ReadOnly Inbox As String = Path.Combine(Path.GetTempPath(), "cms-inbox-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Outbox As String = Path.Combine(Path.GetTempPath(), "cms-outbox-" & Guid.NewGuid.ToString("N"))
    Private objProcess As Process

    Public Sub New()
        objProcess = Process.Start(New ProcessStartInfo("mono", """" & OutputDirectory & "CMS.exe"" " & strHamTelnetPassword & " """ & Inbox & """ """ & Outbox & """") With {.UseShellExecute = False})
        Assert.True(WaitFor(Function()
                                Try
                                    Using objProbe As New TcpClient("127.0.0.1", 8772)
                                    End Using
                                    Return True
                                Catch
                                    Return False
                                End Try
                            End Function))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        objProcess.Kill()
    End Sub

End Class

<CollectionDefinition("CMS")>
Public Class CMSCollection
    Implements ICollectionFixture(Of CMSServer)
End Class
