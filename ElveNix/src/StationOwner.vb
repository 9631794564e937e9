' Decides which session shows the ring through a machine-wide named mutex, plus a named auto-reset
' event the console session sets to ask for the station. The constructor tries to take the mutex
' at once. A Windows Forms timer then polls every two seconds: the owner releases when the request
' is set and it is not the console session, and the others take the mutex when it is free or, if
' they are the console, raise the request again. OwnershipChanged fires after each change. Polls
' run on the thread that created the timer, which is the thread that took the mutex, as
' ReleaseMutex requires.
Imports System
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms
Imports System.Security.AccessControl

''' The station has exactly one owner across every session on the machine.
''' A Global\ mutex holds the ownership; a waiting console session sets an
''' event, and the holder hands over the next time it polls.
Public NotInheritable Class StationOwner
    Implements IDisposable

    Const MUTEX_NAME As String = "Global\ElveNix"
    Const WANT_NAME As String = "Global\ElveNix.Want"
    Const POLL_MS As Integer = 2000

    <DllImport("kernel32.dll")>
    Private Shared Function WTSGetActiveConsoleSessionId() As UInteger
    End Function

    Public Event OwnershipChanged As EventHandler

    Private _mutex As Mutex
    Private _want As EventWaitHandle
    Private _owns As Boolean
    Private ReadOnly _timer As System.Windows.Forms.Timer
    Private ReadOnly _mySession As Integer

    Public Sub New()
        _mySession = Process.GetCurrentProcess().SessionId
        Try
            ' The station is machine-wide: both names live in the shared
            ' session namespace, open to everyone so the other account's
            ' process opens the same objects, not session-local ones of its own.
            Dim everyone As New Security.Principal.SecurityIdentifier(
                Security.Principal.WellKnownSidType.WorldSid, Nothing)
            Dim msec As New Security.AccessControl.MutexSecurity()
            msec.AddAccessRule(New Security.AccessControl.MutexAccessRule(
                everyone, Security.AccessControl.MutexRights.Synchronize Or Security.AccessControl.MutexRights.Modify,
                Security.AccessControl.AccessControlType.Allow))
            Dim isNew As Boolean
            _mutex = MutexAcl.Create(False, MUTEX_NAME, isNew, msec)
            Dim wsec As New Security.AccessControl.EventWaitHandleSecurity()
            wsec.AddAccessRule(New Security.AccessControl.EventWaitHandleAccessRule(
                everyone, Security.AccessControl.EventWaitHandleRights.Synchronize Or Security.AccessControl.EventWaitHandleRights.Modify,
                Security.AccessControl.AccessControlType.Allow))
            _want = EventWaitHandleAcl.Create(False, EventResetMode.AutoReset, WANT_NAME, isNew, wsec)
            _owns = TryTake()
            ' A console session that could not take the station asks for it straight away.
            If Not _owns AndAlso IsConsoleSession() Then _want.Set()
        Catch
            If _mutex IsNot Nothing Then _mutex.Dispose() : _mutex = Nothing
            If _want IsNot Nothing Then _want.Dispose() : _want = Nothing
            ' With no coordinator the timer is never started, so this session stays owner for its
            ' whole life.
            _owns = True 'no coordinator: run as the owner
        End Try
        _timer = New System.Windows.Forms.Timer()
        _timer.Interval = POLL_MS
        AddHandler _timer.Tick, AddressOf Poll
        If _mutex IsNot Nothing Then _timer.Start()
    End Sub

    Public ReadOnly Property Owns As Boolean
        Get
            Return _owns
        End Get
    End Property

    Private Function IsConsoleSession() As Boolean
        Return WTSGetActiveConsoleSessionId() = _mySession
    End Function

    Private Function TryTake() As Boolean
        Try
            Return _mutex.WaitOne(0)
        Catch ex As AbandonedMutexException
            ' An abandoned mutex is still acquired by the wait, so it counts as taken.
            Return True
        End Try
    End Function

    Private Sub Poll(sender As Object, e As EventArgs)
        Try
            If _owns Then
                ' A waiting console session asked for the station; hand over.
                If _want.WaitOne(0) AndAlso Not IsConsoleSession() Then
                    _mutex.ReleaseMutex()
                    _owns = False
                    RaiseEvent OwnershipChanged(Me, EventArgs.Empty)
                End If
            ElseIf TryTake() Then
                _owns = True
                RaiseEvent OwnershipChanged(Me, EventArgs.Empty)
            ElseIf IsConsoleSession() Then
                _want.Set()
            End If
        Catch
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Stop()
        _timer.Dispose()
        Try
            ' Releases only while held, so the next poll in another session can take the station;
            ' failures are ignored so disposal always finishes.
            If _owns AndAlso _mutex IsNot Nothing Then _mutex.ReleaseMutex()
        Catch
        End Try
        If _mutex IsNot Nothing Then _mutex.Dispose()
        If _want IsNot Nothing Then _want.Dispose()
    End Sub
End Class
