
''' <summary>
''' Round-trips settings through storage. Save keeps the location and assist targets, and SaveUser
''' keeps the ring choice. A fresh Load must return all of them with the same SenderID and DeviceId.
''' </summary>
Public Class SettingsTests

    <Test>
    Public Sub SavedSettingsComeBackOnLoadWithTheSameIdentity()
        Dim first = AppSettings.Load()
        Assert.That(first.SenderID, [Is].Not.Empty)
        first.LocationName = "Room 4"
        first.AssistTargets = New List(Of StationRef) From {New StationRef With {.Id = "b", .Name = "Desk"}}
        Assert.That(first.Save(), [Is].True)
        first.ShowConsultRing = False
        first.SaveUser()

        Dim again = AppSettings.Load()
        Assert.That(again.SenderID, [Is].EqualTo(first.SenderID))
        Assert.That(again.DeviceId, [Is].EqualTo(first.DeviceId))
        Assert.That(again.LocationName, [Is].EqualTo("Room 4"))
        Assert.That(again.AssistTargets.Single().Name, [Is].EqualTo("Desk"))
        Assert.That(again.ShowConsultRing, [Is].False)
    End Sub
End Class
