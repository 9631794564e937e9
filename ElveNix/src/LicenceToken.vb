Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text

Public Class LicenceToken

    Private Shared ReadOnly StoragePath As String =
        Path.Combine(AppSettings.DataFolder, "licence.json")

    Private Shared ReadOnly _options As New JsonSerializerOptions() With {
        .WriteIndented = True,
        .PropertyNameCaseInsensitive = True
    }

    ' ── Public API ───────────────────────────────────────────────
    Public Property LicenceKey As String = ""
    Public Property SiteName As String = ""
    Public Property Status As String = ""
    Public Property DaysRemaining As Integer = 0
    Public Property IssuedAt As Date = Date.UtcNow
    Public Property ValidUntil As Date = Date.UtcNow
    Public Property Message As String = ""

    ' Server signature over the grant.
    Public Property Signature As String = ""

    ' ── Premium feature entitlements ──────────────────────────────
    ' A separate server-signed claim string that confers a set of
    ' feature keys on this licence. The claim format is:
    '
    '   ELVENIX-FEATURES-1 | <LicenceKey> | <UTC expiry ISO8601> | <feat1,feat2,...>
    '
    ' Signed with a dedicated EC P-256 private key held server-side.
    ' The matching public key is embedded below as FeaturePublicKeyPem.
    ' The claim can be freely copied but cannot be forged without the
    ' private key.
    Public Property FeatureClaims As String = ""
    Public Property FeatureSignature As String = ""

    ' ── Known peer instance addresses ─────────────────────────────
    Public Property Peers As String = ""

    ' ── Feature public key — must match the server's feature signing key ──
    ' EC P-256 (prime256v1).
    Private Const FeaturePublicKeyPem As String =
        "-----BEGIN PUBLIC KEY-----" & vbLf &
        "MFkwEwYHKoZIzj0CAQYIKoZIzj0DAQcDQgAEddII9VWB7D/UgG6LtCGYpSfXl0RA" & vbLf &
        "g3iuvY7nZ1PRtLFJ3UTBwzPUFIWrMjFGbH3mvOFUN0DE64UmF8QemX5dzA==" & vbLf &
        "-----END PUBLIC KEY-----"

    ''' <summary>
    ''' Parse and return the set of feature keys this token claims to
    ''' confer, but ONLY if:
    '''   1. FeatureClaims and FeatureSignature are both populated
    '''   2. The signature verifies against the embedded public key
    '''   3. The claim's LicenceKey matches this token's LicenceKey
    '''   4. The claim has not expired (based on UTC now vs. the expiry
    '''      timestamp embedded in the claim itself)
    ''' Returns an empty set on any failure (malformed, forged, tampered,
    ''' cross-licence claim, expired claim, etc.).
    ''' </summary>
    Public Function VerifiedFeatures() As HashSet(Of String)
        Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Try
            If String.IsNullOrEmpty(FeatureClaims) OrElse String.IsNullOrEmpty(FeatureSignature) Then
                Return result
            End If

            ' Mono has no ECDsa, so BouncyCastle checks the P-256 signature (R||S) against the key.
            Dim pem = FeaturePublicKeyPem.Replace("-----BEGIN PUBLIC KEY-----", "").Replace("-----END PUBLIC KEY-----", "")
            Dim dsa As New Org.BouncyCastle.Crypto.Signers.ECDsaSigner()
            dsa.Init(False, Org.BouncyCastle.Security.PublicKeyFactory.CreateKey(Convert.FromBase64String(pem)))
            Dim data = Encoding.UTF8.GetBytes(FeatureClaims)
            Dim sig = Convert.FromBase64String(FeatureSignature)
            If sig.Length <> 64 OrElse Not dsa.VerifySignature(SHA256.Create().ComputeHash(data),
                    New Org.BouncyCastle.Math.BigInteger(1, sig, 0, 32), New Org.BouncyCastle.Math.BigInteger(1, sig, 32, 32)) Then
                Return result
            End If

            ' Claim format: ELVENIX-FEATURES-1|<Key>|<ExpiresUtcIso8601>|<feat1,feat2,...>
            Dim parts = FeatureClaims.Split("|"c)
            If parts.Length <> 4 OrElse parts(0) <> "ELVENIX-FEATURES-1" Then Return result
            If Not String.Equals(parts(1), LicenceKey, StringComparison.OrdinalIgnoreCase) Then Return result

            Dim expiry As DateTime
            If Not DateTime.TryParseExact(
                parts(2),
                "yyyy-MM-dd'T'HH:mm:ss'Z'",
                CultureInfo.InvariantCulture,
                DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal,
                expiry) Then Return result
            If DateTime.UtcNow >= expiry Then Return result

            For Each part In parts(3).Split(","c)
                If part.Trim().Length > 0 Then result.Add(part.Trim())
            Next
        Catch
            result.Clear()
        End Try
        Return result
    End Function

    ' ── Computed helpers (not serialised) ─────────────────────────
    <JsonIgnore>
    Public ReadOnly Property IsLocallyValid As Boolean
        Get
            Return Date.UtcNow < ValidUntil
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property IsExpiredOrRevoked As Boolean
        Get
            Return Status = "expired" OrElse Status = "revoked"
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property NeedsWarning As Boolean
        Get
            Return Status = "trial" OrElse Status = "warning" OrElse Status = "grace"
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property IsHardStop As Boolean
        Get
            Return IsExpiredOrRevoked AndAlso Not IsLocallyValid
        End Get
    End Property

    ' ── Persistence (licence.json in AppSettings.DataFolder) ──────
    Public Shared Function Load() As LicenceToken
        Try
            If Not File.Exists(StoragePath) Then Return Nothing
            Return JsonSerializer.Deserialize(Of LicenceToken)(
                File.ReadAllText(StoragePath), _options)
        Catch
            Return Nothing
        End Try
    End Function

    Public Sub Save()
        Try
            Dim dir = Path.GetDirectoryName(StoragePath)
            If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
            File.WriteAllText(StoragePath,
                JsonSerializer.Serialize(Me, _options))
        Catch
        End Try
    End Sub

    Public Shared Sub Delete()
        Try
            If File.Exists(StoragePath) Then File.Delete(StoragePath)
        Catch
        End Try
    End Sub

End Class
