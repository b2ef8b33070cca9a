''' <summary>
''' Battles: zombies striking survivors, who picks whom, traps, and a location's battle tick.
''' </summary>
Public Class BattleManagerTests

    ''' <summary>A zombie that never fails its speed roll, killed without touching the town.</summary>
    Private Shared Function FastZombie() As ZombieManager.Zombie
        Return New ZombieManager.Zombie(1, 1, 1, 2) With {.Simulated = True}
    End Function

    ''' <summary>
    ''' Each survivor gets its own blank Occupation and a battle position. Target choice compares
    ''' these positions, and the targeting test treats 1 as near and 3 as far.
    ''' </summary>
    Private Shared Function NewSurvivor(ByVal position As Integer) As SurvivorManager.Survivor
        Dim s As New SurvivorManager.Survivor With {.Occupation = New SurvivorManager.Occupation}
        s.BattleProperties.BattlePosition = position
        Return s
    End Function

    ''' <summary>The injuries that the scripts register and that blows look up by name.</summary>
    Friend Shared Sub AddInjuries()
        ' Six named injuries plus two sides times four limbs give fourteen entries. Each is
        ' assigned into InjuryDatabase by name, and DebugTests relies on this method too.
        For Each n In {"Contusions", "Lacerations", "Concussion", "Minor gunshot wound", "Major gunshot wound", "Critical gunshot wound"}.Concat(
                From side In {"left", "right"}, part In {"hand", "arm", "ankle", "leg"} Select "Broken " & side & " " & part)
            SurvivorManager.InjuryDatabase(n) = New SurvivorManager.Injury With {.Name = n}
        Next
    End Sub

    <Fact>
    Public Sub ZombieStrikesUntilTheSurvivorDiesAndTheDeathIsRecorded()
        AddInjuries()
        Dim s = NewSurvivor(0)
        ' Injuries this deep make the death roll certain on the next hit.
        For i = 1 To 4
            s.Injuries.Add(New SurvivorManager.Injury With {.Name = "Old wound", .InjuryMagnitude = SurvivorManager.Injury.InjuryMagnitudes.Fatal})
        Next
        Dim r As New LocationManager.Location.Room
        Dim br As New BattleManager.BattleResult
        ' The survivor's result is registered and the survivor is listed as alive beforehand. The
        ' test then expects the strikes to move the survivor from SurvivorsAlive to
        ' SurvivorsKilled and to file the attack records under this entry.
        br.SurvivorBattleResults.Add(s, New BattleManager.SurvivorBattleResult With {.Survivor = s})
        br.SurvivorsAlive.Add(s)
        Dim z = FastZombie()
        ' The simulation flag is shared state, so Finally turns it off again even when an
        ' assertion fails; otherwise later tests would run in impromptu mode.
        BattleManager.ImpromptuBattleSimulationMode = True
        Try
            ' 500 strikes are far more than the kill needs. The record must still end with the
            ' killing blow, so strikes after the death add nothing. Since the death roll is
            ' certain on the first hit, every earlier record must be a miss.
            For i = 1 To 500
                BattleManager.ZombieAttacksSurvivor(z, s, br, Nothing, r, 1.0F)
            Next
            Assert.True(s.Dead)
        Finally
            BattleManager.ImpromptuBattleSimulationMode = False
        End Try
        Dim attacks = br.SurvivorBattleResults(s).AttacksFromZombiesResults
        Assert.True(attacks.Last.SurvivorKilled)
        Assert.True(attacks.Take(attacks.Count - 1).All(Function(a) a.Missed))
        ' The death is recorded four ways: in the killed list, in the emptied alive list, as the
        ' room of death, and with this zombie as the only one involved.
        Assert.Same(s, Assert.Single(br.SurvivorsKilled))
        Assert.Empty(br.SurvivorsAlive)
        Assert.Same(r, br.SurvivorDeathRoom(s))
        Assert.Same(z, Assert.Single(br.ZombiesInvolved))
        Assert.Equal({r}, br.GetRoomsSurvivorsDiedIn())
    End Sub

    <Fact>
    Public Sub ImpromptuFightEndsWithEveryZombieInvolvedAndItsAttacksRecorded()
        Dim s = NewSurvivor(0)
        Dim zombies As New ZombieManager.ZombieCollection
        For i = 1 To 2
            ' Zombies that never hit, so the survivor lives whoever wins.
            zombies.Add(New ZombieManager.Zombie(True) With {.Simulated = True, .AccuracyPenalty = 1})
        Next
        ' The last argument is 5. The attack count checked below lies between 2 and 10, which is
        ' the two zombies times 1 and times that 5.
        Dim br = BattleManager.DoImpromptuBattleSimulation(New SurvivorManager.SurvivorCollection({s}), zombies, Nothing, 5)
        ' Either ending is accepted, because which comes first depends on the rolls.
        Assert.True(br.SurvivorsWon Or br.MaxDurationReached)
        ' Every zombie passed in is counted as involved, in the order passed.
        Assert.Equal(zombies.ToArray, br.ZombiesInvolved.ToArray)
        Assert.InRange(br.SurvivorBattleResults(s).AttacksFromZombiesResults.Count, 2, 10)
        Assert.Empty(br.SurvivorsKilled)
    End Sub

    <Fact>
    Public Sub AnUnarmedSurvivorStrikesTheZombie()
        ' Fists, like every weapon the scripts give no target count, strike one target.
        Dim s = NewSurvivor(0)
        Dim zombies As New ZombieManager.ZombieCollection
        ' This zombie never hits, so the survivor lives to make attacks of their own.
        zombies.Add(New ZombieManager.Zombie(True) With {.Simulated = True, .AccuracyPenalty = 1})
        Dim br = BattleManager.DoImpromptuBattleSimulation(New SurvivorManager.SurvivorCollection({s}), zombies, Nothing, 5)
        ' A non-empty list shows the unarmed survivor struck at least once.
        Assert.NotEmpty(br.SurvivorBattleResults(s).AttacksAgainstZombiesResults)
    End Sub

    <Fact>
    Public Sub SurvivorsWhoDoNotFollowTheLeaderArePlacedAndTold()
        Dim l As New LocationManager.Location
        For i = 1 To 3
            l.Rooms.Add(New LocationManager.Location.Room With {.RoomSize = LocationManager.Location.Room.RoomSizes.Large})
        Next
        Dim ss = {NewSurvivor(0), NewSurvivor(0), NewSurvivor(0)}
        l.Survivors.AddRange(ss)
        ' Nobody gets on with anybody, so nobody follows the leader.
        SurvivorManager.Relationships.Clear()
        For Each a In ss
            For Each b In ss
                If a IsNot b Then SurvivorManager.Relationships.Add(New SurvivorManager.Relationship(a, b) With {.Score = 0})
            Next
        Next
        Dim br As New BattleManager.BattleResult
        ' Placement must return True, put all three survivors in some room, and leave a line
        ' saying one is seeking refuge.
        Assert.True(BattleManager.PositionSurvivorsWithinLocation(l, br))
        Assert.Equal(3, l.Rooms.Sum(Function(r) r.Survivors.Count))
        Assert.Contains(br.SurvivorCombatGroupStrings, Function(t) t.Contains("seeking refuge in the "))
    End Sub

    <Fact>
    Public Sub ZombiesBreakIntoAHouseBuiltFromItsDefinition()
        ' The house comes from the shipped definition file, so this also checks that the
        ' definition yields an entrance leading to a room.
        Dim house = LocationManager.LoadLocationDefinition(DataManager.GetString("locations/House.txt"))
        Dim way = house.Entrances.First(Function(e) e.LeadsToRoom IsNot Nothing)
        Dim z = FastZombie(), outside As New MapManager.TownBit
        ' The zombie is linked both ways to the town bit outside: it names the bit as its place
        ' and sits in the bit's list.
        z.CurrentTownBit = outside
        outside.Zombies.Add(z)
        ' Clears battle state left by earlier tests before the attack.
        BattleManager.Reset()
        BattleManager.AttackEntrance(outside.Zombies, way)
        ' The attack is expected to carry the zombie through into the room the entrance leads to.
        Assert.Contains(z, way.LeadsToRoom.Zombies)
    End Sub

    <Fact>
    Public Sub NoMoreZombiesThanTheEntranceAdmitsAttackItAndAWeakBarricadeLosesQualityStepByStep()
        Dim house = LocationManager.LoadLocationDefinition(DataManager.GetString("locations/House.txt"))
        Dim way = house.Entrances.First(Function(e) e.LeadsToRoom IsNot Nothing)
        ' A small entrance at full strength with a heavy barricade. The checks below expect three
        ' of the ten zombies to attack it and the strength to stay at 100.
        way.Size = LocationManager.Location.Entry.EntrySizes.Small
        way.MaxBarricadeStrength = 100
        way.BarricadeStrength = 100
        way.BarricadeQuality = LocationManager.Location.Entry.EntryBarricadeQualities.Heavy
        Dim outside As New MapManager.TownBit
        For i = 1 To 10
            Dim z = FastZombie()
            z.CurrentTownBit = outside
            outside.Zombies.Add(z)
        Next
        Dim was = GameState.Time.Now
        ' On an odd minute the zombies only try to break through a barricade below 45%.
        GameState.Time.Now = was.AddMinutes(1 - was.Minute Mod 2)
        BattleManager.Reset()
        Try
            BattleManager.AttackEntrance(outside.Zombies, way)
            ' Only three zombies take part, and since the barricade is at 100 percent, above 45,
            ' none breaks through.
            Assert.Equal(3, outside.Zombies.ToArray.Count(Function(z) z.HasAttackedEntrance))
            Assert.Equal(100, way.BarricadeStrength)

            ' Those three have had their go, so this attack only wears the barricade down.
            way.BarricadeStrength = 40
            ' The three who attacked already sit out. At strength 40 the quality falls one step,
            ' from Heavy to Moderate.
            BattleManager.AttackEntrance(outside.Zombies, way)
            Assert.Equal(LocationManager.Location.Entry.EntryBarricadeQualities.Moderate, way.BarricadeQuality)
        Finally
            ' Time and battle state are shared, so both are restored even if an assertion fails.
            GameState.Time.Now = was
            BattleManager.Reset()
        End Try
    End Sub

    <Fact>
    Public Sub AZombieKilledInAFullRoomAddsItsCorpseToThoseAlreadyThere()
        Dim l As New LocationManager.Location
        Dim r As New LocationManager.Location.Room With {.RoomSize = LocationManager.Location.Room.RoomSizes.Small}
        l.Rooms.Add(r)
        ' The location is registered while the zombie dies and removed in Finally, so later tests
        ' do not find it in the global list.
        LocationManager.Locations.Add(l)
        Try
            ' Seven corpses already lie in the small room; the kill must add one, giving 8, rather
            ' than reset the count.
            r.Corpses = 7
            Dim z As New ZombieManager.Zombie(True)
            r.Zombies.Add(z)
            z.Kill()
            Assert.Equal(8, r.Corpses)
        Finally
            LocationManager.Locations.Remove(l)
        End Try
    End Sub

    <Fact>
    Public Sub TargetsAreTheHolderFirstAndTheNearestSurvivor()
        Dim far = NewSurvivor(3), near = NewSurvivor(1)
        Dim both As New SurvivorManager.SurvivorCollection({far, near})
        Dim z = FastZombie(), holder = FastZombie()
        ' Near, at position 1, beats far, at position 3, even though far comes first in the
        ' collection. An empty collection gives Nothing.
        Assert.Same(near, BattleManager.GetBestTargetForZombieFromList(z, both))
        Assert.Null(BattleManager.GetBestTargetForZombieFromList(z, New SurvivorManager.SurvivorCollection))

        ' A zombie holding a survivor targets that survivor regardless of distance. The held
        ' survivor in turn picks the holder first among the zombies.
        holder.BattleProperties.GrabbedSurvivor = far
        Assert.Same(far, BattleManager.GetBestTargetForZombieFromList(holder, both))
        Dim zombies As New ZombieManager.ZombieCollection
        zombies.Add(z)
        zombies.Add(holder)
        Assert.Same(holder, BattleManager.SurvivorPickTargetsFromZombies(far, zombies)(0))
    End Sub

    <Fact>
    Public Sub TrapsStrikeUpToTheirTargetsSlowAndWearOut()
        Dim r As New LocationManager.Location.Room
        Dim zs = {FastZombie(), FastZombie(), FastZombie()}
        For Each z In zs
            r.Zombies.Add(z)
        Next
        ' The spikes are added first and are expected as the first fired trap below.
        r.ActiveTraps.Add(LocationManager.Location.Room.Trap.FromGlobal("Spikes|High|None|2|1"))
        Dim net = LocationManager.Location.Room.Trap.FromGlobal("Net|None|Immobile|1|2")
        r.ActiveTraps.Add(net)
        Dim speed As Integer = zs(2).Speed
        Dim br As New BattleManager.BattleResult

        ' zs(2) sets the traps off. The hits below show it is struck first, followed by zs(0) from
        ' the room's list.
        BattleManager.DoTraps(Nothing, r, zs(2), br, True)

        ' The net only springs when the spikes left their first target alive.
        Assert.Equal(zs(2).IsDead, br.FiredTraps.Count = 1)
        Dim spikes = br.FiredTraps(0)
        Assert.Equal({zs(2), zs(0)}, spikes.TargetsHit.ToArray)
        Assert.Equal(2, spikes.ZombieDamageResults.Count)
        ' The spikes end with no uses left and are gone from the active traps, so only the net
        ' remains.
        Assert.Equal(0, spikes.UsesLeft)
        Assert.Equal({net}, r.ActiveTraps.ToArray)
        ' The net's checks apply only when it fired: one use left, the zombie slower, and every
        ' limb its hit affected destroyed.
        If zs(2).IsDead = False Then
            Assert.Equal(1, net.Uses)
            Assert.True(zs(2).Speed < speed)
            Assert.All(br.FiredTraps(1).ZombieDamageResults(0).AffectedLimbs, Sub(a) Assert.True(a.Destroyed))
        End If
    End Sub

    <Fact>
    Public Sub TickBringsZombiesThroughTheDoorAsWideAsItIsAndStartsTheBattle()
        Dim l As New LocationManager.Location
        Dim held As New LocationManager.Location.Room With {.RoomSize = LocationManager.Location.Room.RoomSizes.Large}
        Dim hall As New LocationManager.Location.Room With {.RoomSize = LocationManager.Location.Room.RoomSizes.Large}
        ' The held room has a single small door, and four never-hitting fast zombies wait in the
        ' hall.
        Dim door As New LocationManager.Location.Entry With {.Size = LocationManager.Location.Entry.EntrySizes.Small}
        held.Doors.Add(door)
        l.Rooms.Add(held)
        l.Rooms.Add(hall)
        Dim s = NewSurvivor(0)
        l.Survivors.Add(s)
        held.Survivors.Add(s)
        For i = 1 To 4
            Dim z = FastZombie()
            z.AccuracyPenalty = 1
            hall.Zombies.Add(z)
        Next
        ' The pre-battle processor writes a marker so the test can see that battle setup called
        ' it.
        EventsManager.ExternalDelegates.SetPreBattleSetupProcessor(Sub(loc, res) res.InformationStrings("set up") = "")
        BattleManager.Reset()

        ' Two ticks bring two of the four zombies through the small door, each counted on the
        ' door, and start the battle.
        BattleManager.DoBattleSimulationTickForLocation(l)
        BattleManager.DoBattleSimulationTickForLocation(l)

        Assert.Equal(2, held.Zombies.Count)
        Assert.Equal(2, door.ZombiesAttackedThrough)
        Dim br = BattleManager.CumulativeBattleResults(l)
        Assert.True(br.BattleStarted)
        Assert.True(br.InformationStrings.ContainsKey("set up"))
        Assert.Equal(held.Zombies.ToArray, br.ZombiesInvolved.ToArray)
        ' Each incoming zombie records its path; the first one's runs from the hall to the held
        ' room.
        Assert.Equal({hall, held}, held.Zombies(0).BattleProperties.Movements(0).ToArray)
        Assert.Contains(l, BattleManager.LocationsWhereBattlesOccurred)

        ' The overwhelmed check is expected to leave a cooldown of 24 on the location.
        BattleManager.CheckForOverwhelmedDilemma(l)
        Assert.Equal(24, l.OverwhelmedDilemmaCooldown)
        ' Reset ends the ongoing battle as well as clearing the stored results.
        BattleManager.Reset()
        Assert.False(BattleManager.IsBattleOngoing)
    End Sub

End Class
