' Shows an always-on-top emergency alert window that flashes red and loops an alarm sound until
' someone acts on it. The constructor builds the controls, then starts the flash timer, then
' starts the audio. The audio plays as a looping WAV, a looping MCI device, or a repeating system
' beep. The three public Transition methods each stop sound and flashing, hide the two original
' buttons and add their own buttons. The first one to run sets IsResolved, and that makes the
' others return at once. The host is told what happened through the respond and dismiss callbacks.
Public Class FormAlert
    Inherits Form

    ' ── Fields ────────────────────────────────────────────────────────────────
    Private ReadOnly _mciAlias As String = "SM_" & Guid.NewGuid().ToString("N").Substring(0, 8)
    ''' <summary>
    ''' The host's callbacks. _onRespond runs when this user commits to respond, and _onDismiss runs
    ''' when the alert is cleared or answered. Both are optional and are called with ?.Invoke.
    ''' </summary>
    Private ReadOnly _onRespond As System.Action
    Private ReadOnly _onDismiss As System.Action

    ''' <summary>
    ''' Backing flag for the one-way state change. It starts False and each Transition method sets
    ''' it True, so only the first transition ever changes the view.
    ''' </summary>
    Private _IsResolved As Boolean = False
    ''' <summary>
    ''' Hidden from designer serialization, so the Forms designer never writes this runtime state
    ''' into generated code.
    ''' </summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property IsResolved As Boolean
        Get
            Return _IsResolved
        End Get
        Set(value As Boolean)
            _IsResolved = value
        End Set
    End Property
    ''' <summary>
    ''' Audio state. The WAV player, the MCI flag and the fallback timer record which playback path
    ''' StartAudio took, so that StopAudio can undo it.
    ''' </summary>
    Private _wavPlayer As System.Media.SoundPlayer = Nothing
    Private _usingMci As Boolean = False
    Private _fallbackTimer As Timer = Nothing
    ''' <summary>
    ''' Created in StartAudio with the volume and disposed in StopAudio.
    ''' </summary>
    Private _audioManager As AudioManager
    ''' <summary>
    ''' The 100 default is always replaced by the constructor's alertVolume before StartAudio reads
    ''' it.
    ''' </summary>
    Private _alertVolume As Integer = 100

    ' ── UI controls ───────────────────────────────────────────────────────────
    Private _lblTitle As Label
    Private _lblLocation As Label
    Private _lblMessage As Label
    Private _lblTime As Label
    Private _lblAllClearTime As Label   ' ← time stamp shown on the all-clear screen
    Private _btnRespond As Button
    Private _btnClear As Button
    Private _pnlTop As Panel

    ' ── Flash state ───────────────────────────────────────────────────────────
    Private _flashTimer As Timer
    ''' <summary>
    ''' Alternates on each flash tick to choose between the two red shades.
    ''' </summary>
    Private _flashPhase As Boolean = False

    ' ── winmm MCI ────────────────────────────────────────────────────────────
    <System.Runtime.InteropServices.DllImport("winmm.dll", EntryPoint:="mciSendStringW",
          CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    Private Shared Function mciSendString(lpstrCommand As System.String,
                                          lpstrReturnString As System.Text.StringBuilder,
                                          uReturnLength As UInteger,
                                          hwndCallback As System.IntPtr) As System.Int32
    End Function

    ' ── Constructor ───────────────────────────────────────────────────────────

    Public Sub New(location As String, alertMessage As String, audioFilePath As String,
                   alertVolume As Integer,
                   onRespond As System.Action, onDismiss As System.Action)
        ' Order matters here. The fields are set first because StartAudio reads _alertVolume. The
        ' controls are built before StartFlash because each flash tick recolours _pnlTop.
        _onRespond = onRespond
        _onDismiss = onDismiss
        _alertVolume = alertVolume
        BuildControls(location, alertMessage)
        StartFlash()
        StartAudio(audioFilePath)
    End Sub

    Private Sub BuildControls(location As String, alertMessage As String)

        ' ── Form base ────────────────────────────────────────────────────────
        Text = "⚠  MEDICAL EMERGENCY  —  ElveNix"
        ' Every control position below uses absolute pixel coordinates within this 640x480 size.
        Size = New System.Drawing.Size(640, 480)
        FormBorderStyle = FormBorderStyle.FixedSingle
        StartPosition = FormStartPosition.CenterScreen
        ' TopMost keeps the alert above other windows until it is closed.
        TopMost = True
        BackColor = System.Drawing.Color.FromArgb(180, 0, 0)
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = True
        ' Without a control box the title bar shows no close, minimize or maximize buttons.
        ' OnFormClosing still stops sound and flashing however the form ends up closing.
        ControlBox = False

        ' ── Red top panel ────────────────────────────────────────────────────
        _pnlTop = New Panel() With {
            .BackColor = System.Drawing.Color.FromArgb(220, 0, 0),
            .Size = New System.Drawing.Size(640, 90),
            .Location = New System.Drawing.Point(0, 0)
        }

        ' ── Alert title ──────────────────────────────────────────────────────
        _lblTitle = New Label() With {
            .Text = "⚠   MEDICAL EMERGENCY   ⚠",
            .Font = New System.Drawing.Font("Segoe UI", 22, FontStyle.Bold),
            .ForeColor = System.Drawing.Color.White,
            .BackColor = System.Drawing.Color.Transparent,
            .AutoSize = False,
            .Size = New System.Drawing.Size(630, 85),
            .Location = New System.Drawing.Point(5, 0),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        ' The title sits inside the panel, so its Transparent background shows the panel colour
        ' that the flash timer and transitions keep changing.
        _pnlTop.Controls.Add(_lblTitle)
        Controls.Add(_pnlTop)

        ' ── Location label ───────────────────────────────────────────────────
        _lblLocation = New Label() With {
            .Text = "📍  " & location,
            .Font = New System.Drawing.Font("Segoe UI", 20, FontStyle.Bold),
            .ForeColor = System.Drawing.Color.Yellow,
            .BackColor = System.Drawing.Color.Transparent,
            .AutoSize = False,
            .Size = New System.Drawing.Size(630, 55),
            .Location = New System.Drawing.Point(5, 105),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        Controls.Add(_lblLocation)

        ' ── Message body ─────────────────────────────────────────────────────
        _lblMessage = New Label() With {
            .Text = alertMessage,
            .Font = New System.Drawing.Font("Segoe UI", 13, FontStyle.Regular),
            .ForeColor = System.Drawing.Color.White,
            .BackColor = System.Drawing.Color.Transparent,
            .AutoSize = False,
            .Size = New System.Drawing.Size(600, 60),
            .Location = New System.Drawing.Point(20, 170),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        Controls.Add(_lblMessage)

        ' ── Received timestamp ───────────────────────────────────────────────
        _lblTime = New Label() With {
            .Text = "Alert received at " & DateTime.Now.ToString("HH:mm:ss") &
                    " on " & DateTime.Now.ToString("dd MMM yyyy"),
            .Font = New System.Drawing.Font("Segoe UI", 10, FontStyle.Italic),
            .ForeColor = System.Drawing.Color.FromArgb(220, 220, 220),
            .BackColor = System.Drawing.Color.Transparent,
            .AutoSize = False,
            .Size = New System.Drawing.Size(630, 28),
            .Location = New System.Drawing.Point(5, 245),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        Controls.Add(_lblTime)

        ' ── Confirmation timestamp (hidden until a transition shows it) ──────
        ' Positioned just above the horizontal divider line.
        _lblAllClearTime = New Label() With {
            .Text = "",
            .Font = New System.Drawing.Font("Segoe UI", 12, FontStyle.Bold),
            .ForeColor = System.Drawing.Color.White,   ' overridden by the transitions
            .BackColor = System.Drawing.Color.Transparent,
            .AutoSize = False,
            .Size = New System.Drawing.Size(630, 32),
            .Location = New System.Drawing.Point(5, 282),  ' just above divider at y=335
            .TextAlign = ContentAlignment.MiddleCenter,
            .Visible = False
        }
        Controls.Add(_lblAllClearTime)

        ' ── Horizontal divider ───────────────────────────────────────────────
        Dim divider As New Label() With {
            .BorderStyle = BorderStyle.Fixed3D,
            .Size = New System.Drawing.Size(580, 2),
            .Location = New System.Drawing.Point(30, 335)
        }
        Controls.Add(divider)

        ' ── Button 1: "I WILL RESPOND" (white button, orange text) ───────────
        _btnRespond = New Button() With {
            .Text = "I WILL RESPOND",
            .Font = New System.Drawing.Font("Segoe UI", 12, FontStyle.Bold),
            .Size = New System.Drawing.Size(270, 52),
            .Location = New System.Drawing.Point(30, 355),
            .BackColor = System.Drawing.Color.White,
            .ForeColor = System.Drawing.Color.FromArgb(160, 80, 0),
            .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand,
            .TabStop = False
        }
        _btnRespond.FlatAppearance.BorderSize = 2
        _btnRespond.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(200, 120, 0)
        ' Responding keeps the window open in a new view instead of closing it.
        AddHandler _btnRespond.Click, AddressOf OnRespondClicked
        Controls.Add(_btnRespond)

        ' ── Button 2: "CLEAR" (white button, dark-red text) ─────────────────
        _btnClear = New Button() With {
            .Text = "CLEAR",
            .Font = New System.Drawing.Font("Segoe UI", 12, FontStyle.Bold),
            .Size = New System.Drawing.Size(270, 52),
            .Location = New System.Drawing.Point(338, 355),
            .BackColor = System.Drawing.Color.White,
            .ForeColor = System.Drawing.Color.DarkRed,
            .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand,
            .TabStop = False
        }
        _btnClear.FlatAppearance.BorderSize = 2
        _btnClear.FlatAppearance.BorderColor = System.Drawing.Color.DarkRed
        ' Clear notifies the host and closes. Closing runs OnFormClosing, which stops the sound
        ' and the flashing.
        AddHandler _btnClear.Click,
            Sub(s, e)
                _onDismiss?.Invoke()
                Me.Close()
            End Sub
        Controls.Add(_btnClear)

    End Sub

    ' ── "I WILL RESPOND" handler ──────────────────────────────────────────────

    Private Sub OnRespondClicked(sender As Object, e As EventArgs)

        ' Both callbacks run, respond first and then dismiss, before the view changes. The window
        ' stays open showing the responding state.
        _onRespond?.Invoke()
        _onDismiss?.Invoke()
        TransitionToResponding()

    End Sub

    ' ── Responding state: keep this form open, stop the emergency sound and flashing ──────────────

    Public Sub TransitionToResponding()
        ' If any transition has already run, this one does nothing, so the buttons it adds never
        ' appear twice.
        If IsResolved Then Return
        IsResolved = True
        StopAudio()

        ' Stop flashing form
        _flashTimer?.Stop()
        _flashTimer?.Dispose()
        _flashTimer = Nothing

        BackColor = System.Drawing.Color.FromArgb(180, 90, 0)
        _pnlTop.BackColor = System.Drawing.Color.FromArgb(210, 110, 0)
        Text = "⚡  Responding  —  ElveNix"

        _lblTitle.Text = "⚡   YOU ARE RESPONDING   ⚡"
        _lblTitle.ForeColor = System.Drawing.Color.White
        _lblTitle.Font = New System.Drawing.Font("Segoe UI", 20, FontStyle.Bold)
        _lblLocation.ForeColor = System.Drawing.Color.White
        _lblMessage.ForeColor = System.Drawing.Color.White

        ' Shown in the slot above the divider that was hidden until now, with the wall-clock time
        ' of the change.
        _lblAllClearTime.Text = "Response confirmed at " & DateTime.Now.ToString("HH:mm:ss")
        _lblAllClearTime.ForeColor = System.Drawing.Color.FromArgb(255, 220, 140)
        _lblAllClearTime.Visible = True

        ' The original buttons are hidden rather than removed, and a new button is added for this
        ' view.
        _btnRespond.Visible = False
        _btnClear.Visible = False

        ' One button: "DISMISS" centred at the bottom
        Dim btnDismiss As New Button() With {
            .Text = "DISMISS",
            .Font = New System.Drawing.Font("Segoe UI", 12, FontStyle.Bold),
            .Size = New System.Drawing.Size(290, 52),
            .Location = New System.Drawing.Point(175, 355),
            .BackColor = System.Drawing.Color.White,
            .ForeColor = System.Drawing.Color.FromArgb(160, 70, 0),
            .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand,
            .TabStop = False
        }
        btnDismiss.FlatAppearance.BorderSize = 2
        btnDismiss.FlatAppearance.BorderColor = System.Drawing.Color.White
        ' This button only closes the form. When this view is reached through OnRespondClicked,
        ' _onDismiss has already run there.
        AddHandler btnDismiss.Click,
            Sub(s, ev)
                Me.Close()
            End Sub
        Controls.Add(btnDismiss)

        ' Raises and focuses the window so the changed state is seen even if the user has moved to
        ' another window.
        BringToFront()
        Activate()

    End Sub

    ' ── Flash: toggles background between red shades ──────────────────────────

    Private Sub StartFlash()
        ' Flips colour every 480 ms, so one full dark-then-bright cycle takes about 960 ms. Phase
        ' True gives the darker reds and phase False the brighter ones.
        _flashTimer = New Timer() With {.Interval = 480}
        AddHandler _flashTimer.Tick,
            Sub(s, e)
                _flashPhase = Not _flashPhase
                If _flashPhase Then
                    BackColor = System.Drawing.Color.FromArgb(200, 0, 0)
                    _pnlTop.BackColor = System.Drawing.Color.FromArgb(230, 0, 0)
                Else
                    BackColor = System.Drawing.Color.FromArgb(240, 30, 30)
                    _pnlTop.BackColor = System.Drawing.Color.FromArgb(255, 40, 40)
                End If
            End Sub
        _flashTimer.Start()
    End Sub

    ' ── Audio playback (loops until resolved/dismissed) ───────────────────────

    Private Sub StartAudio(filePath As String)

        ' Created before the path check, so it exists on every playback path, including the beep
        ' fallback, and StopAudio always disposes it.
        _audioManager = New AudioManager(_alertVolume)

        ' A blank path or a missing file goes straight to the repeating system beep.
        If String.IsNullOrWhiteSpace(filePath) OrElse Not System.IO.File.Exists(filePath) Then
            UseFallbackBeep()
            Return

        End If

        Try
            ' The extension is lower-cased, so ".WAV" matches too. WAV files play looped through
            ' SoundPlayer, and any other extension is handed to MCI.
            If System.IO.Path.GetExtension(filePath).ToLower().Trim() = ".wav" Then
                _wavPlayer = New System.Media.SoundPlayer(filePath)
                _wavPlayer.PlayLooping()
                Return

            End If

            ' The path is wrapped in quotes so that paths with spaces survive MCI parsing, giving
            ' a command such as open "<path>" alias SM_xxxxxxxx.
            Dim result As Integer = mciSendString("open """ & filePath & """ alias " & _mciAlias, Nothing, 0, System.IntPtr.Zero)
            ' MCI returns 0 on success. Only then is the aliased device played from position 0
            ' with repeat, which loops it until StopAudio stops it.
            If result = 0 Then
                mciSendString("play " & _mciAlias & " from 0 repeat", Nothing, 0, System.IntPtr.Zero)
                ' Tells StopAudio that an MCI device is open and must be stopped and closed.
                _usingMci = True

            Else
                UseFallbackBeep()

            End If


        Catch
            UseFallbackBeep()

        End Try
    End Sub

    ''' <summary>
    ''' Plays the Exclamation sound once straight away and then again on every 1500 ms tick, until
    ''' StopAudio disposes the timer.
    ''' </summary>
    Private Sub UseFallbackBeep()

        ' Play immediately, then every 1.5 s
        System.Media.SystemSounds.Exclamation.Play()
        _fallbackTimer = New Timer() With {.Interval = 1500}
        AddHandler _fallbackTimer.Tick,
            Sub(s, e)
                System.Media.SystemSounds.Exclamation.Play()
            End Sub
        _fallbackTimer.Start()

    End Sub

    ''' <summary>
    ''' Each part is stopped, disposed and cleared, and _usingMci is reset. A second call, for
    ''' example a transition followed by closing the form, therefore finds nothing left to stop.
    ''' </summary>
    Private Sub StopAudio()

        _wavPlayer?.Stop()
        _wavPlayer?.Dispose()
        _wavPlayer = Nothing

        _fallbackTimer?.Stop()
        _fallbackTimer?.Dispose()
        _fallbackTimer = Nothing

        ' The device is stopped first and then closed, which releases the alias this form opened.
        If _usingMci Then
            mciSendString("stop " & _mciAlias, Nothing, 0, System.IntPtr.Zero)
            mciSendString("close " & _mciAlias, Nothing, 0, System.IntPtr.Zero)
            _usingMci = False
        End If

        _audioManager?.Dispose()
        _audioManager = Nothing

    End Sub

    ' ── Green "ALL CLEAR / RESOLVED" state ───────────────────────────────────

    Public Sub TransitionToAllClear(location As String)
        ' Same first-transition-wins guard as TransitionToResponding.
        If IsResolved Then Return
        IsResolved = True
        StopAudio()

        ' Stop flash timer and reset back to green
        _flashTimer?.Stop()
        _flashTimer?.Dispose()
        _flashTimer = Nothing

        BackColor = System.Drawing.Color.FromArgb(212, 240, 223)
        _pnlTop.BackColor = System.Drawing.Color.FromArgb(74, 158, 104)
        Text = "✓  Emergency Resolved  —  ElveNix"

        _lblTitle.Text = "✓   EMERGENCY RESOLVED   ✓"
        _lblTitle.ForeColor = System.Drawing.Color.White
        _lblTitle.Font = New System.Drawing.Font("Segoe UI", 20, FontStyle.Bold)
        ' The location text is rebuilt from the argument and replaces what the constructor showed.
        _lblLocation.Text = "📍  " & location
        _lblLocation.ForeColor = System.Drawing.Color.FromArgb(26, 92, 50)
        _lblMessage.Text =
            "The emergency at this location has been dealt with." & vbCrLf &
            "No further action is required."
        _lblMessage.ForeColor = System.Drawing.Color.FromArgb(45, 122, 72)

        ' Show clear timestamp
        _lblAllClearTime.Text = "All clear confirmed at " & DateTime.Now.ToString("HH:mm:ss")
        _lblAllClearTime.ForeColor = System.Drawing.Color.FromArgb(74, 158, 104)
        _lblAllClearTime.Visible = True

        _btnRespond.Visible = False
        _btnClear.Visible = False

        Dim btnDismiss As New Button() With {
            .Text = "DISMISS",
            .Font = New System.Drawing.Font("Segoe UI", 12, FontStyle.Bold),
            .Size = New System.Drawing.Size(290, 52),
            .Location = New System.Drawing.Point(175, 355),
            .BackColor = System.Drawing.Color.White,
            .ForeColor = System.Drawing.Color.FromArgb(26, 92, 50),
            .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand,
            .TabStop = False
        }
        btnDismiss.FlatAppearance.BorderSize = 2
        btnDismiss.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(74, 158, 104)
        ' Unlike the responding view's button, this one notifies the host through _onDismiss
        ' before closing.
        AddHandler btnDismiss.Click,
            Sub(s, e)
                _onDismiss?.Invoke()
                Me.Close()
            End Sub
        Controls.Add(btnDismiss)
        BringToFront()
        Activate()

    End Sub

    ' ── Orange "SOMEONE IS RESPONDING" state ─────────────────────────────────

    Public Sub TransitionToSomeoneResponding(responderLocation As String)
        ' Same first-transition-wins guard, so this view cannot replace a responding or all-clear
        ' view.
        If IsResolved Then Return
        IsResolved = True
        StopAudio()

        _flashTimer?.Stop()
        _flashTimer?.Dispose()
        _flashTimer = Nothing

        BackColor = System.Drawing.Color.FromArgb(180, 90, 0)
        _pnlTop.BackColor = System.Drawing.Color.FromArgb(210, 110, 0)
        Text = "⚡  Someone is Responding  —  ElveNix"
        _lblTitle.Text = "⚡   SOMEONE IS RESPONDING   ⚡"
        _lblTitle.ForeColor = System.Drawing.Color.White
        _lblTitle.Font = New System.Drawing.Font("Segoe UI", 20, FontStyle.Bold)
        _lblLocation.ForeColor = System.Drawing.Color.White
        ' Names the responder's location, for example "Ward 3" becomes "Ward 3 is on their way."
        _lblMessage.Text = responderLocation & " is on their way."
        _lblMessage.ForeColor = System.Drawing.Color.White
        _lblAllClearTime.Text = "Response confirmed at " & DateTime.Now.ToString("HH:mm:ss")
        _lblAllClearTime.ForeColor = System.Drawing.Color.FromArgb(255, 220, 140)
        _lblAllClearTime.Visible = True

        _btnRespond.Visible = False
        _btnClear.Visible = False

        ' Placed at x=338, where CLEAR sat, so that the left slot at x=30 is free for the
        ' also-respond button.
        Dim btnDismiss As New Button() With {
            .Text = "DISMISS",
            .Font = New System.Drawing.Font("Segoe UI", 12, FontStyle.Bold),
            .Size = New System.Drawing.Size(270, 52),
            .Location = New System.Drawing.Point(338, 355),
            .BackColor = System.Drawing.Color.White,
            .ForeColor = System.Drawing.Color.FromArgb(160, 70, 0),
            .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand,
            .TabStop = False
        }
        btnDismiss.FlatAppearance.BorderSize = 2
        btnDismiss.FlatAppearance.BorderColor = System.Drawing.Color.White
        ' Once also-respond has notified the host, Dismiss only closes, as in the responding view.
        Dim notified As Boolean = False
        AddHandler btnDismiss.Click,
            Sub(s, e)
                If Not notified Then _onDismiss?.Invoke()
                Me.Close()
            End Sub
        Controls.Add(btnDismiss)

        Dim btnAlsoRespond As New Button() With {
            .Text = "I WILL ALSO RESPOND",
            .Font = New System.Drawing.Font("Segoe UI", 11, FontStyle.Bold),
            .Size = New System.Drawing.Size(270, 52),
            .Location = New System.Drawing.Point(30, 355),
            .BackColor = System.Drawing.Color.White,
            .ForeColor = System.Drawing.Color.FromArgb(160, 70, 0),
            .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand,
            .TabStop = False
        }
        btnAlsoRespond.FlatAppearance.BorderSize = 2
        btnAlsoRespond.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(200, 120, 0)
        ' The lambda captures the local btnDismiss. After notifying the host with both callbacks,
        ' the button hides itself and moves Dismiss to x=175, the left edge that the other views
        ' use for their single button.
        AddHandler btnAlsoRespond.Click,
            Sub(s, ev)
                _onRespond?.Invoke()
                _onDismiss?.Invoke()
                notified = True
                btnAlsoRespond.Visible = False
                btnDismiss.Location = New System.Drawing.Point(175, 355)
            End Sub
        Controls.Add(btnAlsoRespond)

        BringToFront()
        Activate()
    End Sub

    ' ── Form closing cleanup ──────────────────────────────────────────────────

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Audio and flashing stop before the base class raises FormClosing, so they stay stopped
        ' even if a handler cancels the close.
        StopAudio()
        _flashTimer?.Stop()
        _flashTimer?.Dispose()
        MyBase.OnFormClosing(e)
    End Sub

End Class
