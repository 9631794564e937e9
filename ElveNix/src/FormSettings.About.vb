Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class FormSettings
    Inherits System.Windows.Forms.Form

    ' ---------------------------------------------------------------
    '  About tab - company info and links
    ' ---------------------------------------------------------------
    Private Function BuildAboutTab() As TabPage
        Dim tp As New TabPage("About")
        ' The bitmap is captured by the Paint handler below, and the header panel's Disposed
        ' handler disposes it.
        Dim aboutLogo As System.Drawing.Bitmap = LoadAboutLogo()
        ' Dark navy header band with logo
        Dim headerBand As New System.Windows.Forms.Panel()
        headerBand.Location = New System.Drawing.Point(0, 0) : headerBand.Size = New System.Drawing.Size(TAB_W, 100)
        headerBand.BackColor = System.Drawing.Color.FromArgb(13, 21, 51)
        AddHandler headerBand.Paint, Sub(s, e)
                                         If aboutLogo IsNot Nothing Then
                                             ' The logo is drawn at half its pixel size, at x 12
                                             ' and vertically centred in the 100-pixel band. For
                                             ' example, a 400 by 160 logo is drawn at 200 by 80
                                             ' with its top at (100 - 80) \ 2 = 10.
                                             Dim w As Integer = aboutLogo.Width \ 2, h As Integer = aboutLogo.Height \ 2
                                             e.Graphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
                                             e.Graphics.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality
                                             e.Graphics.DrawImage(aboutLogo, New System.Drawing.Rectangle(12, (headerBand.Height - h) \ 2, w, h))
                                         Else
                                             ' With no logo, the product name and tagline are
                                             ' painted as text at fixed offsets, with each font and brush
                                             ' disposed after the paint.
                                             Using f As New System.Drawing.Font("Segoe UI", 22.0F, System.Drawing.FontStyle.Bold)
                                                 e.Graphics.DrawString("ElveNix", f, System.Drawing.Brushes.White, New System.Drawing.PointF(PAD, 16.0F))
                                             End Using
                                             Using f2 As New System.Drawing.Font("Segoe UI", 11.0F), b As New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(124, 156, 240))
                                                 e.Graphics.DrawString("When in need, elvenix", f2, b, New System.Drawing.PointF(22.0F, 62.0F))
                                             End Using
                                         End If
                                     End Sub
        ' Frees the logo together with the panel, because no other reference to it is kept.
        AddHandler headerBand.Disposed, Sub(s, e) aboutLogo?.Dispose()
        tp.Controls.Add(headerBand)

        ' Version below header
        Dim y As Integer = 100 + 16
        ' Stays empty if the assembly version cannot be read, so the label then shows nothing.
        Dim ver As String = ""
        Try
            Dim v = My.Application.Info.Version
            ver = $"Version {v.Major}.{v.Minor}.{v.Build}.{v.Revision}"
        Catch
        End Try
        tp.Controls.Add(New System.Windows.Forms.Label() With {.Text = ver, .Location = New System.Drawing.Point(PAD, y), .AutoSize = True,
            .Font = New System.Drawing.Font("Segoe UI", 9.0F), .ForeColor = System.Drawing.Color.Gray})
        ' Steps past the version line and a gap before the separator.
        y += 12 + 16
        tp.Controls.Add(New System.Windows.Forms.Label() With {.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D,
            .Size = New System.Drawing.Size(460, 2), .Location = New System.Drawing.Point(PAD, y)})
        y += 14

        ' Rows are 26 pixels apart, and the last one adds 10 more before the separator.
        AboutRow(tp, "Company:", "ElveNix Pty Ltd", y, True) : y += 26
        AboutRow(tp, "ACN:", "000 111 222", y) : y += 26
        AboutRow(tp, "ABN:", "99 000 111 222", y) : y += 26
        AboutRow(tp, "Location:", "Springfield, Example State", y) : y += 26
        ' A non-empty last argument makes AboutRow show the value as a clickable link.
        AboutRow(tp, "Website:", "elvenix.example", y, False, "https://elvenix.example") : y += 26
        AboutRow(tp, "Support:", "support@elvenix.example", y, False, "mailto:support@elvenix.example") : y += 36

        ' Separator + copyright + links
        tp.Controls.Add(New System.Windows.Forms.Label() With {.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D,
            .Size = New System.Drawing.Size(460, 2), .Location = New System.Drawing.Point(PAD, y)})
        y += 14
        ' The year comes from the clock each time the tab is built.
        tp.Controls.Add(New System.Windows.Forms.Label() With {.Text = $"© {DateTime.Now.Year} ElveNix Pty Ltd. All rights reserved.",
            .Location = New System.Drawing.Point(PAD, y), .AutoSize = True, .Font = New System.Drawing.Font("Segoe UI", 9.0F), .ForeColor = System.Drawing.Color.Gray})
        y += 20 + 4
        Dim links = {
            ("Setup guide", "https://www.elvenix.example/setup-guide"),
            ("Licence agreement", "https://www.elvenix.example/end-user-licence-agreement"),
            ("Terms", "https://www.elvenix.example/terms-of-service"),
            ("Privacy", "https://www.elvenix.example/privacy-policy")
        }
        Dim lx As Integer = PAD
        ' Links are laid out left to right, and the next x is the measured text width plus a
        ' 14-pixel gap; for example, a label 75 pixels wide at x 20 puts the next one at 109. url
        ' is copied on each pass so every Click handler opens its own address.
        For Each link In links
            Dim url As String = link.Item2
            Dim lbl As New System.Windows.Forms.Label() With {.Text = link.Item1, .Location = New System.Drawing.Point(lx, y), .AutoSize = True,
                .Font = New System.Drawing.Font("Segoe UI", 9.0F, System.Drawing.FontStyle.Underline), .ForeColor = System.Drawing.Color.FromArgb(23, 99, 122), .Cursor = System.Windows.Forms.Cursors.Hand}
            AddHandler lbl.Click, Sub(s, e) System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(url) With {.UseShellExecute = True})
            tp.Controls.Add(lbl)
            lx += TextRenderer.MeasureText(link.Item1, lbl.Font).Width + 14
        Next

        Return tp
    End Function


    ' Load the company logo from this assembly's embedded resources. Returns
    ' Nothing on failure, in which case the About header falls back to text.
    Private Shared Function LoadAboutLogo() As System.Drawing.Bitmap
        ' GDI+ needs the stream to stay open for the whole life of an Image made by FromStream, so
        ' the image is copied into a new Bitmap before the Using blocks close the stream.
        Try
            Using s As System.IO.Stream = System.Reflection.Assembly.GetExecutingAssembly().
                      GetManifestResourceStream("ElveNix.about_logo.png")
                ' A resource missing under this name gives a null stream and so no logo.
                If s Is Nothing Then Return Nothing
                Using img As System.Drawing.Image = System.Drawing.Image.FromStream(s)
                    Return New System.Drawing.Bitmap(img)
                End Using
            End Using
        Catch
            ' Any failure while reading or decoding is swallowed, and the header falls back to
            ' text.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Grey caption at x 20 with its value at x 168. A non-empty link turns the value into an
    ''' underlined label opened through the shell; otherwise bold sets the value's weight.
    ''' </summary>
    Private Sub AboutRow(tp As TabPage, label As String, value As String, y As Integer, Optional bold As Boolean = False, Optional link As String = "")
        tp.Controls.Add(New System.Windows.Forms.Label() With {
            .Text = label, .Location = New System.Drawing.Point(PAD, y), .Size = New System.Drawing.Size(138, 22),
            .Font = New System.Drawing.Font("Segoe UI", 10.0F), .ForeColor = System.Drawing.Color.Gray})
        If link <> "" Then
            Dim lbl As New System.Windows.Forms.Label() With {.Text = value, .Location = New System.Drawing.Point(168, y), .AutoSize = True,
                .Font = New System.Drawing.Font("Segoe UI", 10.0F, System.Drawing.FontStyle.Underline),
                .ForeColor = System.Drawing.Color.FromArgb(23, 99, 122), .Cursor = System.Windows.Forms.Cursors.Hand}
            AddHandler lbl.Click, Sub(s, e) System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(link) With {.UseShellExecute = True})
            tp.Controls.Add(lbl)
        Else
            tp.Controls.Add(New System.Windows.Forms.Label() With {.Text = value, .Location = New System.Drawing.Point(168, y), .AutoSize = True,
                .Font = New System.Drawing.Font("Segoe UI", 10.0F, If(bold, System.Drawing.FontStyle.Bold, System.Drawing.FontStyle.Regular)),
                .ForeColor = System.Drawing.Color.Black})
        End If
    End Sub

    ''' <summary>
    ''' Grey intro line at x 20, 440 pixels wide and one line high; italic is optional.
    ''' </summary>
    Private Sub TabLabel(tp As TabPage, text As String, y As Integer, Optional italic As Boolean = False)
        tp.Controls.Add(New System.Windows.Forms.Label() With {.Text = text, .Location = New System.Drawing.Point(PAD, y), .Size = New System.Drawing.Size(440, 22),
             .Font = New System.Drawing.Font("Segoe UI", 9.0F, If(italic, System.Drawing.FontStyle.Italic, System.Drawing.FontStyle.Regular)), .ForeColor = System.Drawing.Color.Gray})
    End Sub

    ''' <summary>
    ''' Bold caption at x 20, LBL_W (148) pixels wide, with its text centred vertically in 24
    ''' pixels, so the control placed at 168 starts right after it.
    ''' </summary>
    Private Sub TabFieldLabel(tp As TabPage, text As String, y As Integer)
        tp.Controls.Add(New System.Windows.Forms.Label() With {
            .Text = text, .Location = New System.Drawing.Point(PAD, y), .Size = New System.Drawing.Size(LBL_W, 24),
            .Font = New System.Drawing.Font("Segoe UI", 10.0F, System.Drawing.FontStyle.Bold),
            .ForeColor = System.Drawing.Color.FromArgb(60, 60, 60), .TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        })
    End Sub

    ''' <summary>
    ''' Small grey hint aligned with the controls at x 168 and CTRL_W (330) pixels wide. Its
    ''' 18-pixel height holds one line, so callers place it just below the control it explains.
    ''' </summary>
    Private Sub TabHint(tp As TabPage, text As String, y As Integer)
        tp.Controls.Add(New System.Windows.Forms.Label() With {.Text = text, .Location = New System.Drawing.Point(168, y), .Size = New System.Drawing.Size(CTRL_W, 18),
            .Font = New System.Drawing.Font("Segoe UI", 8.0F), .ForeColor = System.Drawing.Color.Gray})
    End Sub
End Class
