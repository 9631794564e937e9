' Pure functions that turn elapsed time into what the ring shows. RingColour blends the Stops
' table and converts the result through FromHsv. SegIndex picks the current segment, and Words
' builds the display text from it. Bounds and Crossed together detect when a segment end or the
' booked ceiling was passed between two ticks, and Breath yields an eased pulse amount over time.
Imports System
Imports System.Collections.Generic
Imports System.Drawing

''' Pure ring functions — no screen access, no I/O, no state.
Public Module RingMath

    ''' Colour stops as (e, hue, saturation, value), interpolated
    ''' linearly (hue is not short-arced).
    Private ReadOnly Stops As Double()() = New Double()() {
        New Double() {0.00, 160.0, 0.71, 0.63},
        New Double() {0.50, 160.0, 0.71, 0.63},
        New Double() {0.75, 40.0, 0.83, 0.89},
        New Double() {0.90, 25.0, 0.83, 0.91},
        New Double() {1.00, 0.0, 0.80, 0.80}}

    ''' HSV (hue 0..360, sat/val 0..1) to an opaque Color.
    Public Function FromHsv(h As Double, s As Double, v As Double) As Color
        ' Folds any hue into 0..360 before picking a sector, since VB Mod keeps the dividend's
        ' sign; for example -30 becomes 330.
        h = ((h Mod 360) + 360) Mod 360
        Dim c As Double = v * s
        Dim x As Double = c * (1 - Math.Abs((h / 60.0) Mod 2.0 - 1))
        Dim m As Double = v - c
        Dim r As Double, g As Double, b As Double
        Select Case CInt(Math.Floor(h / 60))
            Case 0
                r = c : g = x : b = 0
            Case 1
                r = x : g = c : b = 0
            Case 2
                r = 0 : g = c : b = x
            Case 3
                r = 0 : g = x : b = c
            Case 4
                r = x : g = 0 : b = c
            Case Else
                r = c : g = 0 : b = x
        End Select
        ' With s and v in 0..1, each channel stays in 0..255, because r+m, g+m and b+m never
        ' exceed v.
        Return Color.FromArgb(CInt((r + m) * 255),
                              CInt((g + m) * 255),
                              CInt((b + m) * 255))
    End Function

    ''' The colour an elapsed fraction of the booking shows.
    Public Function RingColour(f As Double) As Color
        ' Clamps the fraction so anything past the booking keeps the last stop's colour.
        If f <= 0 Then f = 0
        If f >= 1 Then f = 1
        For i As Integer = 1 To Stops.Length - 1
            Dim a As Double() = Stops(i - 1)
            Dim b As Double() = Stops(i)
            ' Picks the first span whose upper stop reaches f; for f = 0.8 that is the 0.75 to
            ' 0.90 span, t = 0.05/0.15 ≈ 0.333, hue 40 + (25 - 40) × 0.333 = 35.
            If f <= b(0) Then
                Dim t As Double = 0.0
                ' Guards a zero-width span, leaving t at 0 instead of dividing by zero.
                If b(0) > a(0) Then t = (f - a(0)) / (b(0) - a(0))
                Return FromHsv(a(1) + (b(1) - a(1)) * t,
                               a(2) + (b(2) - a(2)) * t,
                               a(3) + (b(3) - a(3)) * t)
            End If
        Next
        ' Reached only when f is NaN, because every comparison above then fails.
        Return FromHsv(0, 0.8, 0.8)
    End Function

    ''' Which segment an elapsed moment falls within (index), or -1 if none.
    Public Function SegIndex(segs As IList(Of RingSegment), e As Double) As Integer
        If segs Is Nothing OrElse segs.Count = 0 Then Return -1
        For i As Integer = 0 To segs.Count - 1
            ' Returns the first segment that has not yet ended; a moment exactly at EndS already
            ' belongs to the next one.
            If e < segs(i).EndS Then Return i
        Next
        ' Past every segment end, it stays on the last segment.
        Return segs.Count - 1
    End Function

    ''' Elapsed-second boundaries to react to (each segment end, else the
    ''' booked ceiling).
    Public Function Bounds(segs As IList(Of RingSegment), bookedMin As Integer) As List(Of Double)
        Dim a As New List(Of Double)()
        If segs Is Nothing OrElse segs.Count = 0 Then
            ' With no segments the only boundary is the booking, for example 30 min gives 1800 s.
            a.Add(bookedMin * 60.0)
        Else
            For Each s As RingSegment In segs
                a.Add(s.EndS)
            Next
        End If
        Return a
    End Function

    ''' True if a boundary was crossed moving prevE to nowE; steps back or
    ''' jumps of more than 20 seconds don't count.
    Public Function Crossed(moments As IList(Of Double), prevE As Double, nowE As Double) As Boolean
        ' Only small forward steps count, so a rewind or a jump beyond 20 s never reports a
        ' crossing.
        If nowE <= prevE OrElse (nowE - prevE) > 20 Then Return False
        For Each p As Double In moments
            ' The interval is half-open (prevE, nowE]: prevE 299.5, nowE 300.5 and boundary 300
            ' gives True, and a boundary equal to prevE was already counted on the earlier step.
            If p > prevE AndAlso p <= nowE Then Return True
        Next
        Return False
    End Function

    ''' The words the ring shows for a consult at an elapsed moment.
    Public Function Words(c As RingConsult, e As Double) As RingWords
        Dim w As New RingWords()
        Dim bk As Double = c.BookedMin * 60.0
        If e >= bk Then
            w.Over = True
            ' Overtime is shown in whole minutes rounded up, with at least 1: at exactly the
            ' booking it shows "+1", and 61 s over shows "+2".
            w.Big = "+" & CStr(CInt(Math.Max(1, Math.Ceiling((e - bk) / 60.0))))
            w.Unit = "min over"
            w.Detail = CStr(c.BookedMin) & " min booked"
        Else
            Dim i As Integer = SegIndex(c.Segs, e)
            If i >= 0 Then
                ' Minutes left in the segment, rounded up: EndS 600 and e 545 give ceil(55/60) =
                ' 1.
                w.Big = CInt(Math.Ceiling((c.Segs(i).EndS - e) / 60.0)).ToString()
                w.Unit = "min"
                w.Label = c.Segs(i).Name
                w.Detail = CStr(CInt(Math.Ceiling((bk - e) / 60.0))) & " of " & CStr(c.BookedMin) & " min left"
            Else
                w.Big = CInt(Math.Ceiling((bk - e) / 60.0)).ToString()
                w.Unit = "min left"
                w.Detail = "of " & CStr(c.BookedMin) & " min"
            End If
        End If
        ' A pause replaces only the label, so the numbers still show.
        If c.Paused Then w.Label = "Paused"
        Return w
    End Function

    ''' The breath scalar: smooth half-cosine ramps, rising on even legs and
    ''' falling on odd legs, over four legs of stepS; 0 outside the breath.
    Public Function Breath(t As Double, stepS As Double, peak As Double) As Double
        ' Zero before the start, after four legs, or for a non-positive step.
        If t <= 0 OrElse stepS <= 0 OrElse t >= 4 * stepS Then Return 0.0
        Dim leg As Integer = CInt(Math.Floor(t / stepS))
        Dim f As Double = (t - leg * stepS) / stepS
        Dim eased As Double = 0.5 - 0.5 * Math.Cos(Math.PI * f)
        ' For stepS = 1: at t = 0.5 the value is 0.5 × peak rising, at t = 1 it is peak, and at t
        ' = 1.5 it is 0.5 × peak falling, so the four legs make two rise-and-fall cycles.
        Return peak * (If(leg Mod 2 = 0, eased, 1 - eased))
    End Function

End Module
