' Watches the connected USB panic buttons and raises ButtonPressed with the device path of the one
' pressed; the start turns that into an alert with the button's location name.
Public Class USBButtonManager
    Implements IDisposable

    Public Event ButtonPressed As EventHandler(Of String)

    Private ReadOnly _poll As New Timer() With {.Interval = 200}
    ''' <summary>The connected buttons, listed once a poll, so reading them costs no device I/O.</summary>
    Private _paths As String() = PanicButtonDevice.Connected()

    Public Sub New()
        AddHandler _poll.Tick, AddressOf OnPoll
        _poll.Start()
    End Sub

    Public ReadOnly Property ButtonPaths As String()
        Get
            Return _paths
        End Get
    End Property

    Public ReadOnly Property ButtonCount As Integer
        Get
            Return ButtonPaths.Length
        End Get
    End Property

    ''' <summary>Makes button <paramref name="index"/> show itself, so the user can tell which one it is.</summary>
    Public Sub Identify(index As Integer)
        Dim paths = ButtonPaths
        If index >= 0 AndAlso index < paths.Length Then PanicButtonDevice.Blink(paths(index))
    End Sub

    Private Sub OnPoll(sender As Object, e As EventArgs)
        _paths = PanicButtonDevice.Connected()
        For Each p In _paths
            If PanicButtonDevice.TakePress(p) Then RaiseEvent ButtonPressed(Me, p)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _poll.Dispose()
    End Sub
End Class
