' Holds the dialog's state and behaviour. The constructor stores the current AppSettings, builds
' every tab, then copies those settings into the controls; OnSave reads the controls back into a
' fresh AppSettings, puts it in UpdatedSettings and closes with OK. Fields not edited here, such
' as SenderID, DeviceId and globe position, are carried over from the original object. Sound
' preview keeps its player, an MCI alias and an AudioManager in fields so that StopPreview can end
' whichever one is playing; choosing a sound, previewing, saving and closing all call it. The
' assistance list and the USB button names merge what is live now with what was saved, so absent
' stations and unplugged buttons keep their entries.
Imports System.Windows.Forms

Partial Public Class FormSettings
    Inherits System.Windows.Forms.Form

    ' =========================================================================
    '  Settings dialog. Tabbed layout, one screen per concern. The form exits
    '  with DialogResult.OK when saved; callers read UpdatedSettings.
    ' =========================================================================


    ''' <summary>
    ''' The settings as saved by the user.
    ''' </summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property UpdatedSettings As AppSettings

    ''' <summary>
    ''' Settings passed in, read by the tab builders and by PopulateValues, and the source of every
    ''' field the dialog does not edit. It must be set before BuildControls runs, because
    ''' BuildButtonsTab reads it to pre-fill names and to enable the Hide-globe box.
    ''' </summary>
    Private ReadOnly _original As AppSettings

    ' Controls on the Station and Audio tabs
    Private _txtLocation As System.Windows.Forms.TextBox
    Private _txtMessage As System.Windows.Forms.TextBox
    Private _cmbAudio As System.Windows.Forms.ComboBox
    Private _lblAudioPath As System.Windows.Forms.Label
    Private _btnPreview As System.Windows.Forms.Button
    Private _btnStop As System.Windows.Forms.Button
    Private _trkVolume As System.Windows.Forms.TrackBar
    Private _lblVolumeValue As System.Windows.Forms.Label

    ' Controls on the Appearance tab
    Private _trkOpacity As System.Windows.Forms.TrackBar
    Private _lblOpacityValue As System.Windows.Forms.Label
    Private _chkRipples As System.Windows.Forms.CheckBox
    Private _chkLightGlobe As System.Windows.Forms.CheckBox
    ' Consult-ring controls - nothing for a site without the add-on.
    Private _chkRing As System.Windows.Forms.CheckBox = Nothing
    ''' <summary>
    ''' Stays Nothing when the consult-ring add-on is unlicensed; PopulateValues, RingPulseChoice
    ''' and OnSave test the ring controls for Nothing and then keep the original values.
    ''' </summary>
    Private _cmbRingPulse As System.Windows.Forms.ComboBox = Nothing

    ' Assistance controls
    Private _chkAssist As System.Windows.Forms.CheckBox
    Private _lstAssist As System.Windows.Forms.CheckedListBox
    Private _txtAssistMsg As System.Windows.Forms.TextBox
    Private ReadOnly _network As NetworkManager
    Private _tabs As TabControl
    Private _tpLicence As TabPage
    ''' <summary>
    ''' Station id to display name, as seen on the network. It is never Nothing after construction,
    ''' because the constructor substitutes an empty dictionary.
    ''' </summary>
    Private ReadOnly _knownStations As Dictionary(Of String, String)
    ''' <summary>
    ''' Created by BuildStationTab even when the VPN add-on is unlicensed, though it is then not
    ''' placed on any tab. PopulateValues and OnSave can therefore use it without a check, and such
    ''' a site keeps its saved peer addresses, trimmed.
    ''' </summary>
    Private _txtPeers As System.Windows.Forms.TextBox
    ''' <summary>
    ''' May be Nothing; BuildButtonsTab then treats it as zero connected buttons.
    ''' </summary>
    Private ReadOnly _usb As USBButtonManager
    ' One location-name box per connected USB button, in device order.
    Private ReadOnly _buttonBoxes As New List(Of System.Windows.Forms.TextBox)

    ' Hide-globe checkbox on the USB Buttons tab
    Private _chkHideGlobe As System.Windows.Forms.CheckBox
    ' Persistent preview players so Stop actually works
    Private _previewPlayer As System.Media.SoundPlayer
    ''' <summary>
    ''' MCI alias for MP3 preview, unique to each dialog instance, so the stop and close commands
    ''' address only this dialog's playback.
    ''' </summary>
    Private _previewMci As String = "SM_PREV_" & System.Guid.NewGuid().ToString("N").Substring(0, 6)
    ''' <summary>
    ''' True only while the MCI alias is open, which tells StopPreview that it must send stop and
    ''' close.
    ''' </summary>
    Private _previewUsingMci As Boolean = False
    ' Preview plays at the volume chosen on the slider.
    Private _previewAudio As AudioManager

    ''' <summary>
    ''' First dropdown entry. It stands for an empty AudioFilePath, and GetSelectedAudioPath maps it
    ''' back to an empty string.
    ''' </summary>
    Const SYSTEM_BEEP As String = "(System beep)"
    Private Shared ReadOnly SoundsFolder As String =
        System.IO.Path.Combine(Application.StartupPath, "Sounds")

    ''' <summary>
    ''' Order matters here: the fields the builders read are set first, BuildControls then creates
    ''' every control field, and only after that can PopulateValues fill them.
    ''' </summary>
    Public Sub New(current As AppSettings, Optional knownStations As Dictionary(Of String, String) = Nothing,
                   Optional network As NetworkManager = Nothing, Optional usb As USBButtonManager = Nothing)
        MyBase.New()
        _original = current
        _network = network
        _usb = usb
        _knownStations = If(knownStations, New Dictionary(Of String, String)())
        BuildControls()
        PopulateValues()
    End Sub


    ''' <summary>
    ''' Copies _original into the controls. Setting the dropdown selection raises OnSoundSelected,
    ''' which here only clears the path label and stops a preview that is not running.
    ''' </summary>
    Private Sub PopulateValues()
        _chkHideGlobe.Checked = _original.HideGlobe
        _txtLocation.Text = _original.LocationName
        _txtMessage.Text = _original.AlertMessage

        Dim found As Boolean = False
        For Each item As Object In _cmbAudio.Items
            Dim s = item.ToString()
            ' Entries are matched on file name only, so a saved path counts as found whenever a
            ' file of the same name is listed from the Sounds folder.
            If s = SYSTEM_BEEP AndAlso String.IsNullOrWhiteSpace(_original.AudioFilePath) Then
                _cmbAudio.SelectedItem = item : found = True : Exit For
            ElseIf System.IO.Path.GetFileName(_original.AudioFilePath) = System.IO.Path.GetFileName(s) Then
                _cmbAudio.SelectedItem = item : found = True : Exit For
            End If
        Next
        ' A saved file from another folder, picked through Browse, goes back into the path label,
        ' with no entry chosen. Otherwise, if nothing matched, the first entry, the system beep, is chosen.
        If Not found AndAlso Not String.IsNullOrWhiteSpace(_original.AudioFilePath) Then
            _lblAudioPath.Text = _original.AudioFilePath
        ElseIf Not found AndAlso _cmbAudio.Items.Count > 0 Then
            _cmbAudio.SelectedIndex = 0
        End If

        ' TrackBar.Value throws outside Minimum..Maximum, so the stored volume is clamped to
        ' 1..100 first; for example, 0 becomes 1 and 150 becomes 100.
        _trkVolume.Value = Math.Max(1, Math.Min(100, _original.AlertVolume))
        _lblVolumeValue.Text = CStr(_trkVolume.Value) & "%"

        ' Same clamp against the Transparency slider, whose minimum is 20, so a stored 5
        ' shows as 20.
        _trkOpacity.Value = Math.Max(20, Math.Min(100, _original.TransparencyPercent))
        _lblOpacityValue.Text = CStr(_trkOpacity.Value) & "%"
        _chkRipples.Checked = _original.RipplesEnabled
        _chkLightGlobe.Checked = _original.LightGlobe
        ' The ring controls exist only on a licensed site. RingPulse is trimmed and lowered, so "
        ' Ring " selects index 1; blank or unknown text selects index 0, which RingPulseChoice
        ' saves back as an empty string.
        If _chkRing IsNot Nothing Then
            _chkRing.Checked = _original.ShowConsultRing
            Select Case (If(_original.RingPulse, "")).Trim().ToLowerInvariant()
                Case "ring" : _cmbRingPulse.SelectedIndex = 1
                Case "off" : _cmbRingPulse.SelectedIndex = 2
                Case Else : _cmbRingPulse.SelectedIndex = 0   ' the default
            End Select
            ' Set directly, because CheckedChanged fires only on a change, and leaving a new box
            ' unchecked raises nothing.
            _cmbRingPulse.Enabled = _chkRing.Checked
        End If

        _chkAssist.Checked = _original.AssistEnabled
        _txtAssistMsg.Text = If(_original.AssistMessage, "")
        PopulateAssistList()
        ' Called directly for the same reason: the check box's handler does not fire if
        ' AssistEnabled leaves it unchecked.
        UpdateAssistEnabled()
        _txtPeers.Text = If(_original.PeerAddresses, "")
    End Sub

    ''' <summary>
    ''' Rebuilds the list as the system beep, then every .mp3 or .wav file in the Sounds folder
    ''' (extension compared in lower case), then the Browse entry last. A missing folder leaves only
    ''' the two fixed entries.
    ''' </summary>
    Private Sub PopulateSoundDropdown()
        _cmbAudio.Items.Clear()
        _cmbAudio.Items.Add(SYSTEM_BEEP)
        If System.IO.Directory.Exists(SoundsFolder) Then
            For Each f In System.IO.Directory.GetFiles(SoundsFolder, "*.*").
                            Where(Function(x) {".mp3", ".wav"}.Contains(
                                  System.IO.Path.GetExtension(x).ToLower()))
                _cmbAudio.Items.Add(System.IO.Path.GetFileName(f))
            Next
        End If
        _cmbAudio.Items.Add("Browse for file…")
    End Sub

    ''' <summary>
    ''' A file picked through Browse has its full path stored in _lblAudioPath, which
    ''' GetSelectedAudioPath prefers over the dropdown text. Cancelling sets index 0, which raises
    ''' this handler again through the other branch and clears the label.
    ''' </summary>
    Private Sub OnSoundSelected(sender As Object, e As EventArgs)
        If _cmbAudio.SelectedItem?.ToString() = "Browse for file…" Then
            Using ofd As New System.Windows.Forms.OpenFileDialog()
                ofd.Filter = "Audio files (*.mp3;*.wav)|*.mp3;*.wav"
                ofd.Title = "Select alert sound"
                If ofd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    _lblAudioPath.Text = ofd.FileName
                Else
                    _cmbAudio.SelectedIndex = 0
                End If
            End Using
        Else
            _lblAudioPath.Text = ""
        End If
        StopPreview()
    End Sub

    Private Sub OnPreviewClicked(sender As Object, e As EventArgs)
        ' Always stop first so rapid clicks don't pile up competing playbacks.
        StopPreview()

        Dim path = GetSelectedAudioPath()
        ' Made with the slider's value and kept in a field, so that the slider's ValueChanged
        ' handler can adjust a preview that is playing; StopPreview disposes it.
        _previewAudio = New AudioManager(_trkVolume.Value)

        ' An empty path means the system beep. It plays at once, the AudioManager is dropped, and
        ' Stop stays disabled from the StopPreview call above.
        If String.IsNullOrEmpty(path) Then
            System.Media.SystemSounds.Beep.Play()
            _previewAudio?.Dispose() : _previewAudio = Nothing
            Return
        End If

        ' WAV files go to SoundPlayer and anything else goes to MCI; _previewUsingMci records
        ' which one StopPreview must end.
        If System.IO.Path.GetExtension(path).ToLower() = ".wav" Then
            ' SoundPlayer is the most reliable WAV preview path.
            _previewPlayer = New System.Media.SoundPlayer(path)
            _previewPlayer.Play()
            _previewUsingMci = False
        Else
            ' MP3 - use MCI with a unique alias so Stop works deterministically.
            NativeMethods.mciSendString($"open ""{path}"" type mpegvideo alias {_previewMci}", Nothing, 0, IntPtr.Zero)
            NativeMethods.mciSendString($"play {_previewMci}", Nothing, 0, IntPtr.Zero)
            _previewUsingMci = True
        End If
        If _btnStop IsNot Nothing Then _btnStop.Enabled = True
    End Sub

    ''' <summary>
    ''' Safe to call when nothing is playing: the SoundPlayer call is skipped if none was made, and
    ''' MCI commands are sent only while the alias is open.
    ''' </summary>
    Private Sub StopPreview()
        _previewPlayer?.Stop()
        If _previewUsingMci Then
            NativeMethods.mciSendString($"stop {_previewMci}", Nothing, 0, IntPtr.Zero)
            NativeMethods.mciSendString($"close {_previewMci}", Nothing, 0, IntPtr.Zero)
            _previewUsingMci = False
        End If
        _previewAudio?.Dispose() : _previewAudio = Nothing
        If _btnStop IsNot Nothing Then _btnStop.Enabled = False
    End Sub

    ''' <summary>
    ''' Returns the path to save or play. That is the browsed path if the label holds one, otherwise
    ''' the chosen file joined to SoundsFolder, otherwise an empty string for the beep, the Browse
    ''' entry or no selection. For example, choosing chime.wav yields the startup folder's
    ''' Sounds\chime.wav.
    ''' </summary>
    Private Function GetSelectedAudioPath() As String
        ' Browse-selected path takes priority (shown in the label below dropdown)
        If Not String.IsNullOrWhiteSpace(_lblAudioPath.Text) Then Return _lblAudioPath.Text
        Dim sel = _cmbAudio.SelectedItem?.ToString()
        If String.IsNullOrWhiteSpace(sel) OrElse sel = SYSTEM_BEEP OrElse sel = "Browse for file…" Then Return ""
        Return System.IO.Path.Combine(SoundsFolder, sel)
    End Function

    ''' <summary>
    ''' Validation comes before anything is built. A blank location name, or assistance enabled with
    ''' no ticked recipient, shows a warning and leaves the dialog open with UpdatedSettings
    ''' unchanged.
    ''' </summary>
    Private Sub OnSave(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(_txtLocation.Text) Then
            MessageBox.Show("Please enter a location name.", "Required", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Read before StopPreview, which does not touch the label or the selection.
        Dim audioPath = GetSelectedAudioPath()
        StopPreview()

        Dim targets As New List(Of StationRef)
        For Each it As StationItem In _lstAssist.CheckedItems
            targets.Add(New StationRef() With {.Id = it.Id, .Name = it.Name})
        Next
        If _chkAssist.Checked AndAlso targets.Count = 0 Then
            MessageBox.Show("Tick at least one station to send assistance requests to, or untick " &
                            """This station can request assistance"".", "Assistance",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' A new object is built instead of editing _original, so Cancel leaves the caller's
        ' settings as they were. Blank alert and assistance messages fall back to defaults, the
        ' latter taken from a newly constructed AppSettings. Identity, first-run state and globe
        ' size and position come unchanged from _original.
        UpdatedSettings = New AppSettings() With {
            .LocationName = _txtLocation.Text.Trim(),
            .AlertMessage = If(String.IsNullOrWhiteSpace(_txtMessage.Text),
                                       "MEDICAL EMERGENCY — Please respond immediately",
                                       _txtMessage.Text.Trim()),
            .AudioFilePath = audioPath,
            .TransparencyPercent = _trkOpacity.Value,
            .AlertVolume = _trkVolume.Value,
            .RipplesEnabled = _chkRipples.Checked,
            .LightGlobe = _chkLightGlobe.Checked,
            .ShowConsultRing = If(_chkRing Is Nothing, _original.ShowConsultRing, _chkRing.Checked),
            .RingPulse = RingPulseChoice(),
            .AssistEnabled = _chkAssist.Checked,
            .AssistTargets = targets,
            .AssistMessage = If(String.IsNullOrWhiteSpace(_txtAssistMsg.Text),
                                            New AppSettings().AssistMessage, _txtAssistMsg.Text.Trim()),
            .PeerAddresses = _txtPeers.Text.Trim(),
            .ButtonLocations = CollectButtonLocations(),
            .HideGlobe = _chkHideGlobe.Checked,
            .SenderID = _original.SenderID,
            .DeviceId = _original.DeviceId,
            .FirstRun = _original.FirstRun,
            .ButtonSize = _original.ButtonSize, .ButtonLeft = _original.ButtonLeft, .ButtonTop = _original.ButtonTop
        }

        ' Setting DialogResult before Close hands OK to the caller; the Cancel button returns its
        ' own result and leaves UpdatedSettings unset.
        DialogResult = System.Windows.Forms.DialogResult.OK
        Close()
    End Sub

    ''' <summary>The names entered against each connected USB button.</summary>
    Private Function CollectButtonLocations() As List(Of ButtonLocation)
        ' Device paths compare case-insensitively, as in BuildButtonsTab's pre-fill. For example,
        ' with Front saved for P1 and Rear for P2, only P1 connected and its box now blank, Rear
        ' is kept for P2 and P1 gets no entry.
        Dim result As New List(Of ButtonLocation)
        Dim connectedPaths As New HashSet(Of String)(System.StringComparer.OrdinalIgnoreCase)
        Dim box As System.Windows.Forms.TextBox
        For Each box In _buttonBoxes
            connectedPaths.Add(CStr(box.Tag))
        Next
        ' Keep names for buttons that are not plugged in at the moment, so that
        ' unplugging one during a reconfiguration does not wipe its name.
        Dim loc As ButtonLocation
        For Each loc In If(_original.ButtonLocations, New List(Of ButtonLocation)())
            ' Null entries are skipped, and a null DevicePath counts as an empty path.
            If loc IsNot Nothing AndAlso Not connectedPaths.Contains(If(loc.DevicePath, "")) Then result.Add(loc)
        Next
        ' A blank box takes the location name back.
        For Each box In _buttonBoxes
            If box.Text.Trim() <> "" Then
                result.Add(New ButtonLocation() With {.DevicePath = CStr(box.Tag), .Name = box.Text.Trim()})
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Stops a playing preview however the dialog closes, including the title-bar close and Cancel.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As System.Windows.Forms.FormClosingEventArgs)
        StopPreview()
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' Recipients and message can be edited only while requests are enabled, but OnSave stores
    ''' their contents either way.
    ''' </summary>
    Private Sub UpdateAssistEnabled()
        _lstAssist.Enabled = _chkAssist.Checked
        _txtAssistMsg.Enabled = _chkAssist.Checked
    End Sub

    ' One entry in the recipient list - carries the id we store, shows the name.
    Private Class StationItem
        ''' <summary>
        ''' Id is what OnSave stores in AssistTargets.
        ''' </summary>
        Public Id As String
        Public Name As String
        Public Online As Boolean

        ''' <summary>
        ''' The CheckedListBox shows this text, so stations not currently seen carry a visible
        ''' suffix.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return If(Online, Name, Name & "   (not seen now)")
        End Function
    End Class

    ''' <summary>
    ''' Fill the recipient list from the stations this PC has seen on the
    ''' network since it started. Stations already chosen and not currently
    ''' visible are kept, so a quiet station is not lost from the selection.
    ''' </summary>
    Private Sub PopulateAssistList()
        ' Online stations come first, sorted by name ignoring case, and are ticked when their id
        ' is among the saved targets; the station's own SenderID is skipped. Saved targets that
        ' are not online are then appended, ticked and marked. For example, with A named Back
        ' office known, own id B, and saved targets A and C, the list is Back office (ticked),
        ' then C's saved name with the suffix.
        _lstAssist.Items.Clear()
        Dim chosen As List(Of StationRef) = If(_original.AssistTargets, New List(Of StationRef)())
        Dim chosenIds As New HashSet(Of String)(chosen.Select(Function(t) t.Id))
        Dim added As New HashSet(Of String)()

        For Each kv In _knownStations.OrderBy(Function(k) k.Value, System.StringComparer.OrdinalIgnoreCase)
            If kv.Key = _original.SenderID Then Continue For   ' not ourselves
            added.Add(kv.Key)
            _lstAssist.Items.Add(New StationItem() With {.Id = kv.Key, .Name = kv.Value, .Online = True},
                                 chosenIds.Contains(kv.Key))
        Next

        ' Tick-listed stations that are not online right now.
        For Each t In chosen
            ' Blank ids are dropped, and the added set stops a target that is already listed, or
            ' saved twice, from appearing again.
            If String.IsNullOrWhiteSpace(t.Id) OrElse added.Contains(t.Id) Then Continue For
            added.Add(t.Id)
            _lstAssist.Items.Add(New StationItem() With {.Id = t.Id,
                                                         .Name = If(String.IsNullOrWhiteSpace(t.Name), "(unnamed station)", t.Name),
                                                         .Online = False}, True)
        Next
    End Sub


End Class
