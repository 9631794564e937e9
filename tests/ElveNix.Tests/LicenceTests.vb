Imports StandIns

''' <summary>The licence gate against the licence-server stand-in, which refuses every key.</summary>
Public Class LicenceTests

    Private _server As LicenceServer

    <OneTimeSetUp>
    Public Sub StartServer()
        _server = New LicenceServer()
        _server.Start("http://127.0.0.1:8470/")
    End Sub

    <OneTimeTearDown>
    Public Sub StopServer()
        _server.Dispose()
        ' Removes any token left by a test that failed part-way, so later runs start unlicensed.
        LicenceToken.Delete()
    End Sub

    Private Shared Function Finished(Of T)(task As Task(Of T)) As T
        ' Waits up to 20 seconds while pumping messages, so Result is read only from a finished
        ' task and never blocks the UI thread.
        Assert.That(WaitFor(Function() task.IsCompleted, 20000), [Is].True)
        Return task.Result
    End Function

    <Test>
    Public Sub NoLicenceAsksForActivationAndAnExpiredOneThatTheServerRefusesStops()
        LicenceToken.Delete()
        Assert.That(Finished(LicenceManager.ValidateAsync()).State, [Is].EqualTo(LicenceState.NotActivated))

        ' The token has status "ok" but has expired, so validation must consult the server. The
        ' server refuses the key.
        Dim expired As New LicenceToken With {.LicenceKey = "ABCD-EFGH-JKLM-NPQR", .Status = "ok",
                                              .ValidUntil = Date.UtcNow.AddDays(-1)}
        expired.Save()
        Dim check = Finished(LicenceManager.ValidateAsync())
        Assert.That(check.State, [Is].EqualTo(LicenceState.HardStop))
        Assert.That(check.Message, Does.Contain("could not be verified"))
        LicenceToken.Delete()
    End Sub

    <Test>
    Public Sub TheLicenceWindowSendsOnlyAWholeKeyAndShowsTheServersRefusal()
        LicenceToken.Delete()
        Using form As New FormLicence()
            Dim key = DirectCast(Field(form, "_txtKey"), TextBox)
            Dim status = DirectCast(Field(form, "_lblStatus"), Label)
            Dim before = status.Text
            key.Text = "ABCDEFGH"
            Run(form, "OnActivateClicked", Nothing, EventArgs.Empty)
            ' The one-second wait only gives a key sent by mistake time to show up; the status
            ' text must stay as it was.
            WaitFor(Function() status.Text <> before, 1000)
            Assert.That(status.Text, [Is].EqualTo(before), "a short key is not sent")

            key.Text = "ABCDEFGHJKLMNPQR"
            ' Sixteen characters typed without dashes must come back regrouped into four blocks of
            ' four.
            Assert.That(key.Text, [Is].EqualTo("ABCD-EFGH-JKLM-NPQR"))
            Run(form, "OnActivateClicked", Nothing, EventArgs.Empty)
            Assert.That(WaitFor(Function() status.Text <> before), [Is].True)
            Assert.That(status.Text, Does.Contain("Licence key ABCD-EFGH-JKLM-NPQR is not recognised."))
            Assert.That(form.ActivatedToken, [Is].Null)
        End Using
        Assert.That(LicenceToken.Load(), [Is].Null)
    End Sub

    <Test>
    Public Sub AKeyFoundOnTheNetworkIsImportedOnlyThroughActivation()
        LicenceToken.Delete()
        Using me_ As New Station("me"), other As New Station("other", listen:=False),
              form As New FormLicence(me_.Network), offers As New Timer With {.Interval = 300}
            ' The "other" station does not listen; it only offers the key every 300 ms, so an
            ' offer is on the network whenever the search looks for one.
            AddHandler offers.Tick, Sub() other.Network.SendLicenceOffer("other", "ABCD-EFGH-JKLM-NPQR", "Clinic", "Desk")
            offers.Start()
            Dim find = DirectCast(Field(form, "_btnFind"), Button)
            Dim boxes = AnswerBoxes(Sub()
                                        Run(form, "OnFindClicked", Nothing, EventArgs.Empty)
                                        ' The search counts as finished once the Find button is
                                        ' enabled again, within 20 seconds.
                                        WaitFor(Function() find.Enabled, 20000)
                                    End Sub)
            Assert.That(boxes, [Is].EqualTo({"Licence found on network", "Activation failed"}))
            Assert.That(form.ActivatedToken, [Is].Null)
        End Using
        Assert.That(LicenceToken.Load(), [Is].Null)
    End Sub

    <Test, Timeout(60000)>
    Public Sub WithNoLicenceTheStartTriesTheOfferedKeyThenShowsOnlyTheLicenceWindowAndEndsWhenItIsClosed()
        LicenceToken.Delete()
        Dim shown As New List(Of String)
        ' The start runs on this thread, the one that Mono's WinForms serves, while another station
        ' answers its query with a licence that the server refuses.
        Using other As New Station("other"), closer As New Timer With {.Interval = 200}
            ' Each licence query that Program.Main sends is answered with an offer of a key that
            ' the server refuses.
            AddHandler other.Network.LicenceQueryReceived, Sub() other.Network.SendLicenceOffer("other", "ABCD-EFGH-JKLM-NPQR", "Clinic", "Desk")
            AddHandler closer.Tick, Sub()
                                        ' Each tick records the type names of forms not seen
                                        ' before, then closes the licence window, which is
                                        ' expected to end Main.
                                        shown.AddRange(OpenForms(Of Form)().Select(Function(f) f.GetType().Name).Distinct().Except(shown))
                                        OpenForms(Of FormLicence)().FirstOrDefault()?.Close()
                                    End Sub
            closer.Start()
            Assert.That(AnswerBoxes(AddressOf Program.Main), [Is].EqualTo({"Licence found on network", "Activation failed", "No Licence"}))
        End Using
        Assert.That(shown.Except({"MessageBoxForm"}), [Is].EqualTo({"FormLicence"}))
        Assert.That(LicenceToken.Load(), [Is].Null)
    End Sub
End Class
