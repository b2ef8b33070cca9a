Partial Public Class BattleManager

    ''' <summary>
    ''' The values a survivor's BattleProperties.BattlePosition takes, from the front line nearest
    ''' the zombies to the back of the room.
    ''' </summary>
    Public Enum BattlePositions
        Front
        MidFront
        Middle
        MidBack
        Back
    End Enum

    ''' <summary>
    ''' Clears what the last simulation run recorded about battles, so each run starts afresh.
    ''' </summary>
    Public Shared Sub Reset()
        BattleLocations.Clear()
        LocationsWhereBattlesOccurred.Clear()
        CumulativeBattleResults.Clear()
        ZombieBreachMagnitude = ZombieBreachMagnitudes.None
        DebugZombiesKilled = 0
        DebugZombieCorpsesAdded = 0
    End Sub

#Region "Battle ticks"

    ''' <summary>
    ''' Runs one battle tick at the location; EventsManager runs six a game minute. Nothing happens
    ''' while combat is disabled there for the turn or while zombies or survivors are missing. The
    ''' first tick starts the location's cumulative result and runs the pre-battle setup.
    ''' </summary>
    Public Shared Sub DoBattleSimulationTickForLocation(ByVal l As LocationManager.Location)
        If l.DisableCombatAtLocationForTurn OrElse IsBattleOngoingAtLocation(l) = False Then
            BattleLocations.Remove(l)
            Exit Sub
        End If

        ' Attacks on the barricades may already have started the result.
        If CumulativeBattleResults.ContainsKey(l) = False Then CumulativeBattleResults.Add(l, New BattleResult)
        Dim br As BattleResult = CumulativeBattleResults(l)
        If BattleLocations.Contains(l) = False Then BattleLocations.Add(l)
        If LocationsWhereBattlesOccurred.Contains(l) = False Then LocationsWhereBattlesOccurred.Add(l)

        ' Survivors join the result when the fight starts or when they arrive during it.
        For Each s In l.Survivors
            If br.SurvivorBattleResults.ContainsKey(s) = False Then
                br.SurvivorBattleResults.Add(s, New SurvivorBattleResult With {.Survivor = s})
                br.SurvivorsAlive.Add(s)
                If s.BreachingCombatMode Then br.AreSurvivorsBreaching = True
            End If
        Next

        If br.BattleStarted = False Then
            br.BattleStarted = True
            br.TimeStamp = GameState.Time.Now
            EventsManager.ExternalDelegates.PreBattleSetupForLocation(l, br)
            CalculateDefenseBonuses(l.Survivors, l.GetAllItems, DefensePreferenceWeights.Melee, br)
        End If
        PositionSurvivorsWithinLocation(l, br)

        ' Zombies in rooms where nobody stands head for the rooms that hold survivors. Each door
        ' lets through as many a minute as it is wide, a room takes at most MaximumZombiesToLeak a
        ' tick, and none get into a full room or one closed to zombies for the turn. Only those
        ' that pass a roll on their speed move, and entering springs the room's traps.
        Dim idle As New Dictionary(Of ZombieManager.Zombie, LocationManager.Location.Room)
        For Each r In l.Rooms
            If r.Survivors.Count = 0 Then
                For Each z In r.Zombies
                    idle.Add(z, r)
                Next
            End If
        Next
        For Each r In l.Rooms
            If r.Survivors.Count = 0 OrElse r.PreventZombiesFromEnterting Then Continue For
            Dim leaked As Integer = 0
            For Each d In r.Doors
                For Each z In idle.Keys.ToList
                    If leaked >= r.MaximumZombiesToLeak OrElse d.ZombiesAttackedThrough >= d.MaxZombiesAttackedThrough OrElse r.AtMaximumCapacity Then Exit For
                    If GameManager.Functions.Roll(z.Speed) Then
                        idle(z).Zombies.Remove(z)
                        r.Zombies.Add(z)
                        z.BattleProperties.AddMovement(idle(z), r)
                        idle.Remove(z)
                        d.ZombiesAttackedThrough += 1
                        leaked += 1
                        DoTraps(l, r, z, br, True)
                    End If
                Next
            Next
        Next

        ' In each room where both sides meet, the survivors act first, best fighters first, and
        ' then every zombie that passes a roll on its speed strikes.
        For Each r In l.Rooms
            If r.Survivors.Count = 0 OrElse r.Zombies.Count = 0 Then Continue For
            For Each z In r.Zombies.ToList
                If br.ZombiesInvolved.Contains(z) = False Then br.ZombiesInvolved.Add(z)
                DoTraps(l, r, z, br, False)
            Next
            For Each s In GetSurvivorsOrderedByBestCombatants(r.Survivors)
                If s.Dead Then Continue For
                DoSurvivorBattleEvade(l, r, s, br.SurvivorBattleResults(s), br)
                DoSurvivorBattleFight(l, r, s, br.SurvivorBattleResults(s), br)
            Next
            For Each z In r.Zombies.ToList
                If z.IsDead OrElse GameManager.Functions.Roll(z.Speed) = False Then Continue For
                Dim target As SurvivorManager.Survivor = GetBestTargetForZombieFromList(z, r.Survivors)
                If target IsNot Nothing Then ZombieAttacksSurvivor(z, target, br, l, r, 1.0F)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Offers the Overwhelmed dilemma when the location's survivors are fighting at least three
    ''' zombies each. Once offered, it cannot come again there for 24 turns, counted down in
    ''' OverwhelmedDilemmaCooldown.
    ''' </summary>
    Public Shared Sub CheckForOverwhelmedDilemma(ByVal l As LocationManager.Location)
        If DebugManager.GeneralDebugOptions.DisableDilemmas OrElse l.OverwhelmedDilemmaCooldown > 0 OrElse BattleLocations.Contains(l) = False Then Exit Sub
        Dim zombies As ZombieManager.ZombieCollection = l.GetZombies
        If zombies.Count < l.Survivors.Count * 3 Then Exit Sub

        l.OverwhelmedDilemmaCooldown = 24
        Dim variables As New Dictionary(Of String, Object)
        variables.Add("survivors", New SurvivorManager.SurvivorCollection(l.Survivors))
        variables.Add("zombies", zombies)
        variables.Add("location", l)
        EventsManager.StartDilemma("Overwhelmed", l, variables)
    End Sub

#End Region

#Region "Targets"

    ''' <summary>
    ''' Orders the living zombies for a survivor's attack: first any holding this survivor, then
    ''' any holding someone else, then the strongest. A survivor strikes the head of the list.
    ''' </summary>
    Public Shared Function SurvivorPickTargetsFromZombies(ByVal s As SurvivorManager.Survivor, ByVal zombies As ZombieManager.ZombieCollection) As ZombieManager.ZombieCollection
        Dim order As New GameManager.Collections.ScoreCollection(Of ZombieManager.Zombie)
        For Each z In zombies
            If z.IsDead Then Continue For
            Dim score As Single = z.Strength + z.Accuracy
            If z.BattleProperties.GrabbedSurvivor Is s Then
                score += 1000
            ElseIf z.BattleProperties.GrabbedSurvivor IsNot Nothing Then
                score += 500
            End If
            order.Add(z, score)
        Next
        Dim targets As New ZombieManager.ZombieCollection
        targets.AddRange(order)
        Return targets
    End Function

    ''' <summary>
    ''' Orders the living survivors in the list for an attack, nearest battle position first and in
    ''' random order among equals.
    ''' </summary>
    Public Shared Function SurvivorPickTargetsFromSurvivors(ByVal s As SurvivorManager.Survivor, ByVal targets As SurvivorManager.SurvivorCollection) As SurvivorManager.SurvivorCollection
        Dim order As New GameManager.Collections.ScoreCollection(Of SurvivorManager.Survivor)
        For Each t In targets
            ' A step of position outweighs the random part, which only breaks ties.
            If t.Dead = False Then order.Add(t, (BattlePositions.Back - t.BattleProperties.BattlePosition) * 10 + RND.Next(0, 10))
        Next
        Return New SurvivorManager.SurvivorCollection(order)
    End Function

    ''' <summary>
    ''' A zombie keeps on the survivor it holds while that survivor lives and is in the list.
    ''' Otherwise it goes for the nearest living survivor. Nothing when no one in the list lives.
    ''' </summary>
    Public Shared Function GetBestTargetForZombieFromList(ByVal z As ZombieManager.Zombie, ByVal survivors As SurvivorManager.SurvivorCollection) As SurvivorManager.Survivor
        Dim held As SurvivorManager.Survivor = z.BattleProperties.GrabbedSurvivor
        If held IsNot Nothing AndAlso held.Dead = False AndAlso survivors.Contains(held) Then Return held
        Dim order As SurvivorManager.SurvivorCollection = SurvivorPickTargetsFromSurvivors(Nothing, survivors)
        If order.Count > 0 Then Return order(0)
        Return Nothing
    End Function

#End Region

#Region "Zombie attacks"

    ''' <summary>
    ''' One zombie strikes one survivor. The zombie's accuracy is scaled by modifier and halved for
    ''' each step of distance, Close, Near or Far, at which the survivor stands; the survivor's melee
    ''' defence bonus lowers damage by the full bonus and accuracy by three quarters of it, as
    ''' survivors' own attacks are lowered. The attack, an infection and a death are recorded in br.
    ''' A hit at close range that does not kill may leave the survivor held by a zombie that holds
    ''' no one yet, on a roll of three times its strength.
    ''' </summary>
    Public Shared Sub ZombieAttacksSurvivor(ByVal z As ZombieManager.Zombie, ByVal s As SurvivorManager.Survivor, ByVal br As BattleResult, ByVal l As LocationManager.Location, ByVal r As LocationManager.Location.Room, ByVal modifier As Single)
        If z.IsDead OrElse s.Dead Then Exit Sub
        If br.ZombiesInvolved.Contains(z) = False Then br.ZombiesInvolved.Add(z)

        Dim distance As SurvivorBattleResult.CombatDistances = s.BattleProperties.GetBattlePositionAsCombatDistance(True)
        Dim defence As Single = s.BattleProperties.MeleeDefenseBonus
        Dim accuracy As Single = z.Accuracy * modifier / (2 ^ distance) * (1.0F - defence * 0.75F)
        Dim cause As String = If(CombatCauseOfDeathOverride <> "", CombatCauseOfDeathOverride, ImpromptuBattleCauseOfDeath)
        Dim dr As SurvivorManager.Survivor.DamageResult = s.ApplyDamage(CInt(z.Strength * (1.0F - defence)), CInt(accuracy), z, cause)

        If br.SurvivorBattleResults.ContainsKey(s) Then br.SurvivorBattleResults(s).AttacksFromZombiesResults.Add(dr)
        If dr.SurvivorInfected AndAlso br.SurvivorsInfected.Contains(s) = False Then br.SurvivorsInfected.Add(s)
        If dr.SurvivorKilled Then
            br.SurvivorsAlive.Remove(s)
            If br.SurvivorsKilled.Contains(s) = False Then br.SurvivorsKilled.Add(s)
            br.SurvivorDeathLocation(s) = l
            br.SurvivorDeathRoom(s) = r
        ElseIf dr.Missed = False AndAlso distance = SurvivorBattleResult.CombatDistances.Close AndAlso z.BattleProperties.GrabbedSurvivor Is Nothing AndAlso GameManager.Functions.Roll(z.Strength * 3) Then
            z.BattleProperties.GrabbedSurvivor = s
            s.BattleProperties.GrabbedByZombies.Add(z)
        End If
    End Sub

#End Region

#Region "Traps"

    ''' <summary>
    ''' A trap not yet placed in any room, as loaded from a saved global value or made by a script.
    ''' </summary>
    Public Shared Function CreateTrap(ByVal damage As LocationManager.Location.Room.Trap.TrapDamageMagnitude, ByVal slow As LocationManager.Location.Room.Trap.TrapImmobilisationMagnitude, ByVal targets As Integer, ByVal uses As Integer, ByVal name As String) As LocationManager.Location.Room.Trap
        Return New LocationManager.Location.Room.Trap With {.Damage = damage, .Immobilisation = slow, .MaximumTargets = targets, .Uses = uses, .Name = name}
    End Function

    ''' <summary>
    ''' Springs the room's traps on a zombie. A zombie entering the room sets off every trap there;
    ''' one already inside sets off each trap only on a 5% roll. A sprung trap strikes that zombie
    ''' and then other living zombies in the room up to its MaximumTargets, spends one use and is
    ''' taken from the room when none are left. Each firing is added to br.FiredTraps.
    ''' </summary>
    Public Shared Sub DoTraps(ByVal l As LocationManager.Location, ByVal r As LocationManager.Location.Room, ByVal z As ZombieManager.Zombie, ByVal br As BattleResult, ByVal zombieEntering As Boolean)
        For Each trap In r.ActiveTraps.ToList
            If z.IsDead Then Exit For
            If zombieEntering = False AndAlso GameManager.Functions.Roll(5) = False Then Continue For

            Dim fired As New BattleResult.TrapResult With {.Name = trap.Name, .Room = r, .Trap = trap, .SlowEffect = trap.Immobilisation, .DamageEffect = trap.Damage}
            fired.TargetsHit.Add(z)
            For Each other In r.Zombies
                If fired.TargetsHit.Count >= trap.MaximumTargets Then Exit For
                If other IsNot z AndAlso other.IsDead = False Then fired.TargetsHit.Add(other)
            Next
            For Each target In fired.TargetsHit
                fired.ZombieDamageResults.Add(ApplyTrapToZombie(trap, target))
            Next

            trap.Uses -= 1
            fired.UsesLeft = trap.Uses
            If trap.Uses <= 0 Then r.ActiveTraps.Remove(trap)
            br.FiredTraps.Add(fired)
        Next
    End Sub

    ''' <summary>
    ''' One zombie caught by a trap; the trap's uses are left to the caller. Damage strikes as an
    ''' unarmed blow of 30, 60 or 90 (Low, Medium, High) at accuracy 75. Immobilisation takes a
    ''' quarter of the health of the limbs the zombie mainly moves on for each step from Slight to
    ''' Immobile, which lowers its speed; Immobile destroys them. A zombie already dead gets an
    ''' empty result.
    ''' </summary>
    Public Shared Function ApplyTrapToZombie(ByVal trap As LocationManager.Location.Room.Trap, ByVal z As ZombieManager.Zombie) As DamageResult
        Dim dr As DamageResult = Nothing
        If trap.Damage <> LocationManager.Location.Room.Trap.TrapDamageMagnitude.None Then dr = z.ApplyDamage(CInt(trap.Damage) * 30, 75)
        If dr Is Nothing Then dr = New ZombieManager.Zombie.DamageResult With {.Zombie = z, .TimeStamp = GameManager.CurrentDate}

        If z.IsDead = False AndAlso trap.Immobilisation <> LocationManager.Location.Room.Trap.TrapImmobilisationMagnitude.None Then
            For Each limb In z.Limbs.Values
                If limb.Speed <> ZombieManager.Zombie.Limb.LimbStatContributionLevel.Large OrElse limb.IsDestroyed Then Continue For
                limb.Health = Math.Max(0, limb.Health - CInt(limb.MaxHealth * CInt(trap.Immobilisation) / 4))
                If limb.Health = 0 Then limb.Destroy()
                dr.AffectedLimbs.Add(New DamageResult.LimbDamageResult(limb) With {.Destroyed = limb.IsDestroyed, .DamageMagnitude = Math.Min(3, CInt(trap.Immobilisation))})
            Next
            z.ResetCachedStats()
        End If
        Return dr
    End Function

#End Region

    Partial Public Class BattleResult

        ''' <summary>
        ''' The rooms where zombies killed by survivors' attacks died, each once.
        ''' </summary>
        Public Function GetRoomsSurvivorsKilledZombiesIn() As List(Of LocationManager.Location.Room)
            Dim rooms As New List(Of LocationManager.Location.Room)
            For Each sbr In SurvivorBattleResults.Values
                For Each dr In sbr.AttacksAgainstZombiesResults
                    If dr.ZombieKilled AndAlso dr.Zombie.BattleProperties.DiedInRoom IsNot Nothing AndAlso rooms.Contains(dr.Zombie.BattleProperties.DiedInRoom) = False Then rooms.Add(dr.Zombie.BattleProperties.DiedInRoom)
                Next
            Next
            Return rooms
        End Function

        ''' <summary>
        ''' The rooms where the killed survivors died, each once.
        ''' </summary>
        Public Function GetRoomsSurvivorsDiedIn() As List(Of LocationManager.Location.Room)
            Dim rooms As New List(Of LocationManager.Location.Room)
            For Each s In SurvivorsKilled
                If SurvivorDeathRoom.ContainsKey(s) AndAlso SurvivorDeathRoom(s) IsNot Nothing AndAlso rooms.Contains(SurvivorDeathRoom(s)) = False Then rooms.Add(SurvivorDeathRoom(s))
            Next
            Return rooms
        End Function

    End Class

End Class
