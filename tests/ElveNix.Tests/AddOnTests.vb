Imports System.IO
Imports System.Net.Http
Imports StandIns

''' <summary>The licensed add-ons, each made directly so that the test starts behind the licence check.</summary>
Public Class AddOnTests

    <Test>
    Public Sub APressOnAUsbButtonRaisesAnAlertUnderTheButtonsLocation()
        ' The file "button-1" in this folder counts as one connected button, and its full path is
        ' the key that ButtonLocations maps to the name "Front door".
        Directory.CreateDirectory(PanicButtonDevice.Folder)
        Dim button = Path.Combine(PanicButtonDevice.Folder, "button-1")
        File.WriteAllText(button, "")
        Dim settings As New AppSettings With {.SenderID = "me", .LocationName = "Room 4", .FirstRun = False, .HideGlobe = True}
        settings.ButtonLocations.Add(New ButtonLocation With {.DevicePath = button, .Name = "Front door"})
        Dim globe As New FormGlobe(settings, New NetworkManager("me"), New USBButtonManager())
        Try
            Using other As New Station("other")
                globe.Show()
                Assert.That(WaitFor(Function() Not globe.Visible), [Is].True, "hidden while a button is connected")
                ' Writing "press" into the device file counts as a press. The alert is expected to
                ' carry the button's name rather than the LocationName "Room 4".
                File.WriteAllText(button, "press")
                Assert.That(other.WaitHeard("EMERGENCY"), Does.StartWith("EMERGENCY me Front door "))
                File.Delete(button)
                Assert.That(WaitFor(Function() globe.Visible), [Is].True, "shown again once no button is connected")
            End Using
        Finally
            ' This runs even when an assert fails, so later tests start without this globe or the
            ' device folder.
            globe.Close()
            Directory.Delete(PanicButtonDevice.Folder, True)
        End Try
    End Sub

    <Test>
    Public Sub TheRingDrawsThePolledConsultAndItsMenuActsComeBackInTheNextPoll()
        Using server As New RingServer(), globe As New Form()
            server.Start("http://127.0.0.1:8471/")
            server.Open(20, "Review")
            globe.Show()
            Dim settings As New AppSettings()
            Dim ring As New ConsultRingController(globe, Function() settings, Function() False, Function() False)
            SetField(ring, "_base", "http://127.0.0.1:8471")
            SetField(ring, "_host", "127.0.0.1")
            SetField(ring, "_http", Run(ring, "NewHttpClient"))
            SetField(ring, "_pollTimer", New Timer())
            SetField(ring, "_enabled", True)
            ' This certificate check has chain errors and the host is 127.0.0.1. The check is
            ' expected to fail, so a loopback address earns no exemption.
            Assert.That(Run(ring, "CheckCertificate", Nothing, Nothing, Nothing, Net.Security.SslPolicyErrors.RemoteCertificateChainErrors),
                        [Is].False, "a certificate that fails its checks is refused on a private host too")

            Run(ring, "OnPollTick", Nothing, EventArgs.Empty)
            Assert.That(WaitFor(Function() Field(ring, "_consult") IsNot Nothing), [Is].True)
            Dim consult = DirectCast(Field(ring, "_consult"), RingConsult)
            Assert.That((consult.BookedMin, consult.TypeName, consult.Paused), [Is].EqualTo((20, "Review", False)))
            Assert.That(RingMath.Words(consult, 60).Big, [Is].EqualTo("19"))
            SetField(ring, "_tick", New Timer())
            ' The wait calls OnTick itself on every pass, because the _tick set above is a new
            ' Timer that was never started, so nothing else would tick it.
            Assert.That(WaitFor(Function()
                                    Run(ring, "OnTick", Nothing, EventArgs.Empty)
                                    Dim halo = DirectCast(Field(ring, "_halo"), RingHalo)
                                    Return halo IsNot Nothing AndAlso halo.Visible AndAlso halo.BackgroundImage IsNot Nothing
                                End Function), [Is].True, "the ring is drawn round the globe")
            Dim centre As Point
            Using bmp = RingPainter.Paint(consult, 60, 120, True, 0, True, centre)
                Dim c = centre, b = bmp
                ' This samples 36 points on a circle of radius 70 around the centre that Paint
                ' reports. k / 5.73 radians is about 10 degrees per step, so the points go all the
                ' way round. More than 18 opaque points means over half the circle is painted.
                Dim onRing = Enumerable.Range(0, 36).Count(
                    Function(k) b.GetPixel(CInt(c.X + 70 * Math.Sin(k / 5.73)), CInt(c.Y - 70 * Math.Cos(k / 5.73))).A > 0)
                Assert.That(onRing, [Is].GreaterThan(18), "the ring is painted")
            End Using

            Dim root As New ToolStripMenuItem()
            ring.FillMenu(root)
            root.DropDownItems.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text.Contains("Pause")).PerformClick()
            Assert.That(WaitFor(Function() DirectCast(Field(ring, "_consult"), RingConsult).Paused), [Is].True)
            ' Clearing _consult and polling again means a Paused value of true must have come back
            ' from the server, not from the copy held locally.
            SetField(ring, "_consult", Nothing)
            Run(ring, "OnPollTick", Nothing, EventArgs.Empty)
            Assert.That(WaitFor(Function() Field(ring, "_consult") IsNot Nothing), [Is].True)
            Assert.That(DirectCast(Field(ring, "_consult"), RingConsult).Paused, [Is].True)
            ring.FillMenu(root)
            Assert.That(root.DropDownItems.Cast(Of ToolStripItem)().Any(Function(i) i.Text.Contains("Resume")), [Is].True)
            ring.Dispose()
        End Using
    End Sub
End Class
