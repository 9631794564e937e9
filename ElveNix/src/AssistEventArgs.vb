' Carries an assistance request's identifiers, location, target list, message and requester to
' handlers.
Public Class AssistEventArgs
    Inherits EventArgs
    Public Property SenderID As String
    Public Property RequestID As String
    Public Property Location As String
    Public Property Targets As String()
    Public Property Message As String
    Public Property RequesterID As String
End Class
