' Drives the globe of station "me" at Room 4 the way a user would: clicks on the form, menu items,
' buttons on the alert and assistance cards, and the settings dialog. Deliver feeds message text
' straight into the globe's NetworkManager, and a Station named "other" records what the globe
' sends. Every wait pumps window messages so the forms can react. SetUp gives each test a new
' globe, and TearDown closes every open form so no card or dialog carries over.
Imports System.IO

Public Class GlobeTests

    Private _settings As AppSettings
    Private _network As NetworkManager
    Private _globe As FormGlobe

    ''' <summary>The globe of station "me" at Room 4, made directly: it stands behind the licence gate.</summary>
    <SetUp>
    Public Sub ShowGlobe()
        _settings = New AppSettings With {.SenderID = "me", .LocationName = "Room 4", .FirstRun = False}
        _network = New NetworkManager("me")
        _globe = New FormGlobe(_settings, _network, Nothing)
        _globe.Show()
    End Sub

    <TearDown>
    Public Sub CloseAll()
        ' ToList copies the open forms first, because closing a form removes it from
        ' Application.OpenForms while the loop is running.
        For Each f In Application.OpenForms.Cast(Of Form)().ToList()
            f.Close()
        Next
    End Sub

    Private Shared Sub Click(form As Form)
        Dim press As New MouseEventArgs(MouseButtons.Left, 1, 10, 10, 0)
        Run(form, "OnMouseDown", press)
        Run(form, "OnMouseUp", press)
    End Sub

    Private Function MenuItem(text As String) As ToolStripMenuItem
        ' FillMenu runs before every lookup, so the menu is rebuilt from the settings as they
        ' stand at the time of the call.
        Run(_globe, "FillMenu")
        Return _globe.ContextMenuStrip.Items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = text)
    End Function

    Private Shared Function Card(Of T As Form)(Optional count As Integer = 1) As T
        ' Waits until exactly count forms of type T are open, then returns the last one in
        ' Application.OpenForms. Callers pass the running total, for example 2 for the second
        ' card.
        Assert.That(WaitFor(Function() OpenForms(Of T)().Count = count), [Is].True)
        Return OpenForms(Of T)().Last()
    End Function

    Private Shared Sub Press(form As Form, text As String)
        form.Controls.OfType(Of Button)().First(Function(b) b.Text = text).PerformClick()
    End Sub

    <Test>
    Public Sub ClickingTheGlobeRaisesAnEmergencyAndClickingAgainCancelsIt()
        Using other As New Station("other")
            Click(_globe)
            Dim raised = other.WaitHeard("EMERGENCY me Room 4 MEDICAL EMERGENCY")
            Assert.That(raised, [Is].Not.Null)
            Click(_globe)
            ' The alert ID is the last word of the heard EMERGENCY text, and the cancel must
            ' repeat that same ID.
            Assert.That(other.WaitHeard("CANCEL"), [Is].EqualTo("CANCEL me Room 4 " & raised.Split(" "c).Last()))
        End Using
    End Sub

    <Test>
    Public Sub AlertCardsFollowWhatTheNetworkSays()
        Dim busyFlag = Path.Combine(AppSettings.DataFolder, $"busy-{Process.GetCurrentProcess().SessionId}.flag")
        Using other As New Station("other")
            ' The fields are sender, location, message and alert ID. The identical second delivery
            ' must not open a second card.
            Deliver(_network, "EMERGENCY|a|Ward 1|Help|al1")
            Dim first = Card(Of FormAlert)()
            Deliver(_network, "EMERGENCY|a|Ward 1|Help|al1")
            Application.DoEvents()
            Assert.That(OpenForms(Of FormAlert)().Count, [Is].EqualTo(1), "one card an alert")
            Assert.That(File.Exists(busyFlag), [Is].True, "busy while an alert is open")

            Press(first, "I WILL RESPOND")
            Assert.That(other.WaitHeard("RESPONDING"), [Is].EqualTo("RESPONDING me a Room 4"))
            Assert.That(first.Text, Does.Contain("Responding"))
            Deliver(_network, "CANCEL|a|Ward 1||al1")
            Application.DoEvents()
            Assert.That(first.Text, Does.Contain("Responding"), "the first change of view stands")

            Deliver(_network, "EMERGENCY|b|Ward 2|Help|al2")
            Dim second = Card(Of FormAlert)(2)
            ' The fields are responder c, target station b and the responder's location, so this
            ' message belongs to the card for b's alert.
            Deliver(_network, "RESPONDING|c|b|Desk 9")
            Assert.That(WaitFor(Function() second.Text.Contains("Someone is Responding")), [Is].True)

            Deliver(_network, "EMERGENCY|d|Ward 3|Help|al3")
            Dim third = Card(Of FormAlert)(3)
            Deliver(_network, "CANCEL|d|Ward 3||al3")
            Assert.That(WaitFor(Function() third.Text.Contains("Resolved")), [Is].True)
        End Using
        For Each f In OpenForms(Of FormAlert)()
            f.Close()
        Next
        ' The flag name includes this process's SessionId. The flag must exist while any card is
        ' open and disappear once every card is closed.
        Assert.That(WaitFor(Function() Not File.Exists(busyFlag)), [Is].True, "idle once every card is closed")
    End Sub

    <Test>
    Public Sub AssistanceCardsAnswerWithdrawAndHandOver()
        Using other As New Station("other")
            ' This first request targets only "someone-else", so it must open no card. That is why
            ' the next Card call waits for a count of 1.
            Deliver(_network, "ASSIST|x|Ward 9|r0|someone-else|Not for me")
            Deliver(_network, "ASSIST|a|Ward 1|r1|me,z|Need a hand")
            Press(Card(Of FormAssist)(), "On my way")
            Assert.That(other.WaitHeard("ASSIST_ACK"), [Is].EqualTo("ASSIST_ACK me r1 Room 4 a"))

            Deliver(_network, "ASSIST|b|Ward 2|r2|me|Lift")
            Press(Card(Of FormAssist)(2), "Can't right now")
            Assert.That(other.WaitHeard("ASSIST_DECLINE"), [Is].EqualTo("ASSIST_DECLINE me r2 Room 4 b"))

            Deliver(_network, "ASSIST|c|Ward 3|r3|me|Sort")
            Dim withdrawn = Card(Of FormAssist)(3)
            ' r3 is withdrawn by its own sender and r5 is taken by y at Desk 2. Each card must say
            ' so, and the withdrawn card must leave no button enabled.
            Deliver(_network, "ASSIST_CANCEL|c|r3")
            Deliver(_network, "ASSIST|e|Ward 5|r5|me,y|Turn")
            Dim taken = Card(Of FormAssist)(4)
            Deliver(_network, "ASSIST_ACK|y|r5|Desk 2|e")
            Assert.That(WaitFor(Function() MessageOf(taken) = "Desk 2 is going."), [Is].True)
            Assert.That(MessageOf(withdrawn), Does.StartWith("No longer needed"))
            Assert.That(withdrawn.Controls.OfType(Of Button)().Any(Function(b) b.Enabled), [Is].False)
        End Using
    End Sub

    Private Shared Function MessageOf(card As FormAssist) As String
        Return DirectCast(Field(card, "_lblMessage"), Label).Text
    End Function

    <Test>
    Public Sub TheMenuRequestsAssistanceAndWithdrawsIt()
        _settings.AssistEnabled = True
        _settings.AssistTargets.Add(New StationRef With {.Id = "other", .Name = "Desk"})
        Using other As New Station("other")
            MenuItem("Request assistance").PerformClick()
            Dim asked = other.WaitHeard("ASSIST ")
            Assert.That(asked, Does.StartWith("ASSIST me Room 4 "))
            Assert.That(asked, Does.EndWith(" other " & _settings.AssistMessage))
            MenuItem("Withdraw assistance request").PerformClick()
            ' The heard text splits into ASSIST, me, Room, 4 and then the request ID, so index 4
            ' is the ID the withdrawal must repeat.
            Assert.That(other.WaitHeard("ASSIST_CANCEL"), [Is].EqualTo("ASSIST_CANCEL me " & asked.Split(" "c)(4)))
        End Using
    End Sub

    <Test>
    Public Sub TheSettingsItemSavesWhatIsEditedAndRefusesAnEmptyLocation()
        ' The heartbeat from b at "Desk" gives the settings dialog a station to list, and the test
        ' takes that station to be item 0 of the assist list.
        Deliver(_network, "HEARTBEAT|b|Desk")
        _settings.AudioFilePath = Path.Combine(Path.GetTempPath(), "browsed alarm.wav")
        Application.DoEvents()
        Dim steps As New Timer With {.Interval = 200}
        ' The timer reaches the dialog while the menu click is still running inside AnswerBoxes.
        ' It stops as soon as it finds the dialog, so it acts only once. It saves a blank location
        ' first, then a valid one.
        AddHandler steps.Tick,
            Sub()
                Dim dlg = OpenForms(Of FormSettings)().FirstOrDefault()
                If dlg Is Nothing Then Return
                steps.Stop()
                DirectCast(Field(dlg, "_txtLocation"), TextBox).Text = " "
                Run(dlg, "OnSave", Nothing, EventArgs.Empty)
                Assert.That(dlg.Visible, [Is].True, "an empty location is refused")
                DirectCast(Field(dlg, "_txtLocation"), TextBox).Text = "Ward 9"
                DirectCast(Field(dlg, "_trkVolume"), TrackBar).Value = 40
                DirectCast(Field(dlg, "_chkAssist"), CheckBox).Checked = True
                DirectCast(Field(dlg, "_lstAssist"), CheckedListBox).SetItemChecked(0, True)
                Run(dlg, "OnSave", Nothing, EventArgs.Empty)
            End Sub
        steps.Start()
        Dim boxes = AnswerBoxes(Sub() MenuItem("Settings…").PerformClick())
        steps.Dispose()

        ' Only the blank location raises a message box, captioned "Required"; the second save must
        ' pass without one.
        Assert.That(boxes, [Is].EqualTo({"Required"}))
        Dim saved = AppSettings.Load()
        Assert.That(saved.LocationName, [Is].EqualTo("Ward 9"))
        Assert.That(saved.AlertVolume, [Is].EqualTo(40))
        Assert.That(saved.AudioFilePath, [Is].EqualTo(_settings.AudioFilePath), "a browsed sound is kept")
        Assert.That(saved.AssistTargets.Single().Name, [Is].EqualTo("Desk"))
        Assert.That(saved.SenderID, [Is].EqualTo("me"))
        Assert.That(MenuItem("Request assistance"), [Is].Not.Null, "the globe works with the new settings")
    End Sub
End Class
