Partial Class FormLicence
    Inherits Form

    Private _txtKey As TextBox
    Private _btnActivate As Button
    Private _btnBuy As Button
    Private _btnFind As Button
    Private _lblStatus As Label
    Private _lblSpinner As Label
    Private _pnlMain As Panel

End Class
