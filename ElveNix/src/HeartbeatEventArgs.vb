' Carries a sender's identifier and location for a heartbeat event.
Public Class HeartbeatEventArgs
    Inherits EventArgs
    Public Property SenderID As String
    Public Property Location As String
End Class
