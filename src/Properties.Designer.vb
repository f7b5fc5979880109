<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Properties
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Properties))
        Me.btnUpdate = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.chkDebugLog = New System.Windows.Forms.CheckBox
        Me.chkMorseCodeId = New System.Windows.Forms.CheckBox
        Me.txtMyCallsign = New System.Windows.Forms.TextBox
        Me.Label9 = New System.Windows.Forms.Label
        Me.lblVox = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.cmbPlayback = New System.Windows.Forms.ComboBox
        Me.Label14 = New System.Windows.Forms.Label
        Me.cmbCapture = New System.Windows.Forms.ComboBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.txtSignonText = New System.Windows.Forms.TextBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.nudLogsTimeToLive = New System.Windows.Forms.NumericUpDown
        Me.txtRMSRelayAddress = New System.Windows.Forms.TextBox
        Me.Label11 = New System.Windows.Forms.Label
        Me.chkUseRMSRelay = New System.Windows.Forms.CheckBox
        Me.Label12 = New System.Windows.Forms.Label
        Me.cmbRangeScale = New System.Windows.Forms.ComboBox
        Me.Label13 = New System.Windows.Forms.Label
        Me.nudMaxConnectTime = New System.Windows.Forms.NumericUpDown
        Me.Label15 = New System.Windows.Forms.Label
        Me.nudCommandPort = New System.Windows.Forms.NumericUpDown
        Me.txtDataPort = New System.Windows.Forms.TextBox
        Me.Label16 = New System.Windows.Forms.Label
        Me.txtTNCAddress = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        CType(Me.nudLogsTimeToLive, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudMaxConnectTime, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudCommandPort, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(109, 351)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(98, 29)
        Me.btnUpdate.TabIndex = 15
        Me.btnUpdate.Text = "Update"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(232, 351)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(98, 29)
        Me.btnCancel.TabIndex = 16
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'chkDebugLog
        '
        Me.chkDebugLog.AutoSize = True
        Me.chkDebugLog.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkDebugLog.Location = New System.Drawing.Point(231, 318)
        Me.chkDebugLog.Name = "chkDebugLog"
        Me.chkDebugLog.Size = New System.Drawing.Size(135, 17)
        Me.chkDebugLog.TabIndex = 14
        Me.chkDebugLog.Text = "Enable Debug Logging"
        Me.chkDebugLog.UseVisualStyleBackColor = True
        '
        'chkMorseCodeId
        '
        Me.chkMorseCodeId.AutoSize = True
        Me.chkMorseCodeId.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkMorseCodeId.Location = New System.Drawing.Point(72, 318)
        Me.chkMorseCodeId.Name = "chkMorseCodeId"
        Me.chkMorseCodeId.Size = New System.Drawing.Size(142, 17)
        Me.chkMorseCodeId.TabIndex = 13
        Me.chkMorseCodeId.Text = "Identify with Morse Code"
        Me.chkMorseCodeId.UseVisualStyleBackColor = True
        '
        'txtMyCallsign
        '
        Me.txtMyCallsign.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtMyCallsign.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMyCallsign.Location = New System.Drawing.Point(194, 52)
        Me.txtMyCallsign.Name = "txtMyCallsign"
        Me.txtMyCallsign.Size = New System.Drawing.Size(230, 20)
        Me.txtMyCallsign.TabIndex = 0
        Me.txtMyCallsign.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(13, 55)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(175, 13)
        Me.Label9.TabIndex = 240
        Me.Label9.Text = "Site Callsign (may include an SSID):"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblVox
        '
        Me.lblVox.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVox.ForeColor = System.Drawing.Color.Red
        Me.lblVox.Location = New System.Drawing.Point(59, 9)
        Me.lblVox.Name = "lblVox"
        Me.lblVox.Size = New System.Drawing.Size(320, 40)
        Me.lblVox.TabIndex = 247
        Me.lblVox.Text = "Set your radio VOX delay, hold, and antivox to minimum!"
        Me.lblVox.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(47, 108)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(141, 13)
        Me.Label6.TabIndex = 260
        Me.Label6.Text = "WINMOR Playback Device:"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'cmbPlayback
        '
        Me.cmbPlayback.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPlayback.FormattingEnabled = True
        Me.cmbPlayback.Location = New System.Drawing.Point(194, 105)
        Me.cmbPlayback.MaxDropDownItems = 24
        Me.cmbPlayback.Name = "cmbPlayback"
        Me.cmbPlayback.Size = New System.Drawing.Size(230, 21)
        Me.cmbPlayback.TabIndex = 2
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label14.Location = New System.Drawing.Point(54, 81)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(134, 13)
        Me.Label14.TabIndex = 259
        Me.Label14.Text = "WINMOR Capture Device:"
        Me.Label14.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'cmbCapture
        '
        Me.cmbCapture.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCapture.FormattingEnabled = True
        Me.cmbCapture.Location = New System.Drawing.Point(194, 78)
        Me.cmbCapture.MaxDropDownItems = 24
        Me.cmbCapture.Name = "cmbCapture"
        Me.cmbCapture.Size = New System.Drawing.Size(230, 21)
        Me.cmbCapture.TabIndex = 1
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(13, 190)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(67, 13)
        Me.Label5.TabIndex = 270
        Me.Label5.Text = "Signon Text:"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtSignonText
        '
        Me.txtSignonText.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSignonText.Location = New System.Drawing.Point(86, 187)
        Me.txtSignonText.MaxLength = 60
        Me.txtSignonText.Name = "txtSignonText"
        Me.txtSignonText.Size = New System.Drawing.Size(338, 20)
        Me.txtSignonText.TabIndex = 9
        Me.txtSignonText.Text = "RMS WINMOR"
        Me.txtSignonText.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(159, 294)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(69, 13)
        Me.Label8.TabIndex = 272
        Me.Label8.Text = "Keep logs for"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(295, 294)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(38, 13)
        Me.Label10.TabIndex = 273
        Me.Label10.Text = "weeks"
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'nudLogsTimeToLive
        '
        Me.nudLogsTimeToLive.Location = New System.Drawing.Point(234, 292)
        Me.nudLogsTimeToLive.Maximum = New Decimal(New Integer() {52, 0, 0, 0})
        Me.nudLogsTimeToLive.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudLogsTimeToLive.Name = "nudLogsTimeToLive"
        Me.nudLogsTimeToLive.Size = New System.Drawing.Size(55, 20)
        Me.nudLogsTimeToLive.TabIndex = 12
        Me.nudLogsTimeToLive.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudLogsTimeToLive.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'txtRMSRelayAddress
        '
        Me.txtRMSRelayAddress.Location = New System.Drawing.Point(235, 213)
        Me.txtRMSRelayAddress.Name = "txtRMSRelayAddress"
        Me.txtRMSRelayAddress.Size = New System.Drawing.Size(189, 20)
        Me.txtRMSRelayAddress.TabIndex = 11
        Me.txtRMSRelayAddress.Text = "127.0.0.1"
        Me.txtRMSRelayAddress.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(124, 216)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(105, 13)
        Me.Label11.TabIndex = 277
        Me.Label11.Text = "RMS Relay Address:"
        '
        'chkUseRMSRelay
        '
        Me.chkUseRMSRelay.AutoSize = True
        Me.chkUseRMSRelay.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkUseRMSRelay.Location = New System.Drawing.Point(12, 216)
        Me.chkUseRMSRelay.Name = "chkUseRMSRelay"
        Me.chkUseRMSRelay.Size = New System.Drawing.Size(102, 17)
        Me.chkUseRMSRelay.TabIndex = 10
        Me.chkUseRMSRelay.Text = "Use RMS Relay"
        Me.chkUseRMSRelay.UseVisualStyleBackColor = True
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(116, 242)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(113, 13)
        Me.Label12.TabIndex = 281
        Me.Label12.Text = "Range/Bearing Scale:"
        '
        'cmbRangeScale
        '
        Me.cmbRangeScale.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbRangeScale.FormattingEnabled = True
        Me.cmbRangeScale.Items.AddRange(New Object() {"Kilometers", "Statute Miles", "Nautical Miles"})
        Me.cmbRangeScale.Location = New System.Drawing.Point(234, 239)
        Me.cmbRangeScale.Name = "cmbRangeScale"
        Me.cmbRangeScale.Size = New System.Drawing.Size(107, 21)
        Me.cmbRangeScale.TabIndex = 279
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(53, 268)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(178, 13)
        Me.Label13.TabIndex = 280
        Me.Label13.Text = "Default user daily time limit (minutes):"
        '
        'nudMaxConnectTime
        '
        Me.nudMaxConnectTime.Increment = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudMaxConnectTime.Location = New System.Drawing.Point(234, 266)
        Me.nudMaxConnectTime.Maximum = New Decimal(New Integer() {1440, 0, 0, 0})
        Me.nudMaxConnectTime.Minimum = New Decimal(New Integer() {30, 0, 0, 0})
        Me.nudMaxConnectTime.Name = "nudMaxConnectTime"
        Me.nudMaxConnectTime.Size = New System.Drawing.Size(55, 20)
        Me.nudMaxConnectTime.TabIndex = 278
        Me.nudMaxConnectTime.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudMaxConnectTime.Value = New Decimal(New Integer() {30, 0, 0, 0})
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(54, 164)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(136, 13)
        Me.Label15.TabIndex = 283
        Me.Label15.Text = "Virtual TNC Command Port:"
        '
        'nudCommandPort
        '
        Me.nudCommandPort.Location = New System.Drawing.Point(194, 161)
        Me.nudCommandPort.Maximum = New Decimal(New Integer() {32000, 0, 0, 0})
        Me.nudCommandPort.Minimum = New Decimal(New Integer() {2000, 0, 0, 0})
        Me.nudCommandPort.Name = "nudCommandPort"
        Me.nudCommandPort.Size = New System.Drawing.Size(73, 20)
        Me.nudCommandPort.TabIndex = 282
        Me.nudCommandPort.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudCommandPort.Value = New Decimal(New Integer() {8500, 0, 0, 0})
        '
        'txtDataPort
        '
        Me.txtDataPort.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtDataPort.Enabled = False
        Me.txtDataPort.Location = New System.Drawing.Point(351, 161)
        Me.txtDataPort.MaxLength = 2
        Me.txtDataPort.Name = "txtDataPort"
        Me.txtDataPort.Size = New System.Drawing.Size(73, 20)
        Me.txtDataPort.TabIndex = 284
        Me.txtDataPort.Text = "8501"
        Me.txtDataPort.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(286, 164)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(55, 13)
        Me.Label16.TabIndex = 285
        Me.Label16.Text = "Data Port:"
        '
        'txtTNCAddress
        '
        Me.txtTNCAddress.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtTNCAddress.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtTNCAddress.Location = New System.Drawing.Point(194, 132)
        Me.txtTNCAddress.Name = "txtTNCAddress"
        Me.txtTNCAddress.Size = New System.Drawing.Size(230, 20)
        Me.txtTNCAddress.TabIndex = 286
        Me.txtTNCAddress.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(28, 135)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(158, 13)
        Me.Label1.TabIndex = 287
        Me.Label1.Text = "Virtual TNC host name/address:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Properties
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(439, 403)
        Me.Controls.Add(Me.txtTNCAddress)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtDataPort)
        Me.Controls.Add(Me.Label16)
        Me.Controls.Add(Me.Label15)
        Me.Controls.Add(Me.nudCommandPort)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.cmbRangeScale)
        Me.Controls.Add(Me.Label13)
        Me.Controls.Add(Me.nudMaxConnectTime)
        Me.Controls.Add(Me.txtRMSRelayAddress)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.chkUseRMSRelay)
        Me.Controls.Add(Me.nudLogsTimeToLive)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.txtSignonText)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.cmbPlayback)
        Me.Controls.Add(Me.Label14)
        Me.Controls.Add(Me.cmbCapture)
        Me.Controls.Add(Me.lblVox)
        Me.Controls.Add(Me.txtMyCallsign)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.chkDebugLog)
        Me.Controls.Add(Me.chkMorseCodeId)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnUpdate)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Properties"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RMS WINMOR Properties"
        CType(Me.nudLogsTimeToLive, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMaxConnectTime, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudCommandPort, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents chkDebugLog As System.Windows.Forms.CheckBox
    Friend WithEvents chkMorseCodeId As System.Windows.Forms.CheckBox
    Friend WithEvents txtMyCallsign As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents lblVox As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cmbPlayback As System.Windows.Forms.ComboBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents cmbCapture As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtSignonText As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents nudLogsTimeToLive As System.Windows.Forms.NumericUpDown
    Friend WithEvents txtRMSRelayAddress As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents chkUseRMSRelay As System.Windows.Forms.CheckBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents cmbRangeScale As System.Windows.Forms.ComboBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents nudMaxConnectTime As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents nudCommandPort As System.Windows.Forms.NumericUpDown
    Friend WithEvents txtDataPort As System.Windows.Forms.TextBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents txtTNCAddress As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
End Class
