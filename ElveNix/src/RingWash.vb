' Lays a single-colour wash over the whole virtual screen in a borderless, topmost, click-through
' and non-activating window, using the same window styles and message handling as RingHalo. Begin
' covers the screen at zero opacity and shows the window, Level sets its strength and Finish hides
' it again.
''' <summary>The consult <b>light pulse</b> — a borderless, <b>click-through</b>,
''' <b>never-activating</b> full-screen panel, topmost, in the same window style as
''' <see cref="RingHalo"/> (<c>WS_EX_NOACTIVATE | WS_EX_TOOLWINDOW | WS_EX_TRANSPARENT</c>),
''' shown at a live opacity — it never steals focus and never blocks a click.
''' <see cref="Level(Double)"/> drives the opacity.</summary>
Friend NotInheritable Class RingWash
    Inherits Form

    Private Const WS_EX_TOPMOST As Integer = &H8
    Private Const WS_EX_TRANSPARENT As Integer = &H20
    Private Const WS_EX_TOOLWINDOW As Integer = &H80
    Private Const WS_EX_LAYERED As Integer = &H80000
    Private Const WS_EX_NOACTIVATE As Integer = &H8000000

    Public Sub New()
        MyBase.New()
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        ' The same RGB as RingPainter's Teal glow colour.
        BackColor = Color.FromArgb(40, 140, 170)
        Opacity = 0
        Text = "ElveNix consult ring pulse"
    End Sub

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' The styles match RingHalo's set, so the wash takes no clicks or focus.
            cp.ExStyle = cp.ExStyle Or WS_EX_LAYERED Or WS_EX_TRANSPARENT Or WS_EX_TOOLWINDOW Or WS_EX_NOACTIVATE Or WS_EX_TOPMOST
            Return cp
        End Get
    End Property
    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' The replies match RingHalo's, so clicks and activation pass through.
        If m.Msg = &H84 Then
            m.Result = New System.IntPtr(-1)

        ElseIf m.Msg = &H21 Then
            m.Result = New System.IntPtr(3)
        Else
            MyBase.WndProc(m)
        End If
    End Sub

    ''' <summary>Take up the whole screen and show — transparent; nothing yet to see.</summary>
    Public Sub Begin()
        Opacity = 0
        ' VirtualScreen spans every monitor, so the wash covers them all, and the bounds are read
        ' again on each Begin.
        Bounds = SystemInformation.VirtualScreen
        If Not Visible Then Show()
    End Sub

    ''' <summary>Set the wash to <paramref name="v"/> (0..1), capped to stay <b>subtle</b>.</summary>
    Public Sub Level(v As Double)
        ' The value is clamped to 0..0.16, so 0.5 gives 0.16 and −1 gives 0.
        Opacity = Math.Max(0, Math.Min(0.16, v))
    End Sub

    ''' <summary>Clear the wash and hide.</summary>
    Public Sub Finish()
        ' Opacity goes back to 0 before hiding, so the next Show starts clear.
        Opacity = 0
        If Visible Then Hide()
    End Sub
End Class
