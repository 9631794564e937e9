' The floating globe: the station's main window, started by Program behind the licence gate. It is
' round, borderless and always on top; a click raises this station's emergency and a second click
' cancels it, a drag moves it and saves the place. It joins the other parts: the network's events
' open FormAlert and FormAssist cards, the right-click menu holds the settings, assistance, globe
' colour, consult ring and exit, StationOwner suspends the network in a session that does not own
' the station, and USB button presses raise an alert under the button's own location name.
Imports System.Drawing.Drawing2D

Public Class FormGlobe
    Inherits Form

    Private Const HEARTBEAT_MS As Integer = 10000
    Private Const DRAG_PX As Integer = 4

    Private _settings As AppSettings
    Private ReadOnly _network As NetworkManager
    Private ReadOnly _usb As USBButtonManager
    Private ReadOnly _owner As New StationOwner()
    Private ReadOnly _ring As ConsultRingController
    Private ReadOnly _menu As New ContextMenuStrip()
    Private ReadOnly _tip As New ToolTip()
    Private ReadOnly _heartbeat As New Timer With {.Interval = HEARTBEAT_MS}
    Private ReadOnly _animate As New Timer With {.Interval = 50}
    Private _phase As Double = 0

    ''' <summary>Station id to location name, from the heartbeats heard; FormSettings lists them.</summary>
    Private ReadOnly _knownStations As New Dictionary(Of String, String)
    ''' <summary>Open alert cards by alert id, with the id of the station that raised each.</summary>
    Private ReadOnly _alerts As New Dictionary(Of String, (Card As FormAlert, SenderID As String))
    ''' <summary>Open assistance cards by request id.</summary>
    Private ReadOnly _assists As New Dictionary(Of String, FormAssist)
    ''' <summary>The id of this station's own emergency while it stands, else empty.</summary>
    Private _myAlertID As String = ""
    ''' <summary>The id of this station's own assistance request while it stands, else empty.</summary>
    Private _myAssistID As String = ""

    Private _pressAt As Point
    Private _dragging As Boolean = False

    ''' <summary>The network must already be made for settings.SenderID; usb is Nothing where the
    ''' USB button add-on is not licensed.</summary>
    Public Sub New(settings As AppSettings, network As NetworkManager, usb As USBButtonManager)
        _settings = settings
        _network = network
        _usb = usb
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        TopMost = True
        StartPosition = FormStartPosition.Manual
        Text = "ElveNix"
        DoubleBuffered = True
        ContextMenuStrip = _menu
        AddHandler _menu.Opening, Sub(s, e) FillMenu()

        AddHandler _network.EmergencyReceived, Sub(s, e) OnUi(Sub() OnEmergency(e))
        AddHandler _network.CancellationReceived, Sub(s, e) OnUi(Sub() OnCancellation(e))
        AddHandler _network.RespondingReceived, Sub(s, e) OnUi(Sub() OnResponding(e))
        AddHandler _network.RespondedReceived,
            Sub(s, e) OnUi(Sub() If _myAlertID <> "" Then ShowStatus($"{e.Location} has responded."))
        AddHandler _network.HeartbeatReceived, Sub(s, e) OnUi(Sub() _knownStations(e.SenderID) = e.Location)
        AddHandler _network.AssistRequestReceived, Sub(s, e) OnUi(Sub() OnAssistRequest(e))
        AddHandler _network.AssistAckReceived, Sub(s, e) OnUi(Sub() OnAssistAnswer(e, True))
        AddHandler _network.AssistDeclineReceived, Sub(s, e) OnUi(Sub() OnAssistAnswer(e, False))
        AddHandler _network.AssistCancelReceived,
            Sub(s, e) OnUi(Sub()
                               Dim card As FormAssist = Nothing
                               If _assists.TryGetValue(e.RequestID, card) Then card.Withdrawn()
                           End Sub)
        AddHandler _network.LicenceQueryReceived, Sub(s, e) OnUi(AddressOf OfferLicence)

        AddHandler _owner.OwnershipChanged, Sub(s, e) FollowOwnership()
        If _usb IsNot Nothing Then AddHandler _usb.ButtonPressed, Sub(s, path) OnButtonPressed(path)
        _ring = New ConsultRingController(Me, Function() _settings, Function() _myAlertID <> "" OrElse _alerts.Count > 0,
                                          Function() Not _owner.Owns)

        AddHandler _heartbeat.Tick, Sub(s, e) _network.SendHeartbeat(_settings.SenderID, _settings.LocationName)
        AddHandler _animate.Tick, AddressOf OnAnimate
        ApplySettings()
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        FollowOwnership()
        _network.SendHeartbeat(_settings.SenderID, _settings.LocationName)
        _heartbeat.Start()
        _animate.Start()
        If _settings.FirstRun Then OpenSettings()
    End Sub

    ''' <summary>Network events arrive on the listener thread; they are handled on the window's own.</summary>
    Private Sub OnUi(action As Action)
        If IsHandleCreated AndAlso Not IsDisposed Then BeginInvoke(action)
    End Sub

    Private Sub FollowOwnership()
        If _owner.Owns Then _network.Resume() Else _network.Suspend()
    End Sub

    ''' <summary>Places, sizes and colours the globe from the settings, and passes them on.</summary>
    Private Sub ApplySettings()
        Dim size = Math.Max(40, _settings.ButtonSize)
        Dim area = Screen.PrimaryScreen.WorkingArea
        Dim left = If(_settings.ButtonLeft < 0, area.Right - size - 20, _settings.ButtonLeft)
        Dim top = If(_settings.ButtonTop < 0, area.Bottom - size - 20, _settings.ButtonTop)
        Bounds = New Rectangle(left, top, size, size)
        Using path As New GraphicsPath()
            path.AddEllipse(0, 0, size, size)
            Region = New Region(path)
        End Using
        Opacity = Math.Max(10, Math.Min(100, _settings.TransparencyPercent)) / 100.0
        _network.SetPeers(_settings.PeerAddresses)
        _ring.Apply()
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        Dim r = ClientRectangle
        Dim inner As Color, outer As Color
        If _myAlertID <> "" Then
            inner = Color.FromArgb(255, 120, 110) : outer = Color.FromArgb(170, 0, 0)
        ElseIf _settings.LightGlobe Then
            inner = Color.White : outer = Color.FromArgb(43, 191, 212)
        Else
            inner = Color.FromArgb(43, 191, 212) : outer = Color.FromArgb(12, 40, 60)
        End If
        Using path As New GraphicsPath()
            path.AddEllipse(r)
            Using brush As New PathGradientBrush(path) With {
                .CenterColor = inner, .SurroundColors = {outer},
                .CenterPoint = New PointF(r.Width * 0.35F, r.Height * 0.35F)}
                g.FillEllipse(brush, r)
            End Using
        End Using
        If _settings.RipplesEnabled Then
            ' Two rings widen from the centre and fade as they reach the edge.
            For k = 0 To 1
                Dim f = (_phase + k * 0.5) Mod 1.0
                Dim d = CSng(r.Width * f)
                Using pen As New Pen(Color.FromArgb(CInt(160 * (1 - f)), Color.White), 2)
                    g.DrawEllipse(pen, (r.Width - d) / 2, (r.Height - d) / 2, d, d)
                End Using
            Next
        End If
    End Sub

    Private Sub OnAnimate(sender As Object, e As EventArgs)
        ' A hidden globe is wanted only while a USB button is there to raise the alert instead.
        Visible = Not (_settings.HideGlobe AndAlso _usb IsNot Nothing AndAlso _usb.ButtonCount > 0)
        If _settings.RipplesEnabled OrElse _myAlertID <> "" Then
            _phase = (_phase + If(_myAlertID <> "", 0.04, 0.01)) Mod 1.0
            Invalidate()
        End If
    End Sub

    ' ── Click, drag ──────────────────────────────────────────────────────────

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button = MouseButtons.Left Then _pressAt = e.Location : _dragging = False
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If e.Button <> MouseButtons.Left Then Return
        If Not _dragging AndAlso Math.Abs(e.X - _pressAt.X) + Math.Abs(e.Y - _pressAt.Y) < DRAG_PX Then Return
        _dragging = True
        Location = New Point(Left + e.X - _pressAt.X, Top + e.Y - _pressAt.Y)
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If e.Button <> MouseButtons.Left Then Return
        If _dragging Then
            _dragging = False
            _settings.ButtonLeft = Left
            _settings.ButtonTop = Top
            _settings.Save()
        Else
            ToggleEmergency()
        End If
    End Sub

    ''' <summary>Raises this station's emergency, or cancels the one it raised.</summary>
    Private Sub ToggleEmergency()
        If _myAlertID = "" Then
            RaiseEmergency(_settings.LocationName)
        Else
            _network.SendCancellation(_settings.SenderID, _settings.LocationName, _myAlertID)
            _myAlertID = ""
            _tip.Hide(Me)
            Invalidate()
        End If
    End Sub

    Private Sub RaiseEmergency(location As String)
        _myAlertID = Guid.NewGuid().ToString("N")
        _network.SendEmergency(_settings.SenderID, location, _settings.AlertMessage, _myAlertID)
        ShowStatus("Alert sent. Click the globe again to cancel it.")
        Invalidate()
    End Sub

    ''' <summary>A press raises the alert under the button's own location name, else the station's.</summary>
    Private Sub OnButtonPressed(devicePath As String)
        If _myAlertID <> "" Then Return
        Dim named = _settings.ButtonLocations.FirstOrDefault(
            Function(b) String.Equals(b.DevicePath, devicePath, StringComparison.OrdinalIgnoreCase) AndAlso
                        Not String.IsNullOrWhiteSpace(b.Name))
        RaiseEmergency(If(named IsNot Nothing, named.Name, _settings.LocationName))
    End Sub

    Private Sub ShowStatus(text As String)
        _tip.Show(text, Me, Width \ 2, Height, 8000)
    End Sub

    ' ── Alerts from other stations ──────────────────────────────────────────

    Private Sub OnEmergency(e As EmergencyEventArgs)
        If _alerts.ContainsKey(e.AlertID) Then Return
        Dim card As New FormAlert(e.Location, e.AlertMessage, _settings.AudioFilePath, _settings.AlertVolume,
                                  Sub() _network.SendResponding(_settings.SenderID, e.SenderID, _settings.LocationName),
                                  Nothing)
        _alerts(e.AlertID) = (card, e.SenderID)
        AddHandler card.FormClosed,
            Sub(s, ev)
                _alerts.Remove(e.AlertID)
                UpdateGate.Report(_alerts.Count > 0)
            End Sub
        UpdateGate.Report(True)
        card.Show()
    End Sub

    Private Sub OnCancellation(e As EmergencyEventArgs)
        Dim open As (Card As FormAlert, SenderID As String) = Nothing
        If _alerts.TryGetValue(e.AlertID, open) Then open.Card.TransitionToAllClear(e.Location)
    End Sub

    Private Sub OnResponding(e As RespondingEventArgs)
        If e.TargetSenderID = _settings.SenderID AndAlso _myAlertID <> "" Then
            ShowStatus($"{e.ResponderLocation} is responding.")
        End If
        For Each open In _alerts.Values
            If open.SenderID = e.TargetSenderID Then open.Card.TransitionToSomeoneResponding(e.ResponderLocation)
        Next
    End Sub

    ' ── Assistance ──────────────────────────────────────────────────────────

    Private Sub OnAssistRequest(e As AssistEventArgs)
        If Not e.Targets.Contains(_settings.SenderID) OrElse _assists.ContainsKey(e.RequestID) Then Return
        Dim card As New FormAssist(e.RequestID, e.Location, e.Message,
            Sub() _network.SendAssistAck(_settings.SenderID, e.RequestID, _settings.LocationName, e.SenderID),
            Sub() _network.SendAssistDecline(_settings.SenderID, e.RequestID, _settings.LocationName, e.SenderID))
        _assists(e.RequestID) = card
        AddHandler card.FormClosed, Sub(s, ev) _assists.Remove(e.RequestID)
        card.Show()
    End Sub

    ''' <summary>The requester hears each answer; another asked station's card says who took it.</summary>
    Private Sub OnAssistAnswer(e As AssistEventArgs, going As Boolean)
        If e.RequesterID = _settings.SenderID AndAlso e.RequestID = _myAssistID Then
            ShowStatus(If(going, $"{e.Location} is coming to help.", $"{e.Location} can't come just now."))
        End If
        Dim card As FormAssist = Nothing
        If going AndAlso _assists.TryGetValue(e.RequestID, card) Then card.TakenBy(e.Location)
    End Sub

    Private Sub ToggleAssist()
        If _myAssistID = "" Then
            _myAssistID = Guid.NewGuid().ToString("N")
            _network.SendAssistRequest(_settings.SenderID, _settings.LocationName, _myAssistID,
                                       _settings.AssistTargets.Select(Function(t) t.Id), _settings.AssistMessage)
            ShowStatus("Assistance requested.")
        Else
            _network.SendAssistCancel(_settings.SenderID, _myAssistID)
            _myAssistID = ""
            ShowStatus("Assistance request withdrawn.")
        End If
    End Sub

    ''' <summary>Answers a station looking for a licence, when this one holds a valid licence.</summary>
    Private Sub OfferLicence()
        Dim token = LicenceToken.Load()
        If token Is Nothing OrElse Not token.IsLocallyValid OrElse token.IsExpiredOrRevoked Then Return
        _network.SendLicenceOffer(_settings.SenderID, token.LicenceKey, token.SiteName, _settings.LocationName)
    End Sub

    ' ── Menu ────────────────────────────────────────────────────────────────

    Private Sub FillMenu()
        _menu.Items.Clear()
        _menu.Items.Add("Settings…", Nothing, Sub(s, e) OpenSettings())
        If _settings.AssistEnabled Then
            _menu.Items.Add(If(_myAssistID = "", "Request assistance", "Withdraw assistance request"),
                            Nothing, Sub(s, e) ToggleAssist())
        End If
        Dim light As New ToolStripMenuItem("Light globe") With {.Checked = _settings.LightGlobe}
        AddHandler light.Click, Sub(s, e)
                                    _settings.LightGlobe = Not _settings.LightGlobe
                                    _settings.Save()
                                    Invalidate()
                                End Sub
        _menu.Items.Add(light)
        Dim ring As New ToolStripMenuItem("Consult ring")
        _ring.FillMenu(ring)
        _menu.Items.Add(ring)
        _menu.Items.Add(New ToolStripSeparator())
        _menu.Items.Add("Exit", Nothing, Sub(s, e) Close())
    End Sub

    Private Sub OpenSettings()
        Using dlg As New FormSettings(_settings, New Dictionary(Of String, String)(_knownStations), _network, _usb)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            _settings = dlg.UpdatedSettings
        End Using
        _settings.FirstRun = False
        _settings.Save()
        _settings.SaveUser()
        ApplySettings()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        _heartbeat.Dispose()
        _animate.Dispose()
        _ring.Dispose()
        _usb?.Dispose()
        _owner.Dispose()
        _network.Dispose()
        MyBase.OnFormClosed(e)
    End Sub
End Class
