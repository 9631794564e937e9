' The station's settings. Load reads settings.json from DataFolder and lays the user's own ring
' choices (user.json in UserFolder) over it; a new install gets its SenderID and DeviceId once,
' and they are saved at once so they stay.
Imports System.IO
Imports System.Text.Json

Public Class AppSettings
    Public Property LocationName As String = ""
    Public Property AlertMessage As String = "MEDICAL EMERGENCY — Please respond immediately"
    Public Property AudioFilePath As String = ""
    Public Property AlertVolume As Integer = 100
    Public Property TransparencyPercent As Integer = 100
    Public Property RipplesEnabled As Boolean = True
    Public Property LightGlobe As Boolean
    Public Property ShowConsultRing As Boolean = True
    Public Property RingPulse As String = ""
    Public Property AssistEnabled As Boolean
    Public Property AssistTargets As New List(Of StationRef)
    Public Property AssistMessage As String = "Assistance needed — please come when you can"
    Public Property PeerAddresses As String = ""
    Public Property ButtonLocations As New List(Of ButtonLocation)
    Public Property HideGlobe As Boolean
    Public Property SenderID As String = ""
    Public Property DeviceId As String = ""
    Public Property FirstRun As Boolean = True
    Public Property ButtonSize As Integer = 120
    Public Property ButtonLeft As Integer = -1
    Public Property ButtonTop As Integer = -1

    Public Shared ReadOnly Property DataFolder As String =
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ElveNix")
    Public Shared ReadOnly Property UserFolder As String =
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ElveNix")

    Private Shared ReadOnly Property SettingsPath As String = Path.Combine(DataFolder, "settings.json")
    Private Shared ReadOnly Property UserPath As String = Path.Combine(UserFolder, "user.json")

    ''' <summary>The saved settings, or defaults where none are saved or the file is unreadable.</summary>
    Public Shared Function Load() As AppSettings
        Dim s As AppSettings = Nothing
        Try
            If File.Exists(SettingsPath) Then s = JsonSerializer.Deserialize(Of AppSettings)(File.ReadAllText(SettingsPath))
        Catch
        End Try
        If s Is Nothing Then s = New AppSettings()
        Try
            If File.Exists(UserPath) Then
                Dim u = JsonDocument.Parse(File.ReadAllText(UserPath)).RootElement
                s.ShowConsultRing = u.GetProperty("ShowConsultRing").GetBoolean()
                s.RingPulse = u.GetProperty("RingPulse").GetString()
            End If
        Catch
        End Try
        If String.IsNullOrEmpty(s.SenderID) OrElse String.IsNullOrEmpty(s.DeviceId) Then
            If String.IsNullOrEmpty(s.SenderID) Then s.SenderID = Guid.NewGuid().ToString("N")
            If String.IsNullOrEmpty(s.DeviceId) Then s.DeviceId = Guid.NewGuid().ToString()
            s.Save()
        End If
        Return s
    End Function

    ''' <summary>Writes the station's settings to settings.json; False when the folder cannot be written.</summary>
    Public Function Save() As Boolean
        Try
            Directory.CreateDirectory(DataFolder)
            File.WriteAllText(SettingsPath, JsonSerializer.Serialize(Me))
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Writes this user's ring choices to user.json.</summary>
    Public Sub SaveUser()
        Try
            Directory.CreateDirectory(UserFolder)
            File.WriteAllText(UserPath, JsonSerializer.Serialize(New With {ShowConsultRing, RingPulse}))
        Catch
        End Try
    End Sub
End Class
