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

        ' No window exists yet, so these awaits finish on the thread pool and waiting here is safe.
        Dim check = LicenceManager.ValidateAsync().GetAwaiter().GetResult()
        Select Case check.State
            Case LicenceState.NotActivated
                If Not FormLicence.TryNetworkDiscoveryAsync(network, settings).GetAwaiter().GetResult() Then
                    Using dlg As New FormLicence(network)
                        If dlg.ShowDialog() <> DialogResult.OK Then
                            network.Dispose()
                            Return
                        End If
                    End Using
                End If
            Case LicenceState.HardStop
                FormLicenceWarning.ShowHardStop(check.Message)
                network.Dispose()
                Return
            Case Else
                FormLicenceWarning.ShowIfNeeded(check.State, check.Message)
        End Select
        LicensedFeatures.Refresh()

        network.AllowVpn = LicensedFeatures.Vpn
        network.SetServerPeers(LicenceToken.Load()?.Peers)
        Application.Run(New FormGlobe(settings, network, If(LicensedFeatures.UsbButton, New USBButtonManager(), Nothing)))
    End Sub

End Module
