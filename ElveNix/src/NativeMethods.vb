' Declares the Windows multimedia MCI command-string function so managed code can send MCI
' commands and read back a text reply.
Class NativeMethods

    <Runtime.InteropServices.DllImport("winmm.dll")>
    Friend Shared Function mciSendString(ByVal command As String,
                                         ByVal returnValue As Text.StringBuilder,
                                         ByVal returnLength As Integer,
                                         ByVal callback As IntPtr) As Integer
    End Function

End Class
