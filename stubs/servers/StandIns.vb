' Runs the server stand-ins by hand (see README): the licence server on the first address, the
' consult-ring server on the second, with one consult of the given minutes open.
Module StandIns
    Sub Main(args As String())
        If args.Length < 2 Then
            Console.WriteLine("usage: StandIns.exe <licence address> <ring address> [booked minutes]")
            Return
        End If
        Dim licence As New LicenceServer()
        licence.Start(args(0))
        Dim ring As New RingServer()
        ring.Start(args(1))
        ring.Open(If(args.Length > 2, CInt(args(2)), 30), "Consult")
        Console.WriteLine($"Licence server stand-in on {args(0)}, consult-ring server stand-in on {args(1)}; Ctrl+C ends them.")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
