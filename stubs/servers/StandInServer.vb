' STAND-IN plumbing shared by the licence-server and consult-ring-server stand-ins: an HttpListener
' on one address that hands each request to Answer and writes back its JSON.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.Json

Public MustInherit Class StandInServer
    Implements IDisposable

    Private ReadOnly _listener As New HttpListener()

    ''' <summary>Listens on <paramref name="prefix"/>, e.g. http://127.0.0.1:8470/.</summary>
    Public Sub Start(prefix As String)
        _listener.Prefixes.Add(If(prefix.EndsWith("/"), prefix, prefix & "/"))
        _listener.Start()
        Task.Run(AddressOf ServeAsync)
    End Sub

    Private Async Function ServeAsync() As Task
        While _listener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = Await _listener.GetContextAsync()
            Catch
                Exit While
            End Try
            Dim status = 200
            Dim reply As Object
            Try
                Dim body As String
                Using reader As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                    body = reader.ReadToEnd()
                End Using
                reply = Answer(ctx.Request, body, status)
            Catch ex As Exception
                status = 400
                reply = Refusal(ex.Message)
            End Try
            Dim bytes = Encoding.UTF8.GetBytes(JsonSerializer.Serialize(reply, reply.GetType()))
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = "application/json"
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        End While
    End Function

    ''' <summary>The JSON answer to one request; <paramref name="status"/> starts at 200.</summary>
    Protected MustOverride Function Answer(request As HttpListenerRequest, body As String, ByRef status As Integer) As Object

    Protected Shared Function Refusal(reason As String) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {{"error", reason}}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub
End Class
