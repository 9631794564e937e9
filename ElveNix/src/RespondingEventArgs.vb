' Carries who is responding, to which sender, and from where.
Public Class RespondingEventArgs
    Inherits EventArgs
    Public Property ResponderID       As String
    Public Property TargetSenderID    As String
    Public Property ResponderLocation As String
End Class
