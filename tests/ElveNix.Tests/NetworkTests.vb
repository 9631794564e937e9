' Tests NetworkManager's UDP messaging end to end. Each Send method is checked against the event
' that a listening Station records. Other tests check that own, short and repeated datagrams are
' dropped, and check the subnet rule with its VPN allowance. SendRaw writes pipe-separated
' datagrams by hand, so a test chooses both the text and the source address.
Imports System.Net.Sockets
Imports System.Text

Public Class NetworkTests

    ''' <summary>Sends a datagram to the stations' port on this machine, from <paramref name="from"/>.</summary>
    Private Shared Sub SendRaw(message As String, Optional from As String = "127.0.0.1")
        ' Binding to from lets the test pick the source address. Any address other than loopback
        ' must be assigned to this machine, or the bind fails.
        Using udp As New UdpClient(New Net.IPEndPoint(Net.IPAddress.Parse(from), 0))
            Dim bytes = Encoding.UTF8.GetBytes(message)
            udp.Send(bytes, bytes.Length, New Net.IPEndPoint(Net.IPAddress.Loopback, NetworkManager.UDP_PORT))
        End Using
    End Sub

    <Test>
    Public Sub WhatOneStationSendsReachesAnotherAsTheRightEvent()
        Using listener As New Station("me"), sender As New Station("other", listen:=False)
            Dim net = sender.Network
            net.SendEmergency("other", "Room 2", "Help now", "a1")
            net.SendCancellation("other", "Room 2", "a1")
            net.SendResponding("other", "me", "Desk")
            net.SendResponded("other", "Desk")
            net.SendHeartbeat("other", "Room 2")
            ' The location "Room|2" contains the field separator. It must arrive as "Room/2" so
            ' the remaining fields still split correctly.
            net.SendAssistRequest("other", "Room|2", "r1", {"me", "x"}, "Come")
            net.SendAssistAck("other", "r1", "Desk", "me")
            net.SendAssistDecline("other", "r2", "Desk", "me")
            net.SendAssistCancel("other", "r1")
            net.SendLicenceQuery("other")
            ' The offer must arrive carrying both a masked key, with the middle blocks starred,
            ' and the full key.
            net.SendLicenceOffer("other", "ABCD-EFGH-JKLM-NPQR", "Clinic", "Room 2")
            For Each expected In {"EMERGENCY other Room 2 Help now a1", "CANCEL other Room 2 a1",
                                  "RESPONDING other me Desk", "RESPONDED other Desk", "HEARTBEAT other Room 2",
                                  "ASSIST other Room/2 r1 me,x Come", "ASSIST_ACK other r1 Desk me",
                                  "ASSIST_DECLINE other r2 Desk me", "ASSIST_CANCEL other r1", "LICENCE_QUERY other",
                                  "LICENCE_OFFER other ABCD-****-****-NPQR Clinic ABCD-EFGH-JKLM-NPQR Room 2"}
                Assert.That(listener.WaitHeard(expected), [Is].EqualTo(expected))
            Next
        End Using
    End Sub

    <Test>
    Public Sub OwnRepeatedAndShortMessagesAreDropped()
        Using listener As New Station("me")
            ' Only two of these five messages should be heard. The first comes from the station
            ' itself, the second has too few fields, and the fourth repeats the third.
            SendRaw("EMERGENCY|me|Room 1|Help|a1")
            SendRaw("EMERGENCY|other|Room 2")
            SendRaw("CANCEL|other|Room 2||a2")
            SendRaw("CANCEL|other|Room 2||a2")
            SendRaw("HEARTBEAT|other|end")
            listener.WaitHeard("HEARTBEAT other end")
            Assert.That(listener.Heard, [Is].EqualTo({"CANCEL other Room 2 a2", "HEARTBEAT other end"}))

            ' Once the repeat window has passed, the same message counts again.
            Threading.Thread.Sleep(1600)
            SendRaw("CANCEL|other|Room 2||a2")
            WaitFor(Function() listener.Heard.Count = 3)
            Assert.That(listener.Heard.Last(), [Is].EqualTo("CANCEL other Room 2 a2"))
        End Using
    End Sub

    <Test>
    Public Sub MessagesFromOutsideTheLocalSubnetsNeedTheVpnAllowance()
        Using listener As New Station("me")
            SendRaw("HEARTBEAT|far|Site B", from:="10.88.0.1")
            SendRaw("HEARTBEAT|near|Room 2", from:="10.77.0.2")
            listener.WaitHeard("HEARTBEAT near")
            Assert.That(listener.Heard, [Is].EqualTo({"HEARTBEAT near Room 2"}))

            listener.Network.AllowVpn = True
            SendRaw("HEARTBEAT|far|Site B again", from:="10.88.0.1")
            Assert.That(listener.WaitHeard("HEARTBEAT far"), [Is].EqualTo("HEARTBEAT far Site B again"))
        End Using
    End Sub
End Class
