''' <summary>
''' The channel schedule: six intervals, each a frequency in Hz, a WINMOR bandwidth mode ("500" or
''' "1600") and a start and stop hour (UTC), saved in the INI file. The current hour's interval is
''' put on the radio and the TNC. Made once by Main; closing the dialog hides it.
''' </summary>
Public Class Scheduler
    Inherits System.Windows.Forms.Form

    Public Structure Interval
        Dim Hertz As Integer
        Dim Mode As String
        Dim StartHour As Integer
        Dim StopHour As Integer
    End Structure

    ''' <summary>
    ''' Elements 0 to 6 exist but only 1 to 6 are used, matching the keys "Interval 1" to "Interval
    ''' 6"; the control arrays use the same numbering.
    ''' </summary>
    Public Shared Intervals(6) As Interval

    Friend txtHertz(6) As TextBox
    Friend cmbMode(6) As ComboBox
    Friend nudStartHour(6) As NumericUpDown
    Friend nudStopHour(6) As NumericUpDown
    Friend WithEvents btnUpdate As New Button With {.Text = "Update", .AutoSize = True}
    Friend WithEvents btnRadio As New Button With {.Text = "Radio...", .AutoSize = True}

    Public Sub New()
        Dim tblLayout As New TableLayoutPanel With {.ColumnCount = 5, .Dock = DockStyle.Fill, .Padding = New Padding(8)}
        For Each strHeading As String In New String() {"", "Frequency (Hz)", "Mode", "Start (UTC)", "Stop (UTC)"}
            tblLayout.Controls.Add(New Label With {.Text = strHeading, .AutoSize = True})
        Next
        For i As Integer = 1 To 6
            txtHertz(i) = New TextBox With {.Width = 100}
            cmbMode(i) = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 70}
            cmbMode(i).Items.AddRange(New Object() {"500", "1600"})
            nudStartHour(i) = New NumericUpDown With {.Maximum = 23, .Width = 50}
            nudStopHour(i) = New NumericUpDown With {.Maximum = 23, .Width = 50}
            tblLayout.Controls.AddRange(New Control() {New Label With {.Text = "Interval " & i, .AutoSize = True}, txtHertz(i), cmbMode(i), nudStartHour(i), nudStopHour(i)})
        Next
        tblLayout.Controls.Add(btnRadio)
        tblLayout.Controls.Add(btnUpdate)
        Me.Controls.Add(tblLayout)
        Me.Text = "RMS WINMOR Schedule"
        Me.ClientSize = New Size(420, 250)
    End Sub

    Public Shared Sub GetSavedIntervals()
        For i As Integer = 1 To 6
            ' Each key holds "hertz,mode,start,stop"; "7103500,500,6,18" gives 7103500 Hz, mode
            ' 500, hours 6 to 18. Val turns non-numeric text into 0 and absent fields give 0 or
            ' "1600", so a missing key gives Hertz 0, which RefreshThisHoursChannel skips.
            Dim strValues() As String = objINIFile.GetString("Schedule", "Interval " & i, "0,1600,0,0").Split(","c)
            Intervals(i).Hertz = CInt(Val(strValues(0)))
            Intervals(i).Mode = If(strValues.Length > 1 AndAlso strValues(1) = "500", "500", "1600")
            Intervals(i).StartHour = If(strValues.Length > 2, CInt(Val(strValues(2))), 0)
            Intervals(i).StopHour = If(strValues.Length > 3, CInt(Val(strValues(3))), 0)
        Next
    End Sub

    ''' <summary>
    ''' An interval holds the hours from its start up to its stop, across midnight when the stop is
    ''' earlier; equal hours hold the whole day.
    ''' </summary>
    Public Shared Sub RefreshThisHoursChannel()
        ' Rows are tried from 1 to 6 and the first that holds the hour wins; if none holds, the
        ' interval number, frequency, radio and TNC keep their earlier settings.
        Dim intHour As Integer = Date.UtcNow.Hour
        For i As Integer = 1 To 6
            Dim objInterval As Interval = Intervals(i)
            If objInterval.Hertz <= 0 Then Continue For
            Dim blnHolds As Boolean
            ' The stop hour is excluded: 6 to 18 holds from 06:00 to 17:59, and with start 22 and
            ' stop 2 the hours 22, 23, 0 and 1 hold.
            If objInterval.StartHour < objInterval.StopHour Then
                blnHolds = intHour >= objInterval.StartHour And intHour < objInterval.StopHour
            Else
                blnHolds = intHour >= objInterval.StartHour Or intHour < objInterval.StopHour Or objInterval.StartHour = objInterval.StopHour
            End If
            If blnHolds Then
                intCurrentInterval = i
                intFrequency = objInterval.Hertz
                If objRadio IsNot Nothing Then objRadio.SetFrequency(objInterval.Hertz)
                If objWINMOR IsNot Nothing Then objWINMOR.TNCCommand("BW " & objInterval.Mode)
                ' Hertz is divided by 1000 and shown with one decimal, so 7103500 is queued as "B
                ' 7103.5 kHz".
                queMainDisplay.Enqueue("B " & Format(objInterval.Hertz / 1000, "0.0") & " kHz")
                queMainDisplay.Enqueue("G WINMOR " & objInterval.Mode)
                Exit Sub
            End If
        Next
    End Sub

    Public Sub PTT(ByVal strState As String)
        ' True is passed only for the exact text "TRUE"; any other text, "True" included, passes
        ' False.
        If objRadio IsNot Nothing Then objRadio.PTT(strState = "TRUE")
    End Sub

    ''' <summary>
    ''' Refilling on every show makes the dialog match Intervals, so edits left unsaved when it was
    ''' last hidden are discarded.
    ''' </summary>
    Private Sub Scheduler_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        If Not Me.Visible Then Exit Sub
        For i As Integer = 1 To 6
            txtHertz(i).Text = Intervals(i).Hertz.ToString
            cmbMode(i).Text = Intervals(i).Mode
            nudStartHour(i).Value = Intervals(i).StartHour
            nudStopHour(i).Value = Intervals(i).StopHour
        Next
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        For i As Integer = 1 To 6
            ' Rows are written in the format GetSavedIntervals reads; a frequency that is not a
            ' number saves as 0, which switches the row off.
            objINIFile.WriteString("Schedule", "Interval " & i, CInt(Val(txtHertz(i).Text)) & "," & cmbMode(i).Text & "," & nudStartHour(i).Value & "," & nudStopHour(i).Value)
        Next
        objINIFile.Flush()
        ' Re-reading comes before Close because the FormClosing handler calls
        ' RefreshThisHoursChannel, which must see the new Intervals, normalised exactly as at
        ' startup.
        GetSavedIntervals()
        Me.Close()
    End Sub

    Private Sub btnRadio_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRadio.Click
        objRadio.Edit()
    End Sub

    Private Sub Scheduler_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' The form truly closes only on application exit or Windows shutdown; any other close,
        ' btnUpdate's included, is cancelled and the form is hidden so this one instance can be
        ' shown again.
        If e.CloseReason = CloseReason.ApplicationExitCall Or e.CloseReason = CloseReason.WindowsShutDown Then Exit Sub
        e.Cancel = True
        Me.Hide()
        blnDialogOpen = False
        ' Once hidden, the dialog tells the TNC to listen and reapplies the current hour's
        ' channel, so an edited schedule takes effect at once.
        If objWINMOR IsNot Nothing Then objWINMOR.TNCCommand("Listen True")
        RefreshThisHoursChannel()
    End Sub

End Class
