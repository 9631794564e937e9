' STAND-IN for the consult-ring server, which cannot be reached from here. It keeps consults and
' segment templates in memory and answers GET /api/desk/ring and POST /api/desk/ring/act with the
' JSON fields ConsultRingController reads, applying each act so that the next poll shows it. Open
' starts a consult, as the clinical system would; the newest open consult is the one on the ring.
Imports System.Net
Imports System.Text.Json

Public Class RingServer
    Inherits StandInServer

    Private Class Consult
        Public Id As String = Guid.NewGuid().ToString("N")
        Public BookedMin As Integer
        Public TypeName As String
        Public Source As String = ""
        Public Hidden As Boolean
        Public Segs As New List(Of (Name As String, Minutes As Integer))
        Public ReadOnly Clock As Stopwatch = Stopwatch.StartNew()
    End Class

    Private Class Template
        Public Id As String = Guid.NewGuid().ToString("N")
        Public Name As String
        Public ForType As String
        Public Segs As List(Of (Name As String, Minutes As Integer))
    End Class

    Private ReadOnly _consults As New List(Of Consult)
    Private ReadOnly _templates As New List(Of Template)
    Private ReadOnly _agentKey As String

    ''' <summary>With an <paramref name="agentKey"/>, requests must carry it in X-Vault-Agent-Key.</summary>
    Public Sub New(Optional agentKey As String = "")
        _agentKey = agentKey
    End Sub

    ''' <summary>Opens a consult of <paramref name="bookedMin"/> minutes, with the segments of a
    ''' template saved for its type, and returns its id.</summary>
    Public Function Open(bookedMin As Integer, typeName As String) As String
        Dim c As New Consult With {.BookedMin = bookedMin, .TypeName = typeName}
        SyncLock _consults
            Dim tpl = _templates.LastOrDefault(Function(t) t.ForType <> "" AndAlso t.ForType = typeName)
            If tpl IsNot Nothing Then c.Segs.AddRange(tpl.Segs) : c.Source = tpl.Name
            _consults.Add(c)
        End SyncLock
        Return c.Id
    End Function

    Protected Overrides Function Answer(request As HttpListenerRequest, body As String, ByRef status As Integer) As Object
        If _agentKey <> "" AndAlso request.Headers("X-Vault-Agent-Key") <> _agentKey Then
            status = 401
            Return Refusal("The agent key was refused.")
        End If
        SyncLock _consults
            Select Case request.HttpMethod & " " & request.Url.AbsolutePath
                Case "GET /api/desk/ring"
                    Dim current = _consults.LastOrDefault()
                    Dim reply As New Dictionary(Of String, Object) From {
                        {"ok", True}, {"on", current IsNot Nothing}, {"tab", False}, {"poll", 5},
                        {"prefs", New Dictionary(Of String, Object) From {{"pulse", "screen"}}},
                        {"templates", _templates.Select(Function(t) New Dictionary(Of String, Object) From {
                            {"id", t.Id}, {"name", t.Name}}).ToList()}}
                    If current IsNot Nothing Then reply("consult") = Describe(current)
                    Return reply
                Case "POST /api/desk/ring/act"
                    Return Act(JsonDocument.Parse(body).RootElement, status)
            End Select
        End SyncLock
        status = 404
        Return Refusal("No such call.")
    End Function

    Private Function Act(req As JsonElement, ByRef status As Integer) As Object
        Dim id = req.GetProperty("id").GetString()
        Dim c = _consults.FirstOrDefault(Function(x) x.Id = id)
        If c Is Nothing Then
            status = 404
            Return Refusal("That consult is no longer open.")
        End If
        Select Case req.GetProperty("what").GetString()
            Case "pause" : c.Clock.Stop()
            Case "resume" : c.Clock.Start()
            Case "hide" : c.Hidden = True
            Case "show" : c.Hidden = False
            Case "plain"
                c.Segs.Clear()
                c.Source = ""
            Case "template"
                Dim tplId = req.GetProperty("tpl").GetString()
                Dim tpl = _templates.FirstOrDefault(Function(t) t.Id = tplId)
                If tpl Is Nothing Then
                    status = 404
                    Return Refusal("That template no longer exists.")
                End If
                c.Segs = New List(Of (Name As String, Minutes As Integer))(tpl.Segs)
                c.Source = tpl.Name
            Case "segs"
                c.Segs = ReadSegs(req)
                c.Source = ""
            Case "save_template"
                Dim tpl As New Template With {.Name = req.GetProperty("name").GetString(), .Segs = ReadSegs(req),
                    .ForType = If(req.GetProperty("for_type").GetBoolean(), c.TypeName, "")}
                _templates.Add(tpl)
                c.Segs = New List(Of (Name As String, Minutes As Integer))(tpl.Segs)
                c.Source = tpl.Name
            Case Else
                status = 400
                Return Refusal("Unknown act.")
        End Select
        Return New Dictionary(Of String, Object) From {{"ok", True}, {"consult", Describe(c)}}
    End Function

    Private Shared Function ReadSegs(req As JsonElement) As List(Of (Name As String, Minutes As Integer))
        Return req.GetProperty("segs").EnumerateArray().
            Select(Function(s) (s.GetProperty("n").GetString(), s.GetProperty("m").GetInt32())).ToList()
    End Function

    ''' <summary>The consult as the controller parses it: raw segments as given, and segs with their
    ''' start and end in seconds from the consult's start.</summary>
    Private Shared Function Describe(c As Consult) As Dictionary(Of String, Object)
        Dim segs As New List(Of Dictionary(Of String, Object))
        Dim startS = 0
        For Each s In c.Segs
            segs.Add(New Dictionary(Of String, Object) From {
                {"n", s.Name}, {"m", s.Minutes}, {"a", startS}, {"b", startS + s.Minutes * 60}})
            startS += s.Minutes * 60
        Next
        Return New Dictionary(Of String, Object) From {
            {"id", c.Id}, {"booked", c.BookedMin}, {"elapsed", Math.Round(c.Clock.Elapsed.TotalSeconds, 1)},
            {"paused", Not c.Clock.IsRunning}, {"type", c.TypeName}, {"src", c.Source},
            {"hidden", c.Hidden}, {"demo", False}, {"segs", segs},
            {"raw", c.Segs.Select(Function(s) New Dictionary(Of String, Object) From {{"n", s.Name}, {"m", s.Minutes}}).ToList()}}
    End Function
End Class
