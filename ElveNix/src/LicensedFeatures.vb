' Holds the licence-gated flags and ring settings in module fields, which the read-only properties
' expose; they stay false and empty until Refresh first runs. Refresh loads the token, derives
' every value from its verified feature strings, and overwrites all five fields together. A
' missing token gives an empty set, switching everything off. The returned flag lets callers react
' only when something changed.
''' <summary>
''' Point de lecture unique pour les fonctionnalites desactivables via la
''' Gestion des cles.
''' </summary>
Public Module LicensedFeatures

    Private _vpn As Boolean = False
    Private _usb As Boolean = False
    Private _ring As Boolean = False
    Private _ringUrl As String = ""
    Private _ringKey As String = ""

    Public ReadOnly Property Vpn As Boolean
        Get
            Return _vpn
        End Get
    End Property

    Public ReadOnly Property UsbButton As Boolean
        Get
            Return _usb
        End Get
    End Property

    Public ReadOnly Property ConsultRing As Boolean
        Get
            Return _ring
        End Get
    End Property

    Public ReadOnly Property RingUrl As String
        Get
            Return _ringUrl
        End Get
    End Property

    Public ReadOnly Property RingKeyPath As String
        Get
            Return _ringKey
        End Get
    End Property

    Public Function Refresh() As Boolean

        Dim token As LicenceToken = LicenceToken.Load()
        Dim features As HashSet(Of String) =
            If(token Is Nothing, New HashSet(Of String), token.VerifiedFeatures())

        Dim vpn As Boolean = features.Contains("vpn")
        Dim usb As Boolean = features.Contains("usb")
        Dim ringUrl As String = ClaimValue(features, "ringurl")
        ' Only an absolute http or https address is kept; a missing or malformed claim leaves the
        ' ring disabled below.
        If Not IsWebAddress(ringUrl) Then ringUrl = ""
        ' The key path is read only when the address survived, so a key without an address is
        ' dropped.
        Dim ringKey As String = If(ringUrl = "", "", ClaimValue(features, "ringkey"))
        ' L'acces a la ring suppose une URL valide : meme signee, elle
        ' n'apparait pas tant que l'administrateur ne l'a pas renseignee.
        Dim ring As Boolean = features.Contains("ring") AndAlso ringUrl <> ""
        ' A ring claim without a valid address, or an address without the ring claim, ends with
        ' both values blank.
        If Not ring Then
            ringUrl = ""
            ringKey = ""
        End If

        ' Compared before the fields are overwritten; on the first call this is true only if some
        ' feature is on, since the fields start false and empty.
        Dim changed As Boolean = vpn <> _vpn OrElse usb <> _usb OrElse ring <> _ring OrElse
                                 ringUrl <> _ringUrl OrElse ringKey <> _ringKey

        _vpn = vpn
        _usb = usb
        _ring = ring
        _ringUrl = ringUrl
        _ringKey = ringKey
        Return changed

    End Function

    ''' <summary>Valeur associee a 'name' dans les fonctionnalites, ou vide.</summary>
    Private Function ClaimValue(features As HashSet(Of String), name As String) As String
        Dim prefix As String = name & "="
        For Each f As String In features
            ' Case-insensitive name match with a trimmed value: "RingKey= abc " yields "abc"; with
            ' several matches, whichever the set enumerates first wins.
            If f.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
                Return f.Substring(prefix.Length).Trim()
            End If
        Next
        Return ""
    End Function

    Private Function IsWebAddress(url As String) As Boolean
        Dim address As Uri = Nothing
        ' Short-circuits, so parsing is skipped for blank input and the scheme is checked only
        ' after a successful parse.
        Return Not String.IsNullOrWhiteSpace(url) AndAlso
               Uri.TryCreate(url, UriKind.Absolute, address) AndAlso
               (address.Scheme = Uri.UriSchemeHttps OrElse address.Scheme = Uri.UriSchemeHttp)
    End Function

End Module
