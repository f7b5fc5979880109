<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Main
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Main))
        Me.mnuMain = New System.Windows.Forms.MenuStrip
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuRegistration = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuProperties = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSchedule = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSpeedTest = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuExitRemove = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuAbort = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuDisconnect = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuLogs = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuShowTNC = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelp = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpContents = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpIndex = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuHelpAbout = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTest = New System.Windows.Forms.ToolStripMenuItem
        Me.lblCallsign = New System.Windows.Forms.Label
        Me.tmrStartup = New System.Windows.Forms.Timer(Me.components)
        Me.lblFrequency = New System.Windows.Forms.Label
        Me.lblCMSSiteUsed = New System.Windows.Forms.Label
        Me.lblReceivedBytes = New System.Windows.Forms.Label
        Me.lblTransmittedBytes = New System.Windows.Forms.Label
        Me.sbrStatus = New System.Windows.Forms.StatusStrip
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel
        Me.rtbEventsDisplay = New System.Windows.Forms.RichTextBox
        Me.tmrOneSecond = New System.Windows.Forms.Timer(Me.components)
        Me.Label2 = New System.Windows.Forms.Label
        Me.lstRangeBearing = New System.Windows.Forms.ListBox
        Me.lblWPM = New System.Windows.Forms.Label
        Me.lblBusy = New System.Windows.Forms.Label
        Me.lblMode = New System.Windows.Forms.Label
        Me.mnuMain.SuspendLayout()
        Me.sbrStatus.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuMain
        '
        Me.mnuMain.AutoSize = False
        Me.mnuMain.BackColor = System.Drawing.SystemColors.Control
        Me.mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuAbort, Me.mnuDisconnect, Me.mnuLogs, Me.mnuShowTNC, Me.mnuHelp, Me.mnuTest})
        Me.mnuMain.Location = New System.Drawing.Point(0, 0)
        Me.mnuMain.Name = "mnuMain"
        Me.mnuMain.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.mnuMain.Size = New System.Drawing.Size(596, 24)
        Me.mnuMain.TabIndex = 0
        Me.mnuMain.Text = "MenuStrip1"
        '
        'mnuFile
        '
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuRegistration, Me.mnuProperties, Me.mnuSchedule, Me.mnuSpeedTest, Me.ToolStripSeparator3, Me.mnuExit, Me.mnuExitRemove})
        Me.mnuFile.Name = "mnuFile"
        Me.mnuFile.Size = New System.Drawing.Size(35, 20)
        Me.mnuFile.Text = "File"
        '
        'mnuRegistration
        '
        Me.mnuRegistration.Name = "mnuRegistration"
        Me.mnuRegistration.Size = New System.Drawing.Size(249, 22)
        Me.mnuRegistration.Text = "Registration..."
        '
        'mnuProperties
        '
        Me.mnuProperties.Name = "mnuProperties"
        Me.mnuProperties.Size = New System.Drawing.Size(249, 22)
        Me.mnuProperties.Text = "Properties..."
        '
        'mnuSchedule
        '
        Me.mnuSchedule.Name = "mnuSchedule"
        Me.mnuSchedule.Size = New System.Drawing.Size(249, 22)
        Me.mnuSchedule.Text = "Schedule..."
        '
        'mnuSpeedTest
        '
        Me.mnuSpeedTest.Name = "mnuSpeedTest"
        Me.mnuSpeedTest.Size = New System.Drawing.Size(249, 22)
        Me.mnuSpeedTest.Text = "DSP Speed Test..."
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(246, 6)
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(249, 22)
        Me.mnuExit.Text = "E&xit"
        '
        'mnuExitRemove
        '
        Me.mnuExitRemove.Name = "mnuExitRemove"
        Me.mnuExitRemove.Size = New System.Drawing.Size(249, 22)
        Me.mnuExitRemove.Text = "Exit and Remove Posted Channels"
        '
        'mnuAbort
        '
        Me.mnuAbort.Name = "mnuAbort"
        Me.mnuAbort.Size = New System.Drawing.Size(46, 20)
        Me.mnuAbort.Text = "Abort"
        '
        'mnuDisconnect
        '
        Me.mnuDisconnect.Name = "mnuDisconnect"
        Me.mnuDisconnect.Size = New System.Drawing.Size(71, 20)
        Me.mnuDisconnect.Text = "Disconnect"
        '
        'mnuLogs
        '
        Me.mnuLogs.Name = "mnuLogs"
        Me.mnuLogs.Size = New System.Drawing.Size(41, 20)
        Me.mnuLogs.Text = "Logs"
        '
        'mnuShowTNC
        '
        Me.mnuShowTNC.Name = "mnuShowTNC"
        Me.mnuShowTNC.Size = New System.Drawing.Size(93, 20)
        Me.mnuShowTNC.Text = "Show/Hide TNC"
        '
        'mnuHelp
        '
        Me.mnuHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuHelpContents, Me.mnuHelpIndex, Me.ToolStripSeparator2, Me.mnuHelpAbout})
        Me.mnuHelp.Name = "mnuHelp"
        Me.mnuHelp.Size = New System.Drawing.Size(40, 20)
        Me.mnuHelp.Text = "Help"
        '
        'mnuHelpContents
        '
        Me.mnuHelpContents.Name = "mnuHelpContents"
        Me.mnuHelpContents.Size = New System.Drawing.Size(165, 22)
        Me.mnuHelpContents.Text = "Help &Contents..."
        '
        'mnuHelpIndex
        '
        Me.mnuHelpIndex.Name = "mnuHelpIndex"
        Me.mnuHelpIndex.Size = New System.Drawing.Size(165, 22)
        Me.mnuHelpIndex.Text = "Help &Index..."
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(162, 6)
        '
        'mnuHelpAbout
        '
        Me.mnuHelpAbout.Name = "mnuHelpAbout"
        Me.mnuHelpAbout.Size = New System.Drawing.Size(165, 22)
        Me.mnuHelpAbout.Text = "&About..."
        '
        'mnuTest
        '
        Me.mnuTest.Name = "mnuTest"
        Me.mnuTest.Size = New System.Drawing.Size(40, 20)
        Me.mnuTest.Text = "Test"
        '
        'lblCallsign
        '
        Me.lblCallsign.BackColor = System.Drawing.SystemColors.Control
        Me.lblCallsign.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblCallsign.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCallsign.Location = New System.Drawing.Point(6, 25)
        Me.lblCallsign.Name = "lblCallsign"
        Me.lblCallsign.Size = New System.Drawing.Size(202, 20)
        Me.lblCallsign.TabIndex = 2
        Me.lblCallsign.Text = "Standby"
        Me.lblCallsign.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tmrStartup
        '
        Me.tmrStartup.Interval = 2000
        '
        'lblFrequency
        '
        Me.lblFrequency.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblFrequency.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFrequency.Location = New System.Drawing.Point(6, 71)
        Me.lblFrequency.Name = "lblFrequency"
        Me.lblFrequency.Size = New System.Drawing.Size(100, 20)
        Me.lblFrequency.TabIndex = 10
        Me.lblFrequency.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblCMSSiteUsed
        '
        Me.lblCMSSiteUsed.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblCMSSiteUsed.Location = New System.Drawing.Point(6, 48)
        Me.lblCMSSiteUsed.Name = "lblCMSSiteUsed"
        Me.lblCMSSiteUsed.Size = New System.Drawing.Size(202, 20)
        Me.lblCMSSiteUsed.TabIndex = 19
        Me.lblCMSSiteUsed.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblReceivedBytes
        '
        Me.lblReceivedBytes.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblReceivedBytes.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblReceivedBytes.Location = New System.Drawing.Point(6, 94)
        Me.lblReceivedBytes.Name = "lblReceivedBytes"
        Me.lblReceivedBytes.Size = New System.Drawing.Size(100, 20)
        Me.lblReceivedBytes.TabIndex = 23
        Me.lblReceivedBytes.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblTransmittedBytes
        '
        Me.lblTransmittedBytes.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblTransmittedBytes.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTransmittedBytes.Location = New System.Drawing.Point(108, 94)
        Me.lblTransmittedBytes.Name = "lblTransmittedBytes"
        Me.lblTransmittedBytes.Size = New System.Drawing.Size(100, 20)
        Me.lblTransmittedBytes.TabIndex = 24
        Me.lblTransmittedBytes.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'sbrStatus
        '
        Me.sbrStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus})
        Me.sbrStatus.Location = New System.Drawing.Point(0, 326)
        Me.sbrStatus.Name = "sbrStatus"
        Me.sbrStatus.Size = New System.Drawing.Size(596, 22)
        Me.sbrStatus.TabIndex = 26
        '
        'lblStatus
        '
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(0, 17)
        Me.lblStatus.ToolTipText = "RMS WINMOR status"
        '
        'rtbEventsDisplay
        '
        Me.rtbEventsDisplay.BackColor = System.Drawing.SystemColors.Window
        Me.rtbEventsDisplay.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtbEventsDisplay.ForeColor = System.Drawing.Color.Green
        Me.rtbEventsDisplay.HideSelection = False
        Me.rtbEventsDisplay.ImeMode = System.Windows.Forms.ImeMode.[On]
        Me.rtbEventsDisplay.Location = New System.Drawing.Point(215, 25)
        Me.rtbEventsDisplay.Name = "rtbEventsDisplay"
        Me.rtbEventsDisplay.ReadOnly = True
        Me.rtbEventsDisplay.ShortcutsEnabled = False
        Me.rtbEventsDisplay.Size = New System.Drawing.Size(369, 296)
        Me.rtbEventsDisplay.TabIndex = 27
        Me.rtbEventsDisplay.Text = "RMS WINMOR - Initializing" & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'tmrOneSecond
        '
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(7, 147)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(202, 13)
        Me.Label2.TabIndex = 28
        Me.Label2.Text = "Time : Callsign - Range/Bearing"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lstRangeBearing
        '
        Me.lstRangeBearing.FormattingEnabled = True
        Me.lstRangeBearing.Location = New System.Drawing.Point(7, 163)
        Me.lstRangeBearing.Name = "lstRangeBearing"
        Me.lstRangeBearing.Size = New System.Drawing.Size(201, 160)
        Me.lstRangeBearing.TabIndex = 29
        '
        'lblWPM
        '
        Me.lblWPM.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblWPM.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWPM.Location = New System.Drawing.Point(108, 118)
        Me.lblWPM.Name = "lblWPM"
        Me.lblWPM.Size = New System.Drawing.Size(100, 20)
        Me.lblWPM.TabIndex = 31
        Me.lblWPM.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblBusy
        '
        Me.lblBusy.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblBusy.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBusy.Location = New System.Drawing.Point(6, 118)
        Me.lblBusy.Name = "lblBusy"
        Me.lblBusy.Size = New System.Drawing.Size(100, 20)
        Me.lblBusy.TabIndex = 30
        Me.lblBusy.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblMode
        '
        Me.lblMode.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblMode.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMode.Location = New System.Drawing.Point(108, 71)
        Me.lblMode.Name = "lblMode"
        Me.lblMode.Size = New System.Drawing.Size(100, 20)
        Me.lblMode.TabIndex = 32
        Me.lblMode.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(596, 348)
        Me.Controls.Add(Me.lblMode)
        Me.Controls.Add(Me.lblWPM)
        Me.Controls.Add(Me.lblBusy)
        Me.Controls.Add(Me.lstRangeBearing)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.rtbEventsDisplay)
        Me.Controls.Add(Me.sbrStatus)
        Me.Controls.Add(Me.lblTransmittedBytes)
        Me.Controls.Add(Me.lblReceivedBytes)
        Me.Controls.Add(Me.lblCMSSiteUsed)
        Me.Controls.Add(Me.lblFrequency)
        Me.Controls.Add(Me.lblCallsign)
        Me.Controls.Add(Me.mnuMain)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnuMain
        Me.Name = "Main"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RMS WINMOR - Standby"
        Me.mnuMain.ResumeLayout(False)
        Me.mnuMain.PerformLayout()
        Me.sbrStatus.ResumeLayout(False)
        Me.sbrStatus.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents mnuMain As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRegistration As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLogs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblCallsign As System.Windows.Forms.Label
    Friend WithEvents tmrStartup As System.Windows.Forms.Timer
    Friend WithEvents mnuHelp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpContents As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpIndex As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpAbout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblFrequency As System.Windows.Forms.Label
    Friend WithEvents lblCMSSiteUsed As System.Windows.Forms.Label
    Friend WithEvents lblReceivedBytes As System.Windows.Forms.Label
    Friend WithEvents lblTransmittedBytes As System.Windows.Forms.Label
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents sbrStatus As System.Windows.Forms.StatusStrip
    Friend WithEvents lblStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents rtbEventsDisplay As System.Windows.Forms.RichTextBox
    Friend WithEvents mnuProperties As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tmrOneSecond As System.Windows.Forms.Timer
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lstRangeBearing As System.Windows.Forms.ListBox
    Friend WithEvents mnuAbort As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuShowTNC As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblWPM As System.Windows.Forms.Label
    Friend WithEvents lblBusy As System.Windows.Forms.Label
    Friend WithEvents lblMode As System.Windows.Forms.Label
    Friend WithEvents mnuSchedule As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSpeedTest As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDisconnect As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTest As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuExitRemove As System.Windows.Forms.ToolStripMenuItem

End Class
