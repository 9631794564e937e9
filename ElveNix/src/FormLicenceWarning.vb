' Builds a borderless, always-on-top dark popup in the bottom-right of the primary screen's
' working area, styled by licence state, and closes it after twelve one-second ticks. The
' constructor passes everything to SetupForm, which creates the controls, starts the timer and
' calls UpdateCountdown once so the texts appear before the first tick. OnTick decrements the
' shared _countdown and either refreshes the texts or stops the timer and closes. OnFormClosing
' stops and disposes the timer however the form closes. ShowIfNeeded filters out some states and
' empty messages before showing the popup, while ShowHardStop shows a modal error box instead.
Imports System.Drawing.Drawing2D

Public Class FormLicenceWarning

    Private _timer     As Timer
    ''' <summary>
    ''' Seconds left before auto-close, shown in both the countdown label and the dismiss button
    ''' text.
    ''' </summary>
    Private _countdown As Integer = 12

    Public Sub New(state As LicenceState, message As String)
        SetupForm(state, message)
    End Sub

    Private Sub SetupForm(state As LicenceState, message As String)
        FormBorderStyle = FormBorderStyle.None
        TopMost         = True
        ShowInTaskbar   = False
        StartPosition   = FormStartPosition.Manual
        ' Size is set first because the location, the rounded region and the bottom-anchored
        ' controls all read Width and Height.
        Size            = New Size(420, 130)
        BackColor       = Color.FromArgb(40, 40, 40)

        Dim workArea = Screen.PrimaryScreen.WorkingArea
        ' Example: a 1920x1040 working area gives (1920-420-16, 1040-130-16) = (1484, 894), a 16
        ' px margin above the taskbar area.
        Location = New Point(workArea.Right - Width - 16, workArea.Bottom - Height - 16)

        ' Rounded corners
        Dim path = New GraphicsPath()
        ' Four 20x20 quarter arcs go clockwise from the top-left, and CloseFigure joins them with
        ' straight edges; the Region then clips both drawing and mouse hits to that shape.
        path.AddArc(0, 0, 20, 20, 180, 90)
        path.AddArc(Width - 20, 0, 20, 20, 270, 90)
        path.AddArc(Width - 20, Height - 20, 20, 20, 0, 90)
        path.AddArc(0, Height - 20, 20, 20, 90, 90)
        path.CloseFigure()
        Region = New Region(path)

        ' Accent colour based on state
        Dim accentColor = If(state = LicenceState.Grace,
            Color.FromArgb(200, 60, 0),
            Color.FromArgb(180, 140, 0))

        ' Left accent bar
        Dim accent As New Panel()
        accent.Location  = New Point(0, 0)
        accent.Size      = New Size(6, Height)
        ' Grace gets the orange-red accent, and every other state gets amber; the icon below
        ' follows the same split.
        accent.BackColor = accentColor
        Controls.Add(accent)

        ' Icon
        Dim iconLabel As New Label()
        iconLabel.Text      = If(state = LicenceState.Grace, "⚠", "ℹ")
        iconLabel.Location  = New Point(18, 20)
        iconLabel.AutoSize  = True
        iconLabel.Font      = New Font("Segoe UI", 20)
        iconLabel.ForeColor = accentColor
        iconLabel.BackColor = Color.Transparent
        Controls.Add(iconLabel)

        ' Title
        Dim title As New Label()
        ' The three popup states map to their own titles, and any other value falls back to
        ' "Licence Notice".
        title.Text      = If(state = LicenceState.Trial, "Trial Licence",
                          If(state = LicenceState.Warning, "Licence Expiring Soon",
                          If(state = LicenceState.Grace, "Grace Period Active", "Licence Notice")))
        title.Location  = New Point(58, 18)
        title.Size      = New Size(300, 24)
        title.Font      = New Font("Segoe UI", 11, FontStyle.Bold)
        title.ForeColor = Color.White
        title.BackColor = Color.Transparent
        Controls.Add(title)

        ' Message
        Dim body As New Label()
        body.Text      = message
        body.Location  = New Point(58, 44)
        body.Size      = New Size(340, 40)
        body.Font      = New Font("Segoe UI", 9)
        body.ForeColor = Color.FromArgb(200, 200, 200)
        body.BackColor = Color.Transparent
        Controls.Add(body)

        ' Dismiss button
        _btnDismiss = New Button()
        ' 420-110 and 130-36 place the button at (310, 94), so it ends 10 px from the right edge
        ' and 8 px from the bottom.
        _btnDismiss.Location  = New Point(Width - 110, Height - 36)
        _btnDismiss.Size      = New Size(100, 28)
        _btnDismiss.FlatStyle = FlatStyle.Flat
        _btnDismiss.Font      = New Font("Segoe UI", 9)
        _btnDismiss.ForeColor = Color.Silver
        _btnDismiss.BackColor = Color.Transparent
        _btnDismiss.FlatAppearance.BorderColor = Color.FromArgb(80, 80, 80)
        _btnDismiss.FlatAppearance.BorderSize  = 1
        _btnDismiss.Cursor    = Cursors.Hand
        AddHandler _btnDismiss.Click, Sub(s, e) Close()
        Controls.Add(_btnDismiss)

        ' Countdown label
        _lblCountdown           = New Label()
        _lblCountdown.Location  = New Point(18, Height - 32)
        _lblCountdown.AutoSize  = True
        _lblCountdown.Font      = New Font("Segoe UI", 8)
        _lblCountdown.ForeColor = Color.FromArgb(100, 100, 100)
        _lblCountdown.BackColor = Color.Transparent
        Controls.Add(_lblCountdown)

        ' Link to website
        Dim link As New Label()
        link.Text      = "elvenix.example →"
        link.Location  = New Point(58, Height - 30)
        link.AutoSize  = True
        link.Font      = New Font("Segoe UI", 9, FontStyle.Underline)
        link.ForeColor = Color.FromArgb(43, 191, 212)
        link.BackColor = Color.Transparent
        link.Cursor    = Cursors.Hand
        AddHandler link.Click, Sub(s, e)
            ' UseShellExecute must be True on modern .NET for a URL to open in the default browser
            ' instead of failing as an executable path.
            Process.Start(New ProcessStartInfo("https://elvenix.example") With {.UseShellExecute = True})
        End Sub
        Controls.Add(link)

        ' Auto-dismiss countdown timer
        _timer          = New Timer()
        _timer.Interval = 1000
        AddHandler _timer.Tick, AddressOf OnTick
        _timer.Start()
        ' Filling the texts here makes them read 12 straight away rather than staying blank until
        ' the first tick a second later.
        UpdateCountdown()
    End Sub

    Private Sub OnTick(sender As Object, e As EventArgs)
        _countdown -= 1
        ' The twelfth tick brings the count to 0 and closes the form, so the visible values run
        ' from 12 down to 1.
        If _countdown <= 0 Then
            _timer.Stop()
            Close()
        Else
            UpdateCountdown()
        End If
    End Sub

    Private Sub UpdateCountdown()
        _lblCountdown.Text     = $"Dismisses in {_countdown}s"
        _btnDismiss.Text       = $"Dismiss ({_countdown})"
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Stopping here ends the ticks for every way of closing, including the dismiss button, not
        ' only the countdown path.
        _timer?.Stop()
        _timer?.Dispose()
        MyBase.OnFormClosing(e)
    End Sub

    Public Shared Sub ShowIfNeeded(state As LicenceState, message As String)
        Select Case state
            ' Active and HardStop produce no popup from this method.
            Case LicenceState.Active, LicenceState.HardStop
                Exit Sub
        End Select
        ' A null, empty or whitespace-only message also skips the popup.
        If String.IsNullOrWhiteSpace(message) Then Exit Sub
        Dim popup As New FormLicenceWarning(state, message)
        ' Show is modeless, so this returns at once and the popup stays until its countdown or the
        ' button closes it.
        popup.Show()
    End Sub

    Public Shared Sub ShowHardStop(message As String)
        ' Modal: blocks the caller until OK, with fixed renewal text added after a blank line.
        MessageBox.Show(
            message & vbCrLf & vbCrLf &
            "Please renew your licence at elvenix.example" & vbCrLf &
            "or contact support@elvenix.example for assistance.",
            "ElveNix — Licence Expired",
            MessageBoxButtons.OK,
            MessageBoxIcon.Error)
    End Sub

End Class
