' Carries an alert's sender, location, message and identifier to handlers.
Public Class EmergencyEventArgs
    Inherits EventArgs
    Public Property SenderID As String
    Public Property Location As String
    Public Property AlertMessage As String
    Public Property AlertID As String
End Class
