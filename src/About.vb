''' <summary>
''' Shows the product name and version, and the TNC version once the TNC has reported it.
''' </summary>
Public Class About
    Inherits System.Windows.Forms.Form

    Friend lblProduct As New Label With {.AutoSize = True}
    Friend lblTNCVersion As New Label With {.AutoSize = True}
    ''' <summary>
    ''' As both DialogResult OK and AcceptButton, a click or the Enter key closes a modal About
    ''' without any handler.
    ''' </summary>
    Friend WithEvents btnClose As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}

    Public Sub New()
        Dim pnlLayout As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .Dock = DockStyle.Fill, .Padding = New Padding(12)}
        lblProduct.Text = Application.ProductName & " version " & Application.ProductVersion
        ' strTNCVersion is read only once, here, so an About opened before the TNC reports its
        ' version keeps an empty label even if the version arrives while it is open.
        If strTNCVersion <> "" Then lblTNCVersion.Text = "WINMOR TNC version " & strTNCVersion
        pnlLayout.Controls.AddRange(New Control() {lblProduct, lblTNCVersion, btnClose})
        Me.Controls.Add(pnlLayout)
        Me.Text = "About " & Application.ProductName
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(300, 110)
        Me.AcceptButton = btnClose
    End Sub

End Class
