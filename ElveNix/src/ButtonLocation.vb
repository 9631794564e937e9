''' <summary>The location name given to one USB panic button, by its device path.</summary>
Public Class ButtonLocation
    Public Property DevicePath As String = ""
    Public Property Name As String = ""
End Class
