' Shows an always-on-top card for one help request that does not take focus. It chimes as soon as
' it is built and again on a repeating timer until an outcome arrives. The reader's buttons go
' through Answer, while other code can call Withdrawn or TakenBy. All three paths set the shared
' _answered flag first, so only the first outcome counts, then hand off to Finish. Finish stops
' the chime, disables the buttons, shows the outcome and starts a close timer, and OnFormClosed
' disposes whichever timers exist.
''' <summary>
''' The card that greets a colleague's request for a hand. It stays on top, chimes
''' every thirty seconds until it is answered, and lets the reader accept or decline.
''' It also shows when the request was withdrawn or taken by someone else, then
''' closes itself after a short pause.
''' </summary>
Public Class FormAssist
    Inherits Form

    Public ReadOnly Property RequestID As String

    ' Pinned to the request id. The id, and the accept/decline callbacks, never
    ' change once the card is shown.
    Private ReadOnly _onAccept As Action, _onDecline As Action

    ' Set the instant a choice is made; once true, nothing can be accepted or declined.
    Private _answered As Boolean = False

    ' A chime every thirty seconds until the card is answered.
    Private Const CHIME_EVERY_MS As Integer = 30000
    ''' <summary>
    ''' Four seconds between the outcome text appearing and the card closing itself.
    ''' </summary>
    Private Const CLOSE_AFTER_MS As Integer = 4000

    ''' <summary>
    ''' Blue fills both the top band and the On my way button, while BlueDark colours only the
    ''' headline.
    ''' </summary>
    Private Shared ReadOnly Blue As Color = Color.FromArgb(38, 104, 196)
    Private Shared ReadOnly BlueDark As Color = Color.FromArgb(24, 70, 140)

    ''' <summary>
    ''' Either callback may be Nothing, because Answer invokes them with ?. and simply skips a
    ''' missing one.
    ''' </summary>
    Public Sub New(requestID As String, requesterLocation As String, message As String,
                   onAccept As Action, onDecline As Action)
        Me.RequestID = requestID
        _onAccept = onAccept
        _onDecline = onDecline

        BuildControls(requesterLocation, message)
        ' This first chime plays straight away and the timer only repeats it, so the first repeat
        ' comes thirty seconds after construction.
        Chime.Play()

        ' Chime again at a steady interval until the card is answered.
        _chimeTimer = New Timer With {.Interval = CHIME_EVERY_MS}
        AddHandler _chimeTimer.Tick, Sub(s, e) Chime.Play()
        _chimeTimer.Start()
    End Sub

    ' The card is shown without taking focus away from whatever the user is doing.
    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    Private Sub BuildControls(requesterLocation As String, message As String)
        Text = "ElveNix — Assistance requested"
        FormBorderStyle = FormBorderStyle.FixedSingle
        ' With no control box there is no close button, so the card normally leaves through
        ' Finish's close timer.
        ControlBox = False
        TopMost = True
        ShowInTaskbar = True
        StartPosition = FormStartPosition.Manual

        ' A 400x196 card with a calm-blue (#2668C4) band across the full width, a bold
        ' 13pt #18468C headline, a 10pt #323232 message and a gray italic time line.
        ClientSize = New Size(400, 196)
        BackColor = Color.White
        Font = New Font("Segoe UI", 10.0!)

        Dim banner = New Panel() With {
            .Location = New Point(0, 0),
            .Size = New Size(400, 8),
            .BackColor = Blue
        }
        Controls.Add(banner)

        _lblHeadline = New Label() With {
            .Text = $"{requesterLocation} would like a hand",
            .Location = New Point(18, 20),
            .Size = New Size(364, 30),
            .Font = New Font("Segoe UI", 13.0!, FontStyle.Bold),
            .ForeColor = BlueDark,
            .AutoEllipsis = True
        }
        Controls.Add(_lblHeadline)

        _lblMessage = New Label() With {
            .Text = If(String.IsNullOrWhiteSpace(message), "Could you come and help?", message),
            .Location = New Point(18, 54),
            .Size = New Size(364, 44),
            .Font = New Font("Segoe UI", 10.0!),
            .ForeColor = Color.FromArgb(50, 50, 50),
            .AutoEllipsis = True
        }
        ' Finish later reuses this label for the outcome text, so its 44-pixel height and ellipsis
        ' also bound that text.
        Controls.Add(_lblMessage)

        ' When it arrived, marked as not urgent.
        _lblTime = New Label() With {
            .Text = "Not urgent  ·  " & Date.Now.ToString("h:mm tt"),
            .Location = New Point(18, 100),
            .AutoSize = True,
            .Font = New Font("Segoe UI", 8.5!, FontStyle.Italic),
            .ForeColor = Color.Gray
        }
        ' The time is stamped once, when the card is built (for example 2:05 PM), and is never
        ' refreshed.
        Controls.Add(_lblTime)

        ' The buttons split the labels' 18–382 span: On my way covers 18–188 and Can't right now
        ' covers 200–382, leaving a 12-pixel gap.
        _btnGo = New Button() With {
            .Text = "On my way",
            .Location = New Point(18, 134),
            .Size = New Size(170, 44),
            .Font = New Font("Segoe UI", 11.0!, FontStyle.Bold),
            .BackColor = Blue,
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand
        }
        _btnGo.FlatAppearance.BorderSize = 0
        AddHandler _btnGo.Click, Sub(s, e) Answer(True)
        Controls.Add(_btnGo)

        _btnDecline = New Button() With {
            .Text = "Can't right now",
            .Location = New Point(200, 134),
            .Size = New Size(182, 44),
            .Font = New Font("Segoe UI", 10.0!),
            .FlatStyle = FlatStyle.System,
            .Cursor = Cursors.Hand
        }
        AddHandler _btnDecline.Click, Sub(s, e) Answer(False)
        Controls.Add(_btnDecline)
    End Sub

    Private Sub Answer(going As Boolean)
        ' Only one choice: no changing a yes to a no, or committing twice.
        If _answered Then Return
        ' The flag is set before the callback runs, so a second click, or a Withdrawn or TakenBy
        ' triggered from inside the callback, finds the card already answered.
        _answered = True
        If going Then
            _onAccept?.Invoke()
            Finish("Thanks — they know you're coming.", Color.FromArgb(30, 140, 80))
        Else
            _onDecline?.Invoke()
            Finish("OK — they've been told you can't come just now.", Color.Gray)
        End If
    End Sub

    ''' <summary>
    ''' The request was withdrawn before it was answered; the card says so and closes.
    ''' </summary>
    Public Sub Withdrawn()
        ' This shares the _answered guard with Answer, so a cancellation that arrives after the
        ' reader chose leaves the reader's confirmation on screen.
        If _answered Then Return
        _answered = True
        Finish("No longer needed — the request was cancelled.", Color.Gray)
    End Sub

    ''' <summary>
    ''' Someone else took the request; the card says who is going and closes.
    ''' </summary>
    Public Sub TakenBy(responderLocation As String)
        If _answered Then Return
        _answered = True
        Finish($"{responderLocation} is going.", Color.FromArgb(30, 140, 80))
    End Sub

    ' The answer is in: the chime stops, the buttons go quiet, and the card closes
    ' itself after a short pause so the message can be read.
    Private Sub Finish(text As String, colour As Color)
        _chimeTimer?.Stop()
        _btnGo.Enabled = False
        _btnDecline.Enabled = False
        _lblMessage.Text = text
        _lblMessage.ForeColor = colour

        ' Finish can run only once because of _answered, so at most one close timer is ever
        ' created.
        _closeTimer = New Timer With {.Interval = CLOSE_AFTER_MS}
        AddHandler _closeTimer.Tick, Sub(s, e)
                                         ' Stopping first keeps the timer from ticking again while
                                         ' Close runs.
                                         _closeTimer.Stop()
                                         Close()
                                     End Sub
        _closeTimer.Start()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' _closeTimer is still Nothing when the card closes before any outcome, hence the ?. here.
        _chimeTimer?.Dispose()
        _closeTimer?.Dispose()
        MyBase.OnFormClosed(e)
    End Sub
End Class
