' The start. The licence gate comes first and stays in force: with no licence the network is asked
' for one and then FormLicence is shown, and the program ends unless it activates; a hard stop
' ends it after its message. Only then are the licensed features read, the network set up and the
' globe shown.
Module Program

    <STAThread>
    Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        Dim settings = AppSettings.Load()
        Dim network As New NetworkManager(settings.SenderID)
        network.StartListening()

        ' The gate runs on this thread under a message loop of its own, set up before any window, so
        ' that its windows and every await in it come back to this thread.
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim gate As New ApplicationContext()
        Dim passed = PassGateAsync(network, settings)
        passed.ContinueWith(Sub(t) gate.ExitThread(), TaskScheduler.FromCurrentSynchronizationContext())
        Application.Run(gate)
        If Not passed.GetAwaiter().GetResult() Then
            network.Dispose()
            Return
        End If
        LicensedFeatures.Refresh()

        network.AllowVpn = LicensedFeatures.Vpn
        network.SetServerPeers(LicenceToken.Load()?.Peers)
        Application.Run(New FormGlobe(settings, network, If(LicensedFeatures.UsbButton, New USBButtonManager(), Nothing)))
    End Sub

    ''' <summary>True once the licence lets the program go on.</summary>
    Private Async Function PassGateAsync(network As NetworkManager, settings As AppSettings) As Task(Of Boolean)
        Dim check = Await LicenceManager.ValidateAsync()
        Select Case check.State
            Case LicenceState.NotActivated
                If Not Await FormLicence.TryNetworkDiscoveryAsync(network, settings) Then
                    Using dlg As New FormLicence(network)
                        Return dlg.ShowDialog() = DialogResult.OK
                    End Using
                End If
            Case LicenceState.HardStop
                FormLicenceWarning.ShowHardStop(check.Message)
                Return False
            Case Else
                FormLicenceWarning.ShowIfNeeded(check.State, check.Message)
        End Select
        Return True
    End Function

End Module
