' Configures and drives a transceiver for the current session. Settings are read from the
' session's INI section into private fields, shown on the dialog's controls, copied back from
' them, and saved on Update. SetFrequency stores the hertz value, and SetRadio opens or reuses the
' control, antenna and PTT serial ports, drops PTT, then hands off to the Icom, Kenwood/Flex,
' Yaesu or Elecraft routine. Every command goes either to the control port or, when that port is
' "Via TNC", out as RadioCommand bytes. Option Compare Text makes =, <> and Select Case on strings
' case-insensitive, while StartsWith stays case-sensitive.
Option Compare Text

Imports System.IO.Ports

Public Class Radio
    ''' <summary>
    ''' Carries every radio command when the control port is "Via TNC": "#TRX TY ..." setup strings
    ''' and "#TRX T "-prefixed commands. Radio_FormClosed also raises it for the marine REMOTE,OFF
    ''' sentence.
    ''' </summary>
    Public Event RadioCommand(ByVal bytCommand() As Byte)
    ''' <summary>
    ''' Raised from OnRadioResponse, which runs on the serial port's event thread rather than the UI
    ''' thread.
    ''' </summary>
    Public Event RadioResponse(ByVal strResponse As String)

    ''' <summary>
    ''' GetRadioSettings loads these line-state and mode flags from the INI file,
    ''' RefreshPropertyValues copies them from the checkboxes and radio buttons, and
    ''' WriteRadioSettings saves them. The PTT pair picks which serial lines PTT toggles.
    ''' </summary>
    Dim blnAntennaDTR As Boolean
    Dim blnAntennaRTS As Boolean
    Dim blnControlDTR As Boolean
    Dim blnControlRTS As Boolean
    Dim blnFM As Boolean
    Dim blnUSB As Boolean
    Dim blnUSBDigital As Boolean
    Dim blnPTTDTR As Boolean
    Dim blnPTTRTS As Boolean
    Dim blnTuner As Boolean

    Dim blnInitialized As Boolean
    Dim blnControlPortOpen As Boolean
    Dim blnUseTNCPort As Boolean

    ''' <summary>
    ''' Baud rates default to 9600 both when the INI key is missing and when the baud box is empty.
    ''' SetRadio compares them with each open port's BaudRate to decide whether to reopen.
    ''' </summary>
    Dim intAntennaBaud As Integer
    Dim intControlBaud As Integer
    Dim intPTTBaud As Integer
    ''' <summary>
    ''' Last frequency passed to SetFrequency; SetRadio sends it to the radio each time it runs.
    ''' </summary>
    Dim intHertz As Integer

    Dim intLastSelectedChannel As Integer = -1

    ''' <summary>
    ''' Each port is Nothing until opened and is set back to Nothing by CloseRadio; only
    ''' objControlPort has a DataReceived handler.
    ''' </summary>
    Private WithEvents objAntennaPort As SerialPort
    Private WithEvents objControlPort As SerialPort
    Private WithEvents objPTTPort As SerialPort

    ''' <summary>
    ''' Port fields hold either a serial port name or a keyword. Control takes "None" or "Via TNC",
    ''' and antenna takes "None". PTT takes "External", "Via TNC", a command keyword such as "CI-V"
    ''' or "K3", or a COM name.
    ''' </summary>
    Dim strAntennaControl As String
    Dim strAntennaPort As String
    Dim strAntennaSelection As String
    ''' <summary>
    ''' Icom address as hex text, "00" by default or e.g. "7C", turned into one byte with
    ''' CByte("&amp;H" &amp; ...); text that is not one hex byte makes that conversion throw.
    ''' </summary>
    Dim strIcomAddress As String
    Dim strControlPort As String
    Dim strModel As String
    Dim strPTTPort As String

    ''' <summary>
    ''' Shuts down in a fixed order. The marine REMOTE,OFF goes out while the control port is still
    ''' open, since SendNMEACommand writes through objControlPort. Each port is then closed,
    ''' disposed and cleared, so the next SetRadio builds new ones. Me.Close then closes the form,
    ''' which also runs Radio_FormClosed.
    ''' </summary>
    Public Sub CloseRadio()
        If strModel = "Icom HF Marine Radios" Then
            SendNMEACommand(ComputeNMEACommand("REMOTE,OFF"))
            ' One-second pause on top of SendNMEACommand's own 100 ms, taken before the control
            ' port is closed.
            System.Threading.Thread.Sleep(1000)
        End If

        If objControlPort IsNot Nothing Then
            objControlPort.Close()
            objControlPort.Dispose()
            objControlPort = Nothing
        End If

        If objAntennaPort IsNot Nothing Then
            objAntennaPort.Close()
            objAntennaPort.Dispose()
            objAntennaPort = Nothing
        End If

        If objPTTPort IsNot Nothing Then
            objPTTPort.Close()
            objPTTPort.Dispose()
            objPTTPort = Nothing
        End If

        Me.Close()
    End Sub

    ''' <summary>
    ''' Shows the settings modally with the session name in the title; btnUpdate_Click ends it with
    ''' OK and btnClose_Click with Cancel, and the result is not used here.
    ''' </summary>
    Public Sub Edit()
        Me.Text = " " & strCurrentSession & " Settings"
        Me.ShowDialog()
    End Sub

    ''' <summary>
    ''' Builds the port and model lists, then loads settings with GetRadioSettings, puts them on the
    ''' controls with ShowPropertyValues, and reads them back with RefreshPropertyValues. This
    ''' leaves the fields matching what the controls hold before any other call.
    ''' </summary>
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        cmbControlPort.Items.Add("None")
        ' Non-WINMOR sessions get "Via TNC" as a control choice, with PTT fixed to "Via TNC" and
        ' the PTT box locked. WINMOR sessions instead get the COM ports in the PTT list below.
        If Not strCurrentSession.StartsWith("WINMOR") Then
            cmbControlPort.Items.Add("Via TNC")
            cmbPTTPort.Items.Add("Via TNC")
            cmbPTTPort.Text = "Via TNC"
            cmbPTTPort.Enabled = False
            strPTTPort = "Via TNC"
        End If

        cmbAntennaPort.Items.Add("None")

        Dim arySerialPorts() As String = SerialPort.GetPortNames
        If arySerialPorts.Length > 0 Then

            Dim strSerialPort As String

            For Each strSerialPort In arySerialPorts
                cmbControlPort.Items.Add(strSerialPort)
                If strCurrentSession.StartsWith("WINMOR") Then
                    cmbPTTPort.Items.Add(strSerialPort)
                End If
                cmbAntennaPort.Items.Add(strSerialPort)
            Next

            ' Settings are not loaded yet, so these fields are still Nothing, which VB's = treats
            ' as equal to "". The first item is chosen here, and ShowPropertyValues replaces it
            ' later. For non-WINMOR sessions strPTTPort is already "Via TNC". With no serial ports
            ' this block is skipped, so Items(0) is never read on an empty PTT list.
            If strControlPort = "" Then
                cmbControlPort.Text = cmbControlPort.Items(0).ToString
            Else
                cmbControlPort.Text = strControlPort
            End If

            If strPTTPort = "" Then
                cmbPTTPort.Text = cmbPTTPort.Items(0).ToString
            Else
                cmbPTTPort.Text = strPTTPort
            End If

            If strAntennaPort = "" Then
                cmbAntennaPort.Text = cmbAntennaPort.Items(0).ToString
            Else
                cmbAntennaPort.Text = strAntennaPort
            End If

        End If
        cmbModel.Items.Add("Manual")
        cmbModel.Items.Add("Elecraft Radios")
        cmbModel.Items.Add("Flex radios")
        cmbModel.Items.Add("Icom Amateur Radios")
        cmbModel.Items.Add("Icom Amateur Radios (Early)")
        cmbModel.Items.Add("Icom HF Marine Radios")
        cmbModel.Items.Add("Icom 7200")
        cmbModel.Items.Add("Kenwood Radios")
        cmbModel.Items.Add("Yaesu FT-100")
        cmbModel.Items.Add("Yaesu FT-450")
        cmbModel.Items.Add("Yaesu FT-600")
        cmbModel.Items.Add("Yaesu FT-817")
        cmbModel.Items.Add("Yaesu FT-840")
        cmbModel.Items.Add("Yaesu FT-847")
        cmbModel.Items.Add("Yaesu FT-857")
        cmbModel.Items.Add("Yaesu FT-897")
        cmbModel.Items.Add("Yaesu FT-920")
        cmbModel.Items.Add("Yaesu FT-950")
        cmbModel.Items.Add("Yaesu FT-1000")
        cmbModel.Items.Add("Yaesu FT-2000")

        ' Left empty until ShowPropertyValues sets the stored model, which fires
        ' cmbModel_TextChanged to enable or disable the model-specific controls.
        cmbModel.Text = ""

        GetRadioSettings()
        ShowPropertyValues()
        RefreshPropertyValues()

    End Sub

    ''' <summary>
    ''' Keys or releases the transmitter according to strPTTPort. A command keyword sends that
    ''' radio's transmit/receive command over the control link. The control port's own COM name
    ''' toggles DTR/RTS on objControlPort, and any other value toggles them on objPTTPort. Every
    ''' send here uses a zero delay, and a branch whose port is missing or closed does nothing.
    ''' </summary>
    Public Sub PTT(ByVal blnPTT As Boolean)

        ' No control link plus external or unset PTT leaves nothing to key, e.g. control "None"
        ' with PTT "External".
        If (strControlPort = "None" Or strControlPort = "Via TNC") And (strPTTPort = "External" Or strPTTPort = "") Then Exit Sub

        If strPTTPort = "CI-V" Then

            If objControlPort IsNot Nothing Then
                If objControlPort.IsOpen Then
                    ' Eight-byte frame: FE FE, the radio address, F1, command bytes 1C 00, then 01
                    ' to key or 00 to release, and FD last.
                    Dim bytCommand(7) As Byte
                    bytCommand(0) = &HFE
                    bytCommand(1) = &HFE
                    bytCommand(2) = CByte("&H" & strIcomAddress)
                    bytCommand(3) = &HF1
                    bytCommand(4) = &H1C
                    bytCommand(5) = &H0
                    If blnPTT Then
                        bytCommand(6) = &H1
                    Else
                        bytCommand(6) = &H0
                    End If
                    bytCommand(7) = &HFD
                    SendBinaryCommand(bytCommand, 0)
                    ' Returns early only after the frame is written; with the control port closed,
                    ' execution falls to the end and nothing is sent.
                    Exit Sub
                End If
            End If

        ElseIf strPTTPort = "K450" Then
            If blnPTT Then
                SendASCIICommand("TX;", 0)
            Else
                SendASCIICommand("RX;", 0)
            End If
            Exit Sub

        ElseIf strPTTPort = "K480" Then
            ' K450 and K480 differ only in the transmit command (TX; versus TX1;); both release
            ' with RX;.
            If blnPTT Then
                SendASCIICommand("TX1;", 0)
            Else
                SendASCIICommand("RX;", 0)
            End If
            Exit Sub

        ElseIf strPTTPort = "K2000" Then

            ' K2000 keys with TX0; and releases with RX0;, while the Yaesu keywords below use TX1;
            ' and TX0;.
            If blnPTT Then
                SendASCIICommand("TX0;", 0)
            Else
                SendASCIICommand("RX0;", 0)
            End If
            Exit Sub

        ElseIf strPTTPort = "Y450" Or strPTTPort = "Y2000" Or strPTTPort = "Y950" Then
            If blnPTT Then
                SendASCIICommand("TX1;", 0)
            Else
                SendASCIICommand("TX0;", 0)
            End If
            Exit Sub

        ElseIf strPTTPort = "Y8x7" Then

            ' Five-byte binary frame: four zero bytes, then 08 to key or 88 to release.
            Dim bytTx(4) As Byte

            bytTx(0) = &H0
            bytTx(1) = &H0
            bytTx(2) = &H0
            bytTx(3) = &H0
            If blnPTT Then
                bytTx(4) = &H8
            Else
                bytTx(4) = &H88
            End If

            SendBinaryCommand(bytTx, 0)

        ElseIf strPTTPort = "Y1000" Then

            ' Five-byte frame with the key state in the fourth byte (01 on, 00 off) and 0F last.
            Dim bytTx(4) As Byte

            bytTx(0) = &H0
            bytTx(1) = &H0
            bytTx(2) = &H0
            If blnPTT Then
                bytTx(3) = &H1
            Else
                bytTx(3) = &H0
            End If
            bytTx(4) = &HF

            SendBinaryCommand(bytTx, 0)

        ElseIf strPTTPort = "Flex" Or strPTTPort = "K3" Then
            ' Flex and K3 use the same TX;/RX; pair as K450.
            If blnPTT Then
                SendASCIICommand("TX;", 0)
            Else
                SendASCIICommand("RX;", 0)
            End If
            Exit Sub

        ElseIf strPTTPort = strControlPort And strPTTPort.StartsWith("COM") Then
            ' PTT shares the control COM port, so only its DTR and/or RTS lines move, and with
            ' both PTT flags false nothing changes. Example: control and PTT both on COM3 with
            ' only the RTS flag set raises RTS on key and drops it on release.
            If objControlPort IsNot Nothing Then
                If objControlPort.IsOpen Then
                    If blnPTTDTR Then objControlPort.DtrEnable = blnPTT
                    If blnPTTRTS Then objControlPort.RtsEnable = blnPTT
                    Exit Sub
                End If
            End If
        Else
            ' A separate COM port opened by OpenPTTPort. "External", "Via TNC" and unknown text
            ' also land here, but once SetRadio has applied those settings objPTTPort is Nothing,
            ' because OpenPTTPort creates it only for a COM name different from the control port.
            If objPTTPort IsNot Nothing Then
                If objPTTPort.IsOpen Then
                    If blnPTTDTR Then objPTTPort.DtrEnable = blnPTT
                    If blnPTTRTS Then objPTTPort.RtsEnable = blnPTT
                    Exit Sub
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' The parameter shadows the field, hence Me. SetRadio then sends this value; an Icom in USB
    ''' given 14,101,500 Hz is told 14,100,000 Hz.
    ''' </summary>
    Public Sub SetFrequency(ByVal intHertz As Integer)
        Me.intHertz = intHertz
        SetRadio()
    End Sub
    ''' <summary>
    ''' Sets the antenna port lines directly and does nothing unless the port is open. The next
    ''' SetRadio puts the lines back to the saved blnAntennaRTS/blnAntennaDTR values.
    ''' </summary>
    Public Sub SetAntennaSwitch(ByVal blnAntennaRTS As Boolean, ByVal blnAntennaDTR As Boolean)
        If objAntennaPort IsNot Nothing Then
            If objAntennaPort.IsOpen Then
                objAntennaPort.RtsEnable = blnAntennaRTS
                objAntennaPort.DtrEnable = blnAntennaDTR
            End If
        End If
    End Sub
    ''' <summary>
    ''' True only when PTT is "Via TNC", which GetRadioSettings forces for every non-WINMOR session.
    ''' </summary>
    Public ReadOnly Property UseTNCPort() As Boolean
        Get
            Return strPTTPort = "Via TNC"
        End Get
    End Property
#Region "GUI events"
    ''' <summary>
    ''' Setting DialogResult ends the modal dialog with the other forms enabled again (under Mono,
    ''' Hide leaves them disabled). It raises FormClosed, so an Icom marine radio is sent REMOTE,OFF
    ''' from Radio_FormClosed; the ports stay open for later use.
    ''' </summary>
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click

        ' Releases PTT under the current settings before the dialog ends.
        PTT(False)
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel

    End Sub

    Private Sub btnMakeDefault_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        RefreshPropertyValues()
        WriteRadioSettings()

    End Sub

    ''' <summary>
    ''' Validates the port choices, releases PTT under the old settings, then copies and saves the
    ''' control values and ends the dialog with OK. Ports are not reopened here; the next SetRadio
    ''' sees the changed name or baud and reopens them.
    ''' </summary>
    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click

        ' A control/PTT COM port shared with PTT only warns, since PTT then uses the control
        ' port's DTR/RTS. The antenna port may share with neither.
        If cmbControlPort.Text = cmbPTTPort.Text And cmbControlPort.Text.StartsWith("COM") Then
            If MsgBox("The same COM port is selected for both control and PTT. This may not work with all radios!   Continue?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Sub
        End If

        If cmbControlPort.Text = cmbAntennaPort.Text And cmbControlPort.Text.StartsWith("COM") Then
            MsgBox("The same COM port cannot be used for Control and Antenna.!", MsgBoxStyle.Critical)
            Exit Sub
        End If

        If cmbPTTPort.Text = cmbAntennaPort.Text And cmbPTTPort.Text.StartsWith("COM") Then
            MsgBox("The same COM port cannot be used for PTT and Antenna.!", MsgBoxStyle.Critical)
            Exit Sub
        End If

        ' Command PTT (any non-COM choice other than "External", such as "K3" or "CI-V") needs a
        ' numeric control baud of at least 9600; non-numeric baud text skips the check.
        If cmbPTTPort.Text <> "External" And cmbPTTPort.Text.StartsWith("COM") = False Then
            If IsNumeric(cmbControlBaud.Text) Then
                If CInt(cmbControlBaud.Text) < 9600 Then
                    MsgBox("Radio control port baud must be > 4800 for command PTT", vbInformation)
                    Exit Sub
                End If
            End If

        End If

        ' Runs before RefreshPropertyValues, so the release goes out through the settings still in
        ' effect.
        PTT(False)

        RefreshPropertyValues()
        WriteRadioSettings()
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    Private Sub btnUseDefault_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        PTT(False)

        ShowPropertyValues()

    End Sub

    ''' <summary>
    ''' Antenna baud, line checkboxes and control string can be edited only when an antenna port is
    ''' chosen.
    ''' </summary>
    Private Sub cmbAntennaPort_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbAntennaPort.TextChanged
        If cmbAntennaPort.Text = "" Or cmbAntennaPort.Text = "None" Then
            cmbAntennaBaud.Enabled = False
            chkAntennaDTR.Enabled = False
            chkAntennaRTS.Enabled = False
            txtAntennaControlString.Enabled = False
        Else
            cmbAntennaBaud.Enabled = True
            chkAntennaDTR.Enabled = True
            chkAntennaRTS.Enabled = True
            txtAntennaControlString.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the PTT choices to match the control choice. With no control port, WINMOR gets
    ''' "External" plus the raw COM ports. "Via TNC" leaves PTT empty and locked. A real COM port
    ''' gives WINMOR the keywords PTT understands plus the COM ports. Each WINMOR rebuild resets PTT
    ''' to "External", so any other PTT value must be set afterwards, as ShowPropertyValues does.
    ''' </summary>
    Private Sub cmbControlPort_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbControlPort.TextChanged

        Dim arySerialPorts() As String = SerialPort.GetPortNames
        Dim strSerialPort As String

        ' For non-WINMOR sessions this branch only clears the PTT list and disables the control
        ' baud and lines.
        If cmbControlPort.Text = "None" Or cmbControlPort.Text = "" Then
            cmbPTTPort.Items.Clear()
            If strCurrentSession.StartsWith("WINMOR") Then
                cmbPTTPort.Items.Add("External")
                If arySerialPorts.Length > 0 Then
                    cmbPTTBaud.Enabled = True
                    chkPTTDTR.Enabled = True
                    chkPTTRTS.Enabled = True
                    For Each strSerialPort In arySerialPorts
                        cmbPTTPort.Items.Add(strSerialPort)
                    Next
                Else
                    cmbPTTBaud.Enabled = False
                    chkPTTDTR.Enabled = False
                    chkPTTRTS.Enabled = False
                End If
                cmbPTTPort.Text = "External"
            End If
            cmbControlBaud.Enabled = False
            chkControlDTR.Enabled = False
            chkControlRTS.Enabled = False

        ElseIf cmbControlPort.Text = "Via TNC" Then

            cmbPTTPort.Items.Clear()
            cmbPTTPort.Enabled = False
            cmbControlBaud.Enabled = True
            chkControlDTR.Enabled = False
            chkControlRTS.Enabled = False

        Else

            cmbControlBaud.Enabled = True
            chkControlDTR.Enabled = True
            chkControlRTS.Enabled = True

            If strCurrentSession.StartsWith("WINMOR") Then
                cmbPTTPort.Items.Clear()
                cmbPTTPort.Items.Add("External")
                cmbPTTPort.Items.Add("CI-V")
                cmbPTTPort.Items.Add("K450")
                cmbPTTPort.Items.Add("K480")
                cmbPTTPort.Items.Add("K2000")
                cmbPTTPort.Items.Add("Y450")
                cmbPTTPort.Items.Add("Y8x7")
                cmbPTTPort.Items.Add("Y950")
                cmbPTTPort.Items.Add("Y1000")
                cmbPTTPort.Items.Add("Y2000")
                cmbPTTPort.Items.Add("Flex")
                cmbPTTPort.Items.Add("K3")
                If arySerialPorts.Length > 0 Then
                    cmbPTTBaud.Enabled = True
                    chkPTTDTR.Enabled = True
                    chkPTTRTS.Enabled = True
                    For Each strSerialPort In arySerialPorts
                        cmbPTTPort.Items.Add(strSerialPort)
                    Next
                Else
                    cmbPTTBaud.Enabled = False
                    chkPTTDTR.Enabled = False
                    chkPTTRTS.Enabled = False
                End If
                cmbPTTPort.Text = "External"
            End If
        End If

    End Sub
    Private Sub cmbAntenna_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbAntenna.SelectedIndexChanged

    End Sub
    ''' <summary>
    ''' The Icom address is enabled for the Icom cases, and the tuner is locked off where a case
    ''' clears it. Models with no case here, such as Elecraft, Icom 7200 or Yaesu FT-450, leave
    ''' those controls as they were.
    ''' </summary>
    Private Sub cmbModel_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbModel.TextChanged
        Select Case cmbModel.Text
            Case "Manual"
                cmbAntenna.Enabled = False
                chkInternalTuner.Checked = False
                chkInternalTuner.Enabled = False
                lblIcomAddress.Enabled = False
                txtIcomAddress.Enabled = False
            Case "Icom Amateur Radios"
                cmbAntenna.Enabled = True
                lblIcomAddress.Enabled = True
                txtIcomAddress.Enabled = True
            Case "Icom Amateur Radios (Early)"
                cmbAntenna.Enabled = True
                lblIcomAddress.Enabled = True
                txtIcomAddress.Enabled = True
            Case "Icom HF Marine Radios"
                cmbAntenna.Enabled = True
                lblIcomAddress.Enabled = True
                txtIcomAddress.Enabled = True
            ' Matches the "Flex radios" list item because Select Case compares text
            ' case-insensitively here.
            Case "Kenwood Radios", "Flex Radios"
                lblIcomAddress.Enabled = False
                txtIcomAddress.Enabled = False
                cmbAntenna.Enabled = True
                chkInternalTuner.Checked = False
                chkInternalTuner.Enabled = False
            Case "Yaesu FT-857"
                lblIcomAddress.Enabled = False
                txtIcomAddress.Enabled = False
                cmbAntenna.Enabled = False
                chkInternalTuner.Checked = False
                chkInternalTuner.Enabled = False
            Case "Yaesu FT-897"
                lblIcomAddress.Enabled = False
                txtIcomAddress.Enabled = False
                cmbAntenna.Enabled = False
                chkInternalTuner.Checked = False
                chkInternalTuner.Enabled = False
            Case "Yaesu FT-1000MP"
                lblIcomAddress.Enabled = False
                txtIcomAddress.Enabled = False
                cmbAntenna.Enabled = False
                chkInternalTuner.Checked = False
                chkInternalTuner.Enabled = False
            Case "Yaesu Other"
                lblIcomAddress.Enabled = False
                txtIcomAddress.Enabled = False
                cmbAntenna.Enabled = False
                chkInternalTuner.Checked = False
                chkInternalTuner.Enabled = False
        End Select
    End Sub

    ''' <summary>
    ''' A PTT COM port equal to the control port keeps its baud box off, because PTT then works
    ''' through objControlPort at the control baud; non-COM choices disable all PTT line settings.
    ''' </summary>
    Private Sub cmbPTTPort_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPTTPort.TextChanged
        If cmbPTTPort.Text.StartsWith("COM") = False Then
            cmbPTTBaud.Enabled = False
            chkPTTDTR.Enabled = False
            chkPTTRTS.Enabled = False
        ElseIf cmbPTTPort.Text = cmbControlPort.Text And cmbPTTPort.Text.StartsWith("COM") Then
            cmbPTTBaud.Enabled = False
            chkPTTDTR.Enabled = True
            chkPTTRTS.Enabled = True
        Else
            cmbPTTBaud.Enabled = True
            chkPTTDTR.Enabled = True
            chkPTTRTS.Enabled = True
        End If
    End Sub


#End Region

#Region "Radio Commands"

    ''' <summary>
    ''' XORs every character after the leading $ (the loop starts at index 1) and writes the result
    ''' as two uppercase hex digits, so a checksum of 5 becomes "*05". The sentence always has the
    ''' "$PICOA,90," head, the Icom address and the command, and ends with CR LF.
    ''' </summary>
    Private Function ComputeNMEACommand(ByVal strCommand As String) As String
        ' Computes NMEA checksum and wraps command in NMEA "envelope"

        Dim intCheckSum As Integer = 0
        Dim intCharacter As Integer

        Dim strTempChecksum As String

        Dim strTempMessage As String = "$PICOA,90," & strIcomAddress & "," & strCommand

        For intCharacter = 1 To strTempMessage.Length - 1
            intCheckSum = intCheckSum Xor Asc(strTempMessage.Substring(intCharacter, 1))
        Next
        strTempChecksum = "*" & Microsoft.VisualBasic.Right("0" & Hex(intCheckSum), 2)
        ComputeNMEACommand = strTempMessage & strTempChecksum & vbCrLf

    End Function
    ''' <summary>
    ''' Boxes each byte into an ArrayList, then copies them into an array sized to the total length.
    ''' The 7-byte "#TRX T " prefix plus an 8-byte frame gives 15 bytes, and two empty inputs give
    ''' an empty array.
    ''' </summary>
    Private Function ConcatByteArrays(ByVal bytFirst() As Byte, ByVal bytSecond() As Byte) As Byte()
        'combines two arrays, returns as single array

        Dim aryBytes As New ArrayList
        Dim bytByte As Byte
        For Each bytByte In bytFirst
            aryBytes.Add(bytByte)
        Next

        For Each bytByte In bytSecond
            aryBytes.Add(bytByte)
        Next

        Dim bytConcat((bytFirst.Length + bytSecond.Length) - 1) As Byte
        aryBytes.CopyTo(bytConcat)

        Return bytConcat

    End Function
    ''' <summary>
    ''' One byte per character from Asc, so the array length equals the string length, which
    ''' SendNMEACommand relies on. A character whose Asc code is outside 0–255 makes CByte throw,
    ''' and an empty string gives an empty array.
    ''' </summary>
    Private Function GetBytes(ByVal strText As String) As Byte()
        'convert string to byte array

        Dim bytBytes(strText.Length - 1) As Byte
        Dim intTemp As Integer

        For intTemp = 0 To bytBytes.Length - 1
            bytBytes(intTemp) = CByte(Asc(strText.Substring(intTemp, 1)))
        Next

        Return bytBytes

    End Function
    ''' <summary>
    ''' Reads the session's section into the fields, choosing WINMOR, Packet or Pactor by the
    ''' session name's prefix and using the shown defaults for missing keys. Booleans are stored as
    ''' text and converted with CBool, so "True"/"False" values are expected.
    ''' </summary>
    Private Sub GetRadioSettings()

        Dim strSubject As String = Nothing

        If strCurrentSession.StartsWith("WINMOR") Then
            strSubject = "WINMOR"
        ElseIf strCurrentSession.StartsWith("Packet") Then
            strSubject = "Packet"
        ElseIf strCurrentSession.StartsWith("Pactor") Then
            strSubject = "Pactor"
        End If

        blnAntennaDTR = CBool(objINIFile.GetString(strSubject, "Antenna DTR", "False"))
        blnAntennaRTS = CBool(objINIFile.GetString(strSubject, "Antenna RTS", "False"))

        blnControlDTR = CBool(objINIFile.GetString(strSubject, "Control DTR", "True"))
        blnControlRTS = CBool(objINIFile.GetString(strSubject, "Control RTS", "True"))

        blnFM = CBool(objINIFile.GetString(strSubject, "FM", "False"))
        blnUSB = CBool(objINIFile.GetString(strSubject, "USB", "True"))

        blnUSBDigital = CBool(objINIFile.GetString(strSubject, "USBDigital", "False"))

        blnTuner = CBool(objINIFile.GetString(strSubject, "Tuner", "False"))


        strModel = objINIFile.GetString(strSubject, "Model", "Manual")

        intAntennaBaud = objINIFile.GetInteger(strSubject, "Antenna Baud", 9600)
        intControlBaud = objINIFile.GetInteger(strSubject, "Control Baud", 9600)
        intPTTBaud = objINIFile.GetInteger(strSubject, "PTT Baud", 9600)

        strAntennaControl = objINIFile.GetString(strSubject, "Antenna Control", "")
        strAntennaPort = objINIFile.GetString(strSubject, "Antenna Port", "None")
        strAntennaSelection = objINIFile.GetString(strSubject, "Antenna Selection", "Default")

        strIcomAddress = objINIFile.GetString(strSubject, "Icom Address", "00")

        strControlPort = objINIFile.GetString(strSubject, "Control Port", "None")


        ' Only WINMOR sessions keep their own PTT port and lines, and a stored "None" becomes
        ' "External". Other sessions are forced to "Via TNC" with both lines off, whatever the
        ' file says.
        If strCurrentSession.StartsWith("WINMOR") Then
            strPTTPort = objINIFile.GetString(strSubject, "PTT Port", "External")
            If strPTTPort = "None" Then strPTTPort = "External"
            blnPTTDTR = CBool(objINIFile.GetString(strSubject, "PTT DTR", "True"))
            blnPTTRTS = CBool(objINIFile.GetString(strSubject, "PTT RTS", "True"))
        Else
            strPTTPort = "Via TNC"
            blnPTTDTR = False
            blnPTTRTS = False
        End If
    End Sub
    ''' <summary>
    ''' Runs on the serial port's event thread, so RadioResponse handlers that touch controls must
    ''' marshal back to the UI thread. Icom models read one byte per event and report it as
    ''' bracketed hex without padding (byte 05 gives "[5]"); other models pass on whatever text is
    ''' buffered. With ReceivedBytesThreshold 1 the event can fire for each byte.
    ''' </summary>
    Private Sub OnRadioResponse(ByVal s As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles objControlPort.DataReceived

        Dim strResponse As String

        If strModel = "Icom Amateur Radios" Or strModel = "Icom Amateur Radios (Early)" Then
            strResponse = "[" & Hex(objControlPort.ReadByte()) & "]"
            RaiseEvent RadioResponse(strResponse)
        ElseIf objControlPort IsNot Nothing AndAlso objControlPort.IsOpen Then
            strResponse = objControlPort.ReadExisting
            RaiseEvent RadioResponse(strResponse)

        End If
    End Sub

    ''' <summary>
    ''' For "None" it returns True with no port, disposing any old one. Otherwise it replaces the
    ''' port with a new one: 8 data bits, no parity, two stop bits, no handshake, and the saved line
    ''' states. After opening, the buffers are cleared and a non-empty strAntennaControl is written
    ''' with CR LF, which WriteLine appends from NewLine. Any failure returns False, with a message
    ''' only when Open fails.
    ''' </summary>
    Private Function OpenAntennaPort() As Boolean
        ' Creates serial port object, opens port, and defines
        ' handshaking

        If strAntennaPort = "None" And objAntennaPort IsNot Nothing Then
            objAntennaPort.Dispose()
            objAntennaPort = Nothing
        End If
        If strAntennaPort = "None" Then Return True

        Try

            ' Does port object exist?

            If objAntennaPort IsNot Nothing Then
                ' An open port is closed with a 200 ms pause before disposal, and a fresh object
                ' is then built for the same or new name.
                If objAntennaPort.IsOpen Then
                    objAntennaPort.Close()
                    System.Threading.Thread.Sleep(200)
                End If
                objAntennaPort.Dispose()
                objAntennaPort = Nothing
            End If

            objAntennaPort = New SerialPort

            objAntennaPort.WriteTimeout = 1000
            objAntennaPort.ReceivedBytesThreshold = 1

            'set parameters of serial port

            objAntennaPort.BaudRate = intAntennaBaud
            objAntennaPort.DataBits = 8
            objAntennaPort.Parity = Parity.None
            objAntennaPort.StopBits = StopBits.Two
            objAntennaPort.PortName = strAntennaPort

            objAntennaPort.Handshake = Handshake.None

            objAntennaPort.RtsEnable = blnAntennaRTS
            objAntennaPort.DtrEnable = blnAntennaDTR
            objAntennaPort.NewLine = vbCrLf

            Try
                objAntennaPort.Open()
            Catch
                MsgBox("Unable to open serial port " & strAntennaPort & ". May be in use by another application...", MsgBoxStyle.Information)
                Return False
            End Try

            objAntennaPort.DiscardInBuffer()
            objAntennaPort.DiscardOutBuffer()

            If strAntennaControl <> "" Then
                If objAntennaPort.IsOpen Then
                    objAntennaPort.WriteLine(strAntennaControl)
                End If
            End If

            Return objAntennaPort.IsOpen

        Catch

            Return False

        End Try

    End Function
    ''' <summary>
    ''' Keyword settings need no port and report success. Otherwise the old port is closed (with a
    ''' 200 ms pause) and replaced by a new 8N2 port with DTR and RTS raised; SetRadio then sets
    ''' both lines to the saved states. blnControlPortOpen is cleared first and set only after a
    ''' successful Open.
    ''' </summary>
    Private Function OpenControlPort() As Boolean
        ' Creates serial port object, opens port, and defines
        ' handshaking

        If strControlPort = "Via TNC" Then Return True
        If strControlPort = "None" Then Return True

        ' Does port object exist?

        If objControlPort IsNot Nothing Then
            If objControlPort.IsOpen Then
                objControlPort.Close()
                System.Threading.Thread.Sleep(200)
            End If
            objControlPort.Dispose()
            objControlPort = Nothing
        End If

        blnControlPortOpen = False
        objControlPort = New SerialPort
        objControlPort.WriteTimeout = 1000
        objControlPort.ReceivedBytesThreshold = 1

        'set parameters of serial port

        objControlPort.BaudRate = intControlBaud
        objControlPort.DataBits = 8
        objControlPort.Parity = Parity.None
        objControlPort.StopBits = StopBits.Two
        objControlPort.PortName = strControlPort
        objControlPort.Handshake = Handshake.None
        objControlPort.RtsEnable = True
        objControlPort.DtrEnable = True       ' V 1.0.0.3 - assert both RTS and DTR
        ' Kenwood and Flex get ";" as the NewLine; the comparison is case-insensitive, so the
        ' "Flex radios" list item matches.
        If strModel = "Kenwood Radios" Or strModel = "Flex Radios" Then objControlPort.NewLine = ";"

        ' The buffer discards share the Try with Open, so a failure in either also shows the
        ' open-failed message and returns False.
        Try
            objControlPort.Open()
            objControlPort.DiscardInBuffer()
            objControlPort.DiscardOutBuffer()
        Catch
            MsgBox("Unable to open serial port " & strControlPort & ". May be in use by another application...", MsgBoxStyle.Information)
            Return False
        End Try

        blnControlPortOpen = objControlPort.IsOpen

        Return objControlPort.IsOpen

    End Function
    ''' <summary>
    ''' A separate port is made only for a COM name different from the control port. Otherwise any
    ''' old PTT port is disposed and True is returned, and PTT then uses commands or the control
    ''' port's lines. A new port opens with DTR and RTS low, which PTT treats as released, so the
    ''' transmitter starts unkeyed.
    ''' </summary>
    Private Function OpenPTTPort() As Boolean
        ' Creates serial port object, opens port, and defines
        ' handshaking

        If strPTTPort.StartsWith("COM") = False Then
            If objPTTPort IsNot Nothing Then objPTTPort.Dispose()
            objPTTPort = Nothing
            Return True
        End If

        If strPTTPort = strControlPort And strPTTPort.StartsWith("COM") Then
            If objPTTPort IsNot Nothing Then objPTTPort.Dispose()
            objPTTPort = Nothing
            Return True
        End If

        Try

            ' Does port object exist?

            If objPTTPort IsNot Nothing Then
                If objPTTPort.IsOpen Then
                    objPTTPort.Close()
                    System.Threading.Thread.Sleep(200)
                End If
                objPTTPort.Dispose()
                objPTTPort = Nothing
            End If

            objPTTPort = New SerialPort

            objPTTPort.WriteTimeout = 1000
            objPTTPort.ReceivedBytesThreshold = 1

            'set parameters of serial port

            objPTTPort.BaudRate = intPTTBaud
            objPTTPort.DataBits = 8
            objPTTPort.Parity = Parity.None
            objPTTPort.StopBits = StopBits.Two
            objPTTPort.PortName = strPTTPort

            objPTTPort.Handshake = Handshake.None

            objPTTPort.RtsEnable = False
            objPTTPort.DtrEnable = False

            Try
                objPTTPort.Open()
            Catch
                MsgBox("Unable to open serial port " & strPTTPort & ". May be in use by another application...", MsgBoxStyle.Information)
                Return False
            End Try

            objPTTPort.DiscardInBuffer()
            objPTTPort.DiscardOutBuffer()

            Return objPTTPort.IsOpen

        Catch

            Return False

        End Try

    End Function
    Private Function ProcessChannelSelection(Optional ByVal intHertz As Integer = 0) As Boolean

    End Function
    ''' <summary>
    ''' Sends frequency and mode to Icom models, as binary frames (FE FE, address, F1, command,
    ''' data, FD) or, for marine models, as NMEA sentences. Values under 1,801,500 Hz are ignored,
    ''' so after the 1500 Hz offset the lowest frequency sent is 1,800,000 Hz. Each binary frame is
    ''' followed by a 50 ms wait.
    ''' </summary>
    Private Sub ProcessIcom(ByVal intHertz As Integer)

        ' Parsed before the frequency check, so an address that is not one hex byte throws even
        ' when nothing would be sent.
        Dim bytIcomAddress As Byte = CByte("&H" & strIcomAddress)

        Dim bytCommand(10) As Byte

        If intHertz < 1801500 Then Exit Sub

        ' Over the TNC a "#TRX TY" setup string goes first, carrying the control baud and either
        ' the address or a fixed marine form.
        If strControlPort = "Via TNC" Then
            If strModel.StartsWith("Icom HF Marine") Then
                RaiseEvent RadioCommand(GetBytes("#TRX TY K " & intControlBaud.ToString & " - V"))
            Else
                RaiseEvent RadioCommand(GetBytes("#TRX TY I " & intControlBaud.ToString & " $" & strIcomAddress))
            End If
        End If

        Select Case strModel

            Case "Icom Amateur Radios", "Icom 7200"

                Dim intNewHertz As Integer
                ' Non-FM sends 1500 Hz below the requested frequency; FM sends it unchanged.
                If blnFM = False Then
                    intNewHertz = intHertz - 1500
                Else
                    intNewHertz = intHertz
                End If

                ' The nine-digit decimal is split into packed BCD, lowest pair first. 14,100,000
                ' gives "014100000", so h3 = 00 (digits 7–8), h2 = 00, h1 = 0x10, h0 = 0x14 and m3
                ' = 0. The frame data reads 00 00 10 14 00.
                Dim strHertz As String = Format(intNewHertz, "000000000")

                Dim h3 As Integer = 16 * CInt(strHertz.Substring(7, 1)) + CInt(strHertz.Substring(8, 1))
                Dim h2 As Integer = 16 * CInt(strHertz.Substring(5, 1)) + CInt(strHertz.Substring(6, 1))
                Dim h1 As Integer = 16 * CInt(strHertz.Substring(3, 1)) + CInt(strHertz.Substring(4, 1))
                Dim h0 As Integer = 16 * CInt(strHertz.Substring(1, 1)) + CInt(strHertz.Substring(2, 1))
                Dim m3 As Integer

                If intNewHertz > 0 Then
                    m3 = CInt(strHertz.Substring(0, 1))
                Else
                    m3 = 0
                End If

                '; FE FE 68 E1 05 50 22 02 13 13 00 FD   (144.250 MHz)
                ' FE FE 9C B1 05 01 26 14 18 00 FD 

                bytCommand(0) = &HFE
                bytCommand(1) = &HFE
                bytCommand(2) = bytIcomAddress
                bytCommand(3) = &HF1
                bytCommand(4) = &H5
                bytCommand(5) = CByte(h3)
                bytCommand(6) = CByte(h2)
                bytCommand(7) = CByte(h1)
                bytCommand(8) = CByte(h0)
                bytCommand(9) = CByte(m3)
                bytCommand(10) = &HFD

                SendBinaryCommand(bytCommand, 50)

                ' Non-FM follows the frequency with mode 01 (marked USB + DATA) and then a
                ' data-setting frame; FM sends mode 05 instead.
                If blnFM = False Then

                    'Sets to USB + DATA

                    ReDim bytCommand(6)
                    bytCommand(0) = &HFE
                    bytCommand(1) = &HFE
                    bytCommand(2) = bytIcomAddress
                    bytCommand(3) = &HF1
                    bytCommand(4) = &H6
                    bytCommand(5) = &H1
                    bytCommand(6) = &HFD

                    SendBinaryCommand(bytCommand, 50)

                    ' ReDim Preserve keeps FE FE, the address and F1 from the mode frame and
                    ' rewrites from byte 4. The 7200 gets a nine-byte 1A 04 frame with two setting
                    ' bytes, other models an eight-byte 1A 06 frame with one. blnUSB sends zeros,
                    ' blnUSBDigital sends 01.
                    If strModel = "Icom 7200" Then
                        ReDim Preserve bytCommand(8)
                        bytCommand(4) = &H1A
                        bytCommand(5) = &H4
                        bytCommand(8) = &HFD
                        If blnUSB = True Then
                            bytCommand(6) = &H0      ' Sets to off 
                            bytCommand(7) = &H0      ' Sets to off 
                        ElseIf blnUSBDigital Then
                            bytCommand(6) = &H1      ' Sets to on
                            bytCommand(7) = &H1      ' Sets to receive 1
                        End If
                    Else
                        ReDim Preserve bytCommand(7)
                        bytCommand(4) = &H1A
                        bytCommand(5) = &H6
                        bytCommand(7) = &HFD
                        If blnUSB = True Then
                            bytCommand(6) = &H0      ' Sets to normal
                        ElseIf blnUSBDigital Then
                            bytCommand(6) = &H1      ' Sets to on
                        End If
                    End If

                    SendBinaryCommand(bytCommand, 50)

                Else
                    'Sets to FM
                    ReDim bytCommand(6)
                    bytCommand(0) = &HFE
                    bytCommand(1) = &HFE
                    bytCommand(2) = bytIcomAddress
                    bytCommand(3) = &HF1
                    bytCommand(4) = &H6
                    bytCommand(5) = &H5
                    bytCommand(6) = &HFD

                    SendBinaryCommand(bytCommand, 50)

                End If

            Case "Icom Amateur Radios (Early)"

                Dim strHertz As String
                ' Early models take four BCD bytes from an eight-digit string with no fifth byte
                ' and no FM choice: 14,101,500 Hz gives "14100000", then 00 00 10 14.
                strHertz = Format(intHertz - 1500, "00000000")

                Dim h3 As Integer = 16 * CInt(strHertz.Substring(6, 1)) + CInt(strHertz.Substring(7, 1))
                Dim h2 As Integer = 16 * CInt(strHertz.Substring(4, 1)) + CInt(strHertz.Substring(5, 1))
                Dim h1 As Integer = 16 * CInt(strHertz.Substring(2, 1)) + CInt(strHertz.Substring(3, 1))
                Dim h0 As Integer = 16 * CInt(strHertz.Substring(0, 1)) + CInt(strHertz.Substring(1, 1))

                '; FE FE 68 E1 05 50 22 02 13 13 00 FD   (144.250 MHz)
                ' FE FE 9C B1 05 01 26 14 18 00 FD 

                ReDim bytCommand(9)
                bytCommand(0) = &HFE
                bytCommand(1) = &HFE
                bytCommand(2) = bytIcomAddress
                bytCommand(3) = &HF1
                bytCommand(4) = &H5
                bytCommand(5) = CByte(h3)
                bytCommand(6) = CByte(h2)
                bytCommand(7) = CByte(h1)
                bytCommand(8) = CByte(h0)
                bytCommand(9) = &HFD

                SendBinaryCommand(bytCommand, 50)

                'Sets to USB 

                ReDim bytCommand(6)
                bytCommand(0) = &HFE
                bytCommand(1) = &HFE
                bytCommand(2) = bytIcomAddress
                bytCommand(3) = &HF1
                bytCommand(4) = &H6
                bytCommand(5) = &H1
                bytCommand(6) = &HFD

                SendBinaryCommand(bytCommand, 50)

                'FE FE 68 E1 1A 6 1 XX FD - select mode

            Case "Icom HF Marine Radios"
                ' Marine radios get REMOTE,ON, USB mode, and receive and transmit frequencies in
                ' megahertz with six decimals. The invariant culture keeps the separator a dot, so
                ' 14,101,500 Hz gives "RXF,14.100000", and each sentence waits 100 ms in
                ' SendNMEACommand.
                SendNMEACommand(ComputeNMEACommand("REMOTE,ON"))
                SendNMEACommand(ComputeNMEACommand("MODE,USB"))
                SendNMEACommand(ComputeNMEACommand("RXF," & ((intHertz - 1500) / 1000000).ToString("#0.000000", Globalization.CultureInfo.InvariantCulture)))
                SendNMEACommand(ComputeNMEACommand("TXF," & ((intHertz - 1500) / 1000000).ToString("#0.000000", Globalization.CultureInfo.InvariantCulture)))

        End Select

    End Sub
    ''' <summary>
    ''' Non-FM sends the offset frequency as 11 digits, so 7,103,500 Hz gives "FA00007102000;". It
    ''' comes after the listed setup commands and before the mode, antenna and tuner commands, each
    ''' with the 50 ms default delay. FM sends the unshifted frequency with MD4;.
    ''' </summary>
    Private Sub ProcessKenwood(ByVal intHertz As Integer)

        If intHertz < 1801500 Then Exit Sub

        Dim strHertz As String

        If strControlPort = "Via TNC" Then
            RaiseEvent RadioCommand(GetBytes("#TRX TY K " & intControlBaud.ToString & " A V24"))
        End If

        If blnFM = False Then

            strHertz = Format(intHertz - 1500, "00000000000")

            SendASCIICommand("BC0;")
            SendASCIICommand("NB0;")
            SendASCIICommand("NR0;")
            SendASCIICommand("FR0;")
            SendASCIICommand("FT0;")
            SendASCIICommand("RC;")
            SendASCIICommand("FA" & strHertz & ";")

            If blnUSB = True Then
                SendASCIICommand("MD2;")       'USB Mode
            End If

            If blnUSBDigital = True Then
                SendASCIICommand("MD9;")       'DIGITAL Mode
            End If

            ' The antenna changes only for "Internal 1" or "Internal 2"; "Default" or any other
            ' text leaves it alone.
            If strAntennaSelection <> "Default" Then
                If strAntennaSelection = "Internal 1" Then
                    SendASCIICommand("AN1;")      ' Select Antenna 1
                ElseIf strAntennaSelection = "Internal 2" Then
                    SendASCIICommand("AN2;")      ' Select Antenna 2
                End If
            End If

            If blnTuner Then SendASCIICommand("AC011;") ' Turn internal tuner on

        Else
            strHertz = Format(intHertz, "00000000000")

            SendASCIICommand("MD4;") ' Set mode to FM
            SendASCIICommand("FR0;")
            SendASCIICommand("FT0;")
            SendASCIICommand("FA" & strHertz & ";") ' Set frequency

        End If

    End Sub
    ''' <summary>
    ''' Below 1,801,500 Hz or in FM nothing is sent, not even the TNC setup string. Otherwise five
    ''' zero bytes go first. Each model then gets either ASCII MD/FA commands, or five-byte binary
    ''' frames whose last byte is the opcode and whose first four carry BCD digits of the offset
    ''' frequency.
    ''' </summary>
    Private Sub ProcessYaesu(ByVal intHertz As Integer)

        If intHertz < 1801500 Then Exit Sub

        Dim strHertz As String

        Dim bytCommand(4) As Byte

        bytCommand(0) = &H0
        bytCommand(1) = &H0
        bytCommand(2) = &H0
        bytCommand(3) = &H0
        bytCommand(4) = &H0

        If blnFM Then Exit Sub  ' Not currently able to set FM

        If strControlPort = "Via TNC" Then
            RaiseEvent RadioCommand(GetBytes("#TRX TY Y " & intControlBaud.ToString & " A V24"))
        End If

        SendBinaryCommand(bytCommand, 50)

        ' Nine digits here; the ASCII models below reformat to eight.
        strHertz = Format(intHertz - 1500, "000000000")

        Select Case strModel

            Case "Yaesu FT-450"
                ' FA053750000;   159,750,000
                ' 38 63 2050 2999 Receive
                ' FA143500000;   145,500,000
                ' 42 70  0000 9999  Receive
                ' FA430000000; 
                ' 130 143 0000 9999 EU frequencies
                ' 200 233 0000 9999 US frequencies
                ' 420 450 0000 9999 TX frequencies U.S.

                If intHertz < 1801500 Then Exit Sub

                ' Eight digits of the offset frequency, so 14,101,500 Hz gives "FA14100000;". If
                ' both mode flags are set both MD commands go out, with MD02; last.
                strHertz = Format(intHertz - 1500, "00000000")

                If blnUSBDigital Then
                    SendASCIICommand("MD0C;")
                End If
                If blnUSB Then
                    SendASCIICommand("MD02;")
                End If

                SendASCIICommand("FA" & strHertz & ";")

            Case "Yaesu FT-2000", "Yaesu FT-950"

                ' FA053750000;   159,750,000
                ' 38 63 2050 2999 Receive
                ' FA143500000;   145,500,000
                ' 42 70  0000 9999  Receive
                ' FA430000000; 
                ' 130 143 0000 9999 EU frequencies
                ' 200 233 0000 9999 US frequencies
                ' 420 450 0000 9999 TX frequencies U.S.

                If intHertz < 1801500 Then Exit Sub

                strHertz = Format(intHertz - 1500, "00000000")

                If blnUSB Then
                    SendASCIICommand("MD02;")
                End If
                If blnUSBDigital Then
                    SendASCIICommand("MD0C;")
                End If

                SendASCIICommand("FA" & strHertz & ";")

            Case "Yaesu FT-857"
                ' FA053750000;   159,750,000
                ' 38 63 2050 2999 Receive
                ' FA143500000;   145,500,000
                ' 42 70  0000 9999  Receive
                ' FA430000000; 
                ' 130 143 0000 9999 EU frequencies
                ' 200 233 0000 9999 US frequencies
                ' 420 450 0000 9999 TX frequencies U.S.

                If blnUSB Then bytCommand(0) = &H1     'USB Mode
                ' Byte 0 holds the mode; if both flags were set, the digital value, assigned
                ' second, wins.
                If blnUSBDigital Then bytCommand(0) = &HA     'USB Digital 
                bytCommand(4) = &H7
                SendBinaryCommand(bytCommand, 50)

                ' Byte 0 is cleared, so this frame is 00 00 00 00 82; SendBinaryCommand's default
                ' 50 ms applies.
                bytCommand(0) = 0
                bytCommand(4) = &H82
                SendBinaryCommand(bytCommand)

                ' Four BCD bytes from the first eight of the nine digits, highest first, so the
                ' unit is tens of hertz: 14,100,000 Hz gives "014100000", then 01 41 00 00, then
                ' opcode 01.
                bytCommand(0) = CByte(CInt(strHertz.Substring(0, 1)) * 16 + CInt(strHertz.Substring(1, 1)))
                bytCommand(1) = CByte(CInt(strHertz.Substring(2, 1)) * 16 + CInt(strHertz.Substring(3, 1)))
                bytCommand(2) = CByte(CInt(strHertz.Substring(4, 1)) * 16 + CInt(strHertz.Substring(5, 1)))
                bytCommand(3) = CByte(CInt(strHertz.Substring(6, 1)) * 16 + CInt(strHertz.Substring(7, 1)))
                bytCommand(4) = &H1

                SendBinaryCommand(bytCommand, 50)

            Case "Yaesu FT-897", "Yaesu FT-847", "Yaesu FT-817"

                ' FA053750000;   159,750,000
                ' 38 63 2050 2999 Receive
                ' FA143500000;   145,500,000
                ' 42 70  0000 9999  Receive
                ' FA430000000; 
                ' 130 143 0000 9999 EU frequencies
                ' 200 233 0000 9999 US frequencies
                ' 420 450 0000 9999 TX frequencies U.S.

                If blnUSB Then bytCommand(0) = &H1     'USB Mode
                If blnUSBDigital Then bytCommand(0) = &HA     'USB Digital 

                bytCommand(4) = &H7
                SendBinaryCommand(bytCommand, 50)

                ' Same frequency frame as the FT-857 branch, without the 82 frame before it.
                bytCommand(0) = CByte(CInt(strHertz.Substring(0, 1)) * 16 + CInt(strHertz.Substring(1, 1)))
                bytCommand(1) = CByte(CInt(strHertz.Substring(2, 1)) * 16 + CInt(strHertz.Substring(3, 1)))
                bytCommand(2) = CByte(CInt(strHertz.Substring(4, 1)) * 16 + CInt(strHertz.Substring(5, 1)))
                bytCommand(3) = CByte(CInt(strHertz.Substring(6, 1)) * 16 + CInt(strHertz.Substring(7, 1)))
                bytCommand(4) = &H1
                SendBinaryCommand(bytCommand, 50)

            Case "Yaesu FT-600", "Yaesu FT-840", "Yaesu FT-100"

                ' These models take the mode in byte 3 and then the same four BCD bytes in
                ' reverse, lowest first: "014100000" gives 00 00 41 01. The frequency frame is
                ' sent twice, with opcodes 0A and 8A.
                bytCommand(0) = &H0
                bytCommand(1) = &H0
                bytCommand(2) = &H0
                If blnUSB Then bytCommand(3) = &H1     'USB Mode
                If blnUSBDigital Then bytCommand(3) = &HA     'USB Digital Mode
                bytCommand(4) = &HC     ' Set frequency

                SendBinaryCommand(bytCommand, 50)

                bytCommand(0) = CByte(CInt(strHertz.Substring(6, 1)) * 16 + CInt(strHertz.Substring(7, 1)))
                bytCommand(1) = CByte(CInt(strHertz.Substring(4, 1)) * 16 + CInt(strHertz.Substring(5, 1)))
                bytCommand(2) = CByte(CInt(strHertz.Substring(2, 1)) * 16 + CInt(strHertz.Substring(3, 1)))
                bytCommand(3) = CByte(CInt(strHertz.Substring(0, 1)) * 16 + CInt(strHertz.Substring(1, 1)))
                bytCommand(4) = &HA     ' Store VFO frequency to Variable Frequency Oscillator

                SendBinaryCommand(bytCommand, 50)

                bytCommand(0) = CByte(CInt(strHertz.Substring(6, 1)) * 16 + CInt(strHertz.Substring(7, 1)))
                bytCommand(1) = CByte(CInt(strHertz.Substring(4, 1)) * 16 + CInt(strHertz.Substring(5, 1)))
                bytCommand(2) = CByte(CInt(strHertz.Substring(2, 1)) * 16 + CInt(strHertz.Substring(3, 1)))
                bytCommand(3) = CByte(CInt(strHertz.Substring(0, 1)) * 16 + CInt(strHertz.Substring(1, 1)))
                bytCommand(4) = &H8A     ' Commit from Variable Frequency Oscillator to EEPROM


                SendBinaryCommand(bytCommand, 50)

            Case Else

                ' Any other Yaesu name, such as FT-920 or FT-1000, gets the mode frame and a
                ' single 0A frequency frame.
                bytCommand(0) = &H0
                bytCommand(1) = &H0
                bytCommand(2) = &H0
                If blnUSB Then bytCommand(3) = &H1     'USB Mode
                If blnUSBDigital Then bytCommand(3) = &HA     'USB Digital Mode
                bytCommand(4) = &HC     ' Set frequency

                SendBinaryCommand(bytCommand, 50)

                bytCommand(0) = CByte(CInt(strHertz.Substring(6, 1)) * 16 + CInt(strHertz.Substring(7, 1)))
                bytCommand(1) = CByte(CInt(strHertz.Substring(4, 1)) * 16 + CInt(strHertz.Substring(5, 1)))
                bytCommand(2) = CByte(CInt(strHertz.Substring(2, 1)) * 16 + CInt(strHertz.Substring(3, 1)))
                bytCommand(3) = CByte(CInt(strHertz.Substring(0, 1)) * 16 + CInt(strHertz.Substring(1, 1)))
                bytCommand(4) = &HA     ' Store VFO frequency to Variable Frequency Oscillator

                SendBinaryCommand(bytCommand, 50)

        End Select


    End Sub
    Private Sub ProcessMicom(Optional ByVal intHertz As Integer = 0)

    End Sub
    ''' <summary>
    ''' ASCII commands with 100 ms waits, frequency first as 11 offset digits; FM sends nothing
    ''' beyond the TNC setup string. Digital mode is MD6; followed by DT0;.
    ''' </summary>
    Private Sub ProcessElecraft(ByVal intHertz As Integer)
        Dim strHertz As String

        If intHertz < 1801500 Then Exit Sub

        If strControlPort = "Via TNC" Then
            RaiseEvent RadioCommand(GetBytes("#TRX TY K " & intControlBaud.ToString & " A V24"))
        End If

        If blnFM = False Then

            strHertz = Format(intHertz - 1500, "00000000000")

            SendASCIICommand("FA" & strHertz & ";", 100)       'set frequency
            SendASCIICommand("FR0;", 100)
            SendASCIICommand("RT0;", 100)
            SendASCIICommand("XT0;", 100)
            If blnUSB = True Then
                SendASCIICommand("MD2;", 0)       'USB Mode
            End If

            If blnUSBDigital = True Then
                SendASCIICommand("MD6;", 100)       'DIGITAL Mode
                SendASCIICommand("DT0;", 0)       'DIGITAL Mode
            End If

            'MD6;   Set DIGITAL mode
            'DT0;   BPSK with no internal modem

        End If

    End Sub

#End Region

    ''' <summary>
    ''' For marine models REMOTE,OFF is raised as RadioCommand bytes in both branches. With a direct
    ''' control port it is raised only if that port is open, and the form then waits two seconds
    ''' whether or not anything was sent.
    ''' </summary>
    Private Sub Radio_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        If strModel = "Icom HF Marine Radios" Then

            If strControlPort = "Via TNC" Then
                RaiseEvent RadioCommand(GetBytes(ComputeNMEACommand("REMOTE,OFF")))
            Else

                If objControlPort IsNot Nothing Then

                    If objControlPort.IsOpen Then
                        RaiseEvent RadioCommand(GetBytes(ComputeNMEACommand("REMOTE,OFF")))
                    End If

                End If
                System.Threading.Thread.Sleep(2000)

            End If
        End If

    End Sub
    Private Sub Radio_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' Copies every control into the fields, the reverse of ShowPropertyValues; SetRadio and PTT
    ''' then act on these values. Empty baud boxes become 9600, while non-numeric baud text makes
    ''' CInt throw.
    ''' </summary>
    Private Sub RefreshPropertyValues()

        blnAntennaDTR = chkAntennaDTR.Checked
        blnAntennaRTS = chkAntennaRTS.Checked
        blnControlDTR = chkControlDTR.Checked
        blnControlRTS = chkControlRTS.Checked
        blnFM = rdoFM.Checked
        blnUSB = rdoUSB.Checked
        blnUSBDigital = rdoUSBDigital.Checked
        blnPTTDTR = chkPTTDTR.Checked
        blnPTTRTS = chkPTTRTS.Checked
        blnTuner = chkInternalTuner.Checked

        strModel = cmbModel.Text

        If cmbAntennaBaud.Text = "" Then
            intAntennaBaud = 9600
        Else
            intAntennaBaud = CInt(cmbAntennaBaud.Text)
        End If

        If cmbControlBaud.Text = "" Then
            intControlBaud = 9600
        Else
            intControlBaud = CInt(cmbControlBaud.Text)
        End If

        If cmbPTTBaud.Text = "" Then
            intPTTBaud = 9600
        Else
            intPTTBaud = CInt(cmbPTTBaud.Text)
        End If

        strAntennaControl = txtAntennaControlString.Text
        strAntennaPort = cmbAntennaPort.Text
        strAntennaSelection = cmbAntenna.Text
        strIcomAddress = txtIcomAddress.Text
        strControlPort = cmbControlPort.Text
        strPTTPort = cmbPTTPort.Text

    End Sub
    ''' <summary>
    ''' Each port is reused only when open with the same name and baud, and otherwise reopened. A
    ''' failed control-port open ends the call before the other ports, PTT and frequency. "Via TNC"
    ''' passes through OpenControlPort without a port. PTT is released before any frequency command,
    ''' and the model prefix then picks the routine, so "Manual" sends nothing.
    ''' </summary>
    Private Sub SetRadio()


        ' -----------------  Open ports if necessary and set to default state -------------

        If strControlPort <> "None" Then
            If objControlPort IsNot Nothing Then
                If objControlPort.IsOpen And objControlPort.PortName = strControlPort And objControlPort.BaudRate = intControlBaud Then
                Else
                    If OpenControlPort() = False Then Exit Sub
                End If
            Else
                If OpenControlPort() = False Then Exit Sub
            End If

            If objControlPort IsNot Nothing Then

                ' OpenControlPort raises both lines; the saved states are applied here on every
                ' call.
                objControlPort.DtrEnable = blnControlDTR
                objControlPort.RtsEnable = blnControlRTS

            End If

        End If


        ' The antenna and PTT open results are ignored; a failure leaves that port Nothing or
        ' closed, and the steps below still run.
        If objAntennaPort IsNot Nothing Then
            If objAntennaPort.IsOpen And objAntennaPort.PortName = strAntennaPort And objAntennaPort.BaudRate = intAntennaBaud Then
            Else
                OpenAntennaPort()
            End If
        Else
            OpenAntennaPort()
        End If

        If objAntennaPort IsNot Nothing Then
            objAntennaPort.DtrEnable = blnAntennaDTR
            objAntennaPort.RtsEnable = blnAntennaRTS

        End If

        If objPTTPort IsNot Nothing Then
            If objPTTPort.IsOpen And objPTTPort.PortName = strPTTPort And objPTTPort.BaudRate = intPTTBaud Then
            Else
                OpenPTTPort()
            End If
        Else
            OpenPTTPort()
        End If

        ' Set default state PTT to false

        PTT(False)

        ' -----------------  Calculate and Send Frequency -------------

        If strControlPort = "None" Then Exit Sub

        ' Reached only with a control port or "Via TNC". StartsWith is case-sensitive, so these
        ' prefixes must match the list text exactly, as "Flex" does for "Flex radios".
        If strModel.StartsWith("Icom") Then
            ProcessIcom(intHertz)
        ElseIf strModel.StartsWith("Kenwood") Or strModel.StartsWith("Flex") Then
            ProcessKenwood(intHertz)
        ElseIf strModel.StartsWith("Yaesu") Then
            ProcessYaesu(intHertz)
        ElseIf strModel.StartsWith("Elecraft") Then
            ProcessElecraft(intHertz)
        End If

    End Sub
    ''' <summary>
    ''' Over the TNC the text is raised with a "#TRX T " prefix; otherwise it is written to
    ''' objControlPort. Any exception, such as a missing or closed port or a write taking over the
    ''' 1000 ms timeout, returns False and skips the delay. The delay blocks the calling thread.
    ''' </summary>
    Private Function SendASCIICommand(ByVal strCommand As String, Optional ByVal intDelayMs As Integer = 50) As Boolean
        ' Sends an ASCII command to the radio.  This appies to both Kenwood Command Set
        ' most Yaesu radios; as well as newer Yaesu that have an ASCII Command set

        Try
            If strControlPort = "Via TNC" Then
                RaiseEvent RadioCommand(GetBytes("#TRX T " & strCommand))
            Else
                objControlPort.Write(strCommand)
            End If

            If intDelayMs > 0 Then System.Threading.Thread.Sleep(intDelayMs)
            Return True
        Catch
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Same routing as SendASCIICommand, but the TNC event gets the seven prefix bytes followed by
    ''' the raw frame, joined by ConcatByteArrays.
    ''' </summary>
    Private Function SendBinaryCommand(ByVal bytCommand() As Byte, Optional ByVal intDelayMs As Integer = 50) As Boolean
        ' Sends a binary command to the radio

        Try
            If strControlPort = "Via TNC" Then
                RaiseEvent RadioCommand(ConcatByteArrays(GetBytes("#TRX T "), bytCommand))
            Else
                objControlPort.Write(bytCommand, 0, bytCommand.Length)
            End If

            If intDelayMs > 0 Then System.Threading.Thread.Sleep(intDelayMs)
            Return True
        Catch
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Takes a complete sentence from ComputeNMEACommand and always waits 100 ms; with a direct
    ''' link and no port object it sends nothing yet still returns True.
    ''' </summary>
    Private Function SendNMEACommand(ByVal strCommand As String) As Boolean

        ' Sends an NMEA command to the radio

        Try
            If strControlPort = "Via TNC" Then
                RaiseEvent RadioCommand(GetBytes(strCommand))
            Else
                If objControlPort IsNot Nothing Then
                    objControlPort.Write(GetBytes(strCommand), 0, strCommand.Length)
                End If
            End If
            System.Threading.Thread.Sleep(100)
            Return True
        Catch
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Puts the fields onto the controls, and each changed Text fires its TextChanged handler.
    ''' cmbControlPort is set before cmbPTTPort because its handler rebuilds the PTT list and resets
    ''' PTT to "External", which the later assignment replaces. The closing blocks only disable
    ''' controls; enabling is left to the handlers.
    ''' </summary>
    Private Sub ShowPropertyValues()

        chkAntennaDTR.Checked = blnAntennaDTR
        chkAntennaRTS.Checked = blnAntennaRTS
        chkControlDTR.Checked = blnControlDTR
        chkControlRTS.Checked = blnControlRTS
        rdoFM.Checked = blnFM
        rdoUSB.Checked = blnUSB
        rdoUSBDigital.Checked = blnUSBDigital
        chkPTTDTR.Checked = blnPTTDTR
        chkPTTRTS.Checked = blnPTTRTS
        cmbAntenna.Text = strAntennaSelection
        cmbAntennaBaud.Text = intAntennaBaud.ToString
        cmbAntennaPort.Text = strAntennaPort
        cmbControlBaud.Text = intControlBaud.ToString
        cmbControlPort.Text = strControlPort
        cmbModel.Text = strModel
        cmbPTTBaud.Text = intPTTBaud.ToString
        cmbPTTPort.Text = strPTTPort
        txtAntennaControlString.Text = strAntennaControl
        txtIcomAddress.Text = strIcomAddress

        If cmbControlPort.Text = "Via TNC" Then
            cmbControlBaud.Enabled = False
            chkControlDTR.Enabled = False
            chkControlRTS.Enabled = False
        End If

        If cmbPTTPort.Text.StartsWith("COM") = False Then
            cmbPTTBaud.Enabled = False
            chkPTTDTR.Enabled = False
            chkPTTRTS.Enabled = False
        End If

        If cmbAntennaPort.Text = "None" Then
            cmbAntennaBaud.Enabled = False
            chkAntennaDTR.Enabled = False
            chkAntennaRTS.Enabled = False
        End If

    End Sub
    ''' <summary>
    ''' Writes every setting field under the session's section, using the keys GetRadioSettings
    ''' reads, then flushes the INI object. Booleans go out as "True"/"False" text via ToString.
    ''' </summary>
    Private Sub WriteRadioSettings()

        ' SAVES VALUES TO INI FILE

        Dim strSubject As String = Nothing

        If strCurrentSession.StartsWith("WINMOR") Then
            strSubject = "WINMOR"
        ElseIf strCurrentSession.StartsWith("Packet") Then
            strSubject = "Packet"
        ElseIf strCurrentSession.StartsWith("Pactor") Then
            strSubject = "Pactor"
        End If

        objINIFile.WriteInteger(strSubject, "Antenna Baud", intAntennaBaud)
        objINIFile.WriteInteger(strSubject, "PTT Baud", intPTTBaud)
        objINIFile.WriteInteger(strSubject, "Control Baud", intControlBaud)
        objINIFile.WriteString(strSubject, "Antenna Control", strAntennaControl)
        objINIFile.WriteString(strSubject, "Antenna RTS", blnAntennaRTS.ToString)
        objINIFile.WriteString(strSubject, "Antenna DTR", blnAntennaDTR.ToString)
        objINIFile.WriteString(strSubject, "Antenna Port", strAntennaPort)
        objINIFile.WriteString(strSubject, "Antenna Selection", strAntennaSelection)
        objINIFile.WriteString(strSubject, "Control DTR", blnControlDTR.ToString)
        objINIFile.WriteString(strSubject, "Control RTS", blnControlRTS.ToString)
        objINIFile.WriteString(strSubject, "Control Port", strControlPort)
        objINIFile.WriteString(strSubject, "FM", blnFM.ToString)
        objINIFile.WriteString(strSubject, "USB", blnUSB.ToString)
        objINIFile.WriteString(strSubject, "USBDigital", blnUSBDigital.ToString)
        objINIFile.WriteString(strSubject, "Icom Address", strIcomAddress)
        objINIFile.WriteString(strSubject, "Model", strModel)
        objINIFile.WriteString(strSubject, "PTT Port", strPTTPort)
        objINIFile.WriteString(strSubject, "PTT DTR", blnPTTDTR.ToString)
        objINIFile.WriteString(strSubject, "PTT RTS", blnPTTRTS.ToString)
        objINIFile.WriteString(strSubject, "Tuner", blnTuner.ToString)

        objINIFile.Flush()

    End Sub

    Private Sub Radio_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

    End Sub

    Private Sub btnUpdate_DragEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles btnUpdate.DragEnter

    End Sub

End Class
