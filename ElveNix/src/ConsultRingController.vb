' Draws a ring around the host form that tracks a consult reported by a remote HTTP service, and
' lets the user act on that consult from a menu. Apply reads the settings and starts or stops two
' timers. The poll timer's handler fetches the state and reschedules itself from the answer's
' "poll" value. OnTick fades the ring in and out, fires pulses when the elapsed time crosses a
' segment bound, and repaints. Between polls, elapsed time is extrapolated from the last server
' value with an anchor stopwatch, so the ring keeps moving. StopAll bumps a generation counter so
' that requests still in flight can tell their results are stale.
Imports System.Diagnostics
Imports System.Net.Http
Imports System.Net.Security
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Text.Json

Partial Public NotInheritable Class ConsultRingController
    Implements IDisposable

    ''' <summary>
    ''' Delay before the first poll after enabling, in milliseconds. Later polls use the server's
    ''' interval in seconds.
    ''' </summary>
    Private Const POLL_FIRST_MS As Integer = 1500
    ''' <summary>
    ''' If no poll has succeeded for this many seconds, OnTick drops the consult.
    ''' </summary>
    Private Const LOST_AFTER_S As Integer = 120
    ''' <summary>
    ''' Seconds for a full fade between 0 and 1. Because each tick's step is capped at 0.1 s, a fade
    ''' takes at least five ticks.
    ''' </summary>
    Private Const FADE_S As Double = 0.5
    ''' <summary>
    ''' Render repaints at least this often even when its look key is unchanged, so the ring's
    ''' progress keeps advancing.
    ''' </summary>
    Private Const REDRAW_MS As Integer = 1000
    ''' <summary>
    ''' Breath step in seconds for a ring pulse. StepPulse ends a pulse after four steps, so a ring
    ''' pulse lasts 2.4 s.
    ''' </summary>
    Private Const RING_PULSE_STEP As Double = 0.6

    ''' <summary>
    ''' Screen pulse step: four steps make a 4.8 s wash. The peak is the highest wash level passed
    ''' to RingMath.Breath.
    ''' </summary>
    Private Const SCREEN_PULSE_STEP As Double = 1.2
    Private Const SCREEN_PULSE_PEAK As Double = 0.16

    Private ReadOnly _globe As Form
    ''' <summary>
    ''' The three callbacks are called on each use, so changes to settings, alerting or standby take
    ''' effect without rewiring.
    ''' </summary>
    Private ReadOnly _settings As Func(Of AppSettings)
    Private ReadOnly _alerting As Func(Of Boolean)
    Private ReadOnly _standby As Func(Of Boolean)

    Private _enabled As Boolean = False
    Private _base As String = ""
    Private _host As String = ""
    Private _keyPath As String = ""
    Private _key As String = ""
    ''' <summary>
    ''' Time of the last key read attempt, used by RefreshKeyAsync to throttle re-reads.
    ''' </summary>
    Private _keyReadAt As Date = Date.MinValue
    Private _http As HttpClient = Nothing

    Private _pollTimer As Timer = Nothing
    ''' <summary>
    ''' Generation counter. Async work captures it and throws away its result if StopAll changed it
    ''' meanwhile.
    ''' </summary>
    Private _gen As Integer = 0
    ''' <summary>
    ''' Time of the last successful poll. MinValue means none yet, which keeps the lost-contact
    ''' check in OnTick from firing.
    ''' </summary>
    Private _lastOk As Date = Date.MinValue

    Private _on As Boolean = False
    Private _consult As RingConsult = Nothing
    Private _templates As New List(Of RingTemplate)
    ''' <summary>
    ''' Pulse preference from the server's prefs. Only "screen", "ring" or "off" are ever stored.
    ''' </summary>
    Private _vaultPulse As String = "screen"
    ''' <summary>
    ''' Server flag that adds the Vault settings link to the menu.
    ''' </summary>
    Private _tab As Boolean = False

    Private ReadOnly _anchorClock As New Stopwatch()
    ''' <summary>
    ''' Elapsed seconds reported by the server when the anchor clock was last restarted.
    ''' </summary>
    Private _anchorE As Double = 0
    Private _anchorId As String = ""
    Private _anchorPaused As Boolean = False

    ''' <summary>
    ''' Elapsed seconds at the previous tick, the lower end of the bound-crossing test.
    ''' </summary>
    Private _lastE As Double = 0
    Private _halo As RingHalo = Nothing
    Private _wash As RingWash = Nothing
    Private _tick As Timer = Nothing
    Private ReadOnly _frameClock As New Stopwatch()
    ''' <summary>
    ''' Fade level from 0 to 1, multiplied into the halo's alpha.
    ''' </summary>
    Private _fade As Double = 0
    Private ReadOnly _pulseClock As New Stopwatch()
    Private _pulseScreen As Boolean = False
    ''' <summary>
    ''' Starts at -1000 so the first Render passes the REDRAW_MS check even when the frame clock is
    ''' near 0.
    ''' </summary>
    Private _lastPaintMs As Long = -1000
    Private _lastLook As String = ""
    ''' <summary>
    ''' Last visible consult and its elapsed time. They are kept so the ring can still be painted
    ''' while it fades out after _consult is cleared or hidden.
    ''' </summary>
    Private _snap As RingConsult = Nothing
    Private _snapE As Double = 0

    Private _disposed As Boolean = False

    ''' <summary>
    ''' Subscribes to the form's move, resize and visibility events, so the halo is repainted at
    ''' once while it is at least partly shown.
    ''' </summary>
    Public Sub New(globe As Form, settings As Func(Of AppSettings),
                   alerting As Func(Of Boolean), standby As Func(Of Boolean))
        _globe = globe
        _settings = settings
        _alerting = alerting
        _standby = standby

        AddHandler _globe.Move, AddressOf OnGlobeChanged
        AddHandler _globe.Resize, AddressOf OnGlobeChanged
        AddHandler _globe.VisibleChanged, AddressOf OnGlobeChanged

        _frameClock.Start()
    End Sub

    Public ReadOnly Property Enabled As Boolean
        Get
            Return _enabled
        End Get
    End Property

    ''' <summary>
    ''' Enables or disables the ring from settings and licensing. It can be called repeatedly: while
    ''' already enabled, it only picks up a changed URL or key path.
    ''' </summary>
    Public Sub Apply()
        If _disposed Then Exit Sub
        Dim s = _settings()
        Dim want = LicensedFeatures.ConsultRing AndAlso s IsNot Nothing _
                   AndAlso s.ShowConsultRing
        ' The trailing slash is trimmed because RingAddress appends paths that begin with "/".
        Dim url = If(want, LicensedFeatures.RingUrl.TrimEnd("/"c), "")
        Dim keyPath = If(want, LicensedFeatures.RingKeyPath, "")
        If Not want OrElse url = "" Then
            If _enabled Then Log("ring switched off here")
            StopAll()
            Exit Sub
        End If
        If url <> _base Then
            ' A new base URL discards the old client, and a fresh one is created below.
            _http?.Dispose()
            _http = Nothing
            _base = url
            Try
                ' A URL that does not parse leaves the host empty.
                _host = New Uri(url).Host
            Catch
                _host = ""
            End Try
        End If
        If keyPath <> _keyPath Then
            _keyPath = keyPath
            ' A new key path forgets the cached key and makes the next RefreshKeyAsync read the
            ' file at once.
            _key = ""
            _keyReadAt = Date.MinValue
        End If
        If _http Is Nothing Then _http = NewHttpClient()
        ' Timers are created only once and started only on the off-to-on transition. StopAll stops
        ' polling but never disposes them.
        If Not _enabled Then
            _enabled = True
            Log("ring switched on here (" & _base & ")")
            If _pollTimer Is Nothing Then
                _pollTimer = New Timer()
                AddHandler _pollTimer.Tick, AddressOf OnPollTick
            End If

            If _tick Is Nothing Then
                _tick = New Timer With {.Interval = 100}
                AddHandler _tick.Tick, AddressOf OnTick
            End If
            _pollTimer.Interval = POLL_FIRST_MS
            _pollTimer.Start()
            _tick.Start()
        End If
    End Sub

    ''' <summary>
    ''' Bumps the generation so pending poll and action results are dropped and the poll handler
    ''' does not reschedule.
    ''' </summary>
    Private Sub StopAll()
        _enabled = False
        _gen += 1
        _pollTimer?.Stop()
        _on = False
        _consult = Nothing
        _anchorId = ""
        _templates.Clear()
        _tab = False

        ' If the ring is still partly visible, the frame timer keeps running so it can fade out.
        ' OnTick stops the timer once the fade reaches 0.
        If _tick IsNot Nothing AndAlso Not _tick.Enabled AndAlso _fade > 0 Then _tick.Start()
    End Sub

    ''' <summary>
    ''' The client ignores any proxy and times out after 8 seconds.
    ''' </summary>
    Private Function NewHttpClient() As HttpClient
        Dim handler = New HttpClientHandler() With {
            .UseProxy = False,
            .ServerCertificateCustomValidationCallback = AddressOf CheckCertificate
        }
        Return New HttpClient(handler) With {
            .Timeout = TimeSpan.FromSeconds(8)
        }
    End Function

    Private Function CheckCertificate(sender As Object, cert As X509Certificate,
                                      chain As X509Chain,
                                      errors As SslPolicyErrors) As Boolean
        ' Accepts a server certificate only when the default validation reported no errors.
        Return errors = SslPolicyErrors.None
    End Function

    Friend Shared Function IsPrivateHost(host As String) As Boolean
        host = (host & "").Trim().TrimEnd("."c)
        If host = "" Then Return False
        Dim ip As Net.IPAddress = Nothing
        If Net.IPAddress.TryParse(host, ip) Then
            If Net.IPAddress.IsLoopback(ip) Then Return True
            If ip.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then

                Dim b = ip.GetAddressBytes()
                Return b(0) = 10 OrElse (b(0) = 172 AndAlso b(1) >= 16 AndAlso b(1) <= 31) _
                       OrElse (b(0) = 192 AndAlso b(1) = 168)
            End If

            ' For IPv6 this accepts link-local addresses and fc00::/7. For example, fd00::1 has
            ' first byte 0xFD, and 0xFD And 0xFE = 0xFC.
            Return ip.IsIPv6LinkLocal OrElse (ip.GetAddressBytes()(0) And &HFE) = &HFC
        End If

        If Not host.Contains(".") Then Return True
        For Each suffix In {".local", ".lan", ".internal", ".home.arpa", ".corp", ".localdomain"}
            If host.EndsWith(suffix, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Private Function RingAddress(path As String) As String
        ' Always adds a query string, so the path passed in must not carry one.
        Return _base & path & "?u=" & Uri.EscapeDataString(Environment.UserName) & "&via=elvenix"
    End Function

    Private Function NewRequest(method As HttpMethod, url As String) As HttpRequestMessage
        Dim req = New HttpRequestMessage(method, url)
        ' The key header is sent only once a key has been read.
        If _key <> "" Then
            req.Headers.TryAddWithoutValidation("X-Vault-Agent-Key", _key)
        End If
        Return req
    End Function

    ''' <summary>
    ''' Applies a poll answer and returns the next poll delay in seconds. An answer without ok=true
    ''' leaves all state unchanged and returns 30. Malformed JSON throws to the caller.
    ''' </summary>
    Private Function ReadAnswer(body As String) As Integer
        Using doc = JsonDocument.Parse(body)
            Dim root = doc.RootElement
            If Not JBool(root, "ok") Then Return 30

            ' Overwritten on every accepted answer, so an absent "tab" hides the settings link.
            _tab = JBool(root, "tab")

            Dim prefs As JsonElement
            If root.TryGetProperty("prefs", prefs) Then
                Dim pulse = JStr(prefs, "pulse")
                ' Unknown pulse values keep the previous setting.
                If pulse = "screen" OrElse pulse = "ring" OrElse pulse = "off" Then
                    _vaultPulse = pulse
                End If
            End If

            ' Templates are replaced as a whole each poll, and entries without an id are skipped.
            _templates.Clear()
            Dim tpls As JsonElement
            If root.TryGetProperty("templates", tpls) AndAlso tpls.ValueKind = JsonValueKind.Array Then
                For Each t In tpls.EnumerateArray()
                    Dim id = JStr(t, "id")
                    If id <> "" Then _templates.Add(New RingTemplate With {
                        .Id = id, .Name = JStr(t, "name")})
                Next
            End If

            Dim consult As RingConsult = Nothing
            Dim c As JsonElement
            If root.TryGetProperty("consult", c) Then consult = ParseConsult(c)
            SetAnswer(JBool(root, "on"), consult)

            ' A missing "poll" gives 10 seconds. OnPollTick clamps the value to the range 3 to
            ' 300.
            Return CInt(JNum(root, "poll", 10))
        End Using
    End Function

    ''' <summary>
    ''' Clears the consult when the server says off or sent no usable consult. Otherwise it
    ''' re-anchors the clock if needed and forces a repaint.
    ''' </summary>
    Private Sub SetAnswer(isOn As Boolean, c As RingConsult)
        If Not isOn OrElse c Is Nothing Then
            If _consult IsNot Nothing Then Log("ring down")
            _on = isOn
            _consult = Nothing
            _anchorId = ""
            Exit Sub
        End If

        ' Computed before UpdateAnchor overwrites _anchorId.
        Dim newConsult = (c.Id <> _anchorId)
        _on = True
        _consult = c
        If UpdateAnchor(c) Then
            If newConsult Then
                ' For a new consult, _lastE jumps to the current elapsed time, so bounds passed
                ' before the consult appeared do not fire a pulse.
                _lastE = LocalE()
                Log("ring up: " & c.BookedMin & " min" & If(c.TypeName <> "", ", " & c.TypeName, "") &
                    If(c.Demo, " (demonstration)", ""))
            End If
        End If

        ' -1000 makes Render's interval check pass on the next tick.
        _lastPaintMs = -1000
    End Sub

    ''' <summary>
    ''' Re-anchors on a new id, a change in pause state, or drift over 3 s. Example: anchor 100 s
    ''' taken 10 s ago gives a local 110. A server value of 112 keeps the local clock, while 115
    ''' re-anchors to 115. Small drift is ignored so the ring does not jitter.
    ''' </summary>
    Private Function UpdateAnchor(c As RingConsult) As Boolean
        Dim nowE As Double = LocalE()
        If _anchorId <> c.Id OrElse _anchorPaused <> c.Paused OrElse Math.Abs(nowE - c.ElapsedS) > 3 Then
            _anchorId = c.Id
            _anchorE = c.ElapsedS
            _anchorPaused = c.Paused
            _anchorClock.Restart()
            Return True
        End If
        Return False
    End Function

    Private Function LocalE() As Double
        ' No anchor gives 0, and a paused consult stays frozen at the anchored value.
        If _anchorId = "" Then Return 0
        If _anchorPaused Then Return _anchorE
        Return _anchorE + _anchorClock.Elapsed.TotalSeconds
    End Function

    ''' <summary>
    ''' Rebuilds the menu from scratch on each call. Labels reflect the state at build time, but
    ''' ActAsync acts on whatever consult is current when the item is clicked.
    ''' </summary>
    Public Sub FillMenu(root As ToolStripMenuItem)
        root.DropDownItems.Clear()
        Dim c = _consult

        If _enabled AndAlso _on AndAlso c IsNot Nothing Then
            Dim name = If(c.Demo, "Demonstration",
                       If(c.TypeName <> "", c.TypeName, "This consult"))
            root.DropDownItems.Add(New ToolStripMenuItem(name & " — " & c.BookedMin & " min booked") With {.Enabled = False})
            root.DropDownItems.Add(New ToolStripSeparator())

            If c.Hidden Then
                Dim showIt = New ToolStripMenuItem("Show the ring for this consult")
                AddHandler showIt.Click, Async Sub() Await ActAsync("show")
                root.DropDownItems.Add(showIt)
            Else
                Dim pause = New ToolStripMenuItem(If(c.Paused, "▶   Resume", "⏸   Pause"))
                Dim pauseWhat = If(c.Paused, "resume", "pause")
                AddHandler pause.Click, Async Sub() Await ActAsync(pauseWhat)
                root.DropDownItems.Add(pause)

                Dim segsMenu = New ToolStripMenuItem("Segments")
                For Each tpl In _templates
                    Dim t = tpl
                    Dim it = New ToolStripMenuItem(t.Name) With {
                            .Checked = (c.Source = t.Name)}
                    AddHandler it.Click, Async Sub() Await ActAsync("template", New Dictionary(Of String, Object) From {
                        {"tpl", t.Id}})
                    segsMenu.DropDownItems.Add(it)
                Next
                Dim reset = New ToolStripMenuItem("No segments") With {
                        .Checked = (c.Segs.Count = 0)}
                AddHandler reset.Click, Async Sub() Await ActAsync("plain")
                segsMenu.DropDownItems.Add(reset)
                segsMenu.DropDownItems.Add(New ToolStripSeparator())
                Dim edit = New ToolStripMenuItem("Edit segments…")
                AddHandler edit.Click, Async Sub() Await EditSegmentsAsync()
                segsMenu.DropDownItems.Add(edit)
                root.DropDownItems.Add(segsMenu)

                Dim hide = New ToolStripMenuItem("Hide for this consult")
                AddHandler hide.Click, Async Sub() Await ActAsync("hide")
                root.DropDownItems.Add(hide)
            End If
        Else
            root.DropDownItems.Add(New ToolStripMenuItem(If(_enabled, "No consult open just now", "Switched off for you")) With {.Enabled = False})
        End If

        root.DropDownItems.Add(New ToolStripSeparator())
        Dim s = _settings()
        Dim toggle = New ToolStripMenuItem("Show the consult ring") With {
            .Checked = (s IsNot Nothing AndAlso s.ShowConsultRing)}
        AddHandler toggle.Click,
            Sub()
                ' Settings are read again at click time, flipped and saved. Apply then turns the
                ' ring on or off to match.
                Dim cur = _settings()
                If cur IsNot Nothing Then
                    cur.ShowConsultRing = Not cur.ShowConsultRing
                    cur.SaveUser()

                    Apply()
                End If
            End Sub
        root.DropDownItems.Add(toggle)

        If _enabled AndAlso _tab Then
            Dim settingsItem = New ToolStripMenuItem("Ring settings on the Vault…")
            AddHandler settingsItem.Click,
                Sub()
                    Try
                        ' Opens the settings page with the shell's default handler. Any failure is
                        ' ignored.
                        Process.Start(New ProcessStartInfo(_base & "/clinical/prompts?tab=ring") With {
                                          .UseShellExecute = True})
                    Catch
                    End Try
                End Sub
            root.DropDownItems.Add(settingsItem)
        End If
    End Sub

    Private Sub OnGlobeChanged(sender As Object, e As EventArgs)
        ' Forces a repaint so the halo follows the form while it is visible at all.
        If _fade > 0 Then Render(True)
    End Sub

    ''' <summary>
    ''' The ring fades in only when enabled, on, with a visible consult and a form that is shown,
    ''' not minimized, not fully transparent and not on standby.
    ''' </summary>
    Private Function WantShown() As Boolean
        If Not _enabled OrElse Not _on Then Return False
        Dim c = _consult
        If c Is Nothing OrElse c.Hidden Then Return False
        If _globe.IsDisposed OrElse Not _globe.Visible OrElse _globe.Opacity <= 0 Then Return False
        If _globe.WindowState = FormWindowState.Minimized Then Return False
        If _standby() Then Return False
        Return True
    End Function

    Private Sub OnTick(sender As Object, e As EventArgs)
        Try
            Dim now = _frameClock.ElapsedMilliseconds
            ' Static, so it persists across ticks. It is set to the current time on the first
            ' call, making the first dt 0.
            Static tickPrev As Long = now
            ' dt is capped at 0.1 s, so a stalled timer cannot jump the fade. At 33 ms ticks the
            ' fade moves 0.033/0.5 = 0.066 per tick.
            Dim dt = Math.Max(0.0, Math.Min(0.1, (now - tickPrev) / 1000.0))
            tickPrev = now

            ' Lost contact: the consult is dropped after LOST_AFTER_S seconds without a successful
            ' poll.
            If _consult IsNot Nothing AndAlso _lastOk <> Date.MinValue AndAlso
               (Date.Now - _lastOk).TotalSeconds > LOST_AFTER_S Then
                Log("no answer from the Vault for " & LOST_AFTER_S & " s - ring down")
                SetAnswer(False, Nothing)
            End If

            Dim want = WantShown()
            Dim prevFade = _fade
            If want Then
                _fade = Math.Min(1.0, _fade + dt / FADE_S)
            Else
                _fade = Math.Max(0.0, _fade - dt / FADE_S)
            End If

            Dim c = _consult
            If c IsNot Nothing Then
                Dim nowE As Double = LocalE()
                ' A pulse fires only while shown and running. _lastE still advances while hidden,
                ' so a bound crossed then never fires later.
                If want AndAlso Not c.Paused Then
                    If RingMath.Crossed(RingMath.Bounds(c.Segs, c.BookedMin), _lastE, nowE) Then StartPulse()
                End If
                _lastE = nowE
            End If
            Dim pulseBusy = StepPulse()
            ' The fade counts as busy when it moved this tick or sits partway between 0 and 1.
            Dim fadeBusy = (_fade <> prevFade) OrElse (_fade > 0 AndAlso _fade < 1)

            If _fade <= 0.0 Then
                If _halo IsNot Nothing AndAlso _halo.Visible Then _halo.Hide()
                _snap = Nothing
                ' While enabled, the timer keeps ticking at 100 ms so a new consult is noticed. It
                ' stops only when disabled and fully faded, with no pulse left.
                If Not _enabled AndAlso Not pulseBusy Then _tick.Stop()
            Else
                Render(fadeBusy OrElse pulseBusy)
            End If
            ' Ticks every 33 ms while animating and every 100 ms otherwise.
            _tick.Interval = If(fadeBusy OrElse pulseBusy, 33, 100)
        Catch ex As Exception
            Log("draw failed: " & ex.GetBaseException().Message)
        End Try
    End Sub

    ''' <summary>
    ''' The local preference can only narrow the server's choice. Local "off" wins. Local "ring"
    ''' turns "screen" into "ring" but keeps a server "off". Any other local value defers to the
    ''' server.
    ''' </summary>
    Private Function PulseMode() As String
        Dim s = _settings()

        Dim masterPref = If(s Is Nothing, "", (s.RingPulse & "").Trim().ToLowerInvariant())
        If masterPref = "off" Then Return "off"
        If masterPref = "ring" Then Return If(_vaultPulse = "off", "off", "ring")
        Return _vaultPulse

    End Function

    Private Sub StartPulse()
        ' No pulse starts while the host is alerting.
        If _alerting() Then Exit Sub
        Dim mode = PulseMode()
        If mode = "off" Then Exit Sub
        Log("pulse (" & mode & ")")
        _pulseScreen = (mode = "screen")
        ' Restarting the clock cuts short any pulse already running. Screen mode also opens the
        ' wash overlay, creating it again if it was disposed.
        _pulseClock.Restart()
        If _pulseScreen Then

            If _wash Is Nothing OrElse _wash.IsDisposed Then _wash = New RingWash()
            _wash.Begin()
        End If
    End Sub

    ''' <summary>
    ''' Advances the running pulse and returns whether it is still animating. The pulse ends after
    ''' four steps, or at once when alerting starts.
    ''' </summary>
    Private Function StepPulse() As Boolean
        If Not _pulseClock.IsRunning Then Return False
        Dim t = _pulseClock.Elapsed.TotalSeconds

        Dim span As Double = 4 * If(_pulseScreen, SCREEN_PULSE_STEP, RING_PULSE_STEP)
        If _alerting() OrElse t >= span Then
            _pulseClock.Reset()
            _wash?.Finish()
            Return False
        End If
        If _pulseScreen AndAlso _wash IsNot Nothing Then
            _wash.Level(RingMath.Breath(t, SCREEN_PULSE_STEP, SCREEN_PULSE_PEAK))
        End If
        Return True
    End Function

    ''' <summary>
    ''' Ring-mode glow peaks at 0.9. Render reads it while the pulse clock runs, in both modes.
    ''' </summary>
    Private Function Glow() As Double
        If Not _pulseClock.IsRunning Then Return 0
        Return RingMath.Breath(_pulseClock.Elapsed.TotalSeconds, RING_PULSE_STEP, 0.9)
    End Function

    ''' <summary>
    ''' Paints the snapshot consult into the halo. Unless forced, it skips the paint when the look
    ''' key is unchanged and less than REDRAW_MS has passed.
    ''' </summary>
    Private Sub Render(force As Boolean)
        If _globe.IsDisposed OrElse Not _globe.IsHandleCreated Then Exit Sub

        ' A hidden consult is not snapshotted, so the last visible one is used while the ring
        ' fades out.
        If _consult IsNot Nothing AndAlso Not _consult.Hidden Then
            _snap = _consult
            _snapE = LocalE()
        End If
        Dim c = _snap
        If c Is Nothing Then Exit Sub

        Dim s = _settings()
        Dim white = (s Is Nothing OrElse Not s.LightGlobe)

        Dim bounds = _globe.Bounds
        Dim px = Math.Min(bounds.Width, bounds.Height)

        Dim globeX = bounds.Left + bounds.Width \ 2
        Dim globeY = bounds.Top + bounds.Height \ 2
        Dim work = Screen.FromRectangle(bounds).WorkingArea
        ' Tells the painter whether the ring's lower reach fits above the bottom of the working
        ' area.
        Dim fits = globeY + RingPainter.ReachBelow(px) <= work.Bottom
        ' Example: opacity 0.8 and fade 0.5 give 255 × 0.8 × 0.5 = 102.
        Dim alpha = CInt(255 * Math.Max(0.0, Math.Min(1.0, _globe.Opacity)) * _fade)

        Dim look = $"{globeX},{globeY},{px},{white},{fits},{alpha}"
        Dim now = _frameClock.ElapsedMilliseconds
        If Not (force OrElse look <> _lastLook OrElse now - _lastPaintMs >= REDRAW_MS) Then Exit Sub
        _lastLook = look
        _lastPaintMs = now

        Dim origin As Point
        ' The painter returns the bitmap point that must sit at the form's centre, and the halo is
        ' placed so the two line up.
        Using bmp = RingPainter.Paint(c, _snapE, px, white, Glow(), fits, origin)
            If _halo Is Nothing OrElse _halo.IsDisposed Then _halo = New RingHalo()
            _halo.Present(bmp, New Point(globeX - origin.X, globeY - origin.Y), CByte(alpha))
        End Using
        _halo.SitBelow(_globe)
    End Sub

    ''' <summary>
    ''' Returns Nothing for a non-object, a missing id, or booked minutes of 0 or less. Missing
    ''' fields default to 0, "" or False.
    ''' </summary>
    Private Shared Function ParseConsult(el As JsonElement) As RingConsult
        If el.ValueKind <> JsonValueKind.Object Then Return Nothing
        Dim c As New RingConsult With {
            .Id = JStr(el, "id"),
            .BookedMin = CInt(JNum(el, "booked")),
            .ElapsedS = JNum(el, "elapsed"),
            .Paused = JBool(el, "paused"),
            .TypeName = JStr(el, "type"),
            .Source = JStr(el, "src"),
            .Hidden = JBool(el, "hidden"),
            .Demo = JBool(el, "demo")
        }
        Dim segs As JsonElement
        If el.TryGetProperty("segs", segs) AndAlso segs.ValueKind = JsonValueKind.Array Then
            ' Segments carry start and end times in seconds. Raw entries below carry only a name
            ' and minutes.
            For Each sg In segs.EnumerateArray()
                c.Segs.Add(New RingSegment With {
                    .Name = JStr(sg, "n"), .Minutes = CInt(JNum(sg, "m")),
                    .StartS = JNum(sg, "a"), .EndS = JNum(sg, "b")})
            Next
        End If
        Dim raw As JsonElement
        If el.TryGetProperty("raw", raw) AndAlso raw.ValueKind = JsonValueKind.Array Then
            For Each rw In raw.EnumerateArray()
                c.Raw.Add(New RingSegment With {.Name = JStr(rw, "n"), .Minutes = CInt(JNum(rw, "m"))})
            Next
        End If
        If c.Id = "" OrElse c.BookedMin <= 0 Then Return Nothing
        Return c
    End Function

    Private Shared Function JBool(o As JsonElement, name As String) As Boolean
        Dim p As JsonElement
        ' Only a literal JSON true counts. The string "true" or a missing field gives False.
        Return o.ValueKind = JsonValueKind.Object AndAlso o.TryGetProperty(name, p) AndAlso
               p.ValueKind = JsonValueKind.True
    End Function

    Private Shared Function JNum(o As JsonElement, name As String, Optional fallback As Double = 0) As Double
        Dim p As JsonElement
        ' Only JSON numbers are read. A numeric string such as "5" falls back.
        If o.ValueKind = JsonValueKind.Object AndAlso o.TryGetProperty(name, p) AndAlso
           p.ValueKind = JsonValueKind.Number Then Return p.GetDouble()
        Return fallback
    End Function

    Private Shared Function JStr(o As JsonElement, name As String) As String
        Dim p As JsonElement
        If o.ValueKind = JsonValueKind.Object AndAlso o.TryGetProperty(name, p) AndAlso
           p.ValueKind = JsonValueKind.String Then Return p.GetString() & ""
        Return ""
    End Function

    ''' <summary>
    ''' Prefers the JSON "error" field. Otherwise it returns the trimmed body, cut to 120 characters
    ''' plus an ellipsis.
    ''' </summary>
    Private Shared Function ErrorText(body As String) As String
        Try
            Using doc = JsonDocument.Parse(body)
                Dim msg = JStr(doc.RootElement, "error")
                If msg <> "" Then Return msg
            End Using
        Catch
        End Try
        body = (body & "").Trim()
        Return If(body.Length > 120, body.Substring(0, 120) & "…", body)
    End Function

    ''' <summary>
    ''' Shared by all instances, so duplicate suppression spans every controller.
    ''' </summary>
    Private Shared _lastLogLine As String = ""
    Private Shared _lastLogAt As Date = Date.MinValue

    Friend Shared Sub Log(line As String)
        Try
            ' Skips a line identical to the previous one if that was written within 10 minutes.
            ' Only the immediately previous line is compared, so two alternating lines are both
            ' written each time.
            If line = _lastLogLine AndAlso (Date.Now - _lastLogAt).TotalMinutes < 10 Then Exit Sub
            _lastLogLine = line
            _lastLogAt = Date.Now
            If Not IO.Directory.Exists(AppSettings.UserFolder) Then IO.Directory.CreateDirectory(AppSettings.UserFolder)
            Dim path = IO.Path.Combine(AppSettings.UserFolder, "ring.log")
            ' Once the log passes 204,800 bytes it is deleted and restarted. Errors are swallowed
            ' so logging never breaks a caller.
            If IO.File.Exists(path) AndAlso New IO.FileInfo(path).Length > 204_800 Then
                IO.File.Delete(path)
            End If
            IO.File.AppendAllText(path,
                $"{Date.Now:yyyy-MM-dd HH:mm:ss}  {line}{Environment.NewLine}")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Calling it more than once does nothing. StopAll bumps the generation, so a poll still
    ''' awaiting will not restart its timer after disposal.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Exit Sub
        _disposed = True
        StopAll()
        Try
            RemoveHandler _globe.Move, AddressOf OnGlobeChanged
            RemoveHandler _globe.Resize, AddressOf OnGlobeChanged
            RemoveHandler _globe.VisibleChanged, AddressOf OnGlobeChanged
        Catch
        End Try
        _pollTimer?.Dispose()
        _tick?.Dispose()
        _halo?.Dispose()
        _wash?.Dispose()
        _http?.Dispose()
    End Sub

End Class
