' Covers three jobs: a dead survivor's corpse coming back to attack, rumour saving and
' bookkeeping, and bringing new survivors into the game. DeadSurvivor records a corpse's name,
' delay and location. DoSurvivorReanimationEvent takes one, settles an attack at that location
' with random rolls, adjusts experience, plays sounds, removes ammunition and writes diary
' entries. The used-rumour helpers share one pipe-terminated string in GameState.Globals under
' "UsedRumours" and create it on first use. New survivors come either from a generated pool
' (AddPoolSurvivorToGame, using stored relationship scores) or directly (AddSurvivorToGame), and
' several steps raise events so handlers can supply scores, items, biographies and reactions.
Imports System.Text

Partial Public Class SurvivorManager
    ''' <summary>
    ''' Corpse record that can reanimate. Name and ReanimationDelay carry the Core.Save attribute,
    ''' while AtLocation is an object reference that SaveState and LoadState write and restore by
    ''' hand as an index into GameState.Locations.AllLocations.
    ''' </summary>
    Public Class DeadSurvivor

#Region "Properties"

        <Core.Save()> Public Property Name As String = ""
        <Core.Save()> Public Property ReanimationDelay As Integer = -1

        ''' <summary>
        ''' Not marked with Core.Save; it is persisted as a list index by SaveState and LoadState
        ''' instead.
        ''' </summary>
        Public Property AtLocation As LocationManager.Location = Nothing

#End Region

#Region "State Saving"

        Public Sub SaveState(ByRef saver As DataManager.ObjectSaver)

            ' IndexOf gives -1 when AtLocation is not found in AllLocations, and LoadState treats
            ' -1 as having no location.
            saver.Save("Location", GameState.Locations.AllLocations.IndexOf(Me.AtLocation))
        End Sub

        Public Shared Sub LoadState(ByRef loader As DataManager.ObjectLoader(Of DeadSurvivor))


            Dim loc As Integer = loader.Load(Of Integer)("Location")

            ' A saved -1 leaves AtLocation at its default of Nothing. Any other value is used
            ' directly as an index into AllLocations as it stands when loading runs.
            If loc <> -1 Then
                loader.GameObject.AtLocation = GameState.Locations.AllLocations(loc)
            End If
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Settles one reanimation. It picks a random victim among the survivors at the corpse's
    ''' location, works out an attack percentage, rolls it, applies infection or injury, plays
    ''' sounds, spends ammunition for a ranged weapon and writes one or two diary entries. It
    ''' returns with no effect when the corpse, its location or that location's survivors are
    ''' missing.
    ''' </summary>
    Public Shared Sub DoSurvivorReanimationEvent(deadS As DeadSurvivor)

        ' Any exception goes to Core.SubmitSilentCrashReport instead of propagating. A failure
        ' partway through can therefore leave earlier effects in place, such as injury, experience
        ' changes, queued sounds or the first diary entry.
        Try

            If deadS Is Nothing Then
                Return
            End If

            Dim l As LocationManager.Location = deadS.AtLocation

            If l Is Nothing Then

                Return

            Else

                If l.Survivors.Count < 1 Then
                    Return
                End If

                Dim targetSurvivor As Survivor = l.Survivors.GetRandomSurvivor

                If targetSurvivor Is Nothing Then
                    Return
                End If

                ' Survivors are checked in collection order, and the first non-target whose roll
                ' passes Acumen.Full * 10 becomes the defender; for example, Acumen 4 passes on
                ' rolls up to 40. A defender later halves the attack chance and is named in the
                ' diary.
                Dim defender As Survivor = Nothing

                For Each s As Survivor In l.Survivors

                    If s IsNot targetSurvivor Then
                        If Core.RND.Next(1, 100) <= s.Statistics.Acumen.Full * 10 Then
                            defender = s
                            Exit For
                        End If
                    End If
                Next

                ' The best weapon is drawn from every item at the location. When none is found,
                ' the attack chance rises by half and the finishing blow in the diary is
                ' bare-handed.
                Dim bestWeapon As ItemManager.Item = ItemManager.GetBestWeapon(l.GetAllItems, l, Nothing, targetSurvivor, False, True)
                Dim attackChance As Integer = 100

                If bestWeapon Is Nothing Then
                    attackChance *= 1.5
                End If

                ' Worked example: with no weapon the chance is 100 * 1.5 = 150. A target with
                ' Vigour 4 and Grit 3 subtracts 4 * 2.5 + 3 = 13, leaving 137.
                attackChance = attackChance - ((targetSurvivor.Statistics.Vigour.Full * 2.5) + targetSurvivor.Statistics.Grit.Full)

                ' Each other survivor joins in with a chance of ten times the target's
                ' relationship score toward them, so a score of 5 gives a roll threshold of 50.
                Dim assistingSurvivors As New SurvivorCollection

                If l.Survivors.Count > 1 Then

                    For Each s As Survivor In l.Survivors
                        If s IsNot targetSurvivor Then
                            Dim score As Single = targetSurvivor(s).Score
                            Dim chance As Integer = CInt(10 * score)

                            If Core.RND.Next(1, 100) <= chance Then assistingSurvivors.Add(s)
                        End If
                    Next

                End If

                ' Continuing the example, one assistant gives 137 * 0.85 = 116.45, which is stored
                ' back into the Integer as 116. Three or more assistants all use 0.65.
                Select Case assistingSurvivors.Count
                    Case 0
                        attackChance *= 1
                    Case 1
                        attackChance *= 0.85
                    Case 2
                        attackChance *= 0.75
                    Case Else
                        attackChance *= 0.65
                End Select

                'affect relationships
                Dim survivorsWhoEnjoyAttack As New SurvivorCollection
                Dim survivorsWhoDontEnjoyAttack As New SurvivorCollection

                ' The target is put in both groups, so each group needs more than one member
                ' before it changes anything. Bystanders who did not assist share
                ' ApplyNegativeExperience(1) with the target, and assistants share
                ' ApplyPositiveExperience(2) with the target.
                If l.Survivors.Count > 1 Then

                    survivorsWhoDontEnjoyAttack.Add(targetSurvivor)

                    For Each s As Survivor In l.Survivors

                        If Not s Is targetSurvivor And Not assistingSurvivors.Contains(s) Then
                            survivorsWhoDontEnjoyAttack.Add(s)
                        End If
                    Next

                    survivorsWhoEnjoyAttack.Add(targetSurvivor)
                    survivorsWhoEnjoyAttack.AddRange(assistingSurvivors)

                    If survivorsWhoDontEnjoyAttack.Count > 1 Then survivorsWhoDontEnjoyAttack.ApplyNegativeExperience(1, Nothing)

                    If survivorsWhoEnjoyAttack.Count > 1 Then survivorsWhoEnjoyAttack.ApplyPositiveExperience(2, Nothing)

                    ' The defender halving comes after the assistant multiplier, so in the example
                    ' 116 becomes 58. A defender can only exist when another survivor is present,
                    ' which is why this sits inside the Count > 1 block.
                    If defender IsNot Nothing Then
                        attackChance *= 0.5
                    End If

                End If

                'process the attack
                Dim insert As Boolean = False
                Dim death As Boolean = False
                Dim attacked As Boolean = False
                Dim ammoType As ItemManager.Item.WeaponProperties.AmmunitionTypes = ItemManager.Item.WeaponProperties.AmmunitionTypes.None

                ' insert marks infection for the diary text, death marks a fatal result from
                ' either Infect or Inflict, and attacked records that the hit landed.
                If Core.RND.Next(1, 100) <= attackChance Then
                    InterfaceManager.AddBookBloodSplat()
                    attacked = True

                    ' Infection is rolled against the Lacerations entry's ZombieInfectionChance,
                    ' and Infect returning True counts as death. The laceration itself is
                    ' inflicted on every successful hit, whether or not infection occurred.
                    If Core.RND.Next(1, 100) < InjuryDatabase("Lacerations").ZombieInfectionChance Then
                        DebugManager.Log.Write(String.Concat(targetSurvivor.Name, " was infected."), False)
                        insert = True

                        If targetSurvivor.Infect() Then death = True
                    End If

                    If targetSurvivor.Inflict(SurvivorManager.InjuryDatabase("Lacerations"), False, "Engine | Undead survivor attack") Then
                        death = True
                    End If
                End If



                'sound
                AudioManager.QueuePlay("com_7_zom_tearing", 0, AudioManager.VolumeLevels.Full, False)

                ' useProp stays True for a melee weapon or no weapon, which selects a
                ' close-quarters finish in the diary. A ranged weapon clears it and records
                ' ammoType for the shot description.
                Dim useProp As Boolean = True

                If Not bestWeapon Is Nothing Then

                    Dim weaponProp As ItemManager.Item.WeaponProperties = bestWeapon.GetProperty(ItemManager.Item.GameItemTypes.Weapon)

                    If weaponProp.IsMelee Then
                        AudioManager.QueuePlay("com_4_blunt_weapon", 500, AudioManager.VolumeLevels.Full, False)
                    Else
                        ammoType = weaponProp.AmmunitionType

                        ' One unit of the first ammunition item matching the weapon's type is
                        ' removed from the location's items.
                        l.RemoveItem(ItemManager.AllAmmunitionTypes.GetAmmunitionOfType(ammoType)(0), 1)
                        AudioManager.QueuePlay(ItemManager.GetSoundEffectNameForWeapon(bestWeapon), 500, AudioManager.VolumeLevels.Full, False)

                        useProp = False
                    End If
                End If


                'compose diary entry
                Dim sb As New StringBuilder

                ' When AllSurvivors is empty, the whole story goes into one entry reporting the
                ' target's death. Otherwise the text is split into a scene entry and an outcome
                ' entry.
                If GameState.Survivors.AllSurvivors.Count = 0 Then

                    sb.Append(deadS.Name)
                    sb.Append("'s corpse came back to life and attacked ")
                    sb.Append(targetSurvivor.Name)
                    sb.Append(". ")
                    sb.Append(targetSurvivor.HeShe)
                    sb.Append(" was unable to fend the creature off and suffered a fatal injury. ")
                    sb.Append(targetSurvivor.Name)
                    sb.Append(" died a short time later from ")
                    sb.Append(targetSurvivor.HisHer.ToLower)
                    sb.Append(" wounds.")

                Else

                    sb.Append(deadS.Name)
                    sb.Append("'s corpse came back to life and attacked us. ")

                    If defender IsNot Nothing Then

                        sb.Append(defender.Name)
                        sb.Append(" had been keeping watch over the body, so we had a moment to prepare. ")
                    Else
                        If l.Survivors.Count <> 1 Then

                            sb.Append("We were caught off guard and had no time to react. ")
                        End If
                    End If

                    sb.Append("The creature went straight for ")
                    sb.Append(targetSurvivor.Name)
                    sb.Append("; ")

                    If assistingSurvivors.Count > 0 Then
                        sb.Append(assistingSurvivors.ToString)
                        sb.Append(" came to ")
                        sb.Append(targetSurvivor.HisHer.ToLower)
                        sb.Append(" aid. ")
                    Else
                        sb.Append(targetSurvivor.HeShe.ToLower)
                        sb.Append(" was left to fend for ")
                        sb.Append(targetSurvivor.HimHer.ToLower)
                        sb.Append("self. ")
                    End If

                    ' The first entry records who reanimated, whether anyone was on watch and who
                    ' came to help. The builder is then replaced so the outcome can be written as
                    ' a second entry.
                    If sb.Length > 0 Then DiaryManager.AddEntry(New DiaryManager.StaticDiaryEntry(sb.ToString, l, DiaryManager.DiaryEntry.DiaryEntryPriorities.None))

                    sb = New StringBuilder

                    ' Outcome text ends partway through a sentence with a name or pronoun and a
                    ' space, and the weapon clause appended below finishes it; for example, "He "
                    ' is followed by "stabbed it in the eye with a knife."
                    If attacked Then
                        sb.Append(targetSurvivor.HeShe)
                        sb.Append(" could not hold it off and was bitten. ")

                        If death Then
                            sb.Append("The injury was enough to kill ")
                            sb.Append(targetSurvivor.HimHer.ToLower)
                            sb.Append(". ")
                        ElseIf insert Then
                            sb.Append("The wound is festering and ")
                            sb.Append(targetSurvivor.Name)
                            sb.Append(" is running a fever. ")
                        Else
                            sb.Append("Other than a nasty gash, ")
                            sb.Append(targetSurvivor.Name)
                            sb.Append(" seems to be alright. ")
                        End If

                        ' A random survivor at the location is credited with the retaliation and
                        ' may be the target. With exactly one survivor, the name is followed by a
                        ' pronoun that starts the next clause; otherwise the name alone starts it.
                        If l.Survivors.Count > 0 Then
                            Dim attacker As Survivor = l.Survivors.GetRandomSurvivor

                            If l.Survivors.Count = 1 AndAlso attacker IsNot Nothing Then
                                sb.Append("Distracted by the taste of flesh, ")
                                sb.Append(attacker.Name)
                                sb.Append(" took the opportunity to retaliate. ")
                                sb.Append(attacker.HeShe)
                                sb.Append(" ")
                            ElseIf attacker IsNot Nothing Then
                                sb.Append("Distracted by the taste of flesh we took the opportunity to retaliate. ")
                                sb.Append(attacker.Name)
                                sb.Append(" ")
                            End If
                        End If

                    Else
                        If l.Survivors.Count > 0 Then
                            Dim survivorWhoAvoided As Survivor = l.Survivors.GetRandomSurvivor
                            ' If the randomly picked survivor is the target, the target avoided
                            ' the attack alone. Otherwise the target held it off until the picked
                            ' survivor finished it.
                            If targetSurvivor Is survivorWhoAvoided Then
                                sb.Append(survivorWhoAvoided.Name)
                                sb.Append(" easily avoided the attack. ")
                                sb.Append(survivorWhoAvoided.HeShe)
                                sb.Append(" ")
                            ElseIf survivorWhoAvoided IsNot Nothing Then
                                sb.Append(targetSurvivor.Name)
                                sb.Append(" managed to keep it away until ")
                                sb.Append(survivorWhoAvoided.Name)
                                sb.Append(" ")
                            End If
                        End If

                    End If


                    ' The finishing clause depends on useProp. For a melee weapon its
                    ' MeleeDamageType chooses the verb, with no weapon the wall line is used, and
                    ' for a ranged weapon ammoType decides the wording.
                    If l.Survivors.Count > 0 Then

                        If useProp Then
                            If bestWeapon IsNot Nothing Then
                                Dim weaponProp As ItemManager.Item.WeaponProperties = bestWeapon.GetProperty(ItemManager.Item.GameItemTypes.Weapon)
                                Select Case weaponProp.MeleeDamageType
                                    Case ItemManager.Item.WeaponProperties.MeleeDamageTypes.Piercing
                                        sb.Append("stabbed it in the eye with a ")
                                        sb.Append(bestWeapon.Name.ToLower)
                                        sb.Append(".")
                                    Case ItemManager.Item.WeaponProperties.MeleeDamageTypes.Slashing
                                        sb.Append("chopped its head off using a ")
                                        sb.Append(bestWeapon.Name.ToLower)
                                        sb.Append(".")
                                    Case ItemManager.Item.WeaponProperties.MeleeDamageTypes.Burning
                                        sb.Append("burned a hole into its head with a ")
                                        sb.Append(bestWeapon.Name.ToLower)
                                        sb.Append(".")
                                    Case Else
                                        sb.Append("bashed its head in with a ")
                                        sb.Append(bestWeapon.Name.ToLower)
                                        sb.Append(".")
                                End Select
                            Else
                                sb.Append("smashed its face repeatedly against the wall until it stopped moving.")
                            End If
                        Else
                            ' useProp is False only after a ranged bestWeapon was found above, so
                            ' bestWeapon is set on this path.
                            sb.Append("grabbed a ")
                            sb.Append(bestWeapon.Name.ToLower)
                            sb.Append(" and ")

                            ' Ammunition types other than the four listed add nothing after "and
                            ' ".
                            Select Case ammoType
                                Case ItemManager.Item.WeaponProperties.AmmunitionTypes.Pistol
                                    sb.Append("shot it in the face. ")
                                Case ItemManager.Item.WeaponProperties.AmmunitionTypes.Rifle
                                    sb.Append("took a chunk out of its skull. ")
                                Case ItemManager.Item.WeaponProperties.AmmunitionTypes.Shotgun
                                    sb.Append("blew its head clean off. ")
                                Case ItemManager.Item.WeaponProperties.AmmunitionTypes.Crossbow
                                    sb.Append("put a bolt through its eye socket. ")
                            End Select

                        End If

                    End If

                End If

                ' Adds either the single fatal entry or the outcome entry, depending on which
                ' branch the AllSurvivors check took.
                DiaryManager.AddEntry(New DiaryManager.StaticDiaryEntry(sb.ToString, l, DiaryManager.DiaryEntry.DiaryEntryPriorities.None))
            End If

        Catch ex As Exception
            Core.SubmitSilentCrashReport(ex.Message)
        End Try

    End Sub

    Partial Public Class Rumour

        Public Property RumourType As String = ""
        Public Property Text As String
        Public Property Choices() As New Dictionary(Of String, String)
        Public Property Finalised As Boolean = False
        Public Property RumourDate As DateTime
        Public Property Processor As EventsManager.RumourProcessor

        ''' <summary>
        ''' Writes "type|text|date", with the date converted by DateTime.ToBinary. FromXML reads
        ''' these fields by position, so Text is expected to contain no pipe.
        ''' </summary>
        Public Function ToXML() As String

            Dim state As String = RumourType & "|" & Text & "|" & RumourDate.ToBinary.ToString
            Return state
        End Function

        ''' <summary>
        ''' Creates a Rumour object from a saved state.
        ''' </summary>
        Public Shared Sub FromXML(state As String, ByRef gameObject As Object)

            ' Loaded rumours are always marked finalised, and Choices and Processor are left at
            ' their defaults.
            Dim a As New SurvivorManager.Rumour
            a.Finalised = True

            ' A string with no pipe makes index 1 fail, and the Catch then retries the type and
            ' text with a comma separator. The date is still only taken from a three-field pipe
            ' split, so comma-separated states load with no date.
            Try
                a.RumourType = state.Split("|"c)(0)
                a.Text = state.Split("|"c)(1)

                If state.Split("|"c).Length = 3 Then
                    a.RumourDate = DateTime.FromBinary(CLng(state.Split("|"c)(2)))
                End If

            Catch ex As Exception
                a.RumourType = state.Split(","c)(0)
                a.Text = state.Split(","c)(1)

                If state.Split("|"c).Length = 3 Then
                    a.RumourDate = DateTime.FromBinary(CLng(state.Split("|"c)(2)))
                End If
            End Try


            ' The new object is handed back through the ByRef parameter rather than as a return
            ' value.
            gameObject = a
        End Sub
    End Class

    ''' <summary>
    ''' Removing a rumour from a survivor also takes its key out of the used list, so IsValidRumour
    ''' then reports that key as available again.
    ''' </summary>
    Public Shared Sub DeleteRumourFromSurvivor(s As Survivor, r As Rumour)

        ' Does nothing when either argument is missing.
        If s Is Nothing Or r Is Nothing Then Return

        Dim key As String = r.RumourType.ToString
        s.Rumours.Remove(key)
        RemoveUsedRumour(key)
    End Sub

    ''' <summary>
    ''' The used list is a string of keys, each followed by "|", such as "a|b|". Removing "a" splits
    ''' it into [a, b], drops the first "a" and rebuilds "b|". Each call removes only one
    ''' occurrence, so a key added twice stays used after a single removal.
    ''' </summary>
    Public Shared Sub RemoveUsedRumour(rumourKey As String)

        ' Each used-rumour helper repeats this guard so the key exists and holds a string before
        ' CStr and Split run.
        If Not GameState.Globals.ContainsKey("UsedRumours") Then
            GameState.Globals("UsedRumours", Nothing) = ""
        ElseIf GameState.Globals("UsedRumours", Nothing) Is Nothing Then
            GameState.Globals("UsedRumours", Nothing) = ""
        End If

        Dim tempS As String = CStr(GameState.Globals("UsedRumours", Nothing))
        Dim tempSplit As New List(Of String)(tempS.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries))

        tempSplit.Remove(rumourKey)

        tempS = ""
        For Each entry As String In tempSplit
            tempS &= entry & "|"
        Next

        GameState.Globals("UsedRumours", Nothing) = tempS
    End Sub

    ''' <summary>
    ''' Appends without checking for an existing copy, so repeated calls store duplicates.
    ''' </summary>
    Public Shared Sub AddUsedRumour(rumourKey As String)

        If Not GameState.Globals.ContainsKey("UsedRumours") Then
            GameState.Globals("UsedRumours", Nothing) = ""
        ElseIf GameState.Globals("UsedRumours", Nothing) Is Nothing Then
            GameState.Globals("UsedRumours", Nothing) = ""
        End If

        Dim tempS As String = CStr(GameState.Globals("UsedRumours", Nothing))
        tempS &= rumourKey & "|"

        GameState.Globals("UsedRumours", Nothing) = tempS
    End Sub


    ''' <summary>
    ''' Returns True when the key is not in the used list. The match is exact and case-sensitive, as
    ''' List(Of String).Contains is.
    ''' </summary>
    Public Shared Function IsValidRumour(rumourKey As String) As Boolean

        If Not GameState.Globals.ContainsKey("UsedRumours") Then
            GameState.Globals("UsedRumours", Nothing) = ""
        ElseIf GameState.Globals("UsedRumours", Nothing) Is Nothing Then
            GameState.Globals("UsedRumours", Nothing) = ""
        End If

        Dim tempS As String = CStr(GameState.Globals("UsedRumours", Nothing))
        Dim tempSplit As New List(Of String)(tempS.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries))

        Return Not tempSplit.Contains(rumourKey)

    End Function

    ''' <summary>
    ''' Returns True as soon as any key in EventsManager.RumourDatabase is not yet used.
    ''' </summary>
    Public Shared Function RumoursRemaining() As Boolean

        If Not GameState.Globals.ContainsKey("UsedRumours") Then
            GameState.Globals("UsedRumours", Nothing) = ""
        ElseIf GameState.Globals("UsedRumours", Nothing) Is Nothing Then
            GameState.Globals("UsedRumours", Nothing) = ""
        End If

        Dim r As Boolean

        For Each key As String In EventsManager.RumourDatabase.Keys
            ' This uses the same exact match as IsValidRumour. The result is False when
            ' RumourDatabase is empty.
            If IsValidRumour(key) Then
                r = True
                Exit For
            End If
        Next

        Return r
    End Function

    ''' <summary>
    ''' Each survivor is cleaned before the lists are cleared, because the loop needs Survivors
    ''' intact.
    ''' </summary>
    Public Shared Sub ClearGame()

        For Each s As Survivor In Survivors
            GameManager.Cleaner.CleanObject(s)
        Next

        SurvivorMoveGroups.Clear()
        Survivors.Clear()
        Relationships.Clear()

    End Sub

    ''' <summary>
    ''' The pool size comes from the two SoleSurvivor tweakables and is raised to at least 1.
    ''' Prejudices are then generated over the current survivors and the pool together, so a member
    ''' of either can hold prejudices about traits found in both.
    ''' </summary>
    Public Shared Sub GenerateSurvivorPool()
        Dim survivorPoolCount As Integer = 0
        survivorPoolCount = Core.RND.Next(ZombieManager.Tweakables.SoleSurvivorMinSurvivorPoolCount, ZombieManager.Tweakables.SoleSurvivorMaxSurvivorPoolCount)
        survivorPoolCount = Math.Max(1, survivorPoolCount)
        For i As Integer = 1 To survivorPoolCount
            Dim newS As Survivor = CreateNewSurvivor(True)
            SurvivorPool.Add(newS)
        Next

        'prejudices
        Dim sCollection As New SurvivorCollection
        sCollection.AddRange(Survivors)
        sCollection.AddRange(SurvivorPool)

        GeneratePrejudicesAmongGroup(sCollection)

    End Sub

    ''' <summary>
    ''' Replaces each member's prejudices with at most one trait drawn from the group's traits. It
    ''' excludes the member's own orientation, gender, age group, wealth and ancestry, plus the
    ''' MiddleAgedPeople and Straight values, and a member left with no candidates gets none.
    ''' </summary>
    Public Shared Sub GeneratePrejudicesAmongGroup(group As SurvivorCollection)

        For Each s As Survivor In group

            s.Prejudices.Clear()

            'prejudices
            Dim prejudices As List(Of String) = GetUniqueSurvivorTraits(group)
            prejudices.Remove(s.SexualOrientation.ToString)
            prejudices.Remove(s.Gender.ToString)
            prejudices.Remove(AgeToPrejudice(s.Age).ToString)
            prejudices.Remove(s.Wealth.ToString)
            prejudices.Remove(s.Ancestry.ToString)
            prejudices.Remove(SurvivorManager.Ages.MiddleAgedPeople.ToString)
            prejudices.Remove(SurvivorManager.SexualOrientations.Straight.ToString)

            ' The candidate list is rebuilt for each member from GetUniqueSurvivorTraits, so the
            ' removals made for one member do not affect the next.
            If prejudices.Count > 0 Then s.Prejudices.Add(prejudices(Core.RND.Next(prejudices.Count - 1)))
        Next
    End Sub

    ''' <summary>
    ''' Creates a Relationship between the new survivor and each other member of Survivors that
    ''' lacks one, raising OnNewSurvivorRelationshipCreated with the starting score before adding
    ''' it. Existing pairs are left alone, so a second call adds nothing new.
    ''' </summary>
    Public Shared Sub GenerateRelationshipsForNewSurvivor(newSurvivor As Survivor)

        For Each s As Survivor In Survivors
            'relationships
            If Not newSurvivor Is s And SurvivorManager.Relationships(newSurvivor, s) Is Nothing Then
                Dim newR As New Relationship(newSurvivor, s)

                RaiseEvent OnNewSurvivorRelationshipCreated(newSurvivor, s, newR.Score)
                Relationships.Add(newR)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Unlike GeneratePrejudicesAmongGroup, this appends one trait to every member of Survivors
    ''' without clearing what they already hold, choosing from the traits found across Survivors.
    ''' </summary>
    Public Shared Sub GeneratePrejudicesForNewSurvivor(newSurvivor As Survivor)

        For Each s As Survivor In Survivors
            'prejudices
            Dim prejudices As List(Of String) = GetUniqueSurvivorTraits(Survivors)
            prejudices.Remove(s.SexualOrientation.ToString)
            prejudices.Remove(s.Gender.ToString)
            prejudices.Remove(AgeToPrejudice(s.Age).ToString)
            prejudices.Remove(s.Wealth.ToString)
            prejudices.Remove(s.Ancestry.ToString)
            prejudices.Remove(SurvivorManager.Ages.MiddleAgedPeople.ToString)
            prejudices.Remove(SurvivorManager.SexualOrientations.Straight.ToString)

            If prejudices.Count > 0 Then s.Prejudices.Add(prejudices(Core.RND.Next(prejudices.Count - 1)))
        Next
    End Sub

    ''' <summary>
    ''' Creates a survivor with CreateNewSurvivor(False), then builds relationships and prejudices
    ''' against the current Survivors. It does not place the survivor at a location or create
    ''' widgets.
    ''' </summary>
    Public Shared Function CreateNewSurvivorToAddToGame() As Survivor

        Dim newSurvivor As Survivor = CreateNewSurvivor(False)

        GenerateRelationshipsForNewSurvivor(newSurvivor)
        GeneratePrejudicesForNewSurvivor(newSurvivor)

        Return newSurvivor

    End Function

    ''' <summary>
    ''' Portraits are looked up in order: first the built-in asset named by PortraitAssetName, then
    ''' a registered custom asset. If neither applies, Nothing is passed to
    ''' ConfigurePhotosForSurvivor.
    ''' </summary>
    Public Shared Sub PreparePoolSurvivorForNewSurvivorView(s As Survivor)

        Dim portrait As DX9Renderer.TexturePlus = Nothing

        If s.PortraitAssetName IsNot Nothing Then
            portrait = InterfaceManager.TextureAssets(s.PortraitAssetName)
        ElseIf s.UserCustomTextureFileName IsNot Nothing AndAlso CustomContentManager.CustomAssets.ContainsKey(s.UserCustomTextureFileName) Then
            portrait = CustomContentManager.CustomAssets(s.UserCustomTextureFileName).Texture
        End If

        ConfigurePhotosForSurvivor(s, portrait)

    End Sub

    ''' <summary>
    ''' Moves a pool survivor into play. It takes the survivor out of SurvivorPool, adds it to
    ''' Survivors and the location without duplicates, then sets up relationships from
    ''' StoredRelationshipScoresForNewSurvivor, its token, its widgets and its position.
    ''' </summary>
    Public Shared Sub AddPoolSurvivorToGame(newSurvivor As Survivor, startingLocation As LocationManager.Location)
        SurvivorPool.Remove(newSurvivor)

        If Not Survivors.Contains(newSurvivor) Then
            Survivors.Add(newSurvivor)
        End If

        If Not startingLocation.Survivors.Contains(newSurvivor) Then
            startingLocation.Survivors.Add(newSurvivor)
        End If


        'relationships
        For Each s As Survivor In StoredRelationshipScoresForNewSurvivor.Keys
            ' Stored scores are applied only to pairs with no relationship yet, so existing
            ' relationships keep their score. Survivors missing from the stored table get no
            ' relationship here.
            Dim score As Single = StoredRelationshipScoresForNewSurvivor(s)
            If SurvivorManager.Relationships(newSurvivor, s) Is Nothing Then
                Dim r As New Relationship(newSurvivor, s)
                r.Score = score
                Relationships.Add(r)
            End If
        Next

        newSurvivor.TokenTexture = InterfaceManager.GetAvailableSurvivorToken(newSurvivor.TokenTextureName)


        ConfigureTokensForSurvivor(newSurvivor)
        ' Photo widgets are consolidated both before and after the new survivor's widget group is
        ' created.
        InterfaceManager.GameWindow.ConsolidateSurvivorPhotoWidgets()
        InterfaceManager.GameWindow.CreateWidgetGroupForSurvivor(newSurvivor)
        InterfaceManager.GameWindow.ConsolidateSurvivorPhotoWidgets()

        newSurvivor.RefreshLocationCache()
        ' BackupLocation stores the location's index in AllLocations, or -1 if it is not in that
        ' list.
        newSurvivor.BackupLocation = GameState.Locations.AllLocations.IndexOf(startingLocation)
        newSurvivor.RepositionToken = True
        InterfaceManager.GameWindow.RepositionTokenForSurvivor(newSurvivor)
    End Sub

    ''' <summary>
    ''' Direct entry for a survivor that does not come from the pool. Relationships are generated
    ''' only when none involve the survivor, and prejudices only when it has none, so an already
    ''' configured survivor keeps both.
    ''' </summary>
    Public Shared Sub AddSurvivorToGame(newSurvivor As Survivor, startingLocation As LocationManager.Location)

        If Not Survivors.Contains(newSurvivor) Then
            Survivors.Add(newSurvivor)
        End If

        If Not startingLocation.Survivors.Contains(newSurvivor) Then
            startingLocation.Survivors.Add(newSurvivor)
        End If

        Dim hasRelationships As Boolean = False

        For Each r As Relationship In Relationships
            If r.FirstSurvivor Is newSurvivor Or r.SecondSurvivor Is newSurvivor Then
                hasRelationships = True
                Exit For
            End If
        Next

        If Not hasRelationships Then GenerateRelationshipsForNewSurvivor(newSurvivor)
        If newSurvivor.Prejudices.Count = 0 Then GeneratePrejudicesForNewSurvivor(newSurvivor)

        InterfaceManager.GameWindow.ConsolidateSurvivorPhotoWidgets()
        InterfaceManager.GameWindow.CreateWidgetGroupForSurvivor(newSurvivor)
        InterfaceManager.GameWindow.ConsolidateSurvivorPhotoWidgets()

        newSurvivor.RefreshLocationCache()
        newSurvivor.BackupLocation = GameState.Locations.AllLocations.IndexOf(startingLocation)
        newSurvivor.RepositionToken = True
        InterfaceManager.GameWindow.RepositionTokenForSurvivor(newSurvivor)
    End Sub

    ''' <summary>
    ''' Holds only one survivor; a second call before the queued one is used replaces the first.
    ''' </summary>
    Public Shared Sub QueuePoolSurvivorDiscovery(newSurvivor As Survivor)
        EventsManager.NewSurvivorQueued = newSurvivor
    End Sub

    ''' <summary>
    ''' Starts from an empty collection that OnNewSurvivorItemsCreated handlers fill, so with no
    ''' handlers the result is empty.
    ''' </summary>
    Public Shared Function GetNewSurvivorItems(s As Survivor, ByRef hasClue As Boolean) As ItemManager.ItemCollection

        Dim iC As New ItemManager.ItemCollection

        RaiseEvent OnNewSurvivorItemsCreated(s, iC, hasClue)
        Return iC

    End Function

    ''' <summary>
    ''' Returns whatever OnNewSurvivorBiographyCreated handlers leave in the string, or an empty
    ''' string when none changes it.
    ''' </summary>
    Public Shared Function GetNewSurvivorBiography(s As Survivor) As String

        Dim biography As String = ""

        RaiseEvent OnNewSurvivorBiographyCreated(s, biography)
        Return biography

    End Function

    ''' <summary>
    ''' The starting score is 5 unless a handler of OnNewSurvivorRelationshipCreated changes it.
    ''' </summary>
    Public Shared Function GetNewRelationshipScore(s As Survivor, ByVal otherS As Survivor) As Single
        Dim startScore As Single = 5
        RaiseEvent OnNewSurvivorRelationshipCreated(s, otherS, startScore)

        Return startScore
    End Function


    Public Shared Sub ProcessNewSurvivorAccepted(NewSurvivor As Survivor, NewSurvivorItems As ItemManager.ItemCollection, NewSurvivorHasClue As Boolean)
        RaiseEvent OnNewSurvivorAccepted(NewSurvivor, NewSurvivorItems, NewSurvivorHasClue)

    End Sub


    ''' <summary>
    ''' The event is raised before Delete(False), so handlers still receive the survivor before it
    ''' is deleted.
    ''' </summary>
    Public Shared Sub ProcessNewSurvivorRejected(NewSurvivor As Survivor)

        RaiseEvent OnNewSurvivorRejected(NewSurvivor)

        NewSurvivor.Delete(False)

    End Sub

End Class
