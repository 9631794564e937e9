' Hosts the consult gauge in a borderless, taskbar-less window whose extended styles make it
' layered, topmost, click-through and non-activating. CreateParams and ShowWithoutActivation set
' those styles when the handle is created. WndProc answers mouse hit-testing and activation
' requests itself, so clicks and focus pass to the windows below. SitBelow then keeps the window
' in the topmost band directly under the globe form, and it must be called after both handles
' exist.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

''' <summary>The live consult <b>gauge beneath the globe</b>: a translucent,
''' always-on-top, click-through window. It never becomes the active window and
''' owns no screen space (no caption/taskbar,
''' <c>WS_EX_NOACTIVATE | WS_EX_TRANSPARENT</c>, <c>HTTRANSPARENT</c>), so the app
''' below keeps its keyboard focus. The owner keeps it in the z-order via
''' <see cref="SitBelow"/>.</summary>
Friend NotInheritable Class RingHalo
    Inherits Form

    <DllImport("user32.dll", EntryPoint:="UpdateLayeredWindow", SetLastError:=True)>
    Private Shared Function UpdateLayeredWindow(ByVal hwnd As IntPtr, ByVal hdcDst As IntPtr, ByRef pptDst As NPoint, ByRef psize As NSize, ByVal hdcSrc As IntPtr, ByRef pprSrc As NPoint, ByVal crKey As Integer, ByRef pblend As BlendFunction, ByVal dwFlags As Integer) As Boolean
    End Function
    <DllImport("user32.dll", EntryPoint:="GetDC")>
    Private Shared Function GetDC(ByVal hWnd As IntPtr) As IntPtr
    End Function
    <DllImport("user32.dll", EntryPoint:="ReleaseDC")>
    Private Shared Function ReleaseDC(ByVal hWnd As IntPtr, ByVal hDC As IntPtr) As Integer
    End Function
    <DllImport("gdi32.dll", EntryPoint:="CreateCompatibleDC")>
    Private Shared Function CreateCompatibleDC(ByVal hDC As IntPtr) As IntPtr
    End Function
    <DllImport("gdi32.dll", EntryPoint:="DeleteDC")>
    Private Shared Function DeleteDC(ByVal hdc As IntPtr) As Boolean
    End Function
    <DllImport("gdi32.dll", EntryPoint:="SelectObject")>
    Private Shared Function SelectObject(ByVal hDC As IntPtr, ByVal hObject As IntPtr) As IntPtr
    End Function
    <DllImport("gdi32.dll", EntryPoint:="DeleteObject")>
    Private Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean
    End Function
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)>
    Private Structure BlendFunction
        Public BlendOp As Byte
        Public BlendFlags As Byte
        Public SourceConstantAlpha As Byte
        Public AlphaFormat As Byte
    End Structure
    Private Structure NPoint
        Public X As Integer
        Public Y As Integer
    End Structure
    Private Structure NSize
        Public Cx As Integer
        Public Cy As Integer
    End Structure

    ''' <summary>
    ''' These extended styles are ORed into CreateParams, so they apply only when the handle is
    ''' created.
    ''' </summary>
    Private Const WS_EX_TOPMOST As Integer = &H8
    Private Const WS_EX_TRANSPARENT As Integer = &H20
    Private Const WS_EX_TOOLWINDOW As Integer = &H80
    Private Const WS_EX_LAYERED As Integer = &H80000
    Private Const WS_EX_NOACTIVATE As Integer = &H8000000
    Private Const ULW_ALPHA As Integer = &H2
    Private Const AC_SRC_ALPHA As Byte = &H1
    <DllImport("user32.dll", EntryPoint:="SetWindowPos")>
    Private Shared Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As UInt32) As Boolean
    End Function
    Private Const SWP_NOSIZE As UInt32 = &H1, SWP_NOMOVE As UInt32 = &H2, SWP_NOACTIVATE As UInt32 = &H10, SWP_NOOWNERZORDER As UInt32 = &H200
    ''' <summary>
    ''' Passed as the insert-after window, this value puts a window into the topmost band.
    ''' </summary>
    Private Shared ReadOnly HWND_TOPMOST As New IntPtr(-1)
    ''' <summary>Set when Present shows the window, which puts it over the globe until SitBelow runs.</summary>
    Private _justShown As Boolean = False

    Public Sub New()
        MyBase.New()
        ' With no border and no taskbar entry the window shows only what is painted into it, and
        ' Manual start lets the owner set its position.
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        Text = "ElveNix consult ring"
    End Sub

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' The styles are added to the base styles, so anything the base sets is kept.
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
        ' Two messages get fixed replies instead of default handling, and every other message goes
        ' to the base class. The −1 reply is the HTTRANSPARENT answer named in the class summary.
        If m.Msg = &H84 Then
            m.Result = New System.IntPtr(-1)

        ElseIf m.Msg = &H21 Then
            m.Result = New System.IntPtr(3)
        Else
            MyBase.WndProc(m)
        End If
    End Sub

    ''' <summary>Places this window in the topmost z-order directly <b>beneath the
    ''' globe</b>.</summary>
    Public Sub SitBelow(globe As Form)
        ' Nothing happens until both handles exist, so a call made before either window is shown
        ' has no effect.
        If IsHandleCreated AndAlso globe.IsHandleCreated Then
            ' The first call puts the window into the topmost band. The second inserts it right
            ' after the globe, which places it directly beneath. Neither call resizes, moves or
            ' activates anything, and owned windows keep their order.
            Try
                SetWindowPos(Handle, HWND_TOPMOST, 0, 0, 0, 0, SWP_NOSIZE Or SWP_NOMOVE Or SWP_NOACTIVATE Or SWP_NOOWNERZORDER)
                SetWindowPos(Handle, globe.Handle, 0, 0, 0, 0, SWP_NOSIZE Or SWP_NOMOVE Or SWP_NOACTIVATE Or SWP_NOOWNERZORDER)
            Catch ex As TypeLoadException
                ' No user32 (Mono on Linux): the window stays in the topmost band.
                TopMost = True
            End Try
            ' Where Present fell back, SetWindowPos may be a stub that does nothing (Mono's user32),
            ' so the window just shown covers the globe: it keeps to the topmost band and the globe
            ' is raised above it, once a showing, as raising it also asks to activate it.
            If _justShown AndAlso BackgroundImage IsNot Nothing Then
                TopMost = True
                globe.BringToFront()
            End If
            _justShown = False
        End If
    End Sub

    ''' <summary>Shows <paramref name="bmp"/> with its top-left corner at <paramref name="location"/>
    ''' on screen, at <paramref name="alpha"/> (0..255) over the bitmap's own per-pixel alpha.</summary>
    Public Sub Present(bmp As Bitmap, location As Point, alpha As Byte)
        Bounds = New Rectangle(location, bmp.Size)
        If Not Visible Then
            Show()
            _justShown = True
        End If
        Try
            Dim screenDc As IntPtr = GetDC(IntPtr.Zero)
            Dim memDc As IntPtr = CreateCompatibleDC(screenDc)
            Dim hBmp As IntPtr = bmp.GetHbitmap(Color.FromArgb(0))
            Dim old As IntPtr = SelectObject(memDc, hBmp)
            Dim pos As New NPoint With {.X = location.X, .Y = location.Y}
            Dim size As New NSize With {.Cx = bmp.Width, .Cy = bmp.Height}
            Dim src As New NPoint
            Dim blend As New BlendFunction With {.SourceConstantAlpha = alpha, .AlphaFormat = AC_SRC_ALPHA}
            UpdateLayeredWindow(Handle, screenDc, pos, size, memDc, src, 0, blend, ULW_ALPHA)
            SelectObject(memDc, old)
            DeleteObject(hBmp)
            DeleteDC(memDc)
            ReleaseDC(IntPtr.Zero, screenDc)
        Catch ex As TypeLoadException
            ' No user32, or no GetDC in it (Mono on Linux): the bitmap becomes the background, at that opacity.
            Dim earlier As Image = BackgroundImage
            BackgroundImage = New Bitmap(bmp)
            If earlier IsNot Nothing Then earlier.Dispose()
            Opacity = alpha / 255.0
        End Try
    End Sub
End Class
