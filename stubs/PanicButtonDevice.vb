' STAND-IN for the USB panic button, a device this machine does not have. Each file in the folder
' Folder is one connected button, its path the device path. Writing "press" into a file presses
' that button; Identify writes "identify", which a real button would show by blinking.
Imports System.IO

Friend NotInheritable Class PanicButtonDevice
    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Folder As String = Path.Combine(Path.GetTempPath(), "elvenix-buttons")

    ''' <summary>Device paths of the connected buttons, in name order.</summary>
    Public Shared Function Connected() As String()
        If Not Directory.Exists(Folder) Then Return New String() {}
        Dim found = Directory.GetFiles(Folder)
        Array.Sort(found, StringComparer.OrdinalIgnoreCase)
        Return found
    End Function

    ''' <summary>True once for each press written to the button since the last read.</summary>
    Public Shared Function TakePress(devicePath As String) As Boolean
        Try
            If File.ReadAllText(devicePath).Trim() <> "press" Then Return False
            File.WriteAllText(devicePath, "")
            Return True
        Catch ex As IOException
            Return False
        End Try
    End Function

    Public Shared Sub Blink(devicePath As String)
        Try
            File.WriteAllText(devicePath, "identify")
        Catch ex As IOException
        End Try
    End Sub
End Class
