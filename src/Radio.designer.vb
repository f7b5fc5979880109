<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Radio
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
        Me.components = New System.ComponentModel.Container
        Me.btnUpdate = New System.Windows.Forms.Button
        Me.btnClose = New System.Windows.Forms.Button
        Me.grpRadioControlPort = New System.Windows.Forms.GroupBox
        Me.chkControlDTR = New System.Windows.Forms.CheckBox
        Me.chkControlRTS = New System.Windows.Forms.CheckBox
        Me.cmbControlBaud = New System.Windows.Forms.ComboBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.cmbControlPort = New System.Windows.Forms.ComboBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.grpRadioSettings = New System.Windows.Forms.GroupBox
        Me.rdoUSBDigital = New System.Windows.Forms.RadioButton
        Me.txtIcomAddress = New System.Windows.Forms.TextBox
        Me.lblIcomAddress = New System.Windows.Forms.Label
        Me.chkInternalTuner = New System.Windows.Forms.CheckBox
        Me.cmbAntenna = New System.Windows.Forms.ComboBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.rdoFM = New System.Windows.Forms.RadioButton
        Me.rdoUSB = New System.Windows.Forms.RadioButton
        Me.Label2 = New System.Windows.Forms.Label
        Me.cmbModel = New System.Windows.Forms.ComboBox
        Me.grpAntennaPort = New System.Windows.Forms.GroupBox
        Me.Label13 = New System.Windows.Forms.Label
        Me.txtAntennaControlString = New System.Windows.Forms.TextBox
        Me.chkAntennaDTR = New System.Windows.Forms.CheckBox
        Me.chkAntennaRTS = New System.Windows.Forms.CheckBox
        Me.cmbAntennaBaud = New System.Windows.Forms.ComboBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.cmbAntennaPort = New System.Windows.Forms.ComboBox
        Me.Label9 = New System.Windows.Forms.Label
        Me.grpPTTPort = New System.Windows.Forms.GroupBox
        Me.chkPTTDTR = New System.Windows.Forms.CheckBox
        Me.chkPTTRTS = New System.Windows.Forms.CheckBox
        Me.cmbPTTBaud = New System.Windows.Forms.ComboBox
        Me.Label10 = New System.Windows.Forms.Label
        Me.cmbPTTPort = New System.Windows.Forms.ComboBox
        Me.Label11 = New System.Windows.Forms.Label
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.grpRadioControlPort.SuspendLayout()
        Me.grpRadioSettings.SuspendLayout()
        Me.grpAntennaPort.SuspendLayout()
        Me.grpPTTPort.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(53, 295)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(150, 30)
        Me.btnUpdate.TabIndex = 5
        Me.btnUpdate.Text = "Save Settings"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(399, 295)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(150, 30)
        Me.btnClose.TabIndex = 6
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'grpRadioControlPort
        '
        Me.grpRadioControlPort.Controls.Add(Me.chkControlDTR)
        Me.grpRadioControlPort.Controls.Add(Me.chkControlRTS)
        Me.grpRadioControlPort.Controls.Add(Me.cmbControlBaud)
        Me.grpRadioControlPort.Controls.Add(Me.Label7)
        Me.grpRadioControlPort.Controls.Add(Me.cmbControlPort)
        Me.grpRadioControlPort.Controls.Add(Me.Label6)
        Me.grpRadioControlPort.Location = New System.Drawing.Point(12, 96)
        Me.grpRadioControlPort.Name = "grpRadioControlPort"
        Me.grpRadioControlPort.Size = New System.Drawing.Size(583, 47)
        Me.grpRadioControlPort.TabIndex = 1
        Me.grpRadioControlPort.TabStop = False
        Me.grpRadioControlPort.Text = "Radio Control Port"
        '
        'chkControlDTR
        '
        Me.chkControlDTR.AutoSize = True
        Me.chkControlDTR.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkControlDTR.Location = New System.Drawing.Point(462, 23)
        Me.chkControlDTR.Name = "chkControlDTR"
        Me.chkControlDTR.Size = New System.Drawing.Size(85, 17)
        Me.chkControlDTR.TabIndex = 8
        Me.chkControlDTR.Text = "Enable DTR"
        Me.chkControlDTR.UseVisualStyleBackColor = True
        '
        'chkControlRTS
        '
        Me.chkControlRTS.AutoSize = True
        Me.chkControlRTS.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkControlRTS.Location = New System.Drawing.Point(363, 24)
        Me.chkControlRTS.Name = "chkControlRTS"
        Me.chkControlRTS.Size = New System.Drawing.Size(84, 17)
        Me.chkControlRTS.TabIndex = 7
        Me.chkControlRTS.Text = "Enable RTS"
        Me.chkControlRTS.UseVisualStyleBackColor = True
        '
        'cmbControlBaud
        '
        Me.cmbControlBaud.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbControlBaud.FormattingEnabled = True
        Me.cmbControlBaud.Items.AddRange(New Object() {"1200", "2400", "4800", "9600", "19200", "38400", "57600", "115200"})
        Me.cmbControlBaud.Location = New System.Drawing.Point(276, 21)
        Me.cmbControlBaud.Name = "cmbControlBaud"
        Me.cmbControlBaud.Size = New System.Drawing.Size(69, 21)
        Me.cmbControlBaud.TabIndex = 6
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(238, 24)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(32, 13)
        Me.Label7.TabIndex = 47
        Me.Label7.Text = "Baud"
        '
        'cmbControlPort
        '
        Me.cmbControlPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbControlPort.FormattingEnabled = True
        Me.cmbControlPort.Location = New System.Drawing.Point(161, 21)
        Me.cmbControlPort.Name = "cmbControlPort"
        Me.cmbControlPort.Size = New System.Drawing.Size(69, 21)
        Me.cmbControlPort.TabIndex = 5
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(66, 24)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(89, 13)
        Me.Label6.TabIndex = 45
        Me.Label6.Text = "Serial Port to Use"
        '
        'grpRadioSettings
        '
        Me.grpRadioSettings.Controls.Add(Me.rdoUSBDigital)
        Me.grpRadioSettings.Controls.Add(Me.txtIcomAddress)
        Me.grpRadioSettings.Controls.Add(Me.lblIcomAddress)
        Me.grpRadioSettings.Controls.Add(Me.chkInternalTuner)
        Me.grpRadioSettings.Controls.Add(Me.cmbAntenna)
        Me.grpRadioSettings.Controls.Add(Me.Label5)
        Me.grpRadioSettings.Controls.Add(Me.rdoFM)
        Me.grpRadioSettings.Controls.Add(Me.rdoUSB)
        Me.grpRadioSettings.Controls.Add(Me.Label2)
        Me.grpRadioSettings.Controls.Add(Me.cmbModel)
        Me.grpRadioSettings.Location = New System.Drawing.Point(12, 12)
        Me.grpRadioSettings.Name = "grpRadioSettings"
        Me.grpRadioSettings.Size = New System.Drawing.Size(583, 75)
        Me.grpRadioSettings.TabIndex = 2
        Me.grpRadioSettings.TabStop = False
        Me.grpRadioSettings.Text = "Radio Selection"
        '
        'rdoUSBDigital
        '
        Me.rdoUSBDigital.AutoSize = True
        Me.rdoUSBDigital.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.rdoUSBDigital.Location = New System.Drawing.Point(241, 53)
        Me.rdoUSBDigital.Name = "rdoUSBDigital"
        Me.rdoUSBDigital.Size = New System.Drawing.Size(79, 17)
        Me.rdoUSBDigital.TabIndex = 52
        Me.rdoUSBDigital.Text = "USB Digital"
        Me.ToolTip1.SetToolTip(Me.rdoUSBDigital, "Select USB Digital mode (some radios)")
        Me.rdoUSBDigital.UseVisualStyleBackColor = True
        '
        'txtIcomAddress
        '
        Me.txtIcomAddress.Location = New System.Drawing.Point(93, 52)
        Me.txtIcomAddress.Name = "txtIcomAddress"
        Me.txtIcomAddress.Size = New System.Drawing.Size(27, 20)
        Me.txtIcomAddress.TabIndex = 13
        Me.txtIcomAddress.Text = "00"
        Me.txtIcomAddress.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblIcomAddress
        '
        Me.lblIcomAddress.AutoSize = True
        Me.lblIcomAddress.Location = New System.Drawing.Point(16, 55)
        Me.lblIcomAddress.Name = "lblIcomAddress"
        Me.lblIcomAddress.Size = New System.Drawing.Size(71, 13)
        Me.lblIcomAddress.TabIndex = 51
        Me.lblIcomAddress.Text = "Icom Address"
        '
        'chkInternalTuner
        '
        Me.chkInternalTuner.AutoSize = True
        Me.chkInternalTuner.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkInternalTuner.Location = New System.Drawing.Point(462, 51)
        Me.chkInternalTuner.Name = "chkInternalTuner"
        Me.chkInternalTuner.Size = New System.Drawing.Size(114, 17)
        Me.chkInternalTuner.TabIndex = 16
        Me.chkInternalTuner.Text = "Use Internal Tuner"
        Me.chkInternalTuner.UseVisualStyleBackColor = True
        '
        'cmbAntenna
        '
        Me.cmbAntenna.FormattingEnabled = True
        Me.cmbAntenna.Items.AddRange(New Object() {"Default", "Internal 1", "Internal 2"})
        Me.cmbAntenna.Location = New System.Drawing.Point(412, 19)
        Me.cmbAntenna.Name = "cmbAntenna"
        Me.cmbAntenna.Size = New System.Drawing.Size(163, 21)
        Me.cmbAntenna.TabIndex = 12
        Me.cmbAntenna.Text = "Default"
        Me.ToolTip1.SetToolTip(Me.cmbAntenna, "Antenna selector (some radios)")
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(312, 22)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(94, 13)
        Me.Label5.TabIndex = 48
        Me.Label5.Text = "Antenna Selection"
        '
        'rdoFM
        '
        Me.rdoFM.AutoSize = True
        Me.rdoFM.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.rdoFM.Location = New System.Drawing.Point(363, 52)
        Me.rdoFM.Name = "rdoFM"
        Me.rdoFM.Size = New System.Drawing.Size(64, 17)
        Me.rdoFM.TabIndex = 15
        Me.rdoFM.Text = "VHF FM"
        Me.ToolTip1.SetToolTip(Me.rdoFM, "Select FM mode")
        Me.rdoFM.UseVisualStyleBackColor = True
        '
        'rdoUSB
        '
        Me.rdoUSB.AutoSize = True
        Me.rdoUSB.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.rdoUSB.Checked = True
        Me.rdoUSB.Location = New System.Drawing.Point(144, 53)
        Me.rdoUSB.Name = "rdoUSB"
        Me.rdoUSB.Size = New System.Drawing.Size(47, 17)
        Me.rdoUSB.TabIndex = 14
        Me.rdoUSB.TabStop = True
        Me.rdoUSB.Text = "USB"
        Me.ToolTip1.SetToolTip(Me.rdoUSB, "Select Normal USB Mode")
        Me.rdoUSB.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(20, 22)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(100, 13)
        Me.Label2.TabIndex = 41
        Me.Label2.Text = "Select Radio Model"
        '
        'cmbModel
        '
        Me.cmbModel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbModel.FormattingEnabled = True
        Me.cmbModel.Location = New System.Drawing.Point(126, 19)
        Me.cmbModel.Name = "cmbModel"
        Me.cmbModel.Size = New System.Drawing.Size(163, 21)
        Me.cmbModel.TabIndex = 10
        '
        'grpAntennaPort
        '
        Me.grpAntennaPort.Controls.Add(Me.Label13)
        Me.grpAntennaPort.Controls.Add(Me.txtAntennaControlString)
        Me.grpAntennaPort.Controls.Add(Me.chkAntennaDTR)
        Me.grpAntennaPort.Controls.Add(Me.chkAntennaRTS)
        Me.grpAntennaPort.Controls.Add(Me.cmbAntennaBaud)
        Me.grpAntennaPort.Controls.Add(Me.Label8)
        Me.grpAntennaPort.Controls.Add(Me.cmbAntennaPort)
        Me.grpAntennaPort.Controls.Add(Me.Label9)
        Me.grpAntennaPort.Location = New System.Drawing.Point(12, 208)
        Me.grpAntennaPort.Name = "grpAntennaPort"
        Me.grpAntennaPort.Size = New System.Drawing.Size(583, 81)
        Me.grpAntennaPort.TabIndex = 4
        Me.grpAntennaPort.TabStop = False
        Me.grpAntennaPort.Text = "Antenna Selection Port (Optional)"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(42, 58)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(113, 13)
        Me.Label13.TabIndex = 52
        Me.Label13.Text = "Antenna Control String"
        '
        'txtAntennaControlString
        '
        Me.txtAntennaControlString.Location = New System.Drawing.Point(161, 55)
        Me.txtAntennaControlString.Name = "txtAntennaControlString"
        Me.txtAntennaControlString.Size = New System.Drawing.Size(386, 20)
        Me.txtAntennaControlString.TabIndex = 51
        Me.txtAntennaControlString.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'chkAntennaDTR
        '
        Me.chkAntennaDTR.AutoSize = True
        Me.chkAntennaDTR.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkAntennaDTR.Location = New System.Drawing.Point(462, 23)
        Me.chkAntennaDTR.Name = "chkAntennaDTR"
        Me.chkAntennaDTR.Size = New System.Drawing.Size(85, 17)
        Me.chkAntennaDTR.TabIndex = 24
        Me.chkAntennaDTR.Text = "Enable DTR"
        Me.chkAntennaDTR.UseVisualStyleBackColor = True
        '
        'chkAntennaRTS
        '
        Me.chkAntennaRTS.AutoSize = True
        Me.chkAntennaRTS.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkAntennaRTS.Location = New System.Drawing.Point(363, 24)
        Me.chkAntennaRTS.Name = "chkAntennaRTS"
        Me.chkAntennaRTS.Size = New System.Drawing.Size(84, 17)
        Me.chkAntennaRTS.TabIndex = 23
        Me.chkAntennaRTS.Text = "Enable RTS"
        Me.chkAntennaRTS.UseVisualStyleBackColor = True
        '
        'cmbAntennaBaud
        '
        Me.cmbAntennaBaud.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAntennaBaud.Enabled = False
        Me.cmbAntennaBaud.FormattingEnabled = True
        Me.cmbAntennaBaud.Items.AddRange(New Object() {"1200", "2400", "4800", "9600", "19200", "38400", "57600", "115200"})
        Me.cmbAntennaBaud.Location = New System.Drawing.Point(276, 21)
        Me.cmbAntennaBaud.Name = "cmbAntennaBaud"
        Me.cmbAntennaBaud.Size = New System.Drawing.Size(69, 21)
        Me.cmbAntennaBaud.TabIndex = 22
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(238, 24)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(32, 13)
        Me.Label8.TabIndex = 47
        Me.Label8.Text = "Baud"
        '
        'cmbAntennaPort
        '
        Me.cmbAntennaPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAntennaPort.FormattingEnabled = True
        Me.cmbAntennaPort.Location = New System.Drawing.Point(161, 21)
        Me.cmbAntennaPort.Name = "cmbAntennaPort"
        Me.cmbAntennaPort.Size = New System.Drawing.Size(69, 21)
        Me.cmbAntennaPort.TabIndex = 21
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(66, 24)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(89, 13)
        Me.Label9.TabIndex = 45
        Me.Label9.Text = "Serial Port to Use"
        '
        'grpPTTPort
        '
        Me.grpPTTPort.Controls.Add(Me.chkPTTDTR)
        Me.grpPTTPort.Controls.Add(Me.chkPTTRTS)
        Me.grpPTTPort.Controls.Add(Me.cmbPTTBaud)
        Me.grpPTTPort.Controls.Add(Me.Label10)
        Me.grpPTTPort.Controls.Add(Me.cmbPTTPort)
        Me.grpPTTPort.Controls.Add(Me.Label11)
        Me.grpPTTPort.Location = New System.Drawing.Point(12, 153)
        Me.grpPTTPort.Name = "grpPTTPort"
        Me.grpPTTPort.Size = New System.Drawing.Size(583, 47)
        Me.grpPTTPort.TabIndex = 3
        Me.grpPTTPort.TabStop = False
        Me.grpPTTPort.Text = "PTT Port (Optional)"
        '
        'chkPTTDTR
        '
        Me.chkPTTDTR.AutoSize = True
        Me.chkPTTDTR.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkPTTDTR.Location = New System.Drawing.Point(462, 23)
        Me.chkPTTDTR.Name = "chkPTTDTR"
        Me.chkPTTDTR.Size = New System.Drawing.Size(85, 17)
        Me.chkPTTDTR.TabIndex = 20
        Me.chkPTTDTR.Text = "Enable DTR"
        Me.chkPTTDTR.UseVisualStyleBackColor = True
        '
        'chkPTTRTS
        '
        Me.chkPTTRTS.AutoSize = True
        Me.chkPTTRTS.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkPTTRTS.Location = New System.Drawing.Point(363, 24)
        Me.chkPTTRTS.Name = "chkPTTRTS"
        Me.chkPTTRTS.Size = New System.Drawing.Size(84, 17)
        Me.chkPTTRTS.TabIndex = 19
        Me.chkPTTRTS.Text = "Enable RTS"
        Me.chkPTTRTS.UseVisualStyleBackColor = True
        '
        'cmbPTTBaud
        '
        Me.cmbPTTBaud.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPTTBaud.Enabled = False
        Me.cmbPTTBaud.FormattingEnabled = True
        Me.cmbPTTBaud.Items.AddRange(New Object() {"1200", "2400", "4800", "9600", "19200", "38400", "57600", "115200"})
        Me.cmbPTTBaud.Location = New System.Drawing.Point(276, 21)
        Me.cmbPTTBaud.Name = "cmbPTTBaud"
        Me.cmbPTTBaud.Size = New System.Drawing.Size(69, 21)
        Me.cmbPTTBaud.TabIndex = 18
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(238, 24)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(32, 13)
        Me.Label10.TabIndex = 47
        Me.Label10.Text = "Baud"
        '
        'cmbPTTPort
        '
        Me.cmbPTTPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPTTPort.FormattingEnabled = True
        Me.cmbPTTPort.Location = New System.Drawing.Point(161, 21)
        Me.cmbPTTPort.Name = "cmbPTTPort"
        Me.cmbPTTPort.Size = New System.Drawing.Size(69, 21)
        Me.cmbPTTPort.TabIndex = 17
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(66, 24)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(89, 13)
        Me.Label11.TabIndex = 45
        Me.Label11.Text = "Serial Port to Use"
        '
        'Radio
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(602, 337)
        Me.ControlBox = False
        Me.Controls.Add(Me.grpPTTPort)
        Me.Controls.Add(Me.grpAntennaPort)
        Me.Controls.Add(Me.grpRadioSettings)
        Me.Controls.Add(Me.grpRadioControlPort)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnUpdate)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Radio"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = " Radio Settings"
        Me.grpRadioControlPort.ResumeLayout(False)
        Me.grpRadioControlPort.PerformLayout()
        Me.grpRadioSettings.ResumeLayout(False)
        Me.grpRadioSettings.PerformLayout()
        Me.grpAntennaPort.ResumeLayout(False)
        Me.grpAntennaPort.PerformLayout()
        Me.grpPTTPort.ResumeLayout(False)
        Me.grpPTTPort.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents grpRadioControlPort As System.Windows.Forms.GroupBox
    Friend WithEvents chkControlDTR As System.Windows.Forms.CheckBox
    Friend WithEvents chkControlRTS As System.Windows.Forms.CheckBox
    Friend WithEvents cmbControlBaud As System.Windows.Forms.ComboBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents cmbControlPort As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents grpRadioSettings As System.Windows.Forms.GroupBox
    Friend WithEvents txtIcomAddress As System.Windows.Forms.TextBox
    Friend WithEvents lblIcomAddress As System.Windows.Forms.Label
    Friend WithEvents chkInternalTuner As System.Windows.Forms.CheckBox
    Friend WithEvents cmbAntenna As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents rdoFM As System.Windows.Forms.RadioButton
    Friend WithEvents rdoUSB As System.Windows.Forms.RadioButton
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmbModel As System.Windows.Forms.ComboBox
    Friend WithEvents grpAntennaPort As System.Windows.Forms.GroupBox
    Friend WithEvents chkAntennaDTR As System.Windows.Forms.CheckBox
    Friend WithEvents chkAntennaRTS As System.Windows.Forms.CheckBox
    Friend WithEvents cmbAntennaBaud As System.Windows.Forms.ComboBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents cmbAntennaPort As System.Windows.Forms.ComboBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents grpPTTPort As System.Windows.Forms.GroupBox
    Friend WithEvents chkPTTDTR As System.Windows.Forms.CheckBox
    Friend WithEvents chkPTTRTS As System.Windows.Forms.CheckBox
    Friend WithEvents cmbPTTBaud As System.Windows.Forms.ComboBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents cmbPTTPort As System.Windows.Forms.ComboBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents txtAntennaControlString As System.Windows.Forms.TextBox
    Friend WithEvents rdoUSBDigital As System.Windows.Forms.RadioButton
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
End Class
