' Turns a consult model and an elapsed time into one transparent bitmap holding the ring, its glow
' and the label box, and reports where the ring centre lands in that bitmap. GeoFor derives every
' size from the dial diameter, and ReachBelow and Paint both build on LabelHeight over that same
' geometry, so the height a host gets from ReachBelow covers the box Paint draws under the centre.
' Paint takes its text from RingMath.Words and measures it with the shared Measurer and
' TextFormat. It shortens the label to fit, sizes the bitmap, then draws glow, segment arcs, box
' and text in that order, each layer over the earlier ones.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

''' <summary>Paints the consult <b>gauge</b>: a segmented ring around the dial (the
''' current segment highlighted, the elapsed part drawn over it in the running colour),
''' an optional glow, and a rounded <b>label box</b> above or below the ring showing
''' the current reading and its detail line. The bitmap has a <b>fixed centre</b>, so
''' the ring stays in place however wide the label gets.</summary>
Friend NotInheritable Class RingPainter
    Private Sub New()
    End Sub

    ''' <summary>The colour of the glow around the ring.</summary>
    Private Shared ReadOnly Teal As Color = Color.FromArgb(40, 140, 170)

    ''' <summary>
    ''' All fields are pixel lengths, either radii from the ring centre or widths, and all are
    ''' filled by GeoFor.
    ''' </summary>
    Private Structure Geo
        ''' <summary>Dial radius.</summary>
        Public R0 As Single
        ''' <summary>Arc-start offset from the dial's edge.</summary>
        Public Gap As Single
        ''' <summary>Arc (gauge) thickness.</summary>
        Public Th As Single
        ''' <summary>Arc radius to the stroke <em>centre</em>.</summary>
        Public RMid As Single
        ''' <summary>Arc radius at the stroke <em>outer</em> edge.</summary>
        Public ROut As Single
        ''' <summary>
        ''' Extra stroke width the glow adds beyond Th at its widest layer.
        ''' </summary>
        Public GlowW As Single
        ''' <summary>
        ''' Space between the ring's outer edge and the label box.
        ''' </summary>
        Public LabelGap As Single
        ''' <summary>
        ''' Pixel size of the bold reading font, while SmallPx sizes the detail font; the label text
        ''' uses 0.8 of BigPx.
        ''' </summary>
        Public BigPx As Single
        Public SmallPx As Single
    End Structure

    ''' <summary>Scalable geometry for a dial of diameter <paramref name="d"/>.</summary>
    Private Shared Function GeoFor(d As Integer) As Geo
        Dim g As New Geo
        ' Diameters under 40 are treated as 40, so every size has a floor. For d = 200: R0 100,
        ' Gap 7, Th 20, RMid 117, ROut 127, GlowW 16, LabelGap 6, BigPx 22, SmallPx 14.
        Dim dd As Single = Math.Max(40, d)
        g.R0 = dd / 2.0F
        g.Gap = Math.Max(4.0F, dd * 0.035F)
        g.Th = Math.Max(7.0F, dd * 0.1F) : g.RMid = g.R0 + g.Gap + g.Th / 2.0F : g.ROut = g.R0 + g.Gap + g.Th : g.GlowW = Math.Max(5.0F, g.Th * 0.8F)
        g.LabelGap = Math.Max(3.0F, dd * 0.03F)
        ' Font sizes are clamped both ways, so BigPx stops growing past a dial of about 191 px and
        ' SmallPx past 175 px.
        g.BigPx = Math.Max(12.0F, Math.Min(22.0F, dd * 0.115F))
        g.SmallPx = Math.Max(9.5F, Math.Min(14.0F, dd * 0.08F))
        Return g
    End Function

    ''' <summary>The distance (in Y, below the dial) the painted gauge reaches — so
    ''' the form height is exact and nothing is cut off.</summary>
    Public Shared Function ReachBelow(d As Integer) As Integer
        Dim g As Geo = GeoFor(d)
        ' The distance is measured from the ring centre and adds the outer ring edge, the gap, the
        ' box height and a 4 px margin. With d = 200 that is ceil(127 + 6 + 60.44 + 4) = 198.
        Return CType(Math.Ceiling(g.ROut + g.LabelGap + LabelHeight(g) + 4.0F), Integer)
    End Function

    ''' <summary>The label box height at this geometry; shared by the layout
    ''' so the panel is exactly sized to contain it.</summary>
    Private Shared Function LabelHeight(g As Geo) As Single
        ' The terms are top and bottom padding of 0.55·SmallPx each, the big line at 1.22·BigPx
        ' and the detail line at 1.3·SmallPx, and Paint places its text with the same terms. For d
        ' = 200 this gives 15.4 + 26.84 + 18.2 = 60.44.
        Return g.SmallPx * 0.55F * 2.0F + g.BigPx * 1.22F + g.SmallPx * 1.3F
    End Function

    ''' <summary>A generic-typographic format with <em>no</em> horizontal inset, so a
    ''' string's rendered width is what <c>MeasureString</c> returned — the
    ''' rounded panel (centred on its half-width) fits everything inside it.</summary>
    Private Shared ReadOnly TextFormat As StringFormat = MakeTextFormat()
    Private Shared Function MakeTextFormat() As StringFormat
        ' The format is cloned so the shared GenericTypographic instance is left unchanged. NoWrap
        ' keeps each string on one line, and MeasureTrailingSpaces makes the spaces in the label
        ' separator count toward the width.
        Dim tf As StringFormat = CType(StringFormat.GenericTypographic.Clone(), StringFormat)
        tf.FormatFlags = tf.FormatFlags Or StringFormatFlags.MeasureTrailingSpaces Or StringFormatFlags.NoWrap
        Return tf
    End Function

    ''' <summary>A 1x1 reference Graphics to *measure* a string in a font, matching
    ''' how it will be drawn (GenericTypographic) — so the label box
    ''' is sized to its <b>widest</b> string.</summary>
    Private Shared ReadOnly Measurer As Graphics = Graphics.FromImage(New Bitmap(1, 1))

    ''' <param name="c">The consult segment model.</param>
    ''' <param name="e">The elapsed seconds.</param>
    ''' <param name="d">The draw diameter (from the host, to stay proportional).</param>
    ''' <param name="dark">Paint in the dark palette.</param>
    ''' <param name="glow">0..1 — the strength of the glow around the ring.</param>
    ''' <param name="labelBelow">Whether the label box sits below the dial.</param>
    ''' <param name="centre">Set to the point <em>on</em> the painted bitmap that is the
    ''' ring's centre, while the label box sits on whichever side of the ring
    ''' <paramref name="labelBelow"/> indicates.</param>
    Public Shared Function Paint(c As RingConsult, e As Double, d As Integer, dark As Boolean, glow As Double, labelBelow As Boolean, ByRef centre As Point) As Bitmap
        Dim g As Geo = GeoFor(d)
        Dim SegFill, SegHilit, SegShadow, BoxFill, BoxBorder, TextCol, ScaleTxt, ScaleOver, txtInactiveSeg As Color
        ' Both palettes use partial alpha on the ring and box fills, so the glow and whatever lies
        ' behind the window show through slightly.
        If dark Then
            SegFill = Color.FromArgb(235, 86, 86, 86)
            SegHilit = Color.FromArgb(240, 122, 122, 122)
            SegShadow = Color.FromArgb(90, 0, 0, 0)
            BoxFill = Color.FromArgb(238, 46, 46, 46)
            BoxBorder = Color.FromArgb(45, 255, 255, 255)
            TextCol = Color.FromArgb(240, 240, 240)
            ScaleTxt = Color.FromArgb(178, 178, 178)
            ScaleOver = Color.FromArgb(255, 120, 120)
            txtInactiveSeg = Color.FromArgb(130, 138, 142)
        Else
            SegFill = Color.FromArgb(240, 222, 228, 232)
            SegHilit = Color.FromArgb(245, 196, 210, 218)
            SegShadow = Color.FromArgb(45, 0, 0, 0)
            BoxFill = Color.FromArgb(246, 250, 251, 252)
            BoxBorder = Color.FromArgb(55, 0, 0, 0)
            TextCol = Color.FromArgb(32, 50, 59)
            ScaleTxt = Color.FromArgb(96, 112, 120)
            ScaleOver = Color.FromArgb(190, 36, 36)
            txtInactiveSeg = Color.FromArgb(150, 162, 168)
        End If

        Dim wd As RingWords = RingMath.Words(c, e)
        ' An empty label gives an empty sLab, and the checks below use that to skip measuring,
        ' trimming and drawing it.
        Dim sBig As String = wd.Big & " " & wd.Unit, sLab As String = If(String.IsNullOrEmpty(wd.Label), "", "  ·  " & wd.Label)
        Dim fmt As StringFormat = TextFormat

        ' Fonts, then fit the label and measure full widths
        Using bigFont As New Font("Segoe UI", g.BigPx, FontStyle.Bold, GraphicsUnit.Pixel),
            sLabF As New Font("Segoe UI", g.BigPx * 0.8F, FontStyle.Regular, GraphicsUnit.Pixel),
            liFont As New Font("Segoe UI", g.SmallPx, FontStyle.Regular, GraphicsUnit.Pixel)
            ' For d = 200: labPad 13.3, hrH 7.7 and spreadTo 144, which is the glow's outer reach
            ' plus 1. wantW is then max(288, 380) = 380, the widest the box may get.
            Dim labPad As Single = g.SmallPx * 0.95F, hrH As Single = g.SmallPx * 0.55F, spreadTo As Single = g.ROut + g.GlowW + 1.0F, wantW As Single = Math.Max(2.0F * spreadTo, d * 1.9F),
            bigW As Single = Measurer.MeasureString(sBig, bigFont, New PointF(0, 0), fmt).Width,
            labW As Single = If(sLab = "", 0.0F, Measurer.MeasureString(sLab, sLabF, New PointF(0, 0), fmt).Width)
            ' Each pass drops two characters and adds an ellipsis, a net loss of one, until the
            ' reading and label fit in wantW with padding. It stops at six characters, so a very
            ' long reading can still overflow.
            While sLab <> "" AndAlso (bigW + labW + 2 * labPad > wantW AndAlso sLab.Length > 6)
                sLab = sLab.Substring(0, sLab.Length - 2).TrimEnd() & "…" : labW = Measurer.MeasureString(sLab, sLabF, New PointF(0, 0), fmt).Width
            End While
            Dim liW As Single = Measurer.MeasureString(wd.Detail, liFont, New PointF(0, 0), fmt).Width,
                panW As Single = Math.Min(wantW, Math.Max(bigW + labW, liW) + 2 * labPad)
            panW = Math.Max(panW, d * 0.55F)
            Dim LH As Single = LabelHeight(g), pTop As Single, pBot As Single, pyHi As Single
            ' The rows run from pTop to pBot, relative to the ring centre, and pyHi is the box
            ' top. Below, at d = 200: pTop −144, pyHi 133, pBot max(144, 196.44) = 196.44. Above:
            ' pyHi −193.44, pTop −196.44, pBot 144.
            If labelBelow Then
                pTop = -spreadTo : pyHi = g.ROut + g.LabelGap : pBot = Math.Max(spreadTo, pyHi + LH + 3.0F)
            Else
                pyHi = -(g.ROut + g.LabelGap) - LH : pTop = Math.Min(-spreadTo, pyHi - 3.0F) : pBot = spreadTo
            End If
            ' The width is forced even so cx = wImg/2 is whole and centre.X lands exactly on the
            ' ring centre. cy can be fractional when the label is above, and CInt rounds it
            ' (196.44 → 196).
            Dim wImg As Integer = CType(Math.Ceiling(Math.Max(2.0F * spreadTo, panW + 6.0F)), Integer) : If wImg Mod 2 = 1 Then wImg += 1
            Dim hImg As Integer = CType(Math.Ceiling(pBot - pTop), Integer), cx As Single = wImg / 2.0F, cy As Single = -pTop : centre = New Point(CInt(cx), CInt(cy))
            Dim bmp As New Bitmap(wImg, hImg, Imaging.PixelFormat.Format32bppArgb)
            Using gr As Graphics = Graphics.FromImage(bmp)
                gr.Clear(Color.Transparent) : gr.SmoothingMode = SmoothingMode.AntiAlias : gr.PixelOffsetMode = PixelOffsetMode.HighQuality : gr.TextRenderingHint = TextRenderingHint.AntiAlias
                Dim box As New RectangleF(cx - g.RMid, cy - g.RMid, 2.0F * g.RMid, 2.0F * g.RMid)
                ' totS is the booking in seconds, BookedMin × 60 with a floor of 60, and fracE is the
                ' elapsed share clamped to 0..1.
                Dim totS As Double = Math.Max(60.0, c.BookedMin * 60.0), fracE As Double = Math.Max(0.0, Math.Min(1.0, e / totS))
                If glow > 0.001 Then
                    Dim r0g As Single = g.R0 + g.Gap
                    For k As Integer = 3 To 1 Step -1
                        ' Three strokes go from widest and faintest to narrowest and strongest. At
                        ' glow = 1 the alphas are 43, 60 and 100, and at d = 200 the widths are
                        ' 36, 30.67 and 25.33.
                        Dim alpha As Integer = CType(Math.Max(0.0, Math.Min(255.0, (glow * 150.0) / (k + 0.5))), Integer)
                        ' layR puts each stroke's inner edge at R0 + Gap, the ring's inner edge,
                        ' so the glow spreads only outward.
                        Dim wW As Single = g.Th + (g.GlowW * k) / 3.0F, layR As Single = r0g + wW / 2.0F : Using gp As New Pen(Color.FromArgb(alpha, Teal), wW) : gr.DrawEllipse(gp, cx - layR, cy - layR, 2.0F * layR, 2.0F * layR) : End Using
                    Next
                End If
                Dim fr As New List(Of Double())()
                ' With no segments, one fraction covering the whole turn stands in, so a plain
                ' full ring is still drawn.
                If c.Segs.Count = 0 Then
                    fr.Add(New Double() {0.0, 1.0})
                Else
                    For Each s As RingSegment In c.Segs : fr.Add(New Double() {s.StartS / totS, s.EndS / totS}) : Next
                End If
                ' The gap is a fixed pixel length turned into a share of the circumference; at d =
                ' 200 that is 4.4 / 735.1 ≈ 0.006 of a turn. Once e reaches totS, curIdx is −1
                ' and no segment is highlighted.
                Dim gapArc As Double = If(fr.Count > 1, Math.Max(2.0, d * 0.022) / (Math.PI * 2 * g.RMid), 0.0), curIdx As Integer = If(e < totS, RingMath.SegIndex(c.Segs, e), -1)
                ' The running colour follows the unclamped share e/totS, and the inactive grey
                ' is used while paused.
                Dim curC As Color = If(c.Paused, txtInactiveSeg, RingMath.RingColour(e / totS))
                Using pBack As New Pen(SegShadow, g.Th + 2.0F), pDepl As New Pen(SegFill, g.Th), pBook As New Pen(SegHilit, g.Th), pRun As New Pen(curC, g.Th)
                    ' Flat caps end each stroke exactly at its angle, so the gaps between segments
                    ' stay open.
                    For Each P As Pen In New Pen() {pBack, pDepl, pBook, pRun} : P.StartCap = LineCap.Flat : P.EndCap = LineCap.Flat : Next
                    For si As Integer = 0 To fr.Count - 1
                        ' Each segment gives up half the gap at both ends, and a segment left
                        ' shorter than 0.0005 of a turn is skipped.
                        Dim a0 As Double = fr(si)(0) + gapArc / 2, a1 As Double = fr(si)(1) - gapArc / 2 : If a1 - a0 < 0.0005 Then Continue For
                        ' The layers are a shadow 2 px wider, then the fill (the highlight for the
                        ' current segment), then the running colour from the segment start to the
                        ' elapsed point, so elapsed time paints over every segment it has passed.
                        Arc(gr, pBack, box, a0, a1) : Arc(gr, If(si = curIdx, pBook, pDepl), box, a0, a1) : Dim aE As Double = Math.Min(a1, fracE) : If aE > a0 Then Arc(gr, pRun, box, a0, aE)
                    Next
                End Using
                Dim bR As New RectangleF(cx - panW / 2.0F, cy + pyHi, panW, LH)
                ' The corner radius is capped at half the box height so the corners cannot
                ' overlap; at d = 200 it is min(30.22, 15.4) = 15.4.
                Using path As GraphicsPath = Rounded(bR, Math.Min(LH / 2.0F, g.SmallPx * 1.1F)), bf As New SolidBrush(BoxFill), bp As New Pen(BoxBorder, 1.0F)
                    gr.FillPath(bf, path) : gr.DrawPath(bp, path)
                End Using
                Dim ff As FontFamily = bigFont.FontFamily
                ' Ascents are converted from font design units to pixels. The label is raised by
                ' its own ascent so its baseline sits on the reading's baseline at bigT + bigA.
                ' The reading and label are centred together through labX.
                Dim bigA As Single = g.BigPx * ff.GetCellAscent(FontStyle.Bold) / ff.GetEmHeight(FontStyle.Bold), sLabA As Single = sLabF.Size * ff.GetCellAscent(FontStyle.Regular) / ff.GetEmHeight(FontStyle.Regular), bigT As Single = bR.Top + hrH, labL As Single = bigT + bigA, labX As Single = cx - (bigW + labW) / 2.0F, txtC As Color = If(c.Paused, ScaleTxt, If(wd.Over, ScaleOver, TextCol))
                Using tb As New SolidBrush(txtC), ts As New SolidBrush(ScaleTxt)
                    gr.DrawString(sBig, bigFont, tb, labX, bigT, fmt)
                    If sLab <> "" Then gr.DrawString(sLab, sLabF, ts, labX + bigW, labL - sLabA, fmt)
                    ' The detail line starts one big line below the reading and is centred on its
                    ' own width.
                    Dim liT As Single = bigT + g.BigPx * 1.22F : gr.DrawString(wd.Detail, liFont, ts, cx - liW / 2.0F, liT, fmt)
                End Using
            End Using
            ' A new bitmap is returned on each call, and the caller takes ownership of it.
            Return bmp
        End Using
    End Function


#Region "Drawing primitives"
    Private Shared Sub Arc(gr As Graphics, p As Pen, box As RectangleF, a0 As Double, a1 As Double)
        ' Fractions of a turn become degrees. Sweeps under 0.2° are dropped, and near-full sweeps
        ' draw a whole ellipse.
        Dim sw As Single = CType((a1 - a0) * 360.0, Single) : If sw < 0.2F Then Return
        ' The −90 offset moves fraction 0 from GDI+'s 3 o'clock start to 12 o'clock, and the arc
        ' runs clockwise.
        If sw >= 359.95F Then gr.DrawEllipse(p, box) Else gr.DrawArc(p, box, CType(-90 + a0 * 360, Single), sw)
    End Sub
    Private Shared Function Rounded(r As RectangleF, radius As Single) As GraphicsPath
        ' k is the corner diameter; the four quarter arcs go clockwise from top-left and
        ' CloseFigure joins them with straight edges.
        Dim p As New GraphicsPath(), k As Single = radius * 2.0F
        p.AddArc(r.Left, r.Top, k, k, 180, 90) : p.AddArc(r.Right - k, r.Top, k, k, 270, 90) : p.AddArc(r.Right - k, r.Bottom - k, k, k, 0, 90) : p.AddArc(r.Left, r.Bottom - k, k, k, 90, 90)
        p.CloseFigure()
        Return p
    End Function
#End Region
End Class
