' Builds a fixed-size licence dialog in code and offers several ways out of it: typing a key for
' server activation, importing a licence found on the local network, opening the pricing page, or
' cancelling after a confirmation prompt. The key box rewrites every edit into dash-separated
' groups of four, and the Activate button is enabled only when the text reaches the full 19
' characters. The Activate and Find handlers both use SetBusy to lock input while their await
' runs. On success they store the token in ActivatedToken and set DialogResult to OK before Close,
' which lets OnFormClosing skip its exit prompt. A caller shows the form and reads ActivatedToken
' once it returns OK.
Imports System.Text

Public Class FormLicence

    Private ReadOnly _network As NetworkManager
    ''' <summary>
    ''' Stays Nothing unless activation or network import succeeds; it is assigned before
    ''' DialogResult is set to OK, so a caller that sees OK can read it.
    ''' </summary>
    Public ActivatedToken As LicenceToken = Nothing

    ' Brand colours
    Private ReadOnly _brandDark  As Color = Color.FromArgb(23, 99, 122)
    Private ReadOnly _brandLight As Color = Color.FromArgb(43, 191, 212)

    ''' <summary>
    ''' The network manager may be Nothing; it is kept only to pass to LicenceDiscovery when the
    ''' Find button is clicked.
    ''' </summary>
    Public Sub New(Optional network As NetworkManager = Nothing)
        _network = network
        SetupForm()
        BuildControls()
    End Sub

    Private Sub SetupForm()
        Me.Text            = "ElveNix — Licence Activation"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox     = False
        Me.MinimizeBox     = False
        Me.StartPosition   = FormStartPosition.CenterScreen
        Me.Size            = New Size(520, 580)
        Me.BackColor       = Color.FromArgb(245, 247, 249)
        Me.Font            = New Font("Segoe UI", 10)
    End Sub

    Private Sub BuildControls()

        ' ── Header ────────────────────────────────────────────────────────
        Dim pnlHeader As New Panel()
        pnlHeader.Dock      = DockStyle.Top
        pnlHeader.Height    = 90
        pnlHeader.BackColor = Color.FromArgb(13, 21, 51)
        ' Nothing is placed inside the header; its background and logo or title are all drawn by
        ' OnHeaderPaint.
        AddHandler pnlHeader.Paint, AddressOf OnHeaderPaint
        Me.Controls.Add(pnlHeader)

        ' ── Main panel ────────────────────────────────────────────────────
        _pnlMain = New Panel()
        ' Placed by hand at y = 90 to sit under the 90-pixel header, so changing the header height
        ' means changing this offset too.
        _pnlMain.Location  = New Point(0, 90)
        _pnlMain.Size      = New Size(520, 490)
        _pnlMain.BackColor = Color.FromArgb(245, 247, 249)
        Me.Controls.Add(_pnlMain)

        ' Instruction label
        Dim lblInstruct As New Label()
        lblInstruct.Text     = "Enter your ElveNix licence key to activate this installation." & vbCrLf &
                                "Your key was emailed when you subscribed or started a trial."
        lblInstruct.Location = New Point(40, 30)
        lblInstruct.Size     = New Size(440, 50)
        lblInstruct.ForeColor = Color.FromArgb(80, 80, 80)
        lblInstruct.Font     = New Font("Segoe UI", 10)
        _pnlMain.Controls.Add(lblInstruct)

        ' Key label
        Dim lblKey As New Label()
        lblKey.Text      = "Licence Key"
        lblKey.Location  = New Point(40, 100)
        lblKey.AutoSize  = True
        lblKey.Font      = New Font("Segoe UI", 9, FontStyle.Bold)
        lblKey.ForeColor = Color.FromArgb(60, 60, 60)
        _pnlMain.Controls.Add(lblKey)

        ' Key input
        _txtKey           = New TextBox()
        _txtKey.Location  = New Point(40, 122)
        _txtKey.Size      = New Size(440, 36)
        _txtKey.Font      = New Font("Consolas", 14, FontStyle.Bold)
        _txtKey.CharacterCasing = CharacterCasing.Upper
        _txtKey.MaxLength = 19  ' 4+1+4+1+4+1+4
        Call New ToolTip().SetToolTip(_txtKey, "ELVENIX-XXXX-XXXX-XXXX")
        _txtKey.BackColor = Color.White
        _txtKey.ForeColor = _brandDark
        ' KeyPress filters characters before they land, and TextChanged then reformats whatever
        ' text got in.
        AddHandler _txtKey.KeyPress,       AddressOf OnKeyPress
        AddHandler _txtKey.TextChanged,    AddressOf OnKeyTextChanged
        _pnlMain.Controls.Add(_txtKey)

        ' Status label
        _lblStatus           = New Label()
        _lblStatus.Location  = New Point(40, 172)
        _lblStatus.Size      = New Size(440, 44)
        _lblStatus.Font      = New Font("Segoe UI", 9)
        _lblStatus.ForeColor = Color.FromArgb(160, 0, 0)
        _lblStatus.Visible   = False
        _pnlMain.Controls.Add(_lblStatus)

        ' Activate button
        _btnActivate                          = New Button()
        _btnActivate.Text                     = "Activate"
        _btnActivate.Location                 = New Point(40, 228)
        _btnActivate.Size                     = New Size(200, 48)
        _btnActivate.Font                     = New Font("Segoe UI", 11, FontStyle.Bold)
        _btnActivate.BackColor                = _brandDark
        _btnActivate.ForeColor                = Color.White
        _btnActivate.FlatStyle                = FlatStyle.Flat
        _btnActivate.FlatAppearance.BorderSize = 0
        _btnActivate.Cursor                   = Cursors.Hand
        ' Starts disabled; OnKeyTextChanged enables it once the formatted key is 19 characters
        ' long.
        _btnActivate.Enabled                  = False
        AddHandler _btnActivate.Click, AddressOf OnActivateClicked
        _pnlMain.Controls.Add(_btnActivate)

        ' Spinner label (hidden)
        _lblSpinner           = New Label()
        _lblSpinner.Text      = "Contacting licence server…"
        _lblSpinner.Location  = New Point(252, 240)
        _lblSpinner.AutoSize  = True
        _lblSpinner.Font      = New Font("Segoe UI", 9, FontStyle.Italic)
        _lblSpinner.ForeColor = Color.Gray
        _lblSpinner.Visible   = False
        _pnlMain.Controls.Add(_lblSpinner)

        ' Divider
        Dim lblOr       As New Label()
        lblOr.Text      = "─────────────  or  ─────────────"
        lblOr.Location  = New Point(40, 300)
        lblOr.AutoSize  = True
        lblOr.ForeColor = Color.Silver
        lblOr.Font      = New Font("Segoe UI", 9)
        _pnlMain.Controls.Add(lblOr)

        ' Find on network button
        _btnFind                                 = New Button()
        _btnFind.Text                            = "🔍  Find a licence on this network"
        _btnFind.Location                        = New Point(40, 330)
        _btnFind.Size                            = New Size(440, 40)
        _btnFind.Font                            = New Font("Segoe UI", 10, FontStyle.Bold)
        _btnFind.BackColor                       = Color.White
        _btnFind.ForeColor                       = _brandDark
        _btnFind.FlatStyle                       = FlatStyle.Flat
        _btnFind.FlatAppearance.BorderColor      = _brandDark
        _btnFind.FlatAppearance.BorderSize       = 1
        _btnFind.Cursor                          = Cursors.Hand
        AddHandler _btnFind.Click, AddressOf OnFindClicked
        _pnlMain.Controls.Add(_btnFind)

        Dim lblFindHint As New Label()
        lblFindHint.Text      = "Copies the licence from another ElveNix PC here that is already activated."
        lblFindHint.Location  = New Point(40, 374)
        lblFindHint.Size      = New Size(440, 20)
        lblFindHint.Font      = New Font("Segoe UI", 8.5F)
        lblFindHint.ForeColor = Color.Gray
        _pnlMain.Controls.Add(lblFindHint)

        ' Buy button
        _btnBuy                                    = New Button()
        _btnBuy.Text                               = "Buy ElveNix at shop.example →"
        _btnBuy.Location                           = New Point(40, 404)
        _btnBuy.Size                               = New Size(440, 36)
        _btnBuy.Font                               = New Font("Segoe UI", 10)
        _btnBuy.BackColor                          = Color.FromArgb(245, 247, 249)
        _btnBuy.ForeColor                          = _brandDark
        _btnBuy.FlatStyle                          = FlatStyle.Flat
        _btnBuy.FlatAppearance.BorderColor         = _brandLight
        _btnBuy.FlatAppearance.BorderSize          = 1
        _btnBuy.Cursor                             = Cursors.Hand
        ' UseShellExecute must be True on .NET for a URL to open in the default browser; otherwise
        ' Process.Start treats the URL as a file to execute.
        AddHandler _btnBuy.Click, Sub() Process.Start(New ProcessStartInfo("https://shop.example/pricing") With {.UseShellExecute = True})
        _pnlMain.Controls.Add(_btnBuy)

        ' Default button
        Me.AcceptButton = _btnActivate
    End Sub

    ''' <summary>
    ''' Cached logo and a flag, so the embedded resource is read at most once, on the first paint,
    ''' even when that load fails.
    ''' </summary>
    Private _headerLogo As Bitmap = Nothing
    Private _headerLogoTried As Boolean = False

    ''' <summary>
    ''' Repaints the whole header each time. On the first paint the logo is loaded from the embedded
    ''' resource. Any exception there is swallowed and the logo stays Nothing, so that paint and
    ''' every later one draw the product name as text instead.
    ''' </summary>
    Private Sub OnHeaderPaint(sender As Object, e As PaintEventArgs)
        Dim pnl = DirectCast(sender, Panel)
        Using br = New SolidBrush(Color.FromArgb(13, 21, 51))
            e.Graphics.FillRectangle(br, pnl.ClientRectangle)
        End Using
        If Not _headerLogoTried Then
            _headerLogoTried = True
            Try
                Dim asm = System.Reflection.Assembly.GetExecutingAssembly()
                Using s = asm.GetManifestResourceStream("ElveNix.about_logo.png")
                    If s IsNot Nothing Then
                        Using img = Image.FromStream(s)
                            ' Copies the image into a new Bitmap so it stays usable after the
                            ' stream and the source Image are disposed.
                            _headerLogo = New Bitmap(img)
                        End Using
                    End If
                End Using
            Catch
            End Try
            ' Registered only once, inside the first-paint branch, so the cached bitmap is
            ' disposed together with the header panel.
            AddHandler pnl.Disposed, Sub() If _headerLogo IsNot Nothing Then _headerLogo.Dispose()
        End If
        If _headerLogo IsNot Nothing Then
            ' The logo is drawn at half its pixel size and centred vertically: a 300×120 image
            ' becomes 150×60 at x = 22, y = (90 − 60) \ 2 = 15.
            Const displayScale = 2
            Dim w = _headerLogo.Width  \ displayScale
            Dim h = _headerLogo.Height \ displayScale
            e.Graphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            e.Graphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            e.Graphics.DrawImage(_headerLogo, New Rectangle(22, (pnl.Height - h) \ 2, w, h))
        Else
            Using f = New Font("Segoe UI", 26, FontStyle.Bold)
                e.Graphics.DrawString("ElveNix", f, Brushes.White, New PointF(30, 22))
            End Using
        End If
    End Sub

    ' Only allow alphanumeric — auto-insert dashes
    Private _isFormatting As Boolean = False

    ''' <summary>
    ''' Marks the key press handled, and so drops it, unless it is a control key (so Backspace still
    ''' works), a letter or digit, or a dash.
    ''' </summary>
    Private Sub OnKeyPress(sender As Object, e As KeyPressEventArgs)
        If Not Char.IsControl(e.KeyChar) AndAlso
           Not Char.IsLetterOrDigit(e.KeyChar) AndAlso
           e.KeyChar <> "-"c Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the text from scratch on every change. Dashes are stripped, then one is inserted
    ''' before the 5th, 9th and 13th character. Typing ABCDEFGHIJ gives ABCD-EFGH-IJ, and 16
    ''' characters give the full 19-character key. Anything past 19 is cut off, so a 17th character
    ''' is dropped.
    ''' </summary>
    Private Sub OnKeyTextChanged(sender As Object, e As EventArgs)
        ' Assigning _txtKey.Text below raises TextChanged again; the flag makes that nested call
        ' return at once instead of formatting recursively.
        If _isFormatting Then Return
        _isFormatting = True

        Dim raw = _txtKey.Text.Replace("-", "").ToUpper()
        Dim sb  = New StringBuilder()
        For i = 0 To raw.Length - 1
            If i = 4 OrElse i = 8 OrElse i = 12 Then
                If i < raw.Length Then sb.Append("-")
            End If
            sb.Append(raw(i))
        Next

        Dim formatted = sb.ToString()
        If formatted.Length > 19 Then formatted = formatted.Substring(0, 19)

        _txtKey.Text = formatted
        ' Replacing Text moves the caret, so it is put back at the end; after an edit in the
        ' middle of the key, the caret therefore jumps to the end.
        _txtKey.SelectionStart = formatted.Length
        _btnActivate.Enabled = (formatted.Length = 19)
        ' Any edit hides an earlier error message.
        _lblStatus.Visible   = False

        _isFormatting = False
    End Sub

    ''' <summary>
    ''' Locks the key box and shows the spinner text while busy. On release, the Activate button
    ''' comes back only if the key is still complete. DoEvents processes pending messages so these
    ''' changes and the wait cursor are painted before the caller starts awaiting.
    ''' </summary>
    Private Sub SetBusy(busy As Boolean, Optional what As String = "Contacting licence server…")
        _btnActivate.Enabled   = Not busy AndAlso _txtKey.Text.Length = 19
        _txtKey.Enabled        = Not busy
        _lblSpinner.Text       = what
        _lblSpinner.Visible    = busy
        Me.UseWaitCursor       = busy
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' The message stays visible until the next edit, or until the next activation or network
    ''' search hides it.
    ''' </summary>
    Private Sub ShowError(message As String)
        _lblStatus.Text      = "⚠  " & message
        _lblStatus.ForeColor = Color.FromArgb(160, 0, 0)
        _lblStatus.Visible   = True
    End Sub

    ' Show confirmation before closing without activation
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Both success paths set DialogResult to OK before closing, so only closes without a
        ' licence reach this prompt.
        If Me.DialogResult <> DialogResult.OK Then
            Dim result = MessageBox.Show(
                "ElveNix requires a valid licence key to run." & vbCrLf & vbCrLf &
                "Exit ElveNix?",
                "No Licence",
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Question)
            If result = DialogResult.No Then
                ' Answering No cancels the close and keeps the dialog open without calling the
                ' base handler.
                e.Cancel = True
                Return
            End If
        End If
        MyBase.OnFormClosing(e)
    End Sub

    ' ── Button click handlers ─────────────────────────────────────────────

    Private Async Sub OnActivateClicked(sender As Object, e As EventArgs)
        ' The length check keeps an incomplete key from ever being sent to the server.
        Dim key As String = _txtKey.Text.Trim()
        If key.Length <> 19 Then Return

        SetBusy(True, "Contacting licence server…")
        _lblStatus.Visible = False

        ' Missing settings are tolerated; the device id and location then fall back to empty
        ' strings.
        Dim settings = AppSettings.Load()
        Dim deviceId = If(settings IsNot Nothing, settings.DeviceId, "")
        Dim location = If(settings IsNot Nothing, settings.LocationName, "")

        ' The result is a pair: Item1 holds the token on success or Nothing, and Item2 holds the
        ' message shown on failure.
        Dim result = Await LicenceManager.ActivateAsync(key, deviceId, location, "")

        SetBusy(False, "Contacting licence server…")

        If result.Item1 IsNot Nothing Then
            ActivatedToken = result.Item1
            DialogResult   = DialogResult.OK
            Close()
        Else
            ShowError(result.Item2)
        End If
    End Sub

    ' Silent network discovery on startup. Returns True if a licence was
    ' found on the network and imported.
    Public Shared Async Function TryNetworkDiscoveryAsync(network As NetworkManager, settings As AppSettings) As Task(Of Boolean)
        ' Passes no owner form and True, where the Find button passes the dialog and False. Only
        ' success or failure comes back; the token itself is not returned to the caller.
        Dim token = Await LicenceDiscovery.ImportAsync(network, settings, Nothing, True)
        Return (token IsNot Nothing)
    End Function

    ''' <summary>
    ''' Loads settings fresh and lets LicenceDiscovery search with this dialog as owner. The Finally
    ''' restores the controls even if ImportAsync throws, and the exception still leaves this Async
    ''' Sub afterwards. When nothing is found, the dialog stays open and shows no message of its
    ''' own.
    ''' </summary>
    Private Async Sub OnFindClicked(sender As Object, e As EventArgs)
        SetBusy(True, "Looking for ElveNix on this network…")
        _btnFind.Enabled = False
        _lblStatus.Visible = False

        Dim token As LicenceToken = Nothing
        Try
            token = Await LicenceDiscovery.ImportAsync(_network, AppSettings.Load(), Me, False)
        Finally
            ' Restores the default spinner text; the label is hidden at the same time.
            SetBusy(False, "Contacting licence server…")
            _btnFind.Enabled = True
        End Try

        If token IsNot Nothing Then
            ActivatedToken = token
            DialogResult = DialogResult.OK
            Close()
        End If
    End Sub

End Class
