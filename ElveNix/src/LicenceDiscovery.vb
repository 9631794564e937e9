' Imports a licence from other PCs on the local network in three stages. ImportAsync makes sure
' settings and a network manager exist, creating a temporary manager when none is passed and
' disposing it afterwards, then calls ScanAsync. ScanAsync listens for licence offers for a fixed
' window and merges them into one LicenceFind per key. Choose asks the operator to confirm or
' pick. ImportAsync then hands the chosen full key to the licence server and returns the token or
' Nothing.
''' <summary>
''' Zero-touch licence import.
'''
''' * ScanAsync        broadcasts a query and gathers every licence that answers.
''' * Choose           shows every distinct licence found and lets the operator pick.
''' * ImportAsync      ties those together, then turns the chosen key into a token.
''' </summary>
Public NotInheritable Class LicenceDiscovery

    ''' <summary>
    ''' Both values are in milliseconds; REQUERY_MS must stay below SCAN_MS, since the second wait
    ''' in ScanAsync is their difference.
    ''' </summary>
    Private Const SCAN_MS As Integer = 4000       ' how long a scan listens
    Private Const REQUERY_MS As Integer = 1500    ' re-broadcast part-way through

    '' --------------------------------------------------------------------------
    '' PRIVATE: CHOOSE -- one match comes straight through; more than one opens
    '' a dialog so the operator picks the right site. Returns Nothing when there
    '' is an answer but the operator does not continue.
    '' --------------------------------------------------------------------------
    Private Shared Function Choose(owner As IWin32Window,
                                   finds As List(Of LicenceFind)) As LicenceFind
        ' Callers only reach Choose with at least one find; a single find needs just a Yes/No
        ' confirmation, with Yes as the default.
        If finds.Count = 1 Then
            Dim f = finds(0)
            Dim ans = MessageBox.Show(owner,
                "A licensed copy of ElveNix was found on this network." & vbCrLf & vbCrLf &
                $"Site:  {If(f.SiteName = "", "(none)", f.SiteName)}" & vbCrLf &
                $"Key:  {f.MaskedKey}" & vbCrLf &
                $"From:  {f.StationsText}" & vbCrLf & vbCrLf &
                "Activate this PC with this licence?",
                "Licence found on network",
                MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            ' Answering No returns Nothing, so the caller stops without activating.
            Return If(ans = DialogResult.Yes, f, Nothing)
        End If

        '' --- more than one: let the operator choose ---------------------------
        Using dlg As New Form() With {
            .Text = "ElveNix — Choose a licence",
            .FormBorderStyle = FormBorderStyle.FixedDialog,
            .StartPosition = FormStartPosition.CenterParent,
            .MaximizeBox = False, .MinimizeBox = False,
            .ClientSize = New Size(560, 270)}
            dlg.Font = New Font("Segoe UI", 10)

            dlg.Controls.Add(New Label() With {
                   .Text = "More than one licence was found on this network. " &
                                    "Choose the one for this PC:",
                  .Location = New Point(16, 14), .Size = New Size(528, 24)})

            Dim list As New ListBox() With {
            .Location = New Point(16, 44), .Size = New Size(528, 160),
            .IntegralHeight = False
        }
            ' Each item is the LicenceFind itself; the list box shows it through ToString, and the
            ' selected item is cast back when the dialog closes.
            For Each f In finds
                list.Items.Add(f)
            Next
            ' Preselecting the first entry, which has the lowest site name after ScanAsync's sort,
            ' lets Enter activate it without a click.
            list.SelectedIndex = 0
            dlg.Controls.Add(list)

            Dim btnOk = New Button() With {
        .Text = "Activate", .DialogResult = DialogResult.OK,
        .Location = New Point(340, 220), .Size = New Size(100, 34)
        }
            Dim btnCancel = New Button() With {
              .Text = "Cancel", .DialogResult = DialogResult.Cancel,
  .Location = New Point(444, 220), .Size = New Size(100, 34)
   }
            dlg.Controls.Add(btnOk)
            dlg.Controls.Add(btnCancel)
            dlg.AcceptButton = btnOk
            dlg.CancelButton = btnCancel
            ' Setting DialogResult on a modal form closes it, so a double-click acts like pressing
            ' Activate on the highlighted entry.
            AddHandler list.DoubleClick, Sub() dlg.DialogResult = DialogResult.OK

            ' Cancel, Escape or closing the window yields Nothing; the SelectedItem check covers
            ' an OK with no row selected.
            Return If(dlg.ShowDialog(owner) = DialogResult.OK AndAlso list.SelectedItem IsNot Nothing,
            DirectCast(list.SelectedItem, LicenceFind), Nothing)
        End Using
    End Function

    '' --------------------------------------------------------------------------
    '' ScanAsync -- listens for answers and returns every distinct licence found,
    '' grouped by key (one list entry per licence). The query is broadcast once
    '' now and once more part-way through so a reply is not missed.
    '' --------------------------------------------------------------------------
    Public Shared Async Function ScanAsync(network As NetworkManager,
                                           senderID As String) As Task(Of List(Of LicenceFind))

        ' Keyed by the full key with case ignored, so replies differing only in letter case merge
        ' into one entry, keeping the masked key and site name from whichever arrived first.
        Dim found As New Dictionary(Of String, LicenceFind)(StringComparer.OrdinalIgnoreCase)
        ' Guards the dictionary and each Stations list, so the handler and the final read never
        ' touch them at the same time.
        Dim gate As New Object()

        Dim handler As EventHandler(Of LicenceOfferEventArgs) =
          Sub(s, e)
              ' Offers without a usable key are ignored entirely, so they never appear as a
              ' choice.
              If String.IsNullOrWhiteSpace(e.FullKey) Then Return
              SyncLock gate
                  Dim f As LicenceFind = Nothing
                  If Not found.TryGetValue(e.FullKey, f) Then
                      f = New LicenceFind() With {
                      .Key = e.FullKey.Trim(), .MaskedKey = e.MaskedKey,
                      .SiteName = e.SiteName}
                      found(e.FullKey) = f
                  End If
                  ' A reply without a location is recorded as the generic "a station"; duplicates
                  ' are skipped, so a station answering both queries is listed once.
                  Dim st As String = If(String.IsNullOrWhiteSpace(e.Location), "a station", e.Location)
                  If Not f.Stations.Contains(st) Then f.Stations.Add(st)
              End SyncLock
          End Sub

        ' Subscribing before sending ensures replies to the first query are caught.
        AddHandler network.LicenceOfferReceived, handler
        Try
            network.SendLicenceQuery(senderID)
            ' Sequence: query at 0 ms, wait 1500, query again, then wait 4000 - 1500 = 2500, for a
            ' 4000 ms window in total.
            Await Task.Delay(REQUERY_MS)
            network.SendLicenceQuery(senderID)
            Await Task.Delay(SCAN_MS - REQUERY_MS)
        Finally
            ' Unsubscribing in Finally keeps a caller-supplied manager from feeding this scan's
            ' dictionary after it returns, even when sending throws.
            RemoveHandler network.LicenceOfferReceived, handler
        End Try

        SyncLock gate
            ' Ordered by site name ignoring case, so entries with no site name come first; this
            ' order is the order shown in the selection dialog.
            Return found.Values.OrderBy(Function(f) f.SiteName,
        StringComparer.OrdinalIgnoreCase).ToList()
        End SyncLock
    End Function

    '' --------------------------------------------------------------------------
    '' ImportAsync -- scans once, then activates in place where there is a single
    '' match (with confirmation) or by operator choice where there are several.
    '' Returns Nothing if no licence is found, the operator declines, or
    '' activation fails.
    '' --------------------------------------------------------------------------
    Public Shared Async Function ImportAsync(network As NetworkManager,
                                              settings As AppSettings,
                                              owner As IWin32Window,
                                              quietIfNone As Boolean) As Task(Of LicenceToken)

        ' Without settings, they are loaded so the sender ID, peer addresses, device ID and
        ' location name are still available.
        If settings Is Nothing Then settings = AppSettings.Load()

        '' This works with or without the running manager. When one is passed in
        '' it is used (and left alone); otherwise a temporary one is spun up just
        '' for the scan and closed again afterwards.
        Dim ownsNetwork As Boolean = False
        If network Is Nothing Then
            network = New NetworkManager(settings.SenderID)
            network.SetPeers(settings.PeerAddresses)
            ' Started before the scan so the temporary manager can receive offers during its
            ' listening window.
            network.StartListening()
            ownsNetwork = True
        End If

        Dim finds As List(Of LicenceFind)
        Try
            finds = Await ScanAsync(network, settings.SenderID)
        Finally
            ' Disposal sits in Finally so the temporary manager is closed even if the scan throws;
            ' a passed-in manager is never disposed here.
            If ownsNetwork Then network.Dispose()
        End Try

        If finds.Count = 0 Then
            ' quietIfNone lets a caller get Nothing back without the operator seeing a message.
            If Not quietIfNone Then
                MessageBox.Show(owner,
                    "No licensed copy of ElveNix answered on this network." & vbCrLf & vbCrLf &
                  "Check that ElveNix is running on another PC here and that it is activated, " &
                    "then try again.", "No licence found", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            Return Nothing
        End If

        Dim chosen = Choose(owner, finds)
        If chosen Is Nothing Then Return Nothing

        ' The full key, not the masked one shown to the operator, goes to the server along with
        ' this PC's device ID, location name and the chosen site name.
        Dim res = Await LicenceManager.ActivateAsync(chosen.Key, settings.DeviceId,
                                                     settings.LocationName, chosen.SiteName)
        ' ActivateAsync returns a pair: a token in Item1, or Nothing there with the server's
        ' reason in Item2, which is shown to the operator.
        If res.Item1 Is Nothing Then
            MessageBox.Show(owner,
             "The licence was found, but the licence server would not activate " &
      "this PC with it:" & vbCrLf & vbCrLf & res.Item2,
               "Activation failed", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return Nothing
        End If

        Return res.Item1
    End Function

End Class
