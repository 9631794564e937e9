' STAND-IN for the licence server, which cannot be reached from here. It answers every POST under
' /api/ (activate, checkin, a trial) the way LicenceManager reads the real server's answers, and
' always refuses: 401 with {"error": reason}. It grants no licence and makes no token.
Imports System.Net
Imports System.Text.Json

Public Class LicenceServer
    Inherits StandInServer

    Protected Overrides Function Answer(request As HttpListenerRequest, body As String, ByRef status As Integer) As Object
        If request.HttpMethod <> "POST" OrElse Not request.Url.AbsolutePath.StartsWith("/api/") Then
            status = 404
            Return Refusal("No such call.")
        End If
        Dim key = ""
        Try
            key = JsonDocument.Parse(body).RootElement.GetProperty("Key").GetString()
        Catch
        End Try
        status = 401
        Return Refusal(If(String.IsNullOrWhiteSpace(key), "No licence key was sent.",
                          $"Licence key {key} is not recognised."))
    End Function
End Class
