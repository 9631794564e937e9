' Holds one licence gathered from network replies: the full key used for activation, a masked key
' and site name for display, and the stations that offered it.
''' <summary>
''' One distinct licence that answered a network query, with the stations it came from.
''' </summary>
Public Class LicenceFind

    Public Property Key As String
    Public Property MaskedKey As String
    Public Property SiteName As String
    Public Property Stations As List(Of String)

    Public Sub New()
        Key = ""
        MaskedKey = ""
        SiteName = ""
        Stations = New List(Of String)()
    End Sub

    Public ReadOnly Property StationsText As String
        Get
            If Stations.Count = 0 Then
                Return "another station"
            ElseIf Stations.Count <= 3 Then
                Return String.Join(", ", Stations)
            Else
                ' With five stations A to E, this gives "A, B, C and 2 more"; an empty list reads
                ' "another station".
                Return String.Join(", ", Stations.Take(3)) & $" and {Stations.Count - 3} more"
            End If
        End Get
    End Property

    ''' <summary>
    ''' This text is what the selection list displays for each entry.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return $"{If(SiteName = "", "(no site name)", SiteName)}   ·   {MaskedKey}   ·   {StationsText}"
    End Function

End Class
