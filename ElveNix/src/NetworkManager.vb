Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class NetworkManager
    Implements IDisposable

    Public Const UDP_PORT As Integer = 45678
    Private Const BROADCAST_IP As String = "255.255.255.255"

    'The Virtual Private Network (VPN) guard. In a company running desktop ElveNix, employees often
    'connect over a VPN (Windows calls it a "Ras"/"WAN Miniport" adapter). If a VPN bridges the sending and
    'responding offices' subnets, every subnet directed broadcast leaks to the other site, leading to
    '"received from other networks" cross-alerts. VPN adapters are therefore excluded by default, and a
    'centrally-distributed peer list (for intended child-site VPN links) carries the only unicast targets
    'that still cross a VPN.

    Private ReadOnly _mySenderID As String
    Private _suspended As Boolean = False

    '--- The VPN guard state. Peer addresses can be literal IPs or host names; host names are
    '    resolved periodically (off the send path) so hand-maintained DNS records for off-site hosts work. ---
    Private Const LEARNED_PEER_TTL_S As Integer = 60
    Private Const HOST_RESOLVE_EVERY_S As Integer = 120
    Private ReadOnly _peerLock As New Object()
    Private _peerLiterals As New List(Of System.Net.IPAddress)()
    Private _peerHostNames As New List(Of String)()
    Private _peerResolved As New List(Of Net.IPAddress)()
    Private _serverPeers As New List(Of Net.IPAddress)()
    Private _lastHostResolve As DateTime = DateTime.MinValue
    Private ReadOnly _learnedPeers As New Dictionary(Of String, DateTime)()

    '--- The VPN allowance. See ListenLoop's IsFromLocalNetwork check. Default off. ---
    Private _allowVpn As Boolean = False

    'The subnets/interfaces ElveNix is allowed to receive/send on (see IsFromLocalNetwork). ---
    Private _allowedIfaces As Dictionary(Of Integer, List(Of KeyValuePair(Of IPAddress, IPAddress))) =
        New Dictionary(Of Integer, List(Of KeyValuePair(Of IPAddress, IPAddress)))()
    Private _subnetTargets As List(Of KeyValuePair(Of IPAddress, IPAddress)) =
        New List(Of KeyValuePair(Of IPAddress, IPAddress))()
    Private _subnetsAt As DateTime = DateTime.MinValue
    Private Const SUBNET_REFRESH_S As Integer = 30

    'The user's VPN allowance setting. Changing it invalidates the cached subnet list. ---
    Public Property AllowVpn As Boolean
        Get
            Return _allowVpn
        End Get
        Set(ByVal value As Boolean)
            If value <> _allowVpn Then
                _allowVpn = value
                _subnetsAt = DateTime.MinValue
                'Also forget any VPN peers learned while the allowance was on, so a fresh opt-in starts from
                'the centrally-distributed list only. ---
                If Not value Then
                    SyncLock _peerLock
                        _learnedPeers.Clear()
                    End SyncLock
                End If
            End If
        End Set
    End Property

    '--- The small de-duplication guard: a single send can arrive twice over several network
    '    paths, so drop a byte-identical datagram seen again within the window. ---
    Private ReadOnly _recentLock As New Object()
    Private ReadOnly _recentMessages As New Dictionary(Of String, DateTime)()
    Private Const DUPLICATE_WINDOW_MS As Integer = 1500

    Private _listener As UdpClient
    Private _listenThread As Thread
    Private _isRunning As Boolean = False
    Public ReadOnly Property IsSuspended As Boolean
        Get
            Return _suspended
        End Get
    End Property
    '#Region "Events"
    Public Event EmergencyReceived As EventHandler(Of EmergencyEventArgs)
    Public Event CancellationReceived As EventHandler(Of EmergencyEventArgs)
    Public Event RespondingReceived As EventHandler(Of RespondingEventArgs)
    Public Event HeartbeatReceived As EventHandler(Of HeartbeatEventArgs)
    Public Event RespondedReceived As EventHandler(Of HeartbeatEventArgs)
    '--- Raised when a Licence offer is received from another machine on the LAN. ---
    Public Event LicenceOfferReceived As EventHandler(Of LicenceOfferEventArgs)
    '--- Raised when a 'Need an Extra Pair of Eyes' assist request arrives from a colleague. ---
    Public Event AssistRequestReceived As EventHandler(Of AssistEventArgs)
    Public Event AssistAckReceived As EventHandler(Of AssistEventArgs)
    Public Event AssistDeclineReceived As EventHandler(Of AssistEventArgs)
    Public Event AssistCancelReceived As EventHandler(Of AssistEventArgs)
    Public Event LicenceQueryReceived As EventHandler(Of String)

    Public Sub New(ByVal mySenderID As String)
        _mySenderID = mySenderID
    End Sub

    '--- Suspends network activity (UDP sending and listening). It stops the Listener Thread. ---
    Public Sub Suspend()
        _suspended = True
        _isRunning = False
        Dim oldListener = _listener
        _listener = Nothing
        Try
            oldListener?.Close()
        Catch
        End Try
    End Sub

    '--- Restarts network activity. The UDP Listener Thread is restarted. ---
    Public Sub [Resume]()
        If Not _suspended Then Return
        _suspended = False
        StartListening()
    End Sub

    '--- Binds the UDP port and starts the background listener Thread. ---
    Public Sub StartListening()
        If _suspended Then Return
        Try
            _listener = New UdpClient()
            _listener.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            '--- Bind to the UDP port, and allow Broadcast messages on the network. ---
            _listener.Client.Bind(New IPEndPoint(IPAddress.Any, UDP_PORT))
            _listener.EnableBroadcast = True
            '--- Request the incoming datagram's interface index (needed to identify the source NIC
            '    for the VPN guard). Best-effort: if it's unsupported here, the code paths handle a
            '    non-identified interface gracefully. ---
            Try
                _listener.Client.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.PacketInformation, True)
            Catch
            End Try
            _isRunning = True
            Dim activeClient = _listener
            '--- Start the Listener Thread. ---
            _listenThread = New Thread(Sub() ListenLoop(activeClient)) With {
                .IsBackground = True,
                .Name = "ElveNix-UDPListener"
            }
            _listenThread.Start()
        Catch ex As Exception
            MessageBox.Show($"Could not start network listener on UDP port {UDP_PORT}.{vbCrLf}" &
                            $"This PC will NOT receive alerts from others.{vbCrLf}{vbCrLf}Error: {ex.Message}{vbCrLf}{vbCrLf}" &
                            "Check that Windows Firewall allows ElveNix (see the setup guide at setup.example/setup-guide).",
                            "Network Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    '--- The listener Thread. It runs until stopped or until the listener it was started with is replaced. ---
    Private Sub ListenLoop(ByVal client As UdpClient)
        Dim buffer(65535) As Byte
        '--- Loop and listen, whilst checking for the correct listener instance. ---
        While _isRunning AndAlso client Is _listener
            Try
                Dim remoteEP As EndPoint = New IPEndPoint(IPAddress.Any, 0)
                Dim flags As SocketFlags = SocketFlags.None
                Dim ipInfo As IPPacketInformation
                '--- Receive with control info so the datagram's interface can be identified. ---
                Dim bytesRead As Integer
                Try
                    bytesRead = client.Client.ReceiveMessageFrom(buffer, 0, buffer.Length, flags,
                                                                 remoteEP, ipInfo)
                Catch ex As NotImplementedException
                    '--- Where the runtime lacks control info, receive plainly; the interface stays unknown (0). ---
                    bytesRead = client.Client.ReceiveFrom(buffer, remoteEP)
                End Try
                Dim fromIP = DirectCast(remoteEP, IPEndPoint).Address
                '--- The VPN guard: drop datagrams arriving over the VPN tunnel unless allowed. ---
                If Not _allowVpn AndAlso Not IsFromLocalNetwork(fromIP, ipInfo.Interface) Then Continue While
                Dim message = Encoding.UTF8.GetString(buffer, 0, bytesRead)
                '--- Drop a byte-identical send already heard in the recent window (often arrives twice
                '    over different network paths) so the user sees each alert only once. ---
                If IsDuplicate(message) Then Continue While
                ParseAndRaiseEvent(message, fromIP)
            Catch ex As SocketException
                If _isRunning Then Thread.Sleep(500)
            Catch
            End Try
        End While
    End Sub

    ''' <summary>Returns true when the sender belongs to one of the allowed (non-VPN) local subnets, checked
    ''' against the receiving interface when it is known. Deters cross-site alerts travelling over a VPN.</summary>
    Private Function IsFromLocalNetwork(ByVal from As IPAddress, ByVal ifIndex As Integer) As Boolean
        If from Is Nothing Then Return False
        If from.IsIPv4MappedToIPv6 Then from = from.MapToIPv4()
        If from.AddressFamily <> AddressFamily.InterNetwork Then Return False
        If IPAddress.IsLoopback(from) Then Return True
        SubnetBroadcastTargets()
        Dim ifaces = _allowedIfaces
        Dim source As IEnumerable(Of List(Of KeyValuePair(Of IPAddress, IPAddress)))
        If ifIndex > 0 Then
            Dim nets As List(Of KeyValuePair(Of IPAddress, IPAddress)) = Nothing
            If Not ifaces.TryGetValue(ifIndex, nets) Then Return False
            source = {nets}
        Else
            source = ifaces.Values
        End If
        Dim fromBytes = from.GetAddressBytes()
        For Each nets In source
            For Each ia In nets
                Dim na = ia.Key.GetAddressBytes()
                Dim ma = ia.Value.GetAddressBytes()
                Dim match = True
                For i = 0 To 3
                    If (na(i) And ma(i)) <> (fromBytes(i) And ma(i)) Then
                        match = False
                        Exit For
                    End If
                Next
                If match Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>Filters out duplicate signals (otherwise alerts from just 1 network can double up,
    ''' especially if the PC has two network adapters).</summary>
    Private Function IsDuplicate(ByVal message As String) As Boolean
        Dim now = DateTime.UtcNow
        SyncLock _recentLock
            Dim seen As DateTime
            If _recentMessages.TryGetValue(message, seen) Then
                If (now - seen).TotalMilliseconds < DUPLICATE_WINDOW_MS Then Return True
            End If
            _recentMessages(message) = now
            '--- Prune expired entries so the cache stays small. ---
            If _recentMessages.Count > 256 Then
                Dim cutoff = now.AddMilliseconds(-DUPLICATE_WINDOW_MS)
                For Each stale In (From kv In _recentMessages Where kv.Value < cutoff Select kv.Key).ToList()
                    _recentMessages.Remove(stale)
                Next
            End If
        End SyncLock
        Return False
    End Function

    ''' <summary>Parses a received message and raises the matching event.</summary>
    Private Sub ParseAndRaiseEvent(ByVal message As String, ByVal fromAddress As Net.IPAddress)
        Try
            '--- Parse the message structure. ---
            Dim parts = message.Split("|"c)
            If parts.Length < 2 Then Return
            Dim messageType = parts(0).Trim()
            Dim senderID = parts(1).Trim()
            '--- Ignore messages sent by this machine. ---
            If senderID = _mySenderID Then Return
            '--- Select by message type. ---
            Select Case messageType
                '--- EMERGENCY events. ---
                Case "EMERGENCY"
                    If parts.Length < 4 Then Return
                    Dim alertMsg = If(parts.Length > 3 AndAlso Not String.IsNullOrWhiteSpace(parts(3)), parts(3).Trim(), "MEDICAL EMERGENCY")
                    Dim alertID = If(parts.Length > 4 AndAlso Not String.IsNullOrWhiteSpace(parts(4)), parts(4).Trim(), senderID)
                    RaiseEvent EmergencyReceived(Me, New EmergencyEventArgs() With {
                        .SenderID = senderID,
                        .Location = parts(2).Trim(),
                        .AlertMessage = alertMsg,
                        .AlertID = alertID
                    })
                    '--- Emergency CANCEL events. ---
                Case "CANCEL"
                    Dim cancelID = If(parts.Length > 4 AndAlso Not String.IsNullOrWhiteSpace(parts(4)), parts(4).Trim(), senderID)
                    RaiseEvent CancellationReceived(Me, New EmergencyEventArgs() With {
                        .SenderID = senderID,
                        .Location = If(parts.Length > 2, parts(2).Trim(), ""),
                        .AlertMessage = "",
                        .AlertID = cancelID
                    })
                    '--- RESPONDING events. ---
                Case "RESPONDING"
                    If parts.Length < 3 Then Return
                    Dim targetSenderID = If(parts.Length > 2, parts(2).Trim(), "")
                    Dim responderLocation = If(parts.Length > 3, parts(3).Trim(), "Unknown")
                    RaiseEvent RespondingReceived(Me, New RespondingEventArgs() With {
                        .ResponderID = senderID,
                        .TargetSenderID = targetSenderID,
                        .ResponderLocation = responderLocation
                    })
                    '--- HEARTBEAT events. ---
                Case "HEARTBEAT"
                    Dim senderLocation = If(parts.Length > 2, parts(2).Trim(), "Unknown")
                    RaiseEvent HeartbeatReceived(Me, New HeartbeatEventArgs() With {
                        .SenderID = senderID,
                        .Location = senderLocation
                    })
                    '--- 'RESPONDED' events. ---
                Case "RESPONDED"
                    Dim responderLocation = If(parts.Length > 2, parts(2).Trim(), "Someone")
                    RaiseEvent RespondedReceived(Me, New HeartbeatEventArgs() With {
                        .SenderID = senderID,
                        .Location = responderLocation
                    })
                    '--- A query for which machines have a Licence. ---
                Case "LICENCE_QUERY"
                    RaiseEvent LicenceQueryReceived(Me, senderID)
                Case "ASSIST"
                    If parts.Length < 5 Then Return
                    RaiseEvent AssistRequestReceived(Me, New AssistEventArgs() With {
                        .SenderID = senderID,
                        .Location = parts(2).Trim(),
                        .RequestID = parts(3).Trim(),
                        .Targets = parts(4).Split({","c}, StringSplitOptions.RemoveEmptyEntries).
                                   Select(Function(t) t.Trim()).ToArray(),
                        .Message = If(parts.Length > 5, parts(5).Trim(), "")
                    })
                Case "ASSIST_ACK", "ASSIST_DECLINE"
                    '--- Responder ID | Request ID | Responder Location | Requester ID (see SendAssistAck). ---
                    If parts.Length < 5 Then Return
                    Dim ack = New AssistEventArgs() With {
                        .SenderID = senderID,
                        .RequestID = parts(2).Trim(),
                        .Location = parts(3).Trim(),
                        .RequesterID = parts(4).Trim()
                    }
                    If messageType = "ASSIST_ACK" Then
                        RaiseEvent AssistAckReceived(Me, ack)
                    Else
                        RaiseEvent AssistDeclineReceived(Me, ack)
                    End If
                Case "ASSIST_CANCEL"
                    If parts.Length < 3 Then Return
                    RaiseEvent AssistCancelReceived(Me, New AssistEventArgs() With {
                        .SenderID = senderID,
                        .RequestID = parts(2).Trim()
                    })
                    '--- 'PEER_HELLO': a VPN peer's greeting. Record it so it gets our unicast
                    '    messages going forward. Only acted on while VPN allowance is on, and only
                    '    for an IPv4 sender (the VPN guard is IPv4-only). ---
                Case "PEER_HELLO"
                    If _allowVpn AndAlso fromAddress IsNot Nothing AndAlso
                       fromAddress.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                        SyncLock _peerLock
                            _learnedPeers(fromAddress.ToString()) = DateTime.UtcNow
                        End SyncLock
                    End If
                    '--- A Licence offer (another machine holds a Licence this machine can use). ---
                Case "LICENCE_OFFER"
                    If parts.Length >= 5 Then
                        RaiseEvent LicenceOfferReceived(Me, New LicenceOfferEventArgs() With {
                            .SenderID = senderID,
                            .MaskedKey = parts(2).Trim(),
                            .SiteName = parts(3).Trim(),
                            .FullKey = parts(4).Trim(),
                            .Location = If(parts.Length > 5, parts(5).Trim(), "")
                        })
                    End If
            End Select
            '--- Exception handling. ---
        Catch
        End Try
    End Sub

    '#Region "Sending Functions"
    Public Sub SendEmergency(ByVal senderID As String, ByVal location As String, ByVal alertMessage As String, ByVal alertID As String)
        BroadcastMessage($"EMERGENCY|{senderID}|{location}|{alertMessage}|{alertID}")
    End Sub

    Public Sub SendCancellation(ByVal senderID As String, ByVal location As String, ByVal alertID As String)
        BroadcastMessage($"CANCEL|{senderID}|{location}||{alertID}")
    End Sub

    Public Sub SendResponding(ByVal responderID As String, ByVal targetSenderID As String, ByVal responderLocation As String)
        BroadcastMessage($"RESPONDING|{responderID}|{targetSenderID}|{responderLocation}")
    End Sub

    '--- The UDP HEARTBEAT sender. ---
    Public Sub SendHeartbeat(ByVal senderID As String, ByVal location As String)
        If _suspended Then Return
        '--- Broadcasts the Heartbeat to all, including any unicast VPN peers. ---
        RefreshHostPeersIfDue()
        BroadcastMessage($"HEARTBEAT|{senderID}|{location}")

        '--- Greet each configured peer with a unicast 'Hello'. ---
        If _allowVpn Then
            Dim hello = Encoding.UTF8.GetBytes($"PEER_HELLO|{senderID}")
            Try
                Using uni = New UdpClient()
                    For Each peer In ConfiguredPeers()
                        Try
                            uni.Send(hello, hello.Length, New IPEndPoint(peer, UDP_PORT))
                        Catch
                        End Try
                    Next
                End Using
            Catch
            End Try
        End If
    End Sub

    '#Region "VPN guard (child-site allowance)"
    '--- Sets the centrally-distributed child-site peer list. Each entry may be a literal IP or a
    '    host name. ---
    Public Sub SetPeers(ByVal spec As String)
        Dim literals As New List(Of Net.IPAddress)()
        Dim hosts As New List(Of String)()
        If Not String.IsNullOrWhiteSpace(spec) Then
            For Each e In spec.Split(New Char() {","c, ";"c, " "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                Dim entry = e.Trim()
                Dim ip As Net.IPAddress = Nothing
                If Net.IPAddress.TryParse(entry, ip) Then
                    If ip.AddressFamily = Net.Sockets.AddressFamily.InterNetwork AndAlso Not literals.Contains(ip) Then
                        literals.Add(ip)
                    End If
                ElseIf entry.Length > 0 AndAlso Not hosts.Contains(entry, StringComparer.OrdinalIgnoreCase) Then
                    hosts.Add(entry)
                End If
            Next
        End If
        SyncLock _peerLock
            _peerLiterals = literals
            _peerHostNames = hosts
            _peerResolved = New List(Of Net.IPAddress)()
            _lastHostResolve = DateTime.MinValue
        End SyncLock
        RefreshHostPeersIfDue()
    End Sub

    '--- Sets the peers discovered from the ElveNix Server. ---
    Public Sub SetServerPeers(ByVal csv As String)
        '--- Excludes this machine's own network addresses. ---
        Dim own As New HashSet(Of String)(LocalAddressList().Split({","c}, StringSplitOptions.RemoveEmptyEntries))
        Dim peers As New List(Of Net.IPAddress)()
        For Each raw In (If(csv, "")).Split({","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim ip As Net.IPAddress = Nothing
            If Net.IPAddress.TryParse(raw.Trim(), ip) AndAlso ip.AddressFamily = Net.Sockets.AddressFamily.InterNetwork AndAlso
               Not own.Contains(ip.ToString()) AndAlso Not peers.Contains(ip) Then peers.Add(ip)
        Next
        SyncLock _peerLock
            _serverPeers = peers
        End SyncLock
    End Sub

    ''' <summary>Comma-separated private IPv4 addresses (at most 8) of this machine's non-VPN network
    ''' adapters that have an IPv4 gateway.</summary>
    Public Shared Function LocalAddressList() As String
        Dim addrs As New List(Of String)()
        Try
            For Each nic In NetworkInterface.GetAllNetworkInterfaces()
                If nic.OperationalStatus = OperationalStatus.Up AndAlso
                   nic.NetworkInterfaceType <> NetworkInterfaceType.Loopback AndAlso Not IsVpnAdapter(nic) Then
                    Dim ipp = nic.GetIPProperties()
                    If Not ipp.GatewayAddresses.Any(Function(g) g.Address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork AndAlso
                                                                Not g.Address.Equals(IPAddress.Any)) Then Continue For
                    For Each ua In ipp.UnicastAddresses
                        If ua.Address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                            Dim b = ua.Address.GetAddressBytes()
                            Dim isPrivate = (b(0) = 10 OrElse (b(0) = 172 AndAlso b(1) >= 16 AndAlso b(1) <= 31) OrElse
                                    (b(0) = 192 AndAlso b(1) = 168) OrElse (b(0) = 100 AndAlso b(1) >= 64 AndAlso b(1) <= 127))
                            Dim s = ua.Address.ToString()
                            If isPrivate AndAlso Not addrs.Contains(s) Then addrs.Add(s)
                        End If
                    Next
                End If
            Next
        Catch
        End Try
        Return String.Join(",", addrs.Take(8))
    End Function

    ''' <summary>Resolves any host-name peers in the background (every 2 minutes). DNS resolution can be
    ''' a tad slow so never block an actual heartbeat on it.</summary>
    Private Sub RefreshHostPeersIfDue()
        Dim names As List(Of String)
        SyncLock _peerLock
            If _peerHostNames.Count = 0 Then Return
            If (DateTime.UtcNow - _lastHostResolve).TotalSeconds < HOST_RESOLVE_EVERY_S Then Return
            _lastHostResolve = DateTime.UtcNow
            names = New List(Of String)(_peerHostNames)
        End SyncLock
        Task.Run(Sub()
                     Dim resolved As New List(Of Net.IPAddress)()
                     For Each h In names
                         Try
                             For Each a In Net.Dns.GetHostAddresses(h)
                                 If a.AddressFamily = Net.Sockets.AddressFamily.InterNetwork AndAlso Not resolved.Contains(a) Then
                                     resolved.Add(a)
                                 End If
                             Next
                         Catch
                         End Try
                     Next
                     SyncLock _peerLock
                         If _peerHostNames.SequenceEqual(names) Then _peerResolved = resolved
                     End SyncLock
                 End Sub)
    End Sub

    ''' <summary>Returns a unique list of the configured peer IP addresses (literals, resolved hosts and
    ''' server peers).</summary>
    Private Function ConfiguredPeers() As List(Of Net.IPAddress)
        SyncLock _peerLock
            Dim all As New List(Of Net.IPAddress)(_peerLiterals)
            For Each p In _peerResolved
                If Not all.Contains(p) Then all.Add(p)
            Next
            '--- add the server peers too ---
            For Each p In _serverPeers
                If Not all.Contains(p) Then all.Add(p)
            Next
            Return all
        End SyncLock
    End Function

    ''' <summary>Returns all unicast peers (configured and recently learned) while the VPN allowance is on;
    ''' learned peers not heard from within the time-to-live are dropped.</summary>
    Private Function UnicastTargets() As List(Of Net.IPAddress)
        If Not _allowVpn Then Return New List(Of Net.IPAddress)()
        Dim targets = ConfiguredPeers()
        Dim cutoff = DateTime.UtcNow.AddSeconds(-LEARNED_PEER_TTL_S)
        SyncLock _peerLock
            For Each k In (From kv In _learnedPeers Where kv.Value < cutoff Select kv.Key).ToList()
                _learnedPeers.Remove(k)
            Next
            For Each k In _learnedPeers.Keys
                Dim ip = Net.IPAddress.Parse(k)
                If Not targets.Contains(ip) Then targets.Add(ip)
            Next
        End SyncLock
        Return targets
    End Function
    '#End Region

    '#Region "Need an Extra Pair of Eyes (Assist) Sender Sub-Functions"
    Private Shared Function Clean(ByVal text As String) As String
        Return (If(text, "")).Replace("|"c, "/"c).Replace(vbCr, " ").Replace(vbLf, " ").Trim()
    End Function

    ''' <summary>Broadcasts an ASSIST request to the specified targets.</summary>
    Public Sub SendAssistRequest(ByVal senderID As String, ByVal location As String, ByVal requestID As String,
                                 ByVal targetIDs As IEnumerable(Of String), ByVal message As String)
        BroadcastMessage($"ASSIST|{senderID}|{Clean(location)}|{requestID}|{String.Join(",", targetIDs)}|{Clean(message)}")
    End Sub

    ''' <summary>Broadcasts the acceptance of an ASSIST request.</summary>
    Public Sub SendAssistAck(ByVal responderID As String, ByVal requestID As String,
                             ByVal responderLocation As String, ByVal requesterID As String)
        BroadcastMessage($"ASSIST_ACK|{responderID}|{requestID}|{Clean(responderLocation)}|{requesterID}")
    End Sub

    ''' <summary>Broadcasts the decline of an ASSIST request.</summary>
    Public Sub SendAssistDecline(ByVal responderID As String, ByVal requestID As String,
                                 ByVal responderLocation As String, ByVal requesterID As String)
        BroadcastMessage($"ASSIST_DECLINE|{responderID}|{requestID}|{Clean(responderLocation)}|{requesterID}")
    End Sub

    ''' <summary>Requester withdrawing the ASSIST request.</summary>
    Public Sub SendAssistCancel(ByVal senderID As String, ByVal requestID As String)
        BroadcastMessage($"ASSIST_CANCEL|{senderID}|{requestID}")
    End Sub
    '#End Region

    '--- Broadcasts a Licence QUERY asking which machines currently hold a Licence. ---
    Public Sub SendLicenceQuery(ByVal senderID As String)
        BroadcastMessage($"LICENCE_QUERY|{senderID}")
    End Sub

    '--- Broadcasts this machine's Licence key (masked and in full) so another machine can activate with it. ---
    Public Sub SendLicenceOffer(ByVal senderID As String, ByVal licenceKey As String, ByVal siteName As String,
                                Optional ByVal location As String = "")
        '--- Build the masked key for display; the full key follows later in the message so it
        '    can be directly activated. ---
        Dim fullKey = (If(licenceKey, "")).Trim()
        Dim maskedKey As String =
            If(fullKey.Length >= 19, fullKey.Substring(0, 5) & "****-****-" & fullKey.Substring(15), "****")
        BroadcastMessage($"LICENCE_OFFER|{senderID}|{maskedKey}|{Clean(siteName)}|{fullKey}|{Clean(location)}")
    End Sub

    Public Sub SendResponded(ByVal senderID As String, ByVal responderLocation As String)
        BroadcastMessage($"RESPONDED|{senderID}|{responderLocation}")
    End Sub

    '--- Sends a message to every ElveNix machine reachable: per-subnet broadcasts, the global broadcast and
    '    unicast peers (the latter two only while the VPN allowance is on). Shows a MessageBox on failure. ---
    Private Sub BroadcastMessage(ByVal message As String)
        If _suspended Then Return
        Try
            Using sender = New UdpClient()
                sender.EnableBroadcast = True
                Dim bytes = Encoding.UTF8.GetBytes(message)
                '--- The global broadcast. ---
                If _allowVpn Then sender.Send(bytes, bytes.Length, BROADCAST_IP, UDP_PORT)

                '--- Directed-broadcast to each subnet, because ElveNix Desktop can live on a private
                '    LAN split across subnets (e.g. 10.10.36.x sending to 10.10.96.x). Each send is sourced
                '    from that subnet's own address so Windows routes it out the correct interface, and
                '    duplicates are dropped downstream so each user still sees one alert. ---
                For Each subnet In SubnetBroadcastTargets()
                    Try
                        Using subSender = New UdpClient(New IPEndPoint(subnet.Key, 0))
                            subSender.EnableBroadcast = True
                            subSender.Send(bytes, bytes.Length, New IPEndPoint(subnet.Value, UDP_PORT))
                        End Using
                    Catch
                    End Try
                Next

                '--- Unicast to VPN peers (once the user's VPN allowance is on). ---
                For Each target In UnicastTargets()
                    Try
                        sender.Send(bytes, bytes.Length, New IPEndPoint(target, UDP_PORT))
                    Catch
                    End Try
                Next
            End Using
        Catch ex As Exception
            MessageBox.Show($"Failed to broadcast: {ex.Message}", "Network Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>Returns the sender's own unicast address and the directed (subnet) broadcast address for each
    ''' usable LAN interface (VPN interfaces only while allowed), and records each interface's subnets for
    ''' IsFromLocalNetwork. Cached for 30 seconds as the interface list barely changes.</summary>
    ''' <example>Example: a host on 10.10.36.x reaches the 10.10.96.x subnet by sending to 10.10.96.255 (port 45678), sourced from its own 10.10.36.x address.</example>
    Private Function SubnetBroadcastTargets() As List(Of KeyValuePair(Of IPAddress, IPAddress))
        If (DateTime.UtcNow - _subnetsAt).TotalSeconds < SUBNET_REFRESH_S Then Return _subnetTargets
        Dim targets As New List(Of KeyValuePair(Of IPAddress, IPAddress))()
        Dim ifaces As New Dictionary(Of Integer, List(Of KeyValuePair(Of IPAddress, IPAddress)))()
        Try
            For Each nic In NetworkInterface.GetAllNetworkInterfaces()
                If nic.OperationalStatus = OperationalStatus.Up AndAlso nic.NetworkInterfaceType <> NetworkInterfaceType.Loopback Then
                    If _allowVpn OrElse Not IsVpnAdapter(nic) Then
                        Dim ipProps = nic.GetIPProperties()
                        Dim ifIndex As Integer = -1
                        Try
                            ifIndex = ipProps.GetIPv4Properties().Index
                        Catch
                        End Try
                        For Each ua In ipProps.UnicastAddresses
                            If ua.Address.AddressFamily = AddressFamily.InterNetwork AndAlso ua.IPv4Mask IsNot Nothing Then
                                Dim ip = ua.Address.GetAddressBytes()
                                Dim mk = ua.IPv4Mask.GetAddressBytes()
                                If mk.Length = 4 AndAlso mk(3) < 254 AndAlso Not (ip(0) = 169 AndAlso ip(1) = 254) Then
                                    Dim bcast(3) As Byte
                                    For k = 0 To 3 : bcast(k) = CByte(ip(k) Or (mk(k) Xor 255)) : Next
                                    targets.Add(New KeyValuePair(Of IPAddress, IPAddress)(ua.Address, New IPAddress(bcast)))
                                    If ifIndex > 0 Then
                                        If Not ifaces.ContainsKey(ifIndex) Then _
                                            ifaces(ifIndex) = New List(Of KeyValuePair(Of IPAddress, IPAddress))()
                                        ifaces(ifIndex).Add(New KeyValuePair(Of IPAddress, IPAddress)(ua.Address, ua.IPv4Mask))
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        Catch
        End Try
        _subnetTargets = targets
        _allowedIfaces = ifaces
        _subnetsAt = DateTime.UtcNow
        Return targets
    End Function

    'Any adapter name or description containing a known VPN marker. ---
    Private Shared ReadOnly VpnMarkers As String() = {
        "vpn", "tap-windows", "tap-win32", "wintun", "wireguard", "openvpn", "tailscale",
        "zerotier", "hamachi", "nordlynx", "anyconnect", "globalprotect", "pangp", "fortinet",
        "forticlient", "sonicwall", "pulse secure", "juniper", "watchguard", "zscaler",
        "cloudflare warp", "softether", "l2tp", "pptp", "sstp", "ikev2", "wan miniport", "ras async"}

    ''' <summary>Returns true when the network interface represents a VPN (rather than a normal LAN)
    ''' by connection type or by a known vendor name-marker.</summary>
    Private Shared Function IsVpnAdapter(ByVal nic As NetworkInterface) As Boolean
        Select Case nic.NetworkInterfaceType
            Case NetworkInterfaceType.Ppp, NetworkInterfaceType.Tunnel
                Return True
        End Select
        Dim name = (nic.Name & " " & nic.Description).ToLowerInvariant()
        For Each m In VpnMarkers
            If name.Contains(m) Then Return True
        Next
        Return False
    End Function

    '#Region "Cleanup"
    Public Sub Dispose() Implements IDisposable.Dispose
        _isRunning = False
        Try : _listener?.Close() : Catch : End Try
    End Sub
    '#End Region
End Class
