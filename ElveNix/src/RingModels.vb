' Plain data holders for the ring. A consult carries its booking, elapsed seconds, pause state and
' an ordered list of segments, and RingMath turns a consult plus an elapsed moment into the
' RingWords the ring displays.
Imports System

''' One coloured span of a consult, in elapsed seconds.
Public Class RingSegment
    Public Property Name As String = ""
    Public Property Minutes As Integer = 0
    ''' <summary>
    ''' RingMath reads only EndS here: SegIndex and Bounds treat Segs as ordered by ascending EndS,
    ''' counted from the consult's start.
    ''' </summary>
    Public Property StartS As Double = 0
    Public Property EndS As Double = 0
End Class

''' A framing template a consult can stand on.
Public Class RingTemplate
    Public Property Id As String = ""
    Public Property Name As String = ""
End Class

''' One consult: its booking, progress and segments.
Public Class RingConsult
    Public Property Id As String = ""
    Public Property BookedMin As Integer = 0
    Public Property ElapsedS As Double = 0
    Public Property Paused As Boolean = False
    Public Property TypeName As String = ""
    Public Property Source As String = ""
    Public Property Segs As List(Of RingSegment) = New List(Of RingSegment)()
    Public Property Raw As List(Of RingSegment) = New List(Of RingSegment)()
    Public Property Hidden As Boolean = False
    Public Property Demo As Boolean = False
End Class

''' The words the ring shows at a given moment.
Public Class RingWords
    Public Property Big As String = ""
    Public Property Unit As String = ""
    Public Property Label As String = ""
    Public Property Detail As String = ""
    ''' <summary>
    ''' Set by Words once the elapsed time reaches the booking.
    ''' </summary>
    Public Property Over As Boolean = False
End Class
