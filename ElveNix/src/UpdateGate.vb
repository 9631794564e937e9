' Keeps a per-session flag file in the data folder that exists while this session reports busy.
' Report is the only entry point, and file system errors are swallowed so reporting never throws.
Imports System
Imports System.Diagnostics
Imports System.IO

''' Per-session busy signal for the updater: a busy session writes its
''' flag file; an idle one removes it.
Public NotInheritable Class UpdateGate
    Private Shared ReadOnly FlagPath As String =
        Path.Combine(AppSettings.DataFolder, $"busy-{Process.GetCurrentProcess().SessionId}.flag")

    ' Starts set, so the first idle report clears any flag left behind;
    ' after that the flag is deleted only once it has been set again.
    Private Shared _flagged As Boolean = True

    Public Shared Sub Report(busy As Boolean)
        Try
            If busy Then
                ' The flag holds the UTC time of the latest busy report in round-trip format,
                ' rewritten on every busy call.
                File.WriteAllText(FlagPath, DateTime.UtcNow.ToString("o"))
                _flagged = True
            ElseIf _flagged Then
                If File.Exists(FlagPath) Then File.Delete(FlagPath)
                _flagged = False
            End If
        Catch
        End Try
    End Sub
End Class
