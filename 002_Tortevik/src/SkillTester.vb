''' <summary>
''' Rolls a spot check for every survivor against the zombies and marks each zombie whose roll
''' succeeds as spotted. Tools with a SpotBonus are equipped to the survivors while they roll. Each
''' survivor gets a calculator built from a cloned Spot task, with effectiveness, tool, relationship
''' and night modifiers. The equipper is finished once all survivors have rolled, and nothing
''' happens unless both collections are non-empty.
''' </summary>
Public Class SkillTester
    Public Shared Sub PerformSpotOnZombiesWithSurvivorsAndItems(ByVal survivors As SurvivorManager.SurvivorCollection, ByVal items As ItemManager.ItemCollection, ByVal zombies As ZombieManager.ZombieCollection, Optional ByVal Difficulty As Single = 25.0F)
        If zombies.Count > 0 And survivors.Count > 0 Then
            If items Is Nothing Then
                items = New ItemManager.ItemCollection()
            End If
            Dim toolEquipper As New ItemManager.Equipper(items, ItemManager.Item.GameItemTypes.Tool, "SpotBonus", False)
            Dim spotTask As TaskManager.Task = TaskManager.TaskDatabase.Item("Spot").Clone()
            spotTask.AssignedSurvivors.AddRange(survivors)
            For Each s As SurvivorManager.Survivor In survivors
                toolEquipper.Equip(s)
                Dim calc As New TaskManager.Calculator(spotTask, Difficulty, 95.0F, 1.0F)
                calc.AddSurvivorEffectivenessBonus(s, 0.0F)
                calc.AddSurvivorToolBonus(s, toolEquipper.GetEquippedItemForSurvivor(s), "SpotBonus", 1.0F)
                calc.AddRelationshipPenalty(0.5F)
                If GameState.Time.IsDay = False Then calc.AddCustomModifier("Nighttime penalty", 1.5F)
                Dim potentialVictims As ZombieManager.ZombieCollection = zombies.GetUnspottedZombies
                ' Once every zombie is already spotted, survivors roll against the whole
                ' collection again rather than skipping their turn.
                If potentialVictims.Count = 0 Then potentialVictims = zombies
                For Each z As ZombieManager.Zombie In potentialVictims
                    If calc.Roll = True Then z.Spot()
                Next
            Next
            toolEquipper.Finish()
        End If
        Exit Sub
    End Sub
End Class
