' Builds the Licence tab from the token that LicenceToken.Load returns and lets the user copy a
' licence from another station. With no token the tab shows only a notice and the import button.
' Otherwise LicenceRow lays out label-and-value pairs at the shared 20 and 168 columns, 36 pixels
' apart, followed by an optional server message, a subscription link and the import button. A
' successful import builds a new page and puts it in the old page's slot in _tabs, updating
' _tpLicence so that a later import finds it.
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class FormSettings
    Inherits System.Windows.Forms.Form

    Private Function BuildLicenceTab() As TabPage
        Dim tp As New TabPage("Licence") With {.AutoScroll = True}
        Dim y As Integer = PAD

        TabLabel(tp, "Your current ElveNix licence details.", y, True) : y += 36

        ' Read afresh on every build, so the rebuild after an import shows whatever
        ' LicenceToken.Load then returns.
        Dim token = LicenceToken.Load()
        If token Is Nothing Then
            ' No licence yet - offer to find one already active elsewhere.
            Dim lblNone As New System.Windows.Forms.Label() With {
                .Text = "No licence activated on this PC." & vbCrLf & vbCrLf &
                        "Copy one from another ElveNix PC on this network, or restart ElveNix to enter a key.",
                .Location = New System.Drawing.Point(PAD, y),
                .Size = New System.Drawing.Size(430, 60),
                .ForeColor = System.Drawing.Color.FromArgb(160, 0, 0),
                .Font = New System.Drawing.Font("Segoe UI", 10.0F)
            }
            tp.Controls.Add(lblNone)
            AddImportButton(tp, y + 76, False)
            Return tp
        End If

        ' Status colours
        Dim warnColor As System.Drawing.Color
        ' Status is compared in lower case. Any value other than ok, trial, warning or grace gets
        ' dark red and is shown as Expired. The colour is reused for the status row and the server
        ' message.
        Select Case token.Status.ToLower()
            Case "ok" : warnColor = System.Drawing.Color.FromArgb(20, 140, 60)
            Case "trial" : warnColor = System.Drawing.Color.FromArgb(30, 90, 200)
            Case "warning" : warnColor = System.Drawing.Color.FromArgb(160, 120, 0)
            Case "grace" : warnColor = System.Drawing.Color.FromArgb(180, 80, 0)
            Case Else : warnColor = System.Drawing.Color.FromArgb(160, 0, 0)
        End Select

        Dim statusDisplay As String
        Select Case token.Status.ToLower()
            Case "ok" : statusDisplay = "Active"
            Case "trial" : statusDisplay = "Trial"
            Case "warning" : statusDisplay = "Expiring soon"
            Case "grace" : statusDisplay = "Grace period"
            Case Else : statusDisplay = "Expired"
        End Select

        LicenceRow(tp, "Licence key:", token.LicenceKey, y, New System.Drawing.Font("Consolas", 10.0F, System.Drawing.FontStyle.Bold)) : y += 36
        LicenceRow(tp, "Site:", token.SiteName, y) : y += 36
        LicenceRow(tp, "Status:", statusDisplay, y, , warnColor, True) : y += 36
        LicenceRow(tp, "Activated:", token.IssuedAt.ToLocalTime().ToString("dd MMM yyyy"), y) : y += 36

        ' A ValidUntil more than five years ahead is shown as a dash; otherwise the date is
        ' followed by the day count. At 30 days or fewer the row turns orange-brown; for example,
        ' 12 days remaining shows the date and (12 days remaining) in that colour.
        Dim expiryDisplay = If(token.ValidUntil > DateTime.UtcNow.AddYears(5), "—",
            token.ValidUntil.ToLocalTime().ToString("dd MMM yyyy") & String.Format("  ({0} days remaining)", token.DaysRemaining))
        LicenceRow(tp, "Licence expiry:", expiryDisplay, y, , If(token.DaysRemaining <= 30, System.Drawing.Color.FromArgb(160, 80, 0), System.Drawing.Color.Black)) : y += 36

        ' Add-ons on this licence.
        Dim addOns As New List(Of String)
        If LicensedFeatures.Vpn Then addOns.Add("VPN / linked sites")
        If LicensedFeatures.UsbButton Then addOns.Add("USB panic button")
        ' In a single-line If, every statement after the colon belongs to Then, so y advances only
        ' when the Add-ons row is drawn.
        If addOns.Count > 0 Then LicenceRow(tp, "Add-ons:", String.Join(", ", addOns), y) : y += 36

        LicenceRow(tp, "Last check-in:", token.IssuedAt.ToLocalTime().ToString("dd MMM yyyy HH:mm"), y) : y += 48

        ' The server's message appears only when it has text, in the status colour, and pushes the
        ' link down 44 pixels.
        If Not String.IsNullOrWhiteSpace(token.Message) Then
            Dim msgLbl As New System.Windows.Forms.Label() With {.Text = token.Message, .Location = New System.Drawing.Point(PAD, y), .Size = New System.Drawing.Size(440, 40), .Font = New System.Drawing.Font("Segoe UI", 9.0F, System.Drawing.FontStyle.Italic), .ForeColor = warnColor}
            tp.Controls.Add(msgLbl) : y += 44
        End If

        Dim btnSub As New System.Windows.Forms.Label() With {.Text = "Manage your subscription at elvenix.example →", .Location = New System.Drawing.Point(PAD, y), .AutoSize = True, .Font = New System.Drawing.Font("Segoe UI", 9.0F, System.Drawing.FontStyle.Underline), .ForeColor = System.Drawing.Color.FromArgb(23, 99, 122), .Cursor = System.Windows.Forms.Cursors.Hand}
        ' UseShellExecute is needed because .NET does not use the shell by default, and without it
        ' Process.Start cannot open a web address in the default browser.
        AddHandler btnSub.Click, Sub(s, e) System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo("https://elvenix.example") With {.UseShellExecute = True})
        tp.Controls.Add(btnSub)

        ' Passing True switches the button to its Replace wording.
        AddImportButton(tp, y + 34, True)

        Return tp
    End Function

    ''' <summary>
    ''' Places the button at y and a one-line hint 40 pixels below it. Both branches of
    ''' BuildLicenceTab call it, so both lead to OnImportLicenceClicked.
    ''' </summary>
    Private Sub AddImportButton(tp As TabPage, y As Integer, hasLicence As Boolean)
        Dim btnImport As New Button() With {
            .Text = If(hasLicence, "🔍  Replace with a licence from another station…", "🔍  Import licence from another station…"),
            .Location = New System.Drawing.Point(PAD, y),
            .Size = New System.Drawing.Size(360, 36),
            .Font = New System.Drawing.Font("Segoe UI", 9.5F, System.Drawing.FontStyle.Bold),
            .BackColor = System.Drawing.Color.White,
            .ForeColor = _brandDark,
            .FlatStyle = System.Windows.Forms.FlatStyle.Flat,
            .Cursor = System.Windows.Forms.Cursors.Hand
        }
        btnImport.FlatAppearance.BorderColor = _brandDark
        AddHandler btnImport.Click, AddressOf OnImportLicenceClicked
        tp.Controls.Add(btnImport)
        ' Brief helper text beneath the button.
        tp.Controls.Add(New System.Windows.Forms.Label() With {
            .Text = "Scans this network for ElveNix PCs that are already activated.", .Location = New System.Drawing.Point(PAD, y + 40), .Size = New System.Drawing.Size(440, 18),
            .Font = New System.Drawing.Font("Segoe UI", 8.0F), .ForeColor = System.Drawing.Color.Gray})
    End Sub

    ''' <summary>
    ''' Look on the network for a station that is already licensed and copy its
    ''' licence here, then rebuild the Licence tab to show it.
    ''' </summary>
    Private Async Sub OnImportLicenceClicked(sender As Object, e As EventArgs)
        Dim btn As Button = DirectCast(sender, Button)
        Dim existing As LicenceToken = LicenceToken.Load()
        ' Replacing an existing licence needs a Yes, and No is the default button, so pressing
        ' Enter keeps the current one. An empty SiteName leaves the site out of the question.
        If existing IsNot Nothing Then
            If MessageBox.Show(Me, $"This PC is already licensed{If(existing.SiteName = "", "", " for " & existing.SiteName)}." &
                               vbCrLf & vbCrLf & "Look for a different licence on the network and use that instead?",
                               "Replace licence", MessageBoxButtons.YesNo, MessageBoxIcon.Question,
                               MessageBoxDefaultButton.Button2) <> System.Windows.Forms.DialogResult.Yes Then Return
        End If

        ' The button is disabled while the search runs so it cannot be started twice, and its text
        ' and the wait cursor show that work is in progress.
        Dim oldText As String = btn.Text
        btn.Enabled = False
        btn.Text = "Looking for ElveNix on this network…"
        UseWaitCursor = True
        Dim imported As LicenceToken = Nothing
        Try
            ' The Finally block restores the button and cursor even if ImportAsync throws.
            ' IsDisposed guards against the button having gone during the await, for example if
            ' the form was closed.
            imported = Await LicenceDiscovery.ImportAsync(_network, _original, Me, False)
        Finally
            UseWaitCursor = False
            If Not btn.IsDisposed Then
                btn.Enabled = True
                btn.Text = oldText
            End If
        End Try

        ' Nothing means no licence came back, and the tab is left as it was.
        If imported IsNot Nothing Then
            MessageBox.Show(Me, $"This PC is now licensed{If(imported.SiteName = "", "", " for " & imported.SiteName)}.",
                            "Licence imported", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' The Licence page is replaced, not edited: a new page is built, swapped in at the
            ' same index and selected, and _tpLicence is repointed so another import can find it.
            ' An index of -1 skips the rebuild.
            Dim idx As Integer = _tabs.TabPages.IndexOf(_tpLicence)
            If idx >= 0 Then
                Dim fresh As TabPage = BuildLicenceTab()
                _tabs.TabPages.RemoveAt(idx)
                _tabs.TabPages.Insert(idx, fresh)
                _tpLicence = fresh
                _tabs.SelectedIndex = idx
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws a grey caption 138 pixels wide at x 20 and a value 340 pixels wide at x 168.
    ''' </summary>
    Private Sub LicenceRow(tp As TabPage, label As String, value As String, y As Integer, Optional fnt As System.Drawing.Font = Nothing,
                           Optional color As System.Drawing.Color = Nothing, Optional bold As Boolean = False)
        ' Color is a structure, so Nothing here means its default value; an omitted colour
        ' therefore gives black.
        Dim clr As System.Drawing.Color = If(color = Nothing, System.Drawing.Color.Black, color)
        ' A font passed in takes precedence, and bold only affects the default font.
        Dim fn As System.Drawing.Font = If(fnt IsNot Nothing, fnt, New System.Drawing.Font("Segoe UI", 10.0F, If(bold, System.Drawing.FontStyle.Bold, System.Drawing.FontStyle.Regular)))
        tp.Controls.Add(New System.Windows.Forms.Label() With {.Text = label, .Location = New System.Drawing.Point(PAD, y), .Size = New System.Drawing.Size(138, 24), .Font = New System.Drawing.Font("Segoe UI", 10.0F), .ForeColor = System.Drawing.Color.Gray})
        tp.Controls.Add(New System.Windows.Forms.Label() With {.Text = value, .Location = New System.Drawing.Point(168, y), .Size = New System.Drawing.Size(340, 24), .Font = fn, .ForeColor = clr})
    End Sub
End Class
