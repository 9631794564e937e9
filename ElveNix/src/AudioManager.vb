' Sets the system volume to the alert volume while an alert or preview plays, and gives the
' earlier level back on Dispose ("Your system volume is restored afterwards").
Public Class AudioManager
    Implements IDisposable

    Private ReadOnly _earlier As Integer
    Private _disposed As Boolean

    Public Sub New(volume As Integer)
        _earlier = Mixer.MasterVolume
        SetVolume(volume)
    End Sub

    ''' <summary>Sets the system volume, clamped to 0..100.</summary>
    Public Sub SetVolume(volume As Integer)
        If Not _disposed Then Mixer.MasterVolume = Math.Max(0, Math.Min(100, volume))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Exit Sub
        _disposed = True
        Mixer.MasterVolume = _earlier
    End Sub
End Class
