Imports System.Net.Http
Imports System.Text
Imports System.Reflection
Imports System.Text.Json

Public Class LicenceManager

    ' ── Endpoint list: primary first, fallback second ────────────
    ' The LicenceServer setting in the app's config, when set, takes the place of both.
    Private Shared ReadOnly LicenceServer As String = Configuration.ConfigurationManager.AppSettings("LicenceServer")
    Private Shared ReadOnly ApiEndpoints As String() = If(String.IsNullOrWhiteSpace(LicenceServer), {
        "https://license.primary.example",
        "https://license.fallback.example"
    }, {LicenceServer.Trim().TrimEnd("/"c)})

    ' Shared across all instances — HttpClient perf, connection pooling
    Private Shared ReadOnly _httpClient As New HttpClient() With {
        .Timeout = TimeSpan.FromSeconds(15)
    }

    ' Case-insensitive for server responses
    Private Shared ReadOnly _jsonOptions As New JsonSerializerOptions() With {
        .PropertyNameCaseInsensitive = True,
        .WriteIndented = False
    }

    ' ── Client version ────────────────────────────────────────────
    Public Shared Function ClientVersion() As String
        Try
            Return Assembly.GetExecutingAssembly().GetName().Version.ToString()
        Catch
            Return ""
        End Try
    End Function


    ' ── Map server status to LicenceState ─────────────────────────
    Public Shared Function TokenStatusToState(status As String) As LicenceState
        Select Case status.ToLower()
            Case "ok" : Return LicenceState.Active
            Case "trial" : Return LicenceState.Trial
            Case "warning" : Return LicenceState.Warning
            Case "grace" : Return LicenceState.Grace
            Case "expired", "revoked" : Return LicenceState.HardStop
            Case Else : Return LicenceState.HardStop
        End Select
    End Function

    ' ── Activate ──────────────────────────────────────────────────
    Public Shared Async Function ActivateAsync(key As String,
                                                deviceId As String,
                                                locationName As String,
                                                siteName As String) As Task(Of (Token As LicenceToken, [Error] As String))
        Return Await CallApiAsync("activate", key, deviceId, locationName, siteName)
    End Function

    ' ── Check-in ──────────────────────────────────────────────────
    Public Shared Async Function CheckInAsync(key As String,
                                               Optional deviceId As String = "",
                                               Optional locationName As String = "",
                                               Optional siteName As String = "") As Task(Of (Token As LicenceToken, [Error] As String))
        Return Await CallApiAsync("checkin", key, deviceId, locationName, siteName)
    End Function

    ' ── Shared API call helper (tries primary then fallback) ──────
    ' Returns (Token, Error):
    '   Token set  → success; caller should sign in
    '   Token null → Error describes why the call failed
    Private Shared Async Function CallApiAsync(endpoint As String,
                                                key As String,
                                                Optional deviceId As String = "",
                                                Optional locationName As String = "",
                                                Optional siteName As String = "") As Task(Of (Token As LicenceToken, [Error] As String))
        Dim body As String = JsonSerializer.Serialize(New With {
            .Key = key,
            .DeviceId = deviceId,
            .LocationName = locationName,
            .SiteName = siteName,
            .LocalAddresses = NetworkManager.LocalAddressList(),
            .ClientVersion = ClientVersion()
        })

        Dim lastError As String = "Could not connect to the licence server."

        ' Try each endpoint in order. Return on first definitive answer
        ' (success, or 401/404 from the server).
        ' Otherwise continue to the next endpoint.
        For Each baseUrl As String In ApiEndpoints
            Try
                Dim url As String = $"{baseUrl}/api/{endpoint}"
                Dim content = New StringContent(body, Encoding.UTF8, "application/json")
                Dim response = Await _httpClient.PostAsync(url, content)
                Dim responseBody As String = Await response.Content.ReadAsStringAsync()

                If response.IsSuccessStatusCode Then
                    Dim token = JsonSerializer.Deserialize(Of LicenceToken)(responseBody, _jsonOptions)
                    If token IsNot Nothing Then
                        token.Save()
                        Return (token, "")
                    End If
                Else
                    Try
                        Dim json = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(responseBody, _jsonOptions)
                        If json IsNot Nothing AndAlso json.ContainsKey("error") Then
                            lastError = json("error")
                        End If
                    Catch
                    End Try

                    ' Server definitively rejected — no point trying the fallback
                    If response.StatusCode = Net.HttpStatusCode.Unauthorized OrElse
                       response.StatusCode = Net.HttpStatusCode.NotFound Then
                        Return (Nothing, lastError)
                    End If
                End If

            Catch ex As TaskCanceledException
                lastError = "Connection timed out."
            Catch ex As HttpRequestException
                lastError = "Network error — check your internet connection."
            Catch
                lastError = "Unexpected error contacting licence server."
            End Try
        Next

        Return (Nothing, lastError)
    End Function

    ' ── Load, verify and return current licence state ─────────────
    Public Shared Async Function ValidateAsync() As Task(Of (State As LicenceState, Token As LicenceToken, Message As String))
        Dim token As LicenceToken = LicenceToken.Load()

        If token Is Nothing Then
            Return (LicenceState.NotActivated, Nothing, "")
        End If

        If token.IsLocallyValid Then
            ' Token is still within ValidUntil — trust it.
            Dim state = TokenStatusToState(token.Status)
            Return (state, token, token.Message)
        End If

        ' Token is past ValidUntil — attempt a silent checkin to get a
        ' fresh status/validUntil from the server.
        Dim settings = AppSettings.Load()
        Dim deviceId = If(settings IsNot Nothing, settings.DeviceId, "")
        Dim locationName = If(settings IsNot Nothing, settings.LocationName, "")

        Dim result = Await CheckInAsync(token.LicenceKey, deviceId, locationName, token.SiteName)

        If result.Token IsNot Nothing Then
            Dim state = TokenStatusToState(result.Token.Status)
            Return (state, result.Token, result.Token.Message)
        End If

        ' No fresh grant and our local copy is past ValidUntil.
        ' Do not extend or leave the app runnable — force re-activation.
        Return (LicenceState.HardStop, token, "Your licence could not be verified. Please check your internet connection or contact support@licensing.example")
    End Function

End Class
