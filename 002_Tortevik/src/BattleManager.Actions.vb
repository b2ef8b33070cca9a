' Drives a survivor's actions in a room fight and the zombies' assault on barricaded entrances.
' EquipBestWeaponForSurvivor builds weapon and ammunition pools from the survivor plus either a
' location or a supplied item pool, filters them, and moves the chosen items into the survivor's
' inventory. DoSurvivorBattleFight calls it before picking targets and attacking.
' DoSurvivorBattleEvade first calls SurvivorAttemptToBreakFreeOfZombies, then shifts
' BattlePosition within a cap set by the room. AttackEntrance picks a limited set of fresh zombies
' and lets DoEntryAttack wear down the entry's barricade or its strongest modifier, with totals
' kept in the shared CumulativeBattleResults; on a breach it moves zombies into the room.
Option Explicit On

Imports System.Reflection

Partial Public Class BattleManager

    ''' <summary>
    ''' Gives the survivor a weapon and, for a ranged pick, ammunition. Candidates are the
    ''' survivor's items plus either the obvious items at location l or, when l is Nothing,
    ''' itemPool. Passing s.Items as itemPool is the latent case: chosen items are then neither
    ''' removed from a pool nor added back to the survivor. A survivor who still holds a weapon
    ''' after the first check keeps it, and nothing else changes.
    ''' </summary>
    Public Shared Sub EquipBestWeaponForSurvivor(ByVal s As SurvivorManager.Survivor, ByVal l As LocationManager.Location, ByVal r As LocationManager.Location.Room, ByVal combatDistance As BattleManager.SurvivorBattleResult.CombatDistances, ByVal meleeOnly As Boolean, Optional ByVal itemPool As ItemManager.ItemCollection = Nothing)
        If s.BattleProperties.AssignedWeapon IsNot Nothing AndAlso s.BattleProperties.AssignedWeapon.GetWeaponType = ItemManager.Item.WeaponType.Ranged AndAlso l IsNot Nothing Then

            ' Outside breaching mode, a ranged weapon is dropped into the location when
            ' SufficientAmmoForWeapon, given a demand of 1 and the location's items, reports too
            ' little. Weapon and ammunition are then both cleared, so the selection below runs.
            If Not s.BreachingCombatMode AndAlso Not SufficientAmmoForWeapon(s.BattleProperties.AssignedWeapon, 1, l.GetAllItems) Then
                s.Items.Remove(s.BattleProperties.AssignedWeapon)
                l.AddItem(s.BattleProperties.AssignedWeapon)
                s.BattleProperties.AssignedWeapon = Nothing
                s.BattleProperties.AssignedAmmunition = Nothing
            End If

        End If

        If s.BattleProperties.AssignedWeapon Is Nothing Then
            Dim weaponPool As New ItemManager.ItemCollection
            Dim ammoPool As New ItemManager.ItemCollection

            'Add the survivor's collection
            For Each i In s.Items
                ' The survivor's weapons and ammunition go into fresh working pools. The removal
                ' step further down takes a chosen weapon out of its SourceCollection whenever one
                ' is set.
                AddItemsOfTypeWithSource(s.Items, weaponPool, ItemManager.Item.GameItemTypes.Weapon)
                AddItemsOfTypeWithSource(s.Items, ammoPool, ItemManager.Item.GameItemTypes.Ammunition)
            Next

            'Add the pool of items available in the given room or location
            If l IsNot Nothing Then
                ' Only items of Obvious visibility at the location can be offered; items with
                ' other visibility are never chosen.
                Dim myVisibleItems As ItemManager.ItemCollection = l.GetAllItems().GetItemsOfVisibility(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious)

                For Each givenItem In myVisibleItems
                    ' Clearing SourceCollection on location items sends a chosen one past the
                    ' SourceCollection branch below, so it is removed through itemPool or
                    ' l.RemoveItem instead.
                    givenItem.SourceCollection = Nothing
                Next

                weaponPool.AddRange(myVisibleItems.GetItemsOfType(ItemManager.Item.GameItemTypes.Weapon, False))
                ammoPool.AddRange(myVisibleItems.GetItemsOfType(ItemManager.Item.GameItemTypes.Ammunition, False))
            ElseIf itemPool IsNot Nothing Then
                'No location given, use given item pool
                weaponPool.AddRange(itemPool.GetItemsOfType(ItemManager.Item.GameItemTypes.Weapon, False))
                ammoPool.AddRange(itemPool.GetItemsOfType(ItemManager.Item.GameItemTypes.Ammunition, False))
            End If

            ' The flag turns False as soon as the pool holds a melee weapon, and both filters
            ' below run only then. A pool with no melee weapon therefore keeps every ranged
            ' weapon, with ammunition or without.
            Dim atLeastOneMelee As Boolean = True
            For Each i In weaponPool
                If i.GetWeaponType = ItemManager.Item.WeaponType.Melee Then
                    atLeastOneMelee = False : Exit For
                End If
            Next

            ' Example: a pool of {pistol, knife} with an empty ammo pool, or with meleeOnly set,
            ' is cut to the knife. A pool of {pistol} alone is left untouched even with meleeOnly,
            ' because there is no melee weapon to fall back on.
            If atLeastOneMelee = False Then
                'Look at ammo: if he has ammo, prefer gun
                If meleeOnly Or ammoPool.Count = 0 Then
                    'Look at melee: if he has melee, prefer that
                    'Look at melee
                    For Each i In weaponPool.ToList
                        Dim w As ItemManager.Item.WeaponProperties = i.GetProperty(Of ItemManager.Item.WeaponProperties)()
                        If Not w.IsMelee Then weaponPool.Remove(i)
                    Next
                End If
            End If

            ' Collects each distinct weapon type that the available ammunition fits, so ranged
            ' weapons can be matched against it below.
            Dim validAmmoTypes As New List(Of ItemManager.Item.WeaponProperties.AmmunitionTypes)
            For Each i In ammoPool
                Dim a As ItemManager.Item.AmmunitionProperties = CType(i.GetProperty(ItemManager.Item.GameItemTypes.Ammunition), ItemManager.Item.AmmunitionProperties)
                If validAmmoTypes.Contains(a.WeaponType) = False Then validAmmoTypes.Add(a.WeaponType)
            Next

            'Remove all ranged weapons without ammo
            If atLeastOneMelee = False Then
                For Each i In weaponPool.ToList
                    Dim w As ItemManager.Item.WeaponProperties = CType(i.GetProperty(ItemManager.Item.GameItemTypes.Weapon), ItemManager.Item.WeaponProperties)
                    ' A ranged weapon stays only if some ammo stack in the pool names its
                    ' AmmunitionType. For example, a shotgun with only pistol rounds around is
                    ' dropped, while the knife stays.
                    If w.IsMelee = False AndAlso validAmmoTypes.Contains(w.AmmunitionType) = False Then weaponPool.Remove(i)
                Next
            End If

            'Remove products that cannot be equipped
            For Each i In weaponPool.ToList
                ' Equipment restrictions are applied last, so an item removed here can still have
                ' decided the melee filter above.
                If i.CannotBeEquipped Then weaponPool.Remove(i)
            Next

            'Grab the best weapon and equip it
            If weaponPool.Count > 0 Then
                ' GetBestWeapon ranks what remains for the requested combat distance; the pool is
                ' non-empty at this point.
                Dim retW As ItemManager.Item = GetBestWeapon(s, weaponPool, combatDistance)
                Dim retWProps As ItemManager.Item.WeaponProperties = CType(retW.GetProperty(ItemManager.Item.GameItemTypes.Weapon), ItemManager.Item.WeaponProperties)

                'Pick an ammo stack
                Dim ammoToTransfer As Integer = 0
                Dim ammoToEquip As ItemManager.Item = Nothing

                If retWProps.IsMelee = False Then
                    ' When the pool is the survivor's own items, the first ammo stack is taken as
                    ' it is, whatever its type, and nothing is cloned or moved.
                    If itemPool Is s.Items Then
                        'We're dealing with the latent pool, use anything
                        If ammoPool.Count > 0 Then ammoToEquip = ammoPool(0)
                    Else
                        ' The first catalogue entry of the weapon's ammunition type serves as a
                        ' template. ammoPool.RemoveQuantity is asked for 1 of it, and the returned
                        ' count becomes the quantity of a fresh clone. The equipped stack is
                        ' therefore 1 round, or none when 0 comes back.
                        Dim singleAmmoType As ItemManager.Item = ItemManager.AllAmmunitionTypes.GetAmmunitionOfType(retWProps.AmmunitionType)(0)
                        ammoToTransfer = ammoPool.RemoveQuantity(singleAmmoType, 1)
                        If ammoToTransfer > 0 Then
                            ammoToEquip = singleAmmoType.Clone(False)
                            ammoToEquip.Quantity = ammoToTransfer
                        End If
                    End If
                End If

                'Equip
                s.BattleProperties.AssignedWeapon = retW
                s.BattleProperties.AssignedAmmunition = ammoToEquip

                'Remove from pool
                If s.BattleProperties.AssignedWeapon.SourceCollection IsNot Nothing Then
                    s.BattleProperties.AssignedWeapon.SourceCollection.Remove(s.BattleProperties.AssignedWeapon)
                ElseIf itemPool IsNot Nothing And itemPool IsNot s.Items Then
                    itemPool.Remove(s.BattleProperties.AssignedWeapon)
                ElseIf l IsNot Nothing Then
                    l.RemoveItem(s.BattleProperties.AssignedWeapon)
                End If

                ' The clone has no SourceCollection, so its rounds are taken from real stacks by
                ' quantity: the survivor's items first, then the location if given, otherwise
                ' itemPool. Example: 1 round is needed and the survivor carries none of that type;
                ' the location supplies 1, leaving 0 owed, so no assertion is logged.
                If s.BattleProperties.AssignedAmmunition IsNot Nothing And itemPool IsNot s.Items Then
                    ammoToTransfer = s.BattleProperties.AssignedAmmunition.Quantity
                    Dim removedQuant As Integer
                    removedQuant = s.Items.RemoveQuantity(s.BattleProperties.AssignedAmmunition, ammoToTransfer)
                    ammoToTransfer -= removedQuant
                    If ammoToTransfer > 0 Then
                        If l IsNot Nothing Then
                            removedQuant = l.RemoveItem(s.BattleProperties.AssignedAmmunition, ammoToTransfer)
                        ElseIf (itemPool IsNot Nothing) Then
                            removedQuant = itemPool.RemoveQuantity(s.BattleProperties.AssignedAmmunition, ammoToTransfer)
                        End If

                        ammoToTransfer -= removedQuant
                    End If

                    If ammoToTransfer > 0 Then
                        DebugManager.Log.Write("Assert: Could not satisfy ammo demand, although previous checks said there was enough!", False)
                    End If
                End If

                ' Outside the latent case, the weapon and any ammunition end up in the survivor's
                ' inventory. A weapon removed above from s.Items as its SourceCollection is added
                ' back here.
                If s.Items IsNot itemPool Then
                    s.Items.Add(s.BattleProperties.AssignedWeapon)
                    If s.BattleProperties.AssignedAmmunition IsNot Nothing Then s.Items.Add(s.BattleProperties.AssignedAmmunition)
                End If
            Else
                ' With nothing equippable left, the survivor fights with a generated fist weapon
                ' and no ammunition.
                s.BattleProperties.AssignedWeapon = CreateFistWeapon(s)
                s.BattleProperties.AssignedAmmunition = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs one survivor's fighting turn in room r, which must not be Nothing because its zombie
    ''' list is read. Outside breaching mode, the weapon choice is redone every turn at Close
    ''' distance from the location's items. In breaching mode the current weapon is kept, and fists
    ''' are given only if none is held.
    ''' </summary>
    Private Shared Sub DoSurvivorBattleFight(ByVal l As LocationManager.Location, ByVal r As LocationManager.Location.Room, ByVal s As SurvivorManager.Survivor, ByRef result As BattleManager.SurvivorBattleResult, ByRef battleResult As BattleManager.BattleResult)
        'Ensure the survivor has the best weapon available
        If s.BreachingCombatMode = False Then
            EquipBestWeaponForSurvivor(s, l, Nothing, BattleManager.SurvivorBattleResult.CombatDistances.Close, False, Nothing)
        ElseIf s.BreachingCombatMode And s.BattleProperties.AssignedWeapon Is Nothing Then
            s.BattleProperties.AssignedWeapon = CreateFistWeapon(s)
        End If

        'Melee weapons only fight at position 1
        If s.BattleProperties.AssignedWeapon.GetProperty(Of ItemManager.Item.WeaponProperties).IsMelee AndAlso s.BattleProperties.BattlePosition > 1 Then
            ' A melee weapon forces position 1, so the distance computed next matches the weapon;
            ' positions 0 and 1 are left alone.
            s.BattleProperties.BattlePosition = 1
        End If

        Dim currentDistance As BattleManager.SurvivorBattleResult.CombatDistances = s.BattleProperties.GetBattlePositionAsCombatDistance(False)

        Dim targetsToAttack As ZombieManager.ZombieCollection = SurvivorPickTargetsFromZombies(s, r.Zombies)

        ' TicksWithoutActing counts consecutive idle turns: any attack resets it to 0, and each
        ' turn without targets adds one.
        If targetsToAttack.Count > 0 Then
            'Set the nature of the survivor's fight with the zombie
            s.BattleProperties.TicksWithoutActing = 0
            Call SurvivorAttackZombies(battleResult, result, s, targetsToAttack, currentDistance, l, r, Nothing, Nothing, 1.0F)
        Else
            'No one to attack, idle
            s.BattleProperties.TicksWithoutActing += 1
        End If
    End Sub

    Private Shared Sub ReportOnFollowedSurvivor(ByVal s As SurvivorManager.Survivor, ByVal text As String)
    End Sub

    ''' <summary>
    ''' Returns True only when a grab is broken during this call; with no live grabbers it returns
    ''' False without rolling. Dead grabbers are first unlinked on both sides and taken out of the
    ''' room. They therefore add nothing to the penalty and cannot be the grabber escaped from.
    ''' </summary>
    Private Shared Function SurvivorAttemptToBreakFreeOfZombies(ByVal s As SurvivorManager.Survivor, ByVal l As LocationManager.Location, ByVal r As LocationManager.Location.Room, ByVal br As BattleManager.BattleResult) As Boolean
        'Remove dead zombies from the grabber list
        For Each i In s.BattleProperties.GrabbedByZombies.ToList
            If i.IsDead Then
                i.BattleProperties.GrabbedSurvivor = Nothing
                s.BattleProperties.GrabbedByZombies.Remove(i)
                If r IsNot Nothing AndAlso r.Zombies.Contains(i) Then r.Zombies.Remove(i)
            End If
        Next

        If s.BattleProperties.GrabbedByZombies.Count > 0 Then
            Dim vigorBonus As New BattleManager.BattleStatisticsHelper(s)
            Dim relBonus As New BattleManager.BattleRelationshipHelper(r, l, br, Nothing, 0.75F, 1.0F)

            'Calculate chance of breaking free
            Dim targetChance As Integer = CInt(vigorBonus.CreateBonus(15, 65, BattleStatisticsHelper.Stats.Vigour))
            ' The base chance stacks a Vigour bonus (range 15 to 65 passed) with a Grit bonus (10
            ' to 30), then applies relationship modifiers. chanceOrig keeps this value before
            ' grabber penalties.
            targetChance += vigorBonus.CreateBonus(10, 30, BattleStatisticsHelper.Stats.Grit)
            relBonus.Modify(targetChance)
            Dim chanceOrig As Integer = targetChance

            ' Grit sets a floor that the grabber penalties cannot push the chance below.
            Dim minGritChance As Integer = CInt(vigorBonus.CreateBonus(5, 25, BattleStatisticsHelper.Stats.Grit))

            'Subtract penalties
            Dim vigorEachGrabber As Integer = CInt(vigorBonus.CreateBonus(6, 2, BattleStatisticsHelper.Stats.Vigour))
            ' Each live grabber costs vigorEachGrabber points, and the total is scaled by a
            ' relationship factor between the two bounds given. Example: chanceOrig 50, three
            ' grabbers at 4 each and a factor of 1.0 give 50 - 12 = 38. That is above a floor of
            ' 10, so the chance is 38.
            Dim totalPenalty As Integer = s.BattleProperties.GrabbedByZombies.Count * vigorEachGrabber
            totalPenalty = CInt(totalPenalty * relBonus.CreateBonus(1.0F, 0.5F))
            targetChance = Math.Max(minGritChance, chanceOrig - totalPenalty)

            If s.BattleProperties.AssignedWeapon IsNot Nothing AndAlso s.BattleProperties.AssignedWeapon.IsFistWeapon Then
                ' Fighting bare-handed cuts the chance by a quarter after the floor is applied, so
                ' it can fall below minGritChance. For example, 38 becomes CInt(28.5) = 28 under
                ' banker's rounding.
                targetChance = CInt(targetChance * 0.75)
            End If

            If GameManager.Functions.Roll(targetChance) Then
                ReportOnFollowedSurvivor(s, "[SUCCESS] Escape a zombie grab.")
                ' A success frees only the grabber at the end of the list; any others stay
                ' attached for later turns. Cumulative attacks drop by 2 but not below 0, and a
                ' survivor freed of every grabber returns to position 1.
                Dim targetZombie As ZombieManager.Zombie = s.BattleProperties.GrabbedByZombies(s.BattleProperties.GrabbedByZombies.Count - 1)
                s.BattleProperties.GrabbedByZombies.Remove(targetZombie)
                targetZombie.BattleProperties.GrabbedSurvivor = Nothing
                s.BattleProperties.CumulativeAttacksFromZombies = Math.Max(0, s.BattleProperties.CumulativeAttacksFromZombies - 2)

                If s.BattleProperties.GrabbedByZombies.Count = 0 Then
                    s.BattleProperties.BattlePosition = 1
                End If

                ' The per-grabber penalty, the final chance and GameManager.Functions.LastRoll are
                ' recorded for both outcomes.
                GameManager.RecordKeeper.AddCombatActivity(s, "escaped", vigorEachGrabber, Nothing, "success", targetChance, GameManager.Functions.LastRoll)
                Return True
            Else
                ReportOnFollowedSurvivor(s, "[FAILED] Escape a zombie grab.")
                GameManager.RecordKeeper.AddCombatActivity(s, "escaped", vigorEachGrabber, Nothing, "failure", targetChance, GameManager.Functions.LastRoll)
            End If

            Return False
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' One evade turn: a break-free attempt whose result is ignored, then a movement roll. Failing
    ''' the roll costs one position. Passing it lets the survivor move up, hold or fall back within
    ''' a cap set by the room. Finally, a weapon without usable ammunition caps the position at 1.
    ''' </summary>
    Private Shared Sub DoSurvivorBattleEvade(ByVal l As LocationManager.Location, ByVal r As LocationManager.Location.Room, ByVal s As SurvivorManager.Survivor, ByRef result As BattleManager.SurvivorBattleResult, ByVal battleResult As BattleManager.BattleResult)
        Call SurvivorAttemptToBreakFreeOfZombies(s, l, r, battleResult)

        'Roll for moving
        Dim rollLimit As Integer = CInt(100 * s.GetAllModifiersOfTypeFromInjuries(SurvivorManager.Injury.InjuryEffect.InjuryEffectTypes.MovementModifier))

        ' RND.Next(1, 100) yields 1 to 99. With the injury modifier at 1.0, the limit of 100
        ' always passes; at 0.5, the limit of 50 passes for rolls 1 to 50.
        If RND.Next(1, 100) <= rollLimit Then
            'Check last position of survivor
            Dim lastPosition As Integer = 0    'At worst, go to frontlines
            If r IsNot Nothing Then
                ' The forward cap grows with room size: Small 2, Medium 3, Large 4. With no room
                ' it is 3 inside a location and 4 with neither. A room size outside these three
                ' leaves 0.
                Select Case r.RoomSize
                    Case LocationManager.Location.Room.RoomSizes.Small
                        lastPosition = 2
                    Case LocationManager.Location.Room.RoomSizes.Medium
                        lastPosition = 3
                    Case LocationManager.Location.Room.RoomSizes.Large
                        lastPosition = 4
                End Select
            Else
                If l IsNot Nothing Then
                    lastPosition = 3
                Else
                    lastPosition = 4
                End If
            End If

            'non-standard cases override it all
            If s.BattleProperties.GrabbedByZombies.Count > 0 Then
                ' Any remaining grabber pins the cap at 0. A room with more zombies than survivors
                ' lowers it by one, so an outnumbered Medium room gives 2.
                lastPosition = 0
            ElseIf r IsNot Nothing AndAlso r.Zombies.Count > r.Survivors.Count Then
                lastPosition = Math.Max(0, lastPosition - 1)
            End If


            If lastPosition > 0 Then
                'Generate a credible bonus, penalize from relationships
                Dim vigorBonus As New BattleManager.BattleStatisticsHelper(s)
                Dim relBonus As New BattleManager.BattleRelationshipHelper(r, l, battleResult, Nothing, 0.5F, 1.0F)
                Dim zombieAdvance As Integer = vigorBonus.CreateBonus(20, 100, BattleStatisticsHelper.Stats.Vigour)
                relBonus.Modify(zombieAdvance)
                Dim advanceHome As Boolean = True
                Dim gritStand As Integer = vigorBonus.CreateBonus(5, 25, BattleStatisticsHelper.Stats.Grit)
                relBonus.Modify(gritStand)
                ' Either of two rolls, the Vigour-based advance chance or the Grit-based stand
                ' chance, sends the survivor forward. advanceHome stays True only when both fail.
                If GameManager.Functions.Roll(zombieAdvance) OrElse GameManager.Functions.Roll(gritStand) Then advanceHome = False

                ' Moving forward adds one position, up to the cap; for example, position 2 in a
                ' Small room stays at 2.
                If advanceHome = False Then
                    'Move forward
                    s.BattleProperties.BattlePosition = Math.Min(lastPosition, s.BattleProperties.BattlePosition + 1)
                    ReportOnFollowedSurvivor(s, "[SUCCESS] Moved to better position - " & s.BattleProperties.BattlePosition.ToString)
                Else
                    'Does the survivor stand ground or go back?
                    Dim vigorStand As Integer = vigorBonus.CreateBonus(5, 100, BattleStatisticsHelper.Stats.Vigour)
                    relBonus.Modify(vigorStand)

                    Dim vigorRoll As Integer = RND.Next(1, 100)
                    ' A third Vigour roll decides between holding and falling back. Within
                    ' vigorStand the survivor holds, though a position above the cap is still
                    ' lowered to the cap. Otherwise it drops one position, but not below 0.
                    If vigorRoll <= vigorStand Then
                        'Stand ground
                        s.BattleProperties.BattlePosition = Math.Min(lastPosition, s.BattleProperties.BattlePosition)
                        ReportOnFollowedSurvivor(s, "[FAILED] Stood ground - " & s.BattleProperties.BattlePosition.ToString)
                    Else
                        'Go back
                        s.BattleProperties.BattlePosition = Math.Max(0, s.BattleProperties.BattlePosition - 1)
                        ReportOnFollowedSurvivor(s, "[FAILED] Moved to worse position - " & s.BattleProperties.BattlePosition.ToString)
                    End If
                End If
            Else
                'Move to back of room
                s.BattleProperties.BattlePosition = 0
            End If

            'Melee weapons only fight at position 1
            If s.BattleProperties.AssignedWeapon IsNot Nothing Then
                Dim w As ItemManager.Item.WeaponProperties = CType(s.BattleProperties.AssignedWeapon.GetProperty(ItemManager.Item.GameItemTypes.Weapon), ItemManager.Item.WeaponProperties)
                ' Caps the position at 1 whenever NoAmmoLeft reports no matching ammunition in the
                ' survivor's items; NoAmmoLeft also reports this for every melee weapon.
                If (w.IsMelee Or NoAmmoLeft(s)) AndAlso s.BattleProperties.BattlePosition > 1 Then
                    s.BattleProperties.BattlePosition = 1
                End If
            End If

        Else
            'Retreat without loss of cadence.
            s.BattleProperties.BattlePosition = Math.Max(0, s.BattleProperties.BattlePosition - 1)
        End If
    End Sub

    ''' <summary>
    ''' Returns False only for a ranged weapon when the survivor's items include an ammunition stack
    ''' whose WeaponType equals the weapon's AmmunitionType. A melee weapon, or no weapon at all,
    ''' counts as no ammo left.
    ''' </summary>
    Private Shared Function NoAmmoLeft(ByVal s As SurvivorManager.Survivor) As Boolean
        If s.BattleProperties.AssignedWeapon IsNot Nothing Then
            Dim w As ItemManager.Item.WeaponProperties = CType(s.BattleProperties.AssignedWeapon.GetProperty(ItemManager.Item.GameItemTypes.Weapon), ItemManager.Item.WeaponProperties)

            If w.IsMelee Then
                Return True
            Else
                For Each a In s.Items.GetItemsOfType(ItemManager.Item.GameItemTypes.Ammunition, False)
                    If a.GetProperty(Of ItemManager.Item.AmmunitionProperties)().WeaponType = w.AmmunitionType Then
                        Return False
                    End If
                Next
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Resolves one zombie attack on an entry's barricade and returns whether it counts as
    ''' breached. Damage falls on the strongest barricade modifier when there is one, otherwise on
    ''' the entry's own strength and quality. Totals accumulate in CumulativeBattleResults, keyed by
    ''' ent's location. ent.Location is read at once, so callers pass an entrance, as AttackEntrance
    ''' does with e for both arguments.
    ''' </summary>
    Private Shared Function DoEntryAttack(ByVal actualAttackingZombies As ZombieManager.ZombieCollection, ByRef breachResult As BattleManager.BarricadeResult, ByVal e As LocationManager.Location.Entry, Optional ByVal ent As LocationManager.Location.Entrance = Nothing) As Boolean
        Dim weaknessPercent As Single
        Dim damagePerZombie As Integer = 0
        Dim inforceThreshold As Integer
        Dim barricadeLeft As Integer
        Dim isInforcing As Boolean = False
        Dim isBreached As Boolean = False
        Dim violentAttacking As Boolean = False
        Dim breakInThreshold As Integer

        If Not CumulativeBattleResults.ContainsKey(ent.Location) Then CumulativeBattleResults.Add(ent.Location, New BattleManager.BattleResult)
        If Not CumulativeBattleResults(ent.Location).BarricadeResults.ContainsKey(ent) Then CumulativeBattleResults(ent.Location).BarricadeResults.Add(ent, New BattleManager.BarricadeResult(ent))
        breachResult = CumulativeBattleResults(ent.Location).BarricadeResults(ent)

        ' The baseline quality and strength are filled in only while they still hold their empty
        ' defaults (None and 0), so later attacks in the same result keep the first values seen.
        If breachResult.StartingBarricadeQuality = Tortevik.LocationManager.Location.Entry.EntryBarricadeQualities.None Then breachResult.StartingBarricadeQuality = ent.BarricadeQuality
        If breachResult.StartingBarricadeStrength = 0 Then breachResult.StartingBarricadeStrength = ent.BarricadeStrength

        'EXTERNAL fight
        Dim beforeBarricade As Integer = e.BarricadeStrength

        ' beforeBarricade keeps the entry's own strength so a drop to zero can be detected at the
        ' end; startingBarricade is the working value that absorbs damage.
        Dim startingBarricade As Integer = e.BarricadeStrength
        Dim startingQuality As LocationManager.Location.Entry.EntryBarricadeQualities = e.BarricadeQuality
        Dim boostModifier As LocationManager.Location.Entry.BarricadeModifier = e.GetStrongestBarricadeModifier()

        ' A modifier replaces both the working quality and the working strength, so the entry's
        ' own barricade takes no damage from this attack.
        If boostModifier IsNot Nothing Then
            startingQuality = boostModifier.QualityModifier
            startingBarricade = boostModifier.StrengthBonus
        End If

        ' Better barricades get a lower break-in roll and a higher weaknessPercent, the share of
        ' zombie strength they absorb. With no barricade, weaknessPercent stays 0 and the full
        ' strength counts.
        Select Case startingQuality
            Case LocationManager.Location.Entry.EntryBarricadeQualities.None
                breakInThreshold = 100
            Case LocationManager.Location.Entry.EntryBarricadeQualities.Weak
                breakInThreshold = 15
                weaknessPercent = 0.6F
            Case LocationManager.Location.Entry.EntryBarricadeQualities.Light
                breakInThreshold = 14
                weaknessPercent = 0.65F
            Case LocationManager.Location.Entry.EntryBarricadeQualities.Moderate
                breakInThreshold = 13
                weaknessPercent = 0.7F
            Case LocationManager.Location.Entry.EntryBarricadeQualities.Heavy
                breakInThreshold = 12
                weaknessPercent = 0.75F
            Case LocationManager.Location.Entry.EntryBarricadeQualities.Reinforced
                breakInThreshold = 11
                weaknessPercent = 0.8F
            Case LocationManager.Location.Entry.EntryBarricadeQualities.Fortified
                breakInThreshold = 10
                weaknessPercent = 0.85F
        End Select

        ' A modifier doubles the break-in chance; for example, Heavy goes from 12 to 24.
        If boostModifier IsNot Nothing Then breakInThreshold = CType(breakInThreshold * 2, Integer)

        damagePerZombie = actualAttackingZombies.GetTotalZombieStrength()

        ' Example: a total strength of 30 against Heavy (0.75) gives 30 * 0.25 = 7.5, which
        ' banker's rounding turns into 8. At least 1 point is always dealt.
        damagePerZombie = CType(damagePerZombie * (1.0F - weaknessPercent), Integer)
        damagePerZombie = Math.Max(1, damagePerZombie)

        isInforcing = False
        isBreached = False
        violentAttacking = False

        'Check what kind of attack is in order. Breaking in or inforcing?
        inforceThreshold = 0
        ' The forced-breach chance climbs as the barricade weakens below 45% of its maximum; the
        ' formula reduces to 100 minus strength as a percentage of maximum. Example: maximum 100
        ' and strength 20 give 80; strength 50 gives 0, and strength 0 gives 100.
        If startingBarricade = 0 Then
            inforceThreshold = 100
        ElseIf startingBarricade < (CType(e.MaxBarricadeStrength * 0.45F, Single)) Then
            inforceThreshold = CType(100 - (startingBarricade * 0.45F) / (e.MaxBarricadeStrength * 0.45F) * 100, Integer)
        End If

        Dim at As ZombieManager.Zombie

        ' A missing barricade or a successful forced-breach roll skips the damage step. Otherwise,
        ' damage can land only on even-numbered minutes, and only if the break-in roll succeeds.
        If startingQuality = Tortevik.LocationManager.Location.Entry.EntryBarricadeQualities.None Or GameManager.Functions.Roll(inforceThreshold) Then
            'Break down the weak barricade (or there are no barricades)
            isBreached = True
        Else
            'Is this a good minute for breaking in? If a minute which is divisible by two, initiate break in procedures
            If GameState.Time.Now.Minute Mod 2 = 0 Then
                'Divisible by two - time period for breaking in.
                If GameManager.Functions.Roll(breakInThreshold) Then
                    'Success break in!
                    startingBarricade = Math.Max(0, startingBarricade - (CType(damagePerZombie, Integer)))

                    ' This needs at least one attacker with NearBuilding set. Both outcomes make a
                    ' very low noise at that location.
                    actualAttackingZombies(0).NearBuilding.Location.MakeNoise(MapManager.Loudness.VeryLow, True)

                    violentAttacking = True

                    If ent IsNot Nothing Then
                        ' The logged damage is damagePerZombie scaled by 0.1. The percentage shown
                        ' is read from e before this attack's damage is written back.
                        _l(" - EXTERNAL: " & actualAttackingZombies.Count.ToString & " attacked entrance to " & ent.LeadsToRoom.Name & ". Did " & (damagePerZombie * 0.1).ToString & " damage.")
                        _l(" -- Barricade strength: " & CStr(CType((e.BarricadeStrength / (e.MaxBarricadeStrength)), Single) * 100) & "%")
                    End If

                    ' A landed hit raises each attacker's aggression by 2. AttackEntrance lowers
                    ' it by 2 for every attacker left outside, so one that hits but does not get
                    ' through ends with no net change.
                    For Each at In actualAttackingZombies
                        at.Aggression += 2
                    Next

                    SetBreachMagnitude(ZombieBreachMagnitudes.Low)
                Else
                    'Miss breakthrough
                    actualAttackingZombies(0).NearBuilding.Location.MakeNoise(MapManager.Loudness.VeryLow, True)

                    If ent IsNot Nothing Then
                        _l(" - EXTERNAL: " & actualAttackingZombies.Count.ToString & " attacked entrance to " & ent.LeadsToRoom.Name & ". Did " & (damagePerZombie * 0.1).ToString & " damage.")
                        _l(" -- Barricade strength: " & CStr(CType((e.BarricadeStrength / (e.MaxBarricadeStrength)), Single) * 100) & "%")
                    End If
                End If
            End If
        End If

        'Apply damage
        If boostModifier Is Nothing Then
            ' Without a modifier, a barricade driven to 0 also loses its quality. With a modifier,
            ' the modifier takes the new strength and is removed once that reaches 0.
            If startingBarricade = 0 Then startingQuality = Tortevik.LocationManager.Location.Entry.EntryBarricadeQualities.None
            e.BarricadeStrength = CType(startingBarricade, Integer)
            e.BarricadeQuality = startingQuality
        Else
            boostModifier.StrengthBonus = startingBarricade
            If startingBarricade = 0 Then e.RemoveBarricadeModifier(boostModifier)
        End If

        'With the remaining damage, reduce the quality of the barricade, and if the barricade has been depleted, wipe it off
        Dim barricadePercent As Single
        ' The percentage uses the entry's own strength, which a modifier keeps unchanged. Because
        ' of the ElseIf chain, at most one quality step is lost per attack: a Fortified barricade
        ' at 30% drops only to Reinforced now, and to Heavy on a later attack. The comparisons use
        ' the enum's numeric values, so they depend on qualities being numbered in ascending
        ' strength.
        barricadePercent = (CType(e.BarricadeStrength / e.MaxBarricadeStrength, Single))
        If barricadePercent <= 0.8F And e.BarricadeQuality = LocationManager.Location.Entry.EntryBarricadeQualities.Fortified Then
            e.BarricadeQuality = Tortevik.LocationManager.Location.Entry.EntryBarricadeQualities.Reinforced
        ElseIf barricadePercent <= 0.6F And CInt(e.BarricadeQuality) > LocationManager.Location.Entry.EntryBarricadeQualities.Heavy Then
            e.BarricadeQuality = Tortevik.LocationManager.Location.Entry.EntryBarricadeQualities.Heavy
        ElseIf barricadePercent <= 0.4F And CInt(e.BarricadeQuality) > LocationManager.Location.Entry.EntryBarricadeQualities.Moderate Then
            e.BarricadeQuality = Tortevik.LocationManager.Location.Entry.EntryBarricadeQualities.Moderate
        ElseIf barricadePercent <= 0.2F And CInt(e.BarricadeQuality) > LocationManager.Location.Entry.EntryBarricadeQualities.Light Then
            e.BarricadeQuality = Tortevik.LocationManager.Location.Entry.EntryBarricadeQualities.Light
        End If

        ' The result is decided from the working quality alone. It is True when that quality began
        ' as None or, without a modifier, was cleared because strength reached 0. A drop of the
        ' entry's own strength from above 0 to 0 also sets the breach magnitude to High.
        If startingQuality = LocationManager.Location.Entry.EntryBarricadeQualities.None Then
            isBreached = True
        Else
            isBreached = False
        End If

        'See if the barricade is gone, if it just recently is... Set the threshold
        If boostModifier Is Nothing AndAlso beforeBarricade > 0 And e.BarricadeStrength = 0 Then SetBreachMagnitude(ZombieBreachMagnitudes.High)

        Return isBreached
    End Function

    ''' <summary>
    ''' Chooses which zombies strike an entry. Only the first entries in the list are examined, up
    ''' to 3, 4 or 5 for small, medium or large entries. Any of those that already attacked an entry
    ''' or entrance are skipped, not replaced. Example: a medium entry facing 10 zombies checks
    ''' indexes 0 to 3; if two have attacked already, only two are returned. An empty list, or a
    ''' size outside the three cases, yields an empty result.
    ''' </summary>
    Private Shared Function GetActualAttackingZombiesForEntry(ByVal attackingZombies As ZombieManager.ZombieCollection, ByVal e As LocationManager.Location.Entry) As ZombieManager.ZombieCollection
        'Handle external attacks also - first determine actual zombies that will attack barricades
        'This will be ZombieManager.ZombieCollection class
        'Determine max amount of zombies to attack the barricade based on the entry size
        'The minimum amount of zombies is 1
        'The maximum amount of zombies is attacks * strength in success
        'Cannot exceed amount of available zombies (that have not attacked the ENTRY (non-entrance) before 
        Dim maxZombieCount As Integer = 0
        Select Case e.Size
            Case LocationManager.Location.Entry.EntrySizes.Small
                maxZombieCount = 3
            Case LocationManager.Location.Entry.EntrySizes.Medium
                maxZombieCount = 4
            Case LocationManager.Location.Entry.EntrySizes.Large
                maxZombieCount = 5
        End Select

        Dim entryAttackerCount As Integer = Math.Min(maxZombieCount - 1, attackingZombies.Count - 1)
        Dim actualAttackingZombies As New ZombieManager.ZombieCollection

        For i As Integer = 0 To entryAttackerCount
            Dim ez As ZombieManager.Zombie = attackingZombies(i)
            'Pick those zombies that haven't attacked the entrance before
            If ez.HasAttackedEntry = False And ez.HasAttackedEntrance = False Then actualAttackingZombies.Add(ez)
        Next

        Return actualAttackingZombies
    End Function

    ''' <summary>
    ''' Runs one entrance assault: picks the attackers, applies DoEntryAttack with the entrance as
    ''' both entry and entrance, and on a breach moves zombies into the room behind it. Every
    ''' attacker left outside counts a failed attempt, loses 2 aggression and gets
    ''' HasAttackedEntrance set. The selection step therefore skips it while that flag stays set.
    ''' </summary>
    Public Shared Sub AttackEntrance(ByVal attackingZombies As ZombieManager.ZombieCollection, ByVal e As LocationManager.Location.Entrance)
        'Handle external attacks also - first determine actual zombies that will attack barricades
        'This will be ZombieManager.ZombieCollection class
        'Determine max amount of zombies to attack the barricade based on the entry size
        'The minimum amount of zombies is 1
        'The maximum amount of zombies is attacks * strength in success
        'Cannot exceed amount of available zombies (that have not attacked the ENTRY (non-entrance) before 
        Dim actualAttackingZombies As ZombieManager.ZombieCollection = GetActualAttackingZombiesForEntry(attackingZombies, e)
        Dim breachResult As BattleManager.BarricadeResult = Nothing
        Dim isBreached As Boolean = DoEntryAttack(actualAttackingZombies, breachResult, e, e)

        If isBreached Then
            'Zombies break in.
            Dim attackedRoom As LocationManager.Location.Room = e.LeadsToRoom
            Dim at As ZombieManager.Zombie
            ' Iterating a copy lets moved zombies be taken out of actualAttackingZombies inside
            ' the loop. A zombie passes only while the room has space and the entrance is under
            ' MaxZombiesPassedThrough, so a breach can leave some attackers outside. Each moved
            ' zombie is detached from CurrentTownBit, AttackingEntrance and NearBuilding, and
            ' marked JustEntered.
            For Each az In actualAttackingZombies.ToList
                If attackedRoom.AtMaximumCapacity(0) = False And e.ZombiesPassedThrough < e.MaxZombiesPassedThrough Then
                    'Move zombie
                    az.CurrentTownBit.Zombies.Remove(az)
                    az.CurrentTownBit = Nothing
                    az.AttackingEntrance = Nothing
                    az.NearBuilding = Nothing
                    attackedRoom.Zombies.Add(az)
                    actualAttackingZombies.Remove(az)
                    az.EnteredLocationState = ZombieManager.Zombie.ZombieEnterLocationStates.JustEntered
                    ' Each passage is counted on both the entrance itself and the cumulative
                    ' barricade result.
                    e.ZombiesPassedThrough += 1
                    breachResult.ZombiesPassedThrough += 1
                End If
            Next
        End If

        For Each at In actualAttackingZombies
            at.FailedBreakInAttempts += 1
            at.Aggression -= 2
            at.HasAttackedEntrance = True
        Next
    End Sub

    ''' <summary>
    ''' Buckets every room of l by accessibility and returns a new list holding one bucket, so
    ''' changes to it leave l.Rooms alone. Rooms keep their l.Rooms order. A location with no
    ''' matching rooms yields an empty list, and an accessibility value outside the five keys throws
    ''' KeyNotFoundException.
    ''' </summary>
    Public Shared Function GetRoomsOfSameAccessibility(ByVal accessLevel As LocationManager.Location.Room.RoomAccessibilities, ByVal l As LocationManager.Location) As List(Of LocationManager.Location.Room)
        Dim roomList As New List(Of LocationManager.Location.Room)
        Dim validRoomList As New Dictionary(Of LocationManager.Location.Room.RoomAccessibilities, List(Of LocationManager.Location.Room))
        validRoomList.Add(LocationManager.Location.Room.RoomAccessibilities.VeryEasy, New List(Of LocationManager.Location.Room))
        validRoomList.Add(LocationManager.Location.Room.RoomAccessibilities.Easy, New List(Of LocationManager.Location.Room))
        validRoomList.Add(LocationManager.Location.Room.RoomAccessibilities.Moderate, New List(Of LocationManager.Location.Room))
        validRoomList.Add(LocationManager.Location.Room.RoomAccessibilities.Hard, New List(Of LocationManager.Location.Room))
        validRoomList.Add(LocationManager.Location.Room.RoomAccessibilities.VeryHard, New List(Of LocationManager.Location.Room))

        For Each r In l.Rooms
            validRoomList(r.Accessibility).Add(r)
        Next

        roomList.AddRange(validRoomList(accessLevel))
        Return roomList
    End Function


End Class
