' Debug helper that repopulates every town bit adjacent to a building with fresh zombies, keeping
' each bit's list and the global ZombieManager list in step.
#Region " Usings "
Imports SlimDX
Imports SlimDX.Direct3D9
Imports SlimDX.Windows
#End Region

Partial Public Class DebugWindow
    Inherits System.Windows.Forms.Form

    Partial Public Class MagicDebug

        Delegate Sub MagicDebugDelegate()

        Shared Sub PlaceZombiesNearLocations()
            For Each b As MapManager.Building In MapManager.GameMap.Buildings
                For Each T As MapManager.TownBit In b.AdjacentTownBits
                    ' Removing these zombies from the global list before clearing the bit keeps
                    ' them from staying in the global list as orphans; a bit shared by two
                    ' buildings is reset again, so the last roll wins.
                    For Each z As ZombieManager.Zombie In T.Zombies
                        ZombieManager.Zombies.Remove(z)
                    Next
                    T.Zombies.Clear()
                    ' Next(1, 100) yields 1 to 99, so 90 to 99 gives 10 in 99 odds of six zombies,
                    ' otherwise three.
                    Select Case Core.RND.Next(1, 100)
                        Case Is >= 90
                            For i = 0 To 5
                                T.Zombies.Add(New ZombieManager.Zombie(True))
                                ' The zombie just added is always the last element, so both lists
                                ' hold the same object.
                                ZombieManager.Zombies.Add(T.Zombies(T.Zombies.Count - 1))
                                T.Zombies(T.Zombies.Count - 1).CurrentTownBit = T
                            Next
                        Case Else
                            For i = 0 To 2
                                T.Zombies.Add(New ZombieManager.Zombie(True))
                                ZombieManager.Zombies.Add(T.Zombies(T.Zombies.Count - 1))
                                T.Zombies(T.Zombies.Count - 1).CurrentTownBit = T
                            Next
                    End Select
                Next
            Next
        End Sub

    End Class

End Class
