Partial Public Class FormSettings
    Inherits System.Windows.Forms.Form

    Private Const PAD As Integer = 20
    Private Const LBL_W As Integer = 148
    Private Const CTRL_W As Integer = 330
    Private Const TAB_W As Integer = 490
    Private Const TAB_H As Integer = 460

    Private ReadOnly _brandDark As System.Drawing.Color = System.Drawing.Color.FromArgb(23, 99, 122)
    Private ReadOnly _brandLight As System.Drawing.Color = System.Drawing.Color.FromArgb(43, 191, 212)

    Private Sub BuildControls()
        Me.Text = "ElveNix — Settings"
        Me.Size = New System.Drawing.Size(540, 580)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.BackColor = System.Drawing.Color.FromArgb(245, 245, 245)
        Me.Font = New System.Drawing.Font("Segoe UI", 10.0F)

        ' --- Tab control ---
        Dim tabs As New TabControl() With {
            .Location = New System.Drawing.Point(8, 8),
            .Size = New System.Drawing.Size(508, TAB_H),
            .Font = New System.Drawing.Font("Segoe UI", 10.0F)
        }
        Me.Controls.Add(tabs)
        _tabs = tabs

        tabs.TabPages.Add(BuildStationTab())
        tabs.TabPages.Add(BuildAssistTab())
        tabs.TabPages.Add(BuildAudioTab())
        tabs.TabPages.Add(BuildAppearanceTab())
        tabs.TabPages.Add(BuildButtonsTab())
        _tpLicence = BuildLicenceTab()
        tabs.TabPages.Add(_tpLicence)
        tabs.TabPages.Add(BuildAboutTab())

        ' --- Separator ---
        Dim sepY As Integer = TAB_H + 18
        Dim sep As New System.Windows.Forms.Label() With {
            .BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D,
            .Size = New System.Drawing.Size(514, 2),
            .Location = New System.Drawing.Point(8, sepY - 8)
        }
        Me.Controls.Add(sep)

        ' --- Buttons ---
        Dim btnSave As New System.Windows.Forms.Button() With {
            .Text = "Save Settings",
            .Size = New System.Drawing.Size(LBL_W, 42),
            .Location = New System.Drawing.Point(PAD, sepY),
            .Font = New System.Drawing.Font("Segoe UI", 10.0F, System.Drawing.FontStyle.Bold),
            .BackColor = _brandDark,
            .ForeColor = System.Drawing.Color.White,
            .FlatStyle = System.Windows.Forms.FlatStyle.Flat,
            .Cursor = System.Windows.Forms.Cursors.Hand
        }
        btnSave.FlatAppearance.BorderSize = 0
        AddHandler btnSave.Click, AddressOf OnSave
        Me.Controls.Add(btnSave)

        Dim btnCancel As New System.Windows.Forms.Button() With {
            .Text = "Cancel",
            .Size = New System.Drawing.Size(100, 42),
            .Location = New System.Drawing.Point(178, sepY),
            .Font = New System.Drawing.Font("Segoe UI", 10.0F),
            .FlatStyle = System.Windows.Forms.FlatStyle.System,
            .Cursor = System.Windows.Forms.Cursors.Hand,
            .DialogResult = System.Windows.Forms.DialogResult.Cancel
        }
        Me.Controls.Add(btnCancel)

        ' --- Version number (bottom right) ---
        Dim versionStr As String = "ElveNix"
        Try
            Dim v = My.Application.Info.Version
            versionStr = $"ElveNix v{v.Major}.{v.Minor}.{v.Build}.{v.Revision}"
        Catch
        End Try
        Dim lblVer As New System.Windows.Forms.Label() With {
            .Text = versionStr,
            .Font = New System.Drawing.Font("Segoe UI", 8.0F, System.Drawing.FontStyle.Italic),
            .ForeColor = System.Drawing.Color.Gray,
            .AutoSize = True,
            .Location = New System.Drawing.Point(340, sepY + 14)
        }
        Me.Controls.Add(lblVer)

        Me.AcceptButton = btnSave
        Me.CancelButton = btnCancel
    End Sub

    ' ---------------------------------------------------------------
    ' Tab builders
    ' ---------------------------------------------------------------
    Private Function BuildStationTab() As TabPage
        Dim tp As New TabPage("Station")
        Dim y As Integer = PAD

        TabLabel(tp, "This station's identity on the ElveNix network.", y, True) : y += 32

        ' Location name
        TabFieldLabel(tp, "Location name:", y)
        _txtLocation = New TextBox() With {.Location = New System.Drawing.Point(168, y - 2), .Size = New System.Drawing.Size(CTRL_W, 28), .Font = New System.Drawing.Font("Segoe UI", 10.0F)}
        tp.Controls.Add(_txtLocation) : _txtLocation.BringToFront()
        TabHint(tp, "Shown on other screens when this station triggers an alert (e.g. ""Reception"", ""Room 3"").", y + 28) : y += 72

        ' Alert message
        TabFieldLabel(tp, "Alert message:", y)
        _txtMessage = New TextBox() With {.Location = New System.Drawing.Point(168, y - 2), .Size = New System.Drawing.Size(CTRL_W, 28), .Font = New System.Drawing.Font("Segoe UI", 10.0F)}
        tp.Controls.Add(_txtMessage) : _txtMessage.BringToFront()
        TabHint(tp, "The message displayed on other screens during an emergency.", y + 28) : y += 72

        _txtPeers = New TextBox() With {.Location = New System.Drawing.Point(168, y - 2), .Size = New System.Drawing.Size(CTRL_W, 28), .Font = New System.Drawing.Font("Segoe UI", 10.0F)}

        ' VPN / peer addresses — a licensed add-on.
        If Not LicensedFeatures.Vpn Then Return tp

        ' VPN peer addresses — only for stations that can't hear each other's normal
        ' network broadcast (e.g. linked over a VPN). Most sites leave this blank.
        TabFieldLabel(tp, "VPN peers:", y)
        tp.Controls.Add(_txtPeers) : _txtPeers.BringToFront()
        tp.Controls.Add(New System.Windows.Forms.Label() With {
            .Text = "Only for stations that can't hear this one directly, e.g. over a VPN. " &
                    "Their IP addresses or PC names, separated by commas. Leave blank on an ordinary office network.",
            .Location = New System.Drawing.Point(168, y + 28),
            .Size = New System.Drawing.Size(CTRL_W, 48),
            .Font = New System.Drawing.Font("Segoe UI", 8.0F),
            .ForeColor = System.Drawing.Color.Gray})

        y += 88

        ' The licence server lists the stations at the other ends of the site links.
        ' Show them as information only - there is nothing for staff to type.
        Dim fromServer As String = If(LicenceToken.Load()?.Peers, "")
        Dim serverStations As Integer = fromServer.Split({","c}, StringSplitOptions.RemoveEmptyEntries).Length
        tp.Controls.Add(New System.Windows.Forms.Label() With {
            .Text = If(serverStations = 0,
                       "The licence server lists no stations at other sites yet.",
                       $"Also from the licence server: {serverStations} station address" &
                       $"{If(serverStations = 1, "", "es")} at other sites " &
                       $"({fromServer.Replace(",", ", ")}). Nothing to type for those."),
            .Location = New System.Drawing.Point(168, y - 10),
            .Size = New System.Drawing.Size(CTRL_W, 48),
            .Font = New System.Drawing.Font("Segoe UI", 8.0F),
            .ForeColor = System.Drawing.Color.Gray})
        y += 44

        Return tp
    End Function


    Private Function BuildAudioTab() As TabPage
        Dim tp As New TabPage("Audio")
        Dim y As Integer = PAD

        TabLabel(tp, "Alert sound and volume settings.", y, True) : y += 32

        ' --- Alert sound ---
        TabFieldLabel(tp, "Alert sound:", y)
        _cmbAudio = New ComboBox() With {
            .Location = New System.Drawing.Point(168, y - 2),
            .Size = New System.Drawing.Size(212, 28),
            .Font = New System.Drawing.Font("Segoe UI", 10.0F),
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        PopulateSoundDropdown()
        AddHandler _cmbAudio.SelectedIndexChanged, AddressOf OnSoundSelected
        tp.Controls.Add(_cmbAudio) : _cmbAudio.BringToFront()

        ' Preview and Stop as explicit rectangular buttons (reliable click handling)
        Dim pvTop As Integer = y - 2
        Dim pvW As Integer = 80, pvH As Integer = 28, stopW As Integer = 22
        Dim pvLeft As Integer = 384
        _btnPreview = New Button() With {
            .Text = "▶ Preview",
            .Location = New System.Drawing.Point(pvLeft, pvTop),
            .Size = New System.Drawing.Size(pvW, pvH),
            .Font = New System.Drawing.Font("Segoe UI", 9.0F),
            .FlatStyle = System.Windows.Forms.FlatStyle.System,
            .Cursor = System.Windows.Forms.Cursors.Hand
        }
        AddHandler _btnPreview.Click, AddressOf OnPreviewClicked
        tp.Controls.Add(_btnPreview) : _btnPreview.BringToFront()

        _btnStop = New Button() With {
            .Text = "■",
            .Location = New System.Drawing.Point(pvLeft + pvW + 4, pvTop),
            .Size = New System.Drawing.Size(stopW, pvH),
            .Font = New System.Drawing.Font("Segoe UI", 11.0F, System.Drawing.FontStyle.Bold),
            .FlatStyle = System.Windows.Forms.FlatStyle.Flat,
            .ForeColor = System.Drawing.Color.Black,
            .BackColor = System.Drawing.Color.WhiteSmoke,
            .Cursor = System.Windows.Forms.Cursors.Hand,
            .Enabled = False
        }
        _btnStop.FlatAppearance.BorderColor = System.Drawing.Color.Silver
        AddHandler _btnStop.Click, Sub(s, e) StopPreview()
        tp.Controls.Add(_btnStop) : _btnStop.BringToFront()

        ' Path label shown only for Browse-selected files (non-Sounds folder entries)
        _lblAudioPath = New Label() With {
            .Font = New System.Drawing.Font("Segoe UI", 8.0F, System.Drawing.FontStyle.Italic),
            .ForeColor = System.Drawing.Color.Gray,
            .Location = New System.Drawing.Point(168, y + 28),
            .Size = New System.Drawing.Size(CTRL_W, 18)
        }
        tp.Controls.Add(_lblAudioPath)
        TabHint(tp, "Sounds are loaded from the Sounds folder alongside the application.", y + 46)
        y += 88

        ' --- Alert volume ---
        TabFieldLabel(tp, "Alert volume:", y)
        _trkVolume = New TrackBar() With {
            .Location = New System.Drawing.Point(168, y - 8),
            .Size = New System.Drawing.Size(250, 45),
            .Minimum = 1, .Maximum = 100, .TickFrequency = 10, .LargeChange = 10, .SmallChange = 5
        }
        AddHandler _trkVolume.ValueChanged, Sub(s, e)
                                                _lblVolumeValue.Text = CStr(_trkVolume.Value) & "%"
                                                _previewAudio?.SetVolume(_trkVolume.Value)
                                            End Sub
        tp.Controls.Add(_trkVolume) : _trkVolume.BringToFront()
        _lblVolumeValue = New Label() With {
            .Location = New System.Drawing.Point(426, y + 2),
            .Size = New System.Drawing.Size(55, 24),
            .Font = New System.Drawing.Font("Segoe UI", 10.0F, System.Drawing.FontStyle.Bold)
        }
        tp.Controls.Add(_lblVolumeValue)
        TabHint(tp, "Volume when an alert fires. Your system volume is restored afterwards.", y + 38)

        Return tp
    End Function


    Private Function BuildAppearanceTab() As TabPage
        Dim tp As New TabPage("Appearance")
        Dim y As Integer = PAD

        TabLabel(tp, "Button appearance and animation settings.", y, True) : y += 32

        ' --- Transparency ---
        TabFieldLabel(tp, "Transparency:", y)
        _trkOpacity = New TrackBar() With {
            .Location = New System.Drawing.Point(168, y - 8),
            .Size = New System.Drawing.Size(250, 45),
            .Minimum = 20, .Maximum = 100, .TickFrequency = 10, .LargeChange = 10, .SmallChange = 5
        }
        AddHandler _trkOpacity.ValueChanged, Sub(s, e) _lblOpacityValue.Text = CStr(_trkOpacity.Value) & "%"
        tp.Controls.Add(_trkOpacity) : _trkOpacity.BringToFront()
        _lblOpacityValue = New Label() With {
            .Location = New System.Drawing.Point(426, y + 2),
            .Size = New System.Drawing.Size(55, 24),
            .Font = New System.Drawing.Font("Segoe UI", 10.0F, System.Drawing.FontStyle.Bold)
        }
        tp.Controls.Add(_lblOpacityValue)
        TabHint(tp, "How visible the button is when idle. 100% = fully solid.", y + 38) : y += 82

        ' --- Animation ---
        TabFieldLabel(tp, "Animation:", y)
        _chkRipples = New CheckBox() With {
            .Text = "Enable globe animation",
            .Location = New System.Drawing.Point(168, y),
            .Size = New System.Drawing.Size(CTRL_W, 24),
            .Font = New System.Drawing.Font("Segoe UI", 10.0F)
        }
        tp.Controls.Add(_chkRipples) : _chkRipples.BringToFront()
        TabHint(tp, "Uncheck to disable the animated globe. Recommended on older computers.", y + 26) : y += 64

        ' --- Colour ---
        TabFieldLabel(tp, "Colour:", y)
        _chkLightGlobe = New CheckBox() With {
            .Text = "Light globe (white disc)",
            .Location = New System.Drawing.Point(168, y),
            .Size = New System.Drawing.Size(CTRL_W, 24),
            .Font = New System.Drawing.Font("Segoe UI", 10.0F)
        }
        tp.Controls.Add(_chkLightGlobe) : _chkLightGlobe.BringToFront()
        TabHint(tp, "Unticked, the globe is dark grey. Also on the right-click menu.", y + 26) : y += 64

        ' --- Consult ring ---
        ' A licensed add-on; without it there are no ring controls.
        If Not LicensedFeatures.ConsultRing Then Return tp
        TabFieldLabel(tp, "Consult ring:", y)
        _chkRing = New CheckBox() With {
            .Text = "Show it round the globe",
            .Location = New System.Drawing.Point(168, y),
            .Size = New System.Drawing.Size(CTRL_W, 24),
            .Font = New System.Drawing.Font("Segoe UI", 10.0F)
        }
        tp.Controls.Add(_chkRing) : _chkRing.BringToFront()
        TabHint(tp, "Times the consult in front of you (your login only).", y + 26) : y += 56

        ' Pulse choice
        TabFieldLabel(tp, "Ring pulse:", y)
        _cmbRingPulse = New ComboBox() With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Location = New System.Drawing.Point(168, y), .Size = New System.Drawing.Size(CTRL_W, 26),
            .Font = New System.Drawing.Font("Segoe UI", 10.0F)
        }
        _cmbRingPulse.Items.AddRange(New Object() {"As set on the Vault", "Pulse the ring only", "No pulse"})
        tp.Controls.Add(_cmbRingPulse) : _cmbRingPulse.BringToFront()
        TabHint(tp, "At each segment's end and when the time is up.", y + 30)

        ' The pulse is meaningless when the times are not being shown.
        AddHandler _chkRing.CheckedChanged, Sub(s, e) _cmbRingPulse.Enabled = _chkRing.Checked

        Return tp
    End Function

    ''' <summary>The selected ring-pulse choice, by its stored name.</summary>
    Private Function RingPulseChoice() As String
        ' The box only exists for a licensed site; a site that cannot use the ring
        ' keeps whatever pulse it had.
        If _cmbRingPulse Is Nothing Then Return _original.RingPulse
        Select Case _cmbRingPulse.SelectedIndex
            Case 1 : Return "ring"
            Case 2 : Return "off"
            Case Else : Return ""                       ' as set on the Vault
        End Select
    End Function

    ''' <summary>Name each USB panic button's location. Also holds the Hide-globe setting.</summary>
    Private Function BuildButtonsTab() As TabPage
        Dim tp As New TabPage("USB Buttons") With {.AutoScroll = True}
        Dim y As Integer = PAD
        Dim count As Integer = If(_usb Is Nothing, 0, _usb.ButtonCount)

        If count = 0 Then
            TabLabel(tp, "No USB panic buttons are connected to this PC.", y, True) : y += 32
        Else
            TabLabel(tp, "Where each button is. An alert from a button goes out with its location.", y, True) : y += 32
            For i As Integer = 0 To count - 1
                Dim path As String = _usb.ButtonPaths(i)
                TabFieldLabel(tp, "Button " & (i + 1) & ":", y)
                Dim box As New TextBox() With {.Location = New System.Drawing.Point(168, y - 2), .Size = New System.Drawing.Size(234, 28),
                                               .Font = New System.Drawing.Font("Segoe UI", 10.0F), .Tag = path}
                ' Pre-fill the name this button already has.
                For Each loc As ButtonLocation In If(_original.ButtonLocations, New List(Of ButtonLocation)())
                    If loc IsNot Nothing AndAlso String.Equals(If(loc.DevicePath, ""), path, StringComparison.OrdinalIgnoreCase) Then _
                        box.Text = If(loc.Name, "")
                Next
                tp.Controls.Add(box) : box.BringToFront()
                _buttonBoxes.Add(box)

                ' Flash the matching button so the user can tell which is which.
                Dim idx As Integer = i
                Dim idBtn As New Button() With {.Text = "Identify", .Location = New System.Drawing.Point(410, y - 3), .Size = New System.Drawing.Size(88, 30),
                                                .Font = New System.Drawing.Font("Segoe UI", 9.0F), .FlatStyle = System.Windows.Forms.FlatStyle.System}
                AddHandler idBtn.Click, Sub(s, e) _usb.Identify(idx)
                tp.Controls.Add(idBtn) : idBtn.BringToFront()
                y += 40
            Next
            TabHint(tp, "Identify flashes that button blue. Blank = this station's location.", y - 8) : y += 30
        End If

        ' Globe
        TabFieldLabel(tp, "Globe:", y)
        _chkHideGlobe = New CheckBox() With {
            .Text = "No on-screen globe",
            .Location = New System.Drawing.Point(168, y),
            .Size = New System.Drawing.Size(CTRL_W, 24),
            .Font = New System.Drawing.Font("Segoe UI", 10.0F),
            .Enabled = (count > 0 OrElse _original.HideGlobe)
        }
        tp.Controls.Add(_chkHideGlobe) : _chkHideGlobe.BringToFront()
        tp.Controls.Add(New System.Windows.Forms.Label() With {
            .Text = "The USB buttons become this PC's only way to raise an alert; alerts from other " &
                    "stations still appear. Only while a button is connected - unplug them and the globe comes back. " &
                    "To reopen Settings, start ElveNix from the Start menu.",
            .Location = New System.Drawing.Point(168, y + 28),
            .Size = New System.Drawing.Size(CTRL_W, 80),
            .Font = New System.Drawing.Font("Segoe UI", 8.0F),
            .ForeColor = System.Drawing.Color.Gray})

        Return tp
    End Function

    ''' <summary>Non-urgent assistance requests: whether this station may send them, to whom, and with what message.</summary>
    Private Function BuildAssistTab() As TabPage
        Dim tp As New TabPage("Assistance")
        Dim y As Integer = PAD

        TabLabel(tp, "Non-urgent requests — e.g. the front desk asking the back office for a hand.", y, True) : y += 32

        ' --- Requests ---
        TabFieldLabel(tp, "Requests:", y)
        _chkAssist = New CheckBox() With {
            .Text = "This station can request assistance",
            .Location = New System.Drawing.Point(168, y),
            .Size = New System.Drawing.Size(CTRL_W, 24),
            .Font = New System.Drawing.Font("Segoe UI", 10.0F)
        }
        AddHandler _chkAssist.CheckedChanged, Sub(s, e) UpdateAssistEnabled()
        tp.Controls.Add(_chkAssist) : _chkAssist.BringToFront()
        TabHint(tp, "Adds ""Request assistance"" to this station's right-click menu.", y + 26) : y += 60

        ' --- Recipients ---
        TabFieldLabel(tp, "Send to:", y)
        _lstAssist = New CheckedListBox() With {
            .Location = New System.Drawing.Point(168, y),
            .Size = New System.Drawing.Size(CTRL_W, 160),
            .Font = New System.Drawing.Font("Segoe UI", 10.0F),
            .CheckOnClick = True,
            .IntegralHeight = False
        }
        tp.Controls.Add(_lstAssist) : _lstAssist.BringToFront()
        tp.Controls.Add(New System.Windows.Forms.Label() With {
            .Text = "Only ticked stations get this station's requests. A station is listed while ElveNix is running on it, " &
                    "so start ElveNix on the BOM's and 2IC's PCs first.",
            .Location = New System.Drawing.Point(168, y + 164),
            .Size = New System.Drawing.Size(CTRL_W, 48),
            .Font = New System.Drawing.Font("Segoe UI", 8.0F),
            .ForeColor = System.Drawing.Color.Gray})
        y += 222

        ' --- Message ---
        TabFieldLabel(tp, "Message:", y)
        _txtAssistMsg = New TextBox() With {
            .Location = New System.Drawing.Point(168, y - 2),
            .Size = New System.Drawing.Size(CTRL_W, 28),
            .Font = New System.Drawing.Font("Segoe UI", 10.0F),
            .MaxLength = 120
        }
        tp.Controls.Add(_txtAssistMsg) : _txtAssistMsg.BringToFront()
        TabHint(tp, "Shown under this station's name on the recipients' screens.", y + 28)

        Return tp
    End Function


End Class
