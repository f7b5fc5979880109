''' <summary>
''' The sysop's registration: base callsign, password, keycode and site grid square. OK stores
''' them and saves the properties; Cancel changes nothing. Main.Register and VerifyKeycode decide
''' on the keycode.
''' </summary>
Public Class Registration
    Inherits System.Windows.Forms.Form

    Friend txtBaseCallsign As New TextBox
    Friend txtPassword As New TextBox With {.UseSystemPasswordChar = True}
    Friend txtKeycode As New TextBox
    Friend txtSiteGridSquare As New TextBox
    Friend WithEvents btnOK As New Button With {.Text = "OK"}
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Dim tblLayout As New TableLayoutPanel With {.ColumnCount = 2, .Dock = DockStyle.Fill, .Padding = New Padding(8)}
        AddRow(tblLayout, "Base callsign", txtBaseCallsign)
        AddRow(tblLayout, "Password", txtPassword)
        AddRow(tblLayout, "Keycode", txtKeycode)
        AddRow(tblLayout, "Site grid square", txtSiteGridSquare)
        tblLayout.Controls.Add(btnOK)
        tblLayout.Controls.Add(btnCancel)
        Me.Controls.Add(tblLayout)
        Me.Text = "RMS WINMOR Registration"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(320, 170)
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
    End Sub

    ''' <summary>
    ''' The two-column table fills left to right, so each call adds one row of label then field; OK
    ''' and Cancel, added after the last row, share the next row.
    ''' </summary>
    Private Shared Sub AddRow(ByVal tblLayout As TableLayoutPanel, ByVal strLabel As String, ByVal ctlValue As Control)
        tblLayout.Controls.Add(New Label With {.Text = strLabel, .AutoSize = True, .Anchor = AnchorStyles.Left})
        ctlValue.Width = 160
        tblLayout.Controls.Add(ctlValue)
    End Sub

    ''' <summary>
    ''' The boxes start from the shared values, and only btnOK_Click writes back, so closing by
    ''' Cancel or the title bar leaves those values untouched.
    ''' </summary>
    Private Sub Registration_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        txtBaseCallsign.Text = strBaseCallsign
        txtPassword.Text = strPassword
        txtKeycode.Text = strKeycode
        txtSiteGridSquare.Text = strSiteGridSquare
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' The callsign is stored trimmed and upper-cased, so " n0call " becomes "N0CALL"; the
        ' other fields are only trimmed, so the password keeps its letter case.
        strBaseCallsign = txtBaseCallsign.Text.Trim.ToUpper
        strPassword = txtPassword.Text.Trim
        strKeycode = txtKeycode.Text.Trim
        strSiteGridSquare = txtSiteGridSquare.Text.Trim
        ' SaveProperties runs before the dialog closes, so the new values are saved whatever the
        ' caller does with the DialogResult.
        ApplicationProperties.SaveProperties()
        ' btnOK has no DialogResult of its own, so this line hands OK to the caller; Cancel
        ' returns Cancel through its button property without any handler.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class
