Imports System.Threading
Imports System.Collections.ObjectModel

Partial Public Class SurvivorManager
#Region "Survivor Similarity Measures"
    ''' <summary>
    ''' Builds the occupation names a new survivor may take: not excluded from the game, not held by
    ''' anyone in Survivors and, when s is given, within its age range. If every name is filtered
    ''' out, the fallback adds back every non-custom occupation, ignoring exclusion, age and
    ''' duplicates.
    ''' </summary>
    Public Shared Function GetValidOccupationNames(Optional ByVal s As Survivor = Nothing) As List(Of String)
        Dim oNames As New List(Of String)

        'first get all the occupation names
        For Each key In SurvivorManager.OccupationsDatabase.Keys
            'get occupation object for the name
            Dim oc As Occupation = SurvivorManager.OccupationsDatabase(key)
            If oc.ExcludeFromGame = False Then
                oNames.Add(key)
            End If
        Next

        'remove the occupations the survivors already have
        For Each existingSurvivor In Survivors
            ' Names come from dictionary keys, so each appears once and a single Remove clears it.
            ' A survivor whose Occupation.Name is not a key leaves the list unchanged.
            oNames.Remove(existingSurvivor.Occupation.Name)
        Next

        If s IsNot Nothing Then
            ' Iterates a snapshot because names are removed from oNames inside the loop.
            For Each occupationName In oNames.ToArray()
                Dim ocn As Occupation = SurvivorManager.OccupationsDatabase(occupationName)
                If s.Age < ocn.MinimumAge Or s.Age > ocn.MaximumAge Then
                    oNames.Remove(occupationName)
                End If
            Next
        End If

        'now I have a list of all valid names.  Make sure it's filled up
        If oNames.Count = 0 Then
            'just add all the names back in
            For Each key In SurvivorManager.OccupationsDatabase.Keys
                'add all occupations which can be randomly selected back in
                Dim oc As Occupation = SurvivorManager.OccupationsDatabase(key)
                If oc.IsCustom = False Then
                    oNames.Add(key)
                End If
            Next
        End If

        Return oNames

    End Function
    ''' <summary>
    ''' Returns Nothing once Survivors holds MaximumSurvivors. With forPool True, the survivor gets
    ''' no photos or token and is not added to Survivors, so the caller owns it.
    ''' </summary>
    Public Shared Function CreateNewSurvivor(Optional ByVal forPool As Boolean = False) As Survivor

        'first run a crappy survivors race condition check
        If Survivors.Count >= SurvivorManager.MaximumSurvivors Then
            DebugManager.Log.Write("Could not add new survivor, reached max (" & SurvivorManager.MaximumSurvivors.ToString() & ").", False)
            Return Nothing
        Else

            Dim nSurvivor As New Survivor
            Dim existingS As Survivor = Nothing

            ' Any state other than the three listed leaves existingS Nothing and falls through to
            ' generation, as does GetCustomSurvivor returning Nothing.
            Select Case CustomContentManager.AreCustomSurvivorsAvailable()
                Case CustomContentManager.AvailableState.None
                    existingS = Nothing
                Case CustomContentManager.AvailableState.MustUse, CustomContentManager.AvailableState.Random
                    existingS = CustomContentManager.GetCustomSurvivor()
            End Select

            If existingS Is Nothing Then

                SurvivorManager.GenerateNameForSurvivor(nSurvivor, False, True)

                nSurvivor.Ancestry = GameManager.Functions.GetRandomFromEnum(GetType(Ancestries))
                nSurvivor.Age = SurvivorManager.GetNormalisedAge()

                'NEW Survivor (non custom) generation routine
                'resource intensive but final
                Dim surPort As DX9Renderer.TexturePlus = InterfaceManager.GetValidSurvivorPortrait(nSurvivor)


                ' The retry starts over and rerolls name, ancestry and age. A name is only
                ' recorded in GeneratedNames once a portrait is found, so abandoned names stay
                ' free.
                If surPort Is Nothing Then
                    'race condition survival (due to resource load CPU), recurse until a portrait is available
                    Return SurvivorManager.CreateNewSurvivor(forPool)

                Else

                    'add the name to those which have been generated already

                    RandomNameGenerator.GeneratedNames.Add(nSurvivor.Name)

                    'Occupation
                    Dim validOccuIndexList As List(Of String) = SurvivorManager.GetValidOccupationNames(nSurvivor)
                    Dim oKey As String

                    ' Picks uniformly from the occupations left after the exclusion, uniqueness
                    ' and age filters, or from the fallback list when none are left.
                    oKey = validOccuIndexList(Core.RND.Next(validOccuIndexList.Count - 1))
                    nSurvivor.Occupation = SurvivorManager.OccupationsDatabase(oKey)

                    'education
                    nSurvivor.Education = nSurvivor.Occupation.Education

                    'Wealth Levels
                    nSurvivor.Wealth = SurvivorManager.GetRandomWealth(nSurvivor.Education)

                    'personality 
                    'from RIASEC profile in occupation object
                    nSurvivor.Personality = New SurvivorPersonality(nSurvivor.Occupation.RIASEC.Realistic, _
                                                                    nSurvivor.Occupation.RIASEC.Investigative, _
                                                                    nSurvivor.Occupation.RIASEC.Artistic, _
                                                                    nSurvivor.Occupation.RIASEC.Social, _
                                                                    nSurvivor.Occupation.RIASEC.Enterprising, _
                                                                    nSurvivor.Occupation.RIASEC.Conventional)


                    nSurvivor.Statistics = New Survivor.SurvivorStatistics(nSurvivor.Occupation.Statistics.Vigour.Full, _
                                                                           nSurvivor.Occupation.Statistics.Acumen.Full, _
                                                                           nSurvivor.Occupation.Statistics.Wits.Full, _
                                                                           nSurvivor.Occupation.Statistics.Grit.Full, _
                                                                           nSurvivor)




                    ' Runs after Statistics is built and before MaxStamina is derived from it
                    ' further down.
                    TweakSurvivorVAWGStats(nSurvivor)


                    nSurvivor.PortraitAssetName = surPort.AssetName


                    If forPool = False Then
                        'configure thumbnail that aren't already assigned
                        SurvivorManager.ConfigurePhotosForSurvivor(nSurvivor, surPort)
                    End If


                    'end new generation routine

                    nSurvivor.Hunger = 100.0F
                    nSurvivor.HandDurability = nSurvivor.MaxHandDurability
                    ' Example: Vigour 5 and Grit 5 give 30 + 4 * 16 + 30 * 0.5 = 109; Vigour 1 and
                    ' Grit 0 give 30. "/" is floating division, so an odd Grit keeps its half
                    ' point.
                    nSurvivor.MaxStamina = CSng(30 + ((nSurvivor.Statistics.Vigour.Full - 1) * 16 + ((30 * (nSurvivor.Statistics.Grit.Full / 10)))))
                    nSurvivor.Stamina = nSurvivor.MaxStamina
                    If Core.RND.Next(1, 100) <= 9 Then
                        'only 9% of the population are gay
                        nSurvivor.SexualOrientation = SexualOrientations.Gay
                    Else
                        nSurvivor.SexualOrientation = SexualOrientations.Straight
                    End If

                    If forPool = False Then
                        'Less load
                        'set a token
                        nSurvivor.TokenTexture = InterfaceManager.GetAvailableSurvivorToken(nSurvivor.TokenTextureName)


                        'add photo-based graphic resources
                        SurvivorManager.ConfigureTokensForSurvivor(nSurvivor)

                        SurvivorManager.Survivors.Add(nSurvivor)

                    End If

                End If


            Else
                'use the serialised survivor object, along with the restored portraits
                nSurvivor = existingS
                ' "-1" selects the default-portrait branch, and UserCustomTextureFileName is then
                ' reset. A user image leaves PortraitAssetName Nothing.
                If existingS.UserCustomTextureFileName = "-1" Then
                    'default portrait
                    nSurvivor.PortraitAssetName = nSurvivor.LoadingSurvivorPortraitTexture.AssetName
                    nSurvivor.UserCustomTextureFileName = ""

                Else
                    'user image
                    nSurvivor.PortraitAssetName = Nothing
                End If

                If forPool = False Then
                    SurvivorManager.ConfigurePhotosForSurvivor(nSurvivor, nSurvivor.LoadingSurvivorPortraitTexture)
                End If
                nSurvivor.Hunger = 100.0F
                nSurvivor.HandDurability = nSurvivor.MaxHandDurability
                ' Same formula as the generated branch, applied to the restored statistics. Hunger
                ' and hand durability are reset as well, so their serialised values are not kept.
                nSurvivor.MaxStamina = CSng(30 + ((nSurvivor.Statistics.Vigour.Full - 1) * 16 + ((30 * (nSurvivor.Statistics.Grit.Full / 10)))))
                nSurvivor.Stamina = nSurvivor.MaxStamina

                If forPool = False Then
                    nSurvivor.TokenTexture = InterfaceManager.GetAvailableSurvivorToken(nSurvivor.TokenTextureName)
                    SurvivorManager.ConfigureTokensForSurvivor(nSurvivor)
                    SurvivorManager.Survivors.Add(nSurvivor)
                End If

            End If

            ' Set on both paths, so a custom survivor's serialised key is replaced. It is assigned
            ' after Survivors.Add, so a lookup by key during that add would not find the survivor.
            nSurvivor.UniqueKey = HelperFunctions.GenerateUniqueKey()

            Return nSurvivor
        End If

    End Function
    ''' <summary>
    ''' NPCs bypass MaximumSurvivors, are not added to Survivors and get no UniqueKey or portrait.
    ''' The occupation is drawn from every entry, including excluded and custom ones, and may repeat
    ''' one already taken.
    ''' </summary>
    Public Shared Function CreateNewNPCSurvivor() As Survivor

        Dim nSurvivor As New Survivor

        nSurvivor.IsNPC = True
        nSurvivor.FirstName = RandomNameGenerator.GenerateRandomFirstName(Core.RND.Next(0, 2))
        nSurvivor.LastName = RandomNameGenerator.GenerateRandomLastName()

        ' Gender follows the name: any first name not in RandomFirstNamesM gives Female.
        If RandomNameGenerator.RandomFirstNamesM.Contains(nSurvivor.FirstName) Then
            nSurvivor.Gender = Gender.Male
        Else
            nSurvivor.Gender = Gender.Female
        End If

        ' An upper bound of Count - 1 gives an array of exactly Count elements.
        Dim oArray(SurvivorManager.OccupationsDatabase.Count - 1) As Occupation
        SurvivorManager.OccupationsDatabase.Values.CopyTo(oArray, 0)

        nSurvivor.Occupation = oArray(Core.RND.Next(oArray.Length - 1))

        nSurvivor.Personality = New SurvivorPersonality(nSurvivor.Occupation.RIASEC.Realistic, _
                                                        nSurvivor.Occupation.RIASEC.Investigative, _
                                                        nSurvivor.Occupation.RIASEC.Artistic, _
                                                        nSurvivor.Occupation.RIASEC.Social, _
                                                        nSurvivor.Occupation.RIASEC.Enterprising, _
                                                        nSurvivor.Occupation.RIASEC.Conventional)

        nSurvivor.Statistics = New Survivor.SurvivorStatistics(5, 5, 5, 5, nSurvivor)
        nSurvivor.HandDurability = nSurvivor.MaxHandDurability
        ' Example with the fixed stats of 5: 5 * 8 + 2 * 0.5 = 41, far below the 109 a generated
        ' survivor with the same stats gets.
        nSurvivor.MaxStamina = CSng((nSurvivor.Statistics.Vigour.Full * 8 + ((2 * (nSurvivor.Statistics.Grit.Full / 10)))))
        nSurvivor.Stamina = nSurvivor.MaxStamina

        nSurvivor.Ancestry = GameManager.Functions.GetRandomFromEnum(GetType(Ancestries))
        nSurvivor.Wealth = GameManager.Functions.GetRandomFromEnum(GetType(WealthLevels))

        If Core.RND.Next(1, 100) <= 9 Then
            'only 9% of the population are gay
            nSurvivor.SexualOrientation = SexualOrientations.Gay
        Else
            nSurvivor.SexualOrientation = SexualOrientations.Straight
        End If

        Return nSurvivor

    End Function
    Public Shared Function GetSurvivorByUniqueKey(ByVal key As String) As Survivor

        For Each s In SurvivorManager.Survivors
            If s.UniqueKey = key Then
                Return s
            End If
        Next

        Return Nothing

    End Function
    ''' <summary>
    ''' Trait strings from different enums share one list, so two enums with a member of the same
    ''' name count as a single trait.
    ''' </summary>
    Private Shared Function GetUniqueSurvivorTraits(ByVal sList As SurvivorCollection) As List(Of String)

        Dim uTraits As New List(Of String)

        For Each s In sList

            If Not uTraits.Contains(s.Gender.ToString()) Then
                uTraits.Add(s.Gender.ToString())
            End If

            If Not uTraits.Contains(s.SexualOrientation.ToString()) Then
                uTraits.Add(s.SexualOrientation.ToString())
            End If

            If Not uTraits.Contains(s.Wealth.ToString()) Then
                uTraits.Add(s.Wealth.ToString())
            End If

            ' Age bands: under 30 is younger, over 50 is older, and 30 to 50 inclusive is
            ' middle-aged.
            If Not uTraits.Contains(SurvivorManager.AgeToPrejudice(s.Age).ToString()) Then
                uTraits.Add(SurvivorManager.AgeToPrejudice(s.Age).ToString())
            End If

            If Not uTraits.Contains(s.Ancestry.ToString()) Then
                uTraits.Add(s.Ancestry.ToString())
            End If

        Next

        Return uTraits

    End Function

    'Prejudices removal routines
    Public Shared Sub RemoveRandomPrejudice(ByVal s As Survivor)
        ' The guard keeps RemoveAt from running on an empty list.
        If s.Prejudices.Count > 0 Then
            s.Prejudices.RemoveAt(Core.RND.Next(0, s.Prejudices.Count - 1))
        End If
    End Sub
    Public Shared Sub RemovePrejudiceFromSurvivor(ByVal s As Survivor, ByVal g As Gender)
        InternalPrejudiceRemoval(s, g.ToString())
    End Sub
    Public Shared Sub RemovePrejudiceFromSurvivor(ByVal s As Survivor, ByVal so As SexualOrientations)
        InternalPrejudiceRemoval(s, so.ToString())
    End Sub
    Public Shared Sub RemovePrejudiceFromSurvivor(ByVal s As Survivor, ByVal w As WealthLevels)
        InternalPrejudiceRemoval(s, w.ToString())
    End Sub
    Public Shared Sub RemovePrejudiceFromSurvivor(ByVal s As Survivor, ByVal a As Ancestries)
        InternalPrejudiceRemoval(s, a.ToString())
    End Sub
    Public Shared Sub RemovePrejudiceFromSurvivor(ByVal s As Survivor, ByVal ag As Ages)
        InternalPrejudiceRemoval(s, ag.ToString())
    End Sub
    Private Shared Sub InternalPrejudiceRemoval(ByVal s As Survivor, ByVal prejudice As String)
        s.Prejudices.Remove(prejudice)
    End Sub

    Public Shared Function AgeToPrejudice(ByVal age As Integer) As Ages
        Select Case age
            Case Is < 30
                Return Ages.YoungerPeople
            Case Is > 50
                Return Ages.OlderPeople
            Case Else
                Return Ages.MiddleAgedPeople
        End Select
    End Function
    ''' <summary>
    ''' Adds at most one prejudice per survivor per call, chosen from traits that other survivors
    ''' have and this one lacks. The list is rebuilt on each pass because the removals below change
    ''' it. Straight and middle-aged are never chosen. A lone survivor, or one sharing every trait
    ''' present, gets nothing.
    ''' </summary>
    Friend Shared Sub GenerateSurvivorPrejudices()

        'select some random prejudices from the pool of uniques
        Dim ptraits As List(Of String)

        For Each s In SurvivorManager.Survivors

            'get a unique collection of all the possible prejudices in the current survivor collection
            ptraits = GetUniqueSurvivorTraits(SurvivorManager.Survivors)

            'and remove any traits from the collection which match the survivors traits
            ptraits.Remove(s.SexualOrientation.ToString())
            ptraits.Remove(s.Gender.ToString())
            ptraits.Remove(AgeToPrejudice(s.Age).ToString())
            ptraits.Remove(s.Wealth.ToString())
            ptraits.Remove(s.Ancestry.ToString())

            'and add some prejudices (other than that of being straight and middle aged)
            ptraits.Remove(Ages.MiddleAgedPeople.ToString())
            ptraits.Remove(SexualOrientations.Straight.ToString())

            If ptraits.Count > 0 Then
                s.Prejudices.Add(ptraits.Item(Core.RND.Next(ptraits.Count - 1)))
            End If

        Next

    End Sub
    Public Shared Sub RaiseSurvivorDeathEvent(ByVal s As Survivor)
        RaiseEvent OnSurvivorDeath(s)
    End Sub
    Public Shared Function GetPrejudiceDirection(ByVal s1 As Survivor, ByVal s2 As Survivor) As PrejudiceDirection

        Dim s1tos2 As Boolean = False
        Dim s2tos1 As Boolean = False

        ' Counts are only compared against zero, so one prejudice and several give the same
        ' direction.
        s1tos2 = (s1.GetPrejudicesCount(s2) > 0)
        s2tos1 = (s2.GetPrejudicesCount(s1) > 0)

        If s1tos2 And s2tos1 Then
            Return PrejudiceDirection.Both
        ElseIf s1tos2 And Not s2tos1 Then
            Return PrejudiceDirection.FirstToSecond
        ElseIf Not s1tos2 And s2tos1 Then
            Return PrejudiceDirection.SecondToFirst
        Else
            Return PrejudiceDirection.None
        End If

    End Function
    Public Shared Function PrejudicesExists(ByVal s1 As Survivor, ByVal s2 As Survivor) As Boolean

        If s1.GetPrejudicesCount(s2) > 0 Or s2.GetPrejudicesCount(s1) > 0 Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' A count of zero gives the plural form.
    ''' </summary>
    Public Shared Function HasHave(ByVal survivorList As List(Of Survivor)) As String
        Dim c As Integer = survivorList.Count
        If c = 1 Then
            Return "has"
        Else
            Return "have"
        End If
    End Function
    Public Shared Function IsAre(ByVal survivorList As List(Of Survivor)) As String
        Dim c As Integer = survivorList.Count
        If c = 1 Then
            Return "is"
        Else
            Return "are"
        End If
    End Function
#End Region
#Region "Survivor Upkeep and Movement"
    ''' <summary>
    ''' Runs once per game hour. It iterates a copy so the loop survives Survivors changing while it
    ''' runs.
    ''' </summary>
    Public Shared Sub DoSurvivorTurnUpkeep()

        For Each s In Survivors.ToList()
            Dim l As LocationManager.Location = s.Location
            'decrement hunger and stamina
            s.Hunger = Math.Max(0, s.Hunger - ZombieManager.Tweakables.HungerLossPerHour)
            ' Resting survivors lose hunger but not stamina; both values clamp at 0.
            If s.IsResting = False Then
                s.Stamina = Math.Max(0, s.Stamina - ZombieManager.Tweakables.StaminaLossPerHour)
            End If

            'decrement hunger levels from the stats and apply modifers where appropriate
            'you only ever get one of these modifiers and the cascade for hunger is thus
            'Unfed
            'Hungry
            'Starving

            If s.Hunger <= 15.0F Then
                ' Hunger at or below 15 is Starving, above 15 up to 30 is Hungry, and above 30 is
                ' neither. Each band removes the other's modifier, so at most one is active.
                s.Statistics.Vigour.RemoveModifier("Hungry")
                s.Statistics.Vigour.AddModifier("Starving", -1, -5)

                'batch remove all ability enhancing stats modifers
                For Each key In New List(Of String)(s.Statistics.Vigour.Modifiers.Keys)
                    ' Starving also strips every Vigour modifier with a value of zero or more,
                    ' including neutral ones. Starving itself is negative and stays. This repeats
                    ' every hour while starving, so any new bonus lasts at most until the next
                    ' hour.
                    If s.Statistics.Vigour.Modifiers(key).Modifier >= 0 Then
                        s.Statistics.Vigour.RemoveModifier(key)
                    End If
                Next
            
            ElseIf s.Hunger <= 30.0F Then
                s.Statistics.Vigour.RemoveModifier("Starving")
                s.Statistics.Vigour.AddModifier("Hungry", -1, -2)
            Else
                s.Statistics.Vigour.RemoveModifier("Hungry")
                s.Statistics.Vigour.RemoveModifier("Starving")
            End If

            'decrement healing time per injury per survivor
            For Each currentInjury In s.Injuries.ToArray()
                ' Hourly countdown. DoInjuryUpkeep in the tick upkeep can also remove injuries, so
                ' an injury may end from either place.
                currentInjury.CurrentInjuryDurationInHours = Math.Max(0.0F, currentInjury.CurrentInjuryDurationInHours - 1.0F)
                If currentInjury.CurrentInjuryDurationInHours = 0.0F Then
                    s.Injuries.Remove(currentInjury)
                End If
            Next

            ' Death needs hunger at 0, at least 120 hours spent starving and a location, so
            ' survivors in transit never starve to death here. TimeSpentStarvingInHours is not
            ' advanced in this loop. Once the conditions hold, the grit roll repeats every hour.
            ' Example: Grit 5 gives CInt(12.5) = 12, because CInt rounds halves to even; Grit 10
            ' gives 25.
            If s.Hunger <= 0.0F And s.TimeSpentStarvingInHours >= 120 And Not s.Location Is Nothing Then
                'hunger of 0 reached

                'you should have a chance to shrug this off
                'strong and gritty survivors can keep stumbling around
                'for a while

                'roll against grit, multiply by 2.5 (e.g. grit 8 = 20% chance of shrugging off the ill effects)
                If GameManager.Functions.Roll(CInt(s.Statistics.Grit.Full * 2.5)) Then
                    DiaryManager.AddEntry(s.Location, s.Name, "'s extraordinary hunger is making it difficult for ", s.HimHer.ToLower, " to stay conscious.")
                Else
                    s.Kill(Survivor.DeathCauses.Starvation, Nothing, "Engine | Starved to death")
                End If
            End If

        Next

    End Sub
    ''' <summary>
    ''' Runs every tick and iterates a copy so Survivors may change while it runs.
    ''' </summary>
    Public Shared Sub DoSurvivorTickUpkeep()

        For Each s In Survivors.ToList()
            Dim l As LocationManager.Location = s.Location

            'remove stat modifiers that span specific time periods
            If s.PainSuppressedTime > 0 Then
                ' When suppression runs out, the magnitude is cleared too, so a stale magnitude
                ' never outlives its time.
                s.PainSuppressedTime = Math.Max(0, s.PainSuppressedTime - 1)
                If s.PainSuppressedTime = 0 Then
                    s.PainSuppressedMagnitude = 0
                End If

            End If

            Dim inAttack As Boolean = False
            ' Survivors in transit have no location, so they are never treated as under attack.
            If l IsNot Nothing Then
                'is survivor at location being attacked by zombies
                If BattleManager.CumulativeBattleResults.ContainsKey(l) Then
                    If BattleManager.CumulativeBattleResults(l).BattleStarted Then
                        inAttack = True
                    End If
                End If
            End If

            'Infections and turning
            For Each currentInjury In s.Injuries.ToArray()

                'do injury infection advance and apply effects
                If currentInjury.DoInjuryUpkeep Then
                    'healed e.g current days returned as zero. Remove injury permanently
                    s.Injuries.Remove(currentInjury)
                Else
                    'injury still affects survivor. Apply stat degradation modifiers if any
                    currentInjury.ApplyEffects(s)
                End If

            Next

            'check for survivor turning
            Dim survivorIsTurning As Boolean = False

            If survivorIsTurning Then

            ElseIf inAttack = False Then
                ' Infection only advances while the survivor's location has no started battle.
                survivorIsTurning = s.AdvanceInfection
            End If

            ' Survivors that died from injuries or infection earlier in this tick skip the rest.
            If s.Dead = False Then
                'reset once per battle values timer if no battle is occurring
                If BattleManager.IsBattleOngoing = False Then
                    BattleManager.ClearSurvivorCustomBattleValues(s)
                End If

                ' Cleared every tick so each survivor may act again. Hand durability then regains
                ' 1 per tick, capped at 100.
                s.HasActed = False

                'hand durability regen
                s.HandDurability = Math.Min(100, s.HandDurability + 1)

                'decrement stat modifiers if temporary
                'then remove finished modifers permanently
                For Each s2 In s.Statistics

                    ' Expired keys are collected first and removed after the scan, since removing
                    ' from Modifiers inside the indexed loop would skip entries or run past its
                    ' end. Duration -1 means permanent; anything else counts down once per tick,
                    ' so a modifier with Duration 1 ends on its first tick here.
                    Dim remList As New List(Of String)
                    For cnt As Integer = 0 To s2.Modifiers.Count - 1
                        Dim preKey As String = s2.Modifiers.Keys(cnt)
                        Dim preMo As SurvivorManager.Survivor.SurvivorStatistics.Stat.StatModifier = s2.Modifiers.Values(cnt)

                        If preMo.Duration <> -1 Then
                            preMo.Duration = Math.Max(0, preMo.Duration - 1)
                            If preMo.Duration <= 0 Then
                                remList.Add(preKey)

                            End If
                        End If
                    Next

                    'del all modifers with a duration of zero signifying they are no longer valid
                    For Each id In remList
                        s2.Modifiers.Remove(id)
                        DebugManager.Log.Write("Stat modifer """ & id & """ has ended on " & s.Name, False)
                    Next


                Next
            End If

            'check\deal with exhaustion.
            'anyone exhausted who is not resting will rest
            If s.Dead = False AndAlso s.Exhausted = True AndAlso s.IsResting = False Then

                'set a resting task using the functionality already present in the survivor tasks class
                TaskManager.AssignSurvivorToRestTask(s)
                s.Exhausted = True

            End If
        Next

    End Sub
   
    'Check if any survivor move groups with the required start and destination which have not departed yet exist.
    Private Shared Function GetMatchingSurvivorGroup(ByVal startLocation As LocationManager.Location, ByVal endLocation As LocationManager.Location) As SurvivorManager.SurvivorGroup
        For Each sMG In SurvivorMoveGroups
            ' Locations are compared by reference and departed groups are skipped, so survivors
            ' only join a group still waiting at the start location.
            If sMG.StartLocation Is startLocation And sMG.EndLocation Is endLocation And sMG.Departed = False Then
                Return sMG
            End If

        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a group that departs at once. Because Departed is set before queuing,
    ''' GetMatchingSurvivorGroup never adds other survivors to it.
    ''' </summary>
    Public Shared Sub CreateNewSurvivorMoveGroupAndMoveImmediately(ByVal movingSurvivors As SurvivorCollection, ByVal itemPool As ItemManager.ItemCollection, ByVal origin As LocationManager.Location, ByVal destination As LocationManager.Location, ByVal moveOrder As LocationManager.RaidActions)
        Dim sMG As New SurvivorGroup
        sMG.Survivors.AddRange(movingSurvivors)

        For Each s In movingSurvivors

            'remove all references to this survivor in tasks before he leaves

            Dim currentLocation As LocationManager.Location = s.Location
            If currentLocation IsNot Nothing Then
                currentLocation.Survivors.Remove(s)
                s.RefreshLocationCache()
                s.BackupLocation = -1
                s.StopPerformingIdleTask()

                ' Task items go back through RemoveTaskItem. Other carried items stay at the
                ' location being left, and only itemPool travels with the group.
                For Each heldItem In s.Items.ToList
                    If heldItem.IsTaskItem Then
                        s.Items.RemoveTaskItem(heldItem)
                    Else
                        'just move tools from the old items pool to the new one
                        'if they want food, they can come back under their own steam
                        s.Items.Remove(heldItem)
                        currentLocation.AddItem(heldItem)
                    End If
                Next
                ' Only tasks at the location being left are cleared; a survivor without a location
                ' skips this whole block.
                For Each activeTask In currentLocation.ActiveTasks
                    If activeTask.AssignedSurvivors.Contains(s) Then
                        activeTask.AssignedSurvivors.Remove(s)
                    End If
                Next

            End If

            'Need to set the originLocation of the survivor now
            s.OriginLocation = origin

            s.RepositionToken = True
            s.DestinationLocation = destination

            ' The new group is not yet in SurvivorMoveGroups, so this loop only strips the
            ' survivor from earlier groups and from their current cell.
            For Each sMoveG In SurvivorMoveGroups
                If sMoveG.Survivors.Contains(s) Then
                    'remove survivor from old sMG
                    sMoveG.Survivors.Remove(s)
                    sMoveG.CurrentTownBit.Survivors.Remove(s)
                End If
            Next

        Next


        sMG.IsReturning = True
        sMG.ShouldReport = True
        sMG.ItemPool.AddRange(itemPool)
        sMG.OriginalRaidAction = moveOrder
        sMG.RaidAction = moveOrder
        sMG.StartLocation = origin
        sMG.EndLocation = destination

        ' Needs StartLocation and EndLocation set first.
        SurvivorManager.GetPathForSurvivorGroup(sMG)


        'turn the survivors into movers
        sMG.Departed = True

        'add the group to the move survivors

        SyncLock PendingAddSurvivorMoveGroups
            PendingAddSurvivorMoveGroups.Add(sMG)
        End SyncLock


    End Sub
    Private Shared Sub CreateSurvivorMoveGroups()

        For Each l In LocationManager.Locations
            If l.Survivors.Count > 0 Then

                'gather survivors into SurvivorMovegroups for movement on the map on the same route
                For Each s In l.Survivors.ToList()

                    If s.DestinationLocation IsNot Nothing Then

                        'Get a matching group based on start and destination
                        Dim sMG As SurvivorGroup = SurvivorManager.GetMatchingSurvivorGroup(l, s.DestinationLocation)

                        If sMG Is Nothing Then
                            sMG = New SurvivorGroup
                            sMG.StartLocation = l
                            sMG.EndLocation = s.DestinationLocation

                            ' The raid action comes from the survivor that creates the group;
                            ' later joiners on the same route share it.
                            If l.RaidActions.ContainsKey(s.DestinationLocation) Then
                                sMG.RaidAction = l.RaidActions(s.DestinationLocation)
                            Else
                                sMG.RaidAction = LocationManager.RaidActions.Investigate
                            End If
                            SurvivorManager.SurvivorMoveGroups.Add(sMG)


                        End If
                        sMG.Survivors.Add(s)

                        ' A forced move switches the whole group to Breach, including survivors
                        ' already in it.
                        If s.ForcedMove Then
                            'def breach the safehouse (doors open)
                            sMG.RaidAction = LocationManager.RaidActions.Breach
                            'no need to sort items out this has already been done

                        End If

                        ' The survivor is taken out of every room and out of the location itself
                        ' before its items are dropped there.
                        For Each r In l.Rooms
                            If r.Survivors.Contains(s) Then
                                r.Survivors.Remove(s)
                            End If
                        Next
                        l.Survivors.Remove(s)
                        s.RefreshLocationCache()
                        s.BackupLocation = -1

                        s.BattleProperties.Reset()

                        For Each heldItem In s.Items.ToList()
                            If heldItem IsNot Nothing Then
                                If heldItem.IsTaskItem Then
                                    s.Items.RemoveTaskItem(heldItem)
                                Else
                                    'just move tools from the old items pool to the new one
                                    'if they want food, they can come back under their own steam
                                    s.Items.Remove(heldItem)
                                    l.AddItem(heldItem)
                                End If
                            Else
                                ' Nothing entries in the item list are discarded rather than left
                                ' at the location.
                                s.Items.Remove(Nothing)
                            End If
                        Next

                        'change survivors origin location
                        s.OriginLocation = l
                    End If

                Next
            End If
        Next

    End Sub
    Private Shared Sub SortOutSurvivorMoveGroupItems(ByRef sG As SurvivorManager.SurvivorGroup)

        'sort out moving item pools if any assigned
        If sG.StartLocation.MoveItemPools.ContainsKey(sG.EndLocation) And Not sG.Departed Then
            ' Runs only before departure. The location's pool for this destination moves into the
            ' group, each item leaves the start location, and the pool entry is deleted so the
            ' same items cannot be taken twice.
            sG.ItemPool.DumbAddRange(sG.StartLocation.MoveItemPools(sG.EndLocation))
            For Each i In sG.ItemPool
                sG.StartLocation.RemoveItem(i)
            Next

            sG.StartLocation.MoveItemPools.Remove(sG.EndLocation)
        End If
    End Sub
    Private Shared Sub DoLocationDiscoveryEventsOnSurvivorMovement(ByRef sG As SurvivorManager.SurvivorGroup)
        'Add in the log and photos for the location here
        If sG.Survivors.AllDead = False Then
            'diaries and photo 
            If sG.EndLocation.DiscoveryState = LocationManager.DiscoveryStates.Discovered Then
                ' The photo and description are written only while the destination is still
                ' Discovered. It is set to Investigated below, so later arrivals add no entry.
                ' Nothing is logged and the state is unchanged when every survivor in the group is
                ' dead.
                Dim photo As New DiaryManager.PhotoDiaryEntry(sG.EndLocation.LocationImage, sG.EndLocation)
                photo.Tag = "L:" & GameState.Locations.AllLocations.IndexOf(sG.EndLocation).ToString()
                DiaryManager.AddEntry(photo)
                Dim d As New DiaryManager.StaticDiaryEntry(EventsManager.ExternalDelegates.LocationDescriber(sG.EndLocation, sG.Survivors), sG.EndLocation, DiaryManager.DiaryEntry.DiaryEntryPriorities.None)
                DiaryManager.AddEntry(d)
            End If

            DebugManager.Log.Write(sG.Survivors.ToString() & " " & sG.Survivors.HasHave().ToLower() & " arrived at " & sG.EndLocation.Name, False)

            sG.EndLocation.DiscoveryState = LocationManager.DiscoveryStates.Investigated

        End If
    End Sub

    ''' <summary>
    ''' Does nothing without a cell or survivors. Zombies within radius 0.5 are copied into a fresh
    ''' collection before the spot check, and items may be Nothing.
    ''' </summary>
    Public Shared Sub DoSpotCheckForCell(ByVal survivors As SurvivorCollection, ByVal cell As MapManager.TownBit, Optional ByVal items As ItemManager.ItemCollection = Nothing)

        If cell IsNot Nothing Then
            If survivors.Count > 0 Then
                Dim zatCell As New ZombieManager.ZombieCollection
                Dim zInCells As ZombieManager.ZombieCollection = cell.GetZombiesInCellsInRadius(0.5F, False)
                zatCell.AddRange(zInCells)

                SkillTester.PerformSpotOnZombiesWithSurvivorsAndItems(survivors, items, zatCell, 25.0F)
            End If
        End If

    End Sub
#End Region
End Class
