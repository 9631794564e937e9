Partial Class FormLicenceWarning
    Inherits Form

    Private _btnDismiss As Button
    Private _lblCountdown As Label

End Class
