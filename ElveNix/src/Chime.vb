' Synthesises a two-note 16-bit mono wave in memory on first use and caches the bytes in a shared
' field. Each Play stops the previous player and disposes its stream before wrapping the cached
' bytes anew, so overlapping chimes cut each other off. Any exception is swallowed, so a sound
' failure never reaches the card.
Imports System.Media
Imports System.IO

''' <summary>
''' The gentle "an ask just came in" sound. Two soft bell-like notes, built and
''' played in code.
''' </summary>
Friend NotInheritable Class Chime
    Private Shared _wav() As Byte = Nothing
    Private Shared _player As SoundPlayer = Nothing
    Private Shared _stream As MemoryStream = Nothing

    Public Shared Sub Play()
        Try
            If _wav Is Nothing Then _wav = BuildWav()
            ' The player and stream stay in shared fields so they remain alive while the sound
            ' plays.
            _player?.Stop()
            _stream?.Dispose()
            _stream = New MemoryStream(_wav)
            _player = New SoundPlayer(_stream)
            _player.Play()
        Catch
        End Try
    End Sub

    Private Shared Function BuildWav() As Byte()
        Dim notes() As Double = {659.25, 523.25}   ' E5 then C5: a gentle two-note ding
        Dim noteLen As Integer = 12128            ' ~0.55s at 22.05 kHz
        Dim gap As Integer = 2646                 ' ~0.12s of quiet
        ' The total is 2×12128+2646 = 26902 samples. The second note starts at 12128+1323 = 13451
        ' and ends at 25579, so half the gap separates the notes and half trails after them.
        Dim total As Integer = notes.Length * noteLen + gap
        Dim lefts(total - 1) As Short

        For i As Integer = 0 To notes.Length - 1
            Dim start As Integer = i * (noteLen + gap \ 2)
            For n As Integer = 0 To noteLen - 1
                Dim t As Double = n / 22050.0
                ' There is an 8 ms attack (176.4 samples at 22050 Hz), then exponential decay to
                ' about 0.05 by the note's end. The octave overtone fades faster still, and a peak
                ' of at most 1.3×9000 stays within Short range.
                Dim env As Double = Math.Min(1.0, n / 176.4) * Math.Exp(-t * 5.5)
                Dim s As Double = Math.Sin(2 * Math.PI * notes(i) * t) +
                                  0.3 * Math.Sin(2 * Math.PI * notes(i) * 2 * t) * Math.Exp(-t * 4.0)
                Dim idx As Integer = start + n
                If idx < total Then
                    Dim v As Double = lefts(idx) + s * env * 9000.0
                    lefts(idx) = CShort(Math.Max(-32768.0, Math.Min(32767.0, v)))
                End If
            Next
        Next

        Using ms As New MemoryStream()
            Using bw As New BinaryWriter(ms)
                Dim dataBytes As Integer = total * 2
                bw.Write(System.Text.Encoding.ASCII.GetBytes("RIFF"))
                ' The values are the RIFF size, the fmt chunk length, PCM, one channel, 22050 Hz,
                ' a byte rate of 22050×2, a block align of 2 and 16 bits. BinaryWriter writes them
                ' little-endian.
                bw.Write(36 + dataBytes)
                bw.Write(System.Text.Encoding.ASCII.GetBytes("WAVE"))
                bw.Write(System.Text.Encoding.ASCII.GetBytes("fmt "))
                bw.Write(16)
                bw.Write(CShort(1))
                bw.Write(CShort(1))
                bw.Write(22050)
                bw.Write(44100)
                bw.Write(CShort(2))
                bw.Write(CShort(16))
                bw.Write(System.Text.Encoding.ASCII.GetBytes("data"))
                bw.Write(dataBytes)
                For Each s As Short In lefts
                    bw.Write(s)
                Next
            End Using
            ' ToArray still works after the writer has closed the stream.
            Return ms.ToArray()
        End Using
    End Function
End Class
