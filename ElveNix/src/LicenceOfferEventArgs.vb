' Carries a licence offer's sender, site, location and key, both masked and full.
Public Class LicenceOfferEventArgs
    Inherits EventArgs
    Public Property SenderID As String
    Public Property MaskedKey As String
    Public Property SiteName As String
    Public Property FullKey As String
    Public Property Location As String
End Class
