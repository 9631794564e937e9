' Helpers shared by the tests: waiting while window messages are pumped, reaching private members,
' handing a station a datagram's text as its listener does, a station that notes what it hears,
' and answering the message boxes that a step opens.
Imports System.Collections.Concurrent
Imports System.Reflection

Module TestHelpers

    Private Const Any As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic

    ''' <summary>Pumps window messages until <paramref name="condition"/> holds or the time is up.</summary>
    Function WaitFor(condition As Func(Of Boolean), Optional ms As Integer = 5000) As Boolean
        Dim clock = Stopwatch.StartNew()
        Do
            Application.DoEvents()
            If condition() Then Return True
            Threading.Thread.Sleep(20)
        Loop While clock.ElapsedMilliseconds < ms
        Return condition()
    End Function

    Function Field(target As Object, name As String) As Object
        Return target.GetType().GetField(name, Any).GetValue(target)
    End Function

    Sub SetField(target As Object, name As String, value As Object)
        target.GetType().GetField(name, Any).SetValue(target, value)
    End Sub

    Function Run(target As Object, name As String, ParamArray args As Object()) As Object
        Return target.GetType().GetMethod(name, Any).Invoke(target, args)
    End Function

    ''' <summary>Gives <paramref name="network"/> a datagram's text as its listener does once it
    ''' has passed the socket.</summary>
    Sub Deliver(network As NetworkManager, message As String)
        Run(network, "ParseAndRaiseEvent", message, Net.IPAddress.Loopback)
    End Sub

    ''' <summary>The open forms of type <typeparamref name="T"/>.</summary>
    Function OpenForms(Of T As Form)() As List(Of T)
        Return Application.OpenForms.OfType(Of T)().ToList()
    End Function

    ''' <summary>Runs <paramref name="action"/>, pressing Yes or OK on every message box it opens;
    ''' returns their captions.</summary>
    Function AnswerBoxes(action As Action) As List(Of String)
        Dim captions As New List(Of String)
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                        captions.Add(box.Text)
                        box.Controls.OfType(Of Button)().First(Function(b) b.Text = "Yes" OrElse b.Text = "OK").PerformClick()
                    Next
                End Sub
            timer.Start()
            action()
        End Using
        Return captions
    End Function

    ''' <summary>A station on the test network that notes each message it hears, as text.</summary>
    Class Station
        Implements IDisposable

        Public ReadOnly Network As NetworkManager
        Public ReadOnly Heard As New ConcurrentQueue(Of String)

        Sub New(id As String, Optional listen As Boolean = True)
            Network = New NetworkManager(id)
            AddHandler Network.EmergencyReceived, Sub(s, e) Heard.Enqueue($"EMERGENCY {e.SenderID} {e.Location} {e.AlertMessage} {e.AlertID}")
            AddHandler Network.CancellationReceived, Sub(s, e) Heard.Enqueue($"CANCEL {e.SenderID} {e.Location} {e.AlertID}")
            AddHandler Network.RespondingReceived, Sub(s, e) Heard.Enqueue($"RESPONDING {e.ResponderID} {e.TargetSenderID} {e.ResponderLocation}")
            AddHandler Network.RespondedReceived, Sub(s, e) Heard.Enqueue($"RESPONDED {e.SenderID} {e.Location}")
            AddHandler Network.HeartbeatReceived, Sub(s, e) Heard.Enqueue($"HEARTBEAT {e.SenderID} {e.Location}")
            AddHandler Network.AssistRequestReceived, Sub(s, e) Heard.Enqueue($"ASSIST {e.SenderID} {e.Location} {e.RequestID} {String.Join(",", e.Targets)} {e.Message}")
            AddHandler Network.AssistAckReceived, Sub(s, e) Heard.Enqueue($"ASSIST_ACK {e.SenderID} {e.RequestID} {e.Location} {e.RequesterID}")
            AddHandler Network.AssistDeclineReceived, Sub(s, e) Heard.Enqueue($"ASSIST_DECLINE {e.SenderID} {e.RequestID} {e.Location} {e.RequesterID}")
            AddHandler Network.AssistCancelReceived, Sub(s, e) Heard.Enqueue($"ASSIST_CANCEL {e.SenderID} {e.RequestID}")
            AddHandler Network.LicenceQueryReceived, Sub(s, e) Heard.Enqueue($"LICENCE_QUERY {e}")
            AddHandler Network.LicenceOfferReceived, Sub(s, e) Heard.Enqueue($"LICENCE_OFFER {e.SenderID} {e.MaskedKey} {e.SiteName} {e.FullKey} {e.Location}")
            If listen Then Network.StartListening()
        End Sub

        ''' <summary>Waits for a message heard that starts with <paramref name="start"/>; Nothing if none comes.</summary>
        Function WaitHeard(start As String, Optional ms As Integer = 5000) As String
            Dim found As String = Nothing
            WaitFor(Function()
                        found = Heard.FirstOrDefault(Function(m) m.StartsWith(start))
                        Return found IsNot Nothing
                    End Function, ms)
            Return found
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Network.Dispose()
        End Sub
    End Class
End Module
