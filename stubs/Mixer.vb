' STAND-IN for the system mixer, which this machine does not have: it keeps the master volume
' (0-100) in memory so that AudioManager can set it and give the earlier level back.
Friend NotInheritable Class Mixer
    Private Sub New()
    End Sub

    Public Shared Property MasterVolume As Integer = 50
End Class
