''' <summary>
''' The rescue items, as the scripts define them and the game discovers them.
''' </summary>
Public Class RescueItemTests

    Public Shared Sub RescueItem_Test_OnAddToCurrentGame(ByRef ri As RescueItemManager.RescueItem)
        ri.Text = "...evac at noon..."
    End Sub

    <Fact>
    Public Sub ADiscoveredRescueItemIsListedAsDiscoveredAndALostOneIsNot()
        ' Joined to its script as EventsManager joins a rescue item.
        Dim onAdd = [Delegate].CreateDelegate(GetType(RescueItemManager.RescueItem.OnGameAddDelegate), GetType(RescueItemTests).GetMethod("RescueItem_Test_OnAddToCurrentGame"))
        Dim item As New RescueItemManager.RescueItem("Scripts", "Test", RescueItemManager.RescueItemTypes.Note, "", New Windows.Forms.Padding(28), Nothing, onAdd, InterfaceManager.GameFonts.Handwritten, "rescue")
        item.AddToCurrentGame()
        Assert.Equal("...evac at noon...", item.Text)
        Assert.False(item.IsDiscovered)
        item.Discover()
        Assert.True(item.IsDiscovered)
        Assert.Contains(item, GameState.RescueItems.Discovered)
        item.Lose()
        Assert.False(item.IsDiscovered)
        Assert.DoesNotContain(item, GameState.RescueItems.Discovered)
        Assert.True(item.IsInGame)
    End Sub

End Class
