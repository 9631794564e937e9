Partial Class FormAssist
    Private _lblHeadline As Label
    Private _lblMessage As Label
    Private _lblTime As Label
    Private _btnGo As Button
    Private _btnDecline As Button
    Private _chimeTimer As Timer
    Private _closeTimer As Timer
End Class
