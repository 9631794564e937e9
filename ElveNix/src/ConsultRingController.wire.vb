' Handles the network side of the ring: polling the ring endpoint, posting user actions, and
' reading the agent key from a file. Each request refreshes the key before building its request.
' Any result that arrives after the generation changed is thrown away. Polls reschedule themselves
' from the answer. Actions apply a returned consult straight away and report failures in a message
' box.
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Windows.Forms

Partial Public NotInheritable Class ConsultRingController

    ''' <summary>
    ''' When a key is held, it is re-read after 30 minutes. When none is held, the read is retried
    ''' every 2 minutes.
    ''' </summary>
    Private Async Function RefreshKeyAsync() As Task
        If _keyPath = "" Then
            _key = ""
            Exit Function
        End If

        Dim ageMin = (Date.Now - _keyReadAt).TotalMinutes
        If (_key <> "" AndAlso ageMin < 30) OrElse (_key = "" AndAlso ageMin < 2) Then Exit Function

        ' The attempt time is stamped before reading, so a slow or failing read is not retried on
        ' the next request.
        _keyReadAt = Date.Now
        Dim path = _keyPath
        ' The read runs in the background and is bounded to 5 s. On timeout or failure the
        ' previous key stays, and a read that finishes late is ignored.
        Dim read = Task.Run(Function() IO.File.ReadAllText(path).Trim())
        Dim first = Await Task.WhenAny(read, Task.Delay(5000))
        If first Is read AndAlso read.Status = TaskStatus.RanToCompletion Then
            _key = read.Result
        ElseIf read.IsFaulted Then
            Log("agent key not read: " & read.Exception.GetBaseException().Message)
        Else
            Log("agent key not read: " & path & " did not answer in 5 s")
        End If
    End Function

    Private Async Sub OnPollTick(sender As Object, e As EventArgs)
        ' The timer is stopped while the poll awaits, so polls never overlap. The Finally block
        ' restarts it.
        _pollTimer.Stop()
        Dim gen = _gen
        Dim nextDelay As Integer = 30
        Try
            If _enabled AndAlso _http IsNot Nothing Then
                If _standby() Then
                    ' On standby the network is skipped, the consult is dropped, and the next
                    ' check comes in 10 s.
                    nextDelay = 10
                    SetAnswer(False, Nothing)
                Else
                    Await RefreshKeyAsync()
                    If gen = _gen Then
                        Dim body As String
                        Using req = NewRequest(HttpMethod.Get, RingAddress("/api/desk/ring"))
                            Using resp = Await _http.SendAsync(req)
                                body = Await resp.Content.ReadAsStringAsync()
                                ' Exit Sub still runs the Finally block, and its generation check
                                ' keeps a stale poll from rescheduling.
                                If gen <> _gen Then Exit Sub
                                If Not resp.IsSuccessStatusCode Then
                                    ' A non-success status is thrown so the catch logs it and
                                    ' falls back to 30 s.
                                    Throw New HttpRequestException(
                                        CInt(resp.StatusCode) & " " & ErrorText(body))
                                End If
                            End Using
                        End Using
                        nextDelay = ReadAnswer(body)
                        _lastOk = Date.Now
                    End If
                End If
            End If
        Catch ex As Exception
            Log("ask failed: " & ex.GetBaseException().Message)
            nextDelay = 30
        Finally
            If _enabled AndAlso gen = _gen AndAlso Not _disposed Then
                ' The delay is clamped to 3–300 s. For example, poll 1 gives 3 s and poll 600
                ' gives 300 s.
                _pollTimer.Interval = Math.Max(3, Math.Min(300, nextDelay)) * 1000
                _pollTimer.Start()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Posts {id, what} plus any extra keys, which overwrite same-named keys, for the consult
    ''' current at call time. A consult in the reply is applied at once rather than waiting for the
    ''' next poll.
    ''' </summary>
    Private Async Function ActAsync(what As String, Optional extra As Dictionary(Of String, Object) = Nothing) As Task
        Dim c = _consult
        If c Is Nothing OrElse _http Is Nothing Then Exit Function
        Dim body = New Dictionary(Of String, Object) From {{"id", c.Id}, {"what", what}}
        If extra IsNot Nothing Then
            For Each kv In extra
                body(kv.Key) = kv.Value
            Next
        End If
        Dim gen = _gen
        Dim failed As String = ""
        Try
            Await RefreshKeyAsync()
            Using req = NewRequest(HttpMethod.Post, RingAddress("/api/desk/ring/act"))
                req.Content = New StringContent(JsonSerializer.Serialize(body),
                                                Encoding.UTF8, "application/json")
                Using resp = Await _http.SendAsync(req)
                    Dim txt = Await resp.Content.ReadAsStringAsync()
                    If gen <> _gen Then Exit Function
                    If Not resp.IsSuccessStatusCode Then
                        failed = ErrorText(txt)
                    Else
                        Using doc = JsonDocument.Parse(txt)
                            Dim nc As JsonElement
                            If doc.RootElement.TryGetProperty("consult", nc) Then
                                Dim parsed = ParseConsult(nc)
                                If parsed IsNot Nothing Then SetAnswer(True, parsed)
                            End If
                        End Using
                    End If
                End Using
            End Using
        Catch ex As Exception
            failed = ex.GetBaseException().Message
        End Try
        If failed <> "" Then
            Log("act " & what & " failed: " & failed)
            ' Failures are shown to the user as well as logged. Results that arrive after the
            ' generation changed are dropped silently.
            MessageBox.Show(_globe, "The consult ring could not do that:" & vbCrLf & vbCrLf & failed,
                            "ElveNix — Consult ring", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Function

    ''' <summary>
    ''' A non-empty template name saves the edited segments as a named template, optionally for the
    ''' consult type. Otherwise the segments apply to this consult only. Cancelling sends nothing.
    ''' </summary>
    Private Async Function EditSegmentsAsync() As Task
        Dim c = _consult
        If c Is Nothing Then Exit Function
        Dim segs As List(Of Dictionary(Of String, Object)) = Nothing
        Dim tplName As String = ""
        Dim forType As Boolean = False
        Using dlg As New RingSegmentsDialog(c)
            If dlg.ShowDialog(_globe) <> DialogResult.OK Then Exit Function
            segs = dlg.Segments
            tplName = dlg.TemplateName
            forType = dlg.ForType
        End Using
        If tplName <> "" Then
            Await ActAsync("save_template", New Dictionary(Of String, Object) From {
                {"segs", segs}, {"name", tplName}, {"for_type", forType}})
        Else
            Await ActAsync("segs", New Dictionary(Of String, Object) From {
                {"segs", segs}})
        End If
    End Function
End Class
