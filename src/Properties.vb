Option Compare Text

Imports Microsoft.DirectX
Imports Microsoft.DirectX.DirectSound

''' <summary>
''' Settings dialog: loads current values on open and writes them back only when Update is clicked.
''' </summary>
Public Class Properties

    Private cllPlaybackDevices As DevicesCollection    'Used to build a collection of available playback devices
    Private cllCaptureDevices As CaptureDevicesCollection   'Used to build a collection of available recording devices
    Dim intCommandPort As Integer

    Private Structure DeviceDescription
        Dim DeviceInformation As DirectSound.DeviceInformation

        Public Overrides Function ToString() As String
            Return DeviceInformation.Description.ToString.Trim
        End Function

        Public Sub New(ByVal objDeviceInformation As DeviceInformation)
            DeviceInformation = objDeviceInformation
        End Sub
    End Structure

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click

        Me.Close()

    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click

        queEvents.Enqueue("Clear")  'Reset event queue

        'Manipulate arguments, if necessary.
        SELSALORServers.UseRMSRelay = chkUseRMSRelay.Checked
        SELSALORServers.RMSRelayAddress = txtRMSRelayAddress.Text
        strSignonText = txtSignonText.Text
        intLogsTTLWeeks = Convert.ToInt32(nudLogsTimeToLive.Value)
        strDistanceUnits = cmbRangeScale.Text
        intDefaultMaxConnectTime = Convert.ToInt32(nudMaxConnectTime.Value)

        ApplicationProperties.SaveProperties()

        objINIFile.WriteString("WINMOR TNC", "My Callsign", txtMyCallsign.Text)
        objINIFile.WriteString("WINMOR TNC", "Capture Device", cmbCapture.Text)
        objINIFile.WriteString("WINMOR TNC", "Playback Device", cmbPlayback.Text)
        ' Saved as a plain number so GetInteger can read it back on the next load.
        objINIFile.WriteString("WINMOR TNC", "TCP Port", nudCommandPort.Value.ToString)
        objINIFile.WriteString("WINMOR TNC", "TNC Address", txtTNCAddress.Text.Trim)
        objINIFile.WriteString("WINMOR TNC", "Morse Code ID", chkMorseCodeId.Checked.ToString)
        objINIFile.WriteString("Site Properties", "Debug Log", chkDebugLog.Checked.ToString)
        objINIFile.Flush()

        ' Only Update returns OK; closing through Cancel does not.
        Me.DialogResult = Windows.Forms.DialogResult.OK

        Me.Close()

    End Sub

    Private Sub nudCommandPort_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nudCommandPort.ValueChanged

        txtDataPort.Text = (nudCommandPort.Value + 1).ToString

    End Sub

    Private Sub SiteProperties_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim objDeviceInformation As DeviceInformation   'Represents an audio recording device.
        Dim strCurrentBaseCallsign As String   'String representing the callsign without any SSID.
        Dim objDeviceDescription As DeviceDescription   'Device information, minus the GUID.  Used to populate comboboxes.

        'Initialize device collections
        cllPlaybackDevices = New DevicesCollection
        cllCaptureDevices = New CaptureDevicesCollection

        'Populate recording devices combobox...
        cllCaptureDevices.Reset()   'Set the current position to the beginning of the collection
        For Each objDeviceInformation In cllCaptureDevices
            objDeviceDescription = New DeviceDescription(objDeviceInformation)
            ' Option Compare Text makes this match case-insensitive.
            If objDeviceDescription.ToString.Trim <> "Primary Sound Capture Driver" Then  'Skip the generic MS driver.
                ' Adds the last two characters of the driver GUID so devices with the same
                ' description stay distinct; a GUID ending "a7" gives "Name-a7".
                cmbCapture.Items.Add(objDeviceDescription.ToString.Trim & "-" & objDeviceInformation.DriverGuid.ToString.Substring(objDeviceInformation.DriverGuid.ToString.Length - 2))
            End If
        Next

        'Populate playback devices combobox...
        cllPlaybackDevices.Reset()  'Set the current position to the beginning of the collection
        For Each objDeviceInformation In cllPlaybackDevices
            objDeviceDescription = New DeviceDescription(objDeviceInformation)
            If objDeviceDescription.ToString.Trim <> "Primary Sound Driver" Then  'Skip the generic MS driver.
                cmbPlayback.Items.Add(objDeviceDescription.ToString.Trim & "-" & objDeviceInformation.DriverGuid.ToString.Substring(objDeviceInformation.DriverGuid.ToString.Length - 2))
            End If
        Next

        With objWINMOR

            txtMyCallsign.Text = .MyCallsign
            ' Only selects an entry if the saved name matches a built item, suffix included.
            cmbCapture.Text = .CaptureDevice
            cmbPlayback.Text = .PlaybackDevice

            intCommandPort = objINIFile.GetInteger("WINMOR TNC", "TCP Port", 8500)
            ' The INI value must lie within 2000-32000 or this assignment throws.
            nudCommandPort.Value = intCommandPort
            ' The data port is always command port + 1, e.g. 8500 gives 8501.
            txtDataPort.Text = (intCommandPort + 1).ToString

            txtSignonText.Text = strSignonText
            txtRMSRelayAddress.Text = SELSALORServers.RMSRelayAddress
            cmbRangeScale.Text = strDistanceUnits
            ' Must be 30-1440 and 1-52 for the next line, or the assignment throws.
            nudMaxConnectTime.Value = intDefaultMaxConnectTime
            nudLogsTimeToLive.Value = intLogsTTLWeeks

            chkUseRMSRelay.Checked = SELSALORServers.UseRMSRelay
            chkMorseCodeId.Checked = .MorseCodeID
            chkDebugLog.Checked = blnDebugLog
            txtTNCAddress.Text = .TNCAddress

        End With

        ' With no "-" the current base stays Nothing, so it counts as changed and the SSID is
        ' reset to -5.
        If txtMyCallsign.Text.Contains("-") Then
            strCurrentBaseCallsign = txtMyCallsign.Text.Substring(0, txtMyCallsign.Text.IndexOf("-"))
        End If

        If strBaseCallsign <> strCurrentBaseCallsign Then  'If we are changing the base callsign...
            txtMyCallsign.Text = strBaseCallsign & "-5"   'then set the SSID to -5.  The typical SSID for a RMS.
        End If

        'Be sure to kill the winmor object to release resources.
        If objWINMOR IsNot Nothing Then
            If blnDebugLog Then queLogs.Enqueue("CWINMOR.Close called in Properties.Load")
            objWINMOR.Close()
            objWINMOR = Nothing
        End If

    End Sub

End Class
