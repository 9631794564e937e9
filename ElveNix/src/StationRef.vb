''' <summary>A station that assistance requests go to, saved in AppSettings.AssistTargets.</summary>
Public Class StationRef
    Public Property Id As String = ""
    Public Property Name As String = ""
End Class
