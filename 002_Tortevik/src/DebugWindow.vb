' Debug actions for the game, written as shared, parameterless subs on a class nested inside the
' debug form; the class holds no fields, so every sub works only on global game state (GameState
' and the various managers). Each sub is a one-shot action that either changes that state
' (weather, survivors, items, traps, rescue items, view state) or measures it and reports through
' a message box or DebugManager.Log. Many subs index fixed entries such as the first survivor, the
' first entrance or a named database key, and need those entries to exist. The battle tests set
' BattleManager.ImpromptuBattleSimulationMode to True for their loop and clear it afterwards. The
' texture subs turn a clipboard or file image into a DX9Renderer texture, pass it through a photo
' or note effect, and send the result to the clipboard or to a file.
Partial Public Class DebugWindow
    Inherits System.Windows.Forms.Form

    Partial Public Class MagicDebug

        '=================================================================================================================================
        ' THINGS BEGIN HERE
        '=================================================================================================================================

        Public Shared Sub GetAverageStars()
            ' avg is an Integer, so each entry added to it is a whole number, and the final avg /
            ' starList.Count is a Double again.
            Dim avg As Integer = 0
            Dim starList As New List(Of Integer)
            ' A single test survivor is reused for every job. Its statistics are fixed at 5 for
            ' all four values, so star counts differ only by occupation and personality.
            Dim testSurvivor As New SurvivorManager.Survivor
            testSurvivor.Statistics = New SurvivorManager.Survivor.SurvivorStatistics(5, 5, 5, 5, CType(Nothing, SurvivorManager.Survivor))

            For Each task In TaskManager.TaskDatabase.Values
                If task.IsIdleTask = False AndAlso task.IsRestTask = False Then
                    Dim totalStars As Integer = 0, totalSurvivors As Integer = 0

                    For Each job In SurvivorManager.OccupationsDatabase.Values
                        If job.IsCustom = False Then
                            testSurvivor.Occupation = job
                            ' The personality is rebuilt from the job's own RIASEC profile, so
                            ' each occupation is rated as if its holder had exactly that job's
                            ' profile.
                            testSurvivor.Personality = New SurvivorManager.SurvivorPersonality(job.RIASEC.Realistic, job.RIASEC.Investigative, job.RIASEC.Artistic, job.RIASEC.Social, job.RIASEC.Enterprising, job.RIASEC.Conventional)
                            totalStars += TaskManager.GetStarCountForTaskForSurvivor(testSurvivor, task)
                            totalSurvivors += 1
                        End If
                    Next

                    ' Integer / Integer gives a Double in VB, and storing it in the Integer list
                    ' rounds it. For example, 17 stars over 5 jobs is 3.4, which is stored as 3.
                    ' If no non-custom job exists, 0 / 0 is NaN, and converting NaN to Integer
                    ' throws an OverflowException.
                    starList.Add(totalStars / totalSurvivors)
                End If
            Next

            Dim totalMovementStars As Integer = 0, totalMovementSurvivors As Integer = 0
            For Each job In SurvivorManager.OccupationsDatabase.Values
                If job.IsCustom = False Then
                    testSurvivor.Occupation = job
                    testSurvivor.Personality = New SurvivorManager.SurvivorPersonality(job.RIASEC.Realistic, job.RIASEC.Investigative, job.RIASEC.Artistic, job.RIASEC.Social, job.RIASEC.Enterprising, job.RIASEC.Conventional)
                    ' Movement is rated separately from tasks. Each job's Assault, Breach and
                    ' Investigate star counts are averaged, and the movement figures become one
                    ' extra list entry.
                    Dim assaultStars As Integer = TaskManager.GetStarCountForMoveActionForSurvivor(testSurvivor, LocationManager.RaidActions.Assault)
                    Dim breachStars As Integer = TaskManager.GetStarCountForMoveActionForSurvivor(testSurvivor, LocationManager.RaidActions.Breach)
                    Dim invStars As Integer = TaskManager.GetStarCountForMoveActionForSurvivor(testSurvivor, LocationManager.RaidActions.Investigate)
                    ' The Double average is added first and the running sum is rounded afterwards.
                    ' For example, 4 + (2 + 3 + 3) / 3 = 6.67, which is stored as 7.
                    totalMovementStars += (assaultStars + breachStars + invStars) / 3
                    totalMovementSurvivors += 1
                End If
            Next

            starList.Add(totalMovementStars / totalMovementSurvivors)

            For Each item In starList
                avg += item
            Next

            ' The value shown is the sum of all list entries, one per working task plus one for
            ' movement, divided by the entry count.
            MessageBox.Show(avg / starList.Count)
        End Sub

        Public Shared Sub AddFilthFirstSurvivor()
            ' Each call adds 5 to the first survivor's filth and logs the new total, so repeated
            ' calls accumulate.
            GameState.Survivors.AllSurvivors(0).Filth += 5
            DebugManager.Log.Write("Filth: " & GameState.Survivors.AllSurvivors(0).Filth.ToString, False)
        End Sub

        Public Shared Sub StartRain()
            ' Cycles the weather: Normal goes to Raining, Raining goes to Storming, and Storming
            ' goes back to Raining. Repeated calls therefore alternate between rain and storm. Any
            ' other state matches no case and is left unchanged.
            Select Case GameState.Environment.Weather
                Case GameState.Environment.WeatherStates.Normal
                    GameState.Environment.SetWeather(Tortevik.GameState.Environment.WeatherStates.Raining)
                Case GameState.Environment.WeatherStates.Raining
                    GameState.Environment.SetWeather(Tortevik.GameState.Environment.WeatherStates.Storming)
                Case GameState.Environment.WeatherStates.Storming
                    GameState.Environment.SetWeather(Tortevik.GameState.Environment.WeatherStates.Raining)
            End Select
        End Sub
        Public Shared Sub StopRain()
            GameState.Environment.SetWeather(Tortevik.GameState.Environment.WeatherStates.Normal)
        End Sub

        Public Shared Sub DoLightning()
            InterfaceManager.DoLightningStrike()
        End Sub

        Public Shared Sub CorpsesAndQuarrels()
            ' Both counters are increased, not replaced, so each call adds a fresh random batch of
            ' corpses to the first room and of quarrels to the location.
            GameState.Locations.SelectedLocation.Rooms(0).Corpses += RND.Next(5, 10)
            GameState.Locations.SelectedLocation.QuarrelsFired += RND.Next(4, 8)
        End Sub

        Public Shared Sub AddBloodToBook()
            InterfaceManager.AddBookBloodSplat()
        End Sub

        Public Shared Sub AddOilToBook()
            InterfaceManager.AddBookOilStain()
        End Sub

        Public Shared Sub TestImpromptuZombies()
            ' The flag is set before the loop and cleared after it, so all 50 simulations run in
            ' simulation mode.
            BattleManager.ImpromptuBattleSimulationMode = True
            For x = 1 To 50
                Dim l As LocationManager.Location = Nothing
                ' The location named "Hospital" is looked up again on every pass. If no location
                ' has that name, l stays Nothing and l.GetZombies throws a NullReferenceException.
                For Each log In GameState.Locations.AllLocations
                    If log.Name = "Hospital" Then
                        l = log
                        Exit For
                    End If
                Next

                Dim b = BattleManager.DoImpromptuBattleSimulation(GameState.Survivors.AllSurvivors, l.GetZombies, GameState.Locations.StartingLocation, , False)
                ' This is the share of survivors killed. For example, 3 killed and 2 alive gives 3
                ' / 5 * 100 = 60.0%. If both counts are 0, the Single division gives NaN, which is
                ' logged as "NaN".
                Dim percentKilled As Single = (CSng(b.SurvivorsKilled.Count) / CSng(b.SurvivorsKilled.Count + b.SurvivorsAlive.Count)) * 100.0F
                Dim narr As New BattleManager.BattleNarrativeParser(b, GameState.Locations.StartingLocation)
                ' Victory is counted whenever at least one survivor is left alive, whatever the
                ' enemy losses.
                Dim v As Boolean = If(b.SurvivorsAlive.Count > 0, True, False)

                DebugManager.Log.Write("=================================", False)
                DebugManager.Log.Write("[Impromptu Test]", False)
                DebugManager.Log.Write("Survivors killed: " & b.SurvivorsKilled.Count.ToString & " / " & (b.SurvivorsAlive.Count + b.SurvivorsKilled.Count).ToString & " (" & percentKilled.ToString("0.0") & "%)", False)
                DebugManager.Log.Write("Victory: " & v.ToString, False)
                DebugManager.Log.Write("=================================", False)
            Next

            BattleManager.ImpromptuBattleSimulationMode = False
        End Sub

        Public Shared Sub TestImpromptu()
            ' The stopwatch covers all ten simulations and their logging, so the figure shown is
            ' the batch total in milliseconds, not a per-battle time.
            Dim sw As New Stopwatch
            sw.Start()

            BattleManager.ImpromptuBattleSimulationMode = True

            For x = 1 To 10
                Dim b = BattleManager.DoImpromptuBattleSimulation(GameState.Survivors.AllSurvivors, 5, 5, BattleManager.EnemyWeaponQualities.Poor, False, GameState.Locations.StartingLocation, 30, 1.0F)
                Dim percentKilled As Single = (CSng(b.SurvivorsKilled.Count) / CSng(b.SurvivorsKilled.Count + b.SurvivorsAlive.Count)) * 100.0F
                ' This mirrors the survivor percentage for the enemy side. For example, 4 of 5
                ' enemies killed gives 80.0%.
                Dim percentEnemyKilled As Single = (CSng(b.EnemySurvivorsKilled.Count) / CSng(b.EnemySurvivorsAlive.Count + b.EnemySurvivorsKilled.Count)) * 100.0F
                Dim v As Boolean = If(b.SurvivorsAlive.Count > 0, True, False)

                DebugManager.Log.Write("=================================", False)
                DebugManager.Log.Write("[Impromptu Test]", False)
                DebugManager.Log.Write("Survivors killed: " & b.SurvivorsKilled.Count.ToString & " / " & (b.SurvivorsAlive.Count + b.SurvivorsKilled.Count).ToString & " (" & percentKilled.ToString("0.0") & "%)", False)
                DebugManager.Log.Write("Enemies killed: " & b.EnemySurvivorsKilled.Count.ToString & " / " & (b.EnemySurvivorsAlive.Count + b.EnemySurvivorsKilled.Count).ToString & " (" & percentEnemyKilled.ToString("0.0") & "%)", False)
                DebugManager.Log.Write("Victory: " & v.ToString, False)
                DebugManager.Log.Write("=================================", False)
            Next

            BattleManager.ImpromptuBattleSimulationMode = False
            sw.Stop()
            MessageBox.Show(sw.ElapsedMilliseconds)
        End Sub

        Public Shared Sub SubmitResults()
            SubmitTrackerResults()
        End Sub

        Public Shared Sub SetSurvivorStaminaToLow()
            For Each s In GameState.Survivors.AllSurvivors
                s.Stamina = 0.15F
            Next
        End Sub

        Public Shared Sub AddEmptyListToGlobals()
            GameState.Globals("TestGlobal") = New ItemManager.ItemCollection
        End Sub

        Public Shared Sub InfectFirstSurvivor()
            ' Acts on the survivor at index 1 of AllSurvivors, so at least two survivors must
            ' exist.
            GameState.Survivors.AllSurvivors(1).Infect()
            ' The noticed state is assigned after Infect(), so UnnoticedInfection is the value
            ' left, whatever Infect() itself sets.
            GameState.Survivors.AllSurvivors(1).InfectionNoticedState = SurvivorManager.Survivor.InfectionNoticedStates.UnnoticedInfection
        End Sub

        Public Shared Sub MarkRandomLocationsAsEntered()
            For Each loc As LocationManager.Location In GameState.Locations.AllLocations
                ' Each location is tested on its own, so how many locations are marked varies from
                ' call to call.
                If RND.Next(100) <= 25 Then
                    loc.Entered = True
                    ' Entered and DiscoveryState are set together, so a marked location looks both
                    ' visited and investigated.
                    loc.DiscoveryState = LocationManager.DiscoveryStates.Investigated
                End If
            Next
        End Sub

        Public Shared Sub AddHiddenAmmo()
            Dim ammoPack As ItemManager.Item = ItemManager.DefaultShotgunAmmoItem.Clone(True)
            ammoPack.Quantity = 2
            GameState.Locations.SelectedLocation.AddItem(ammoPack)
        End Sub

        Public Shared Sub ToggleLocationAccessibility()
            GameState.Locations.SelectedLocation.Inaccessible = Not GameState.Locations.SelectedLocation.Inaccessible
        End Sub

        Public Shared Sub ShowNewSurvivorView()
            ' Takes the first survivor in SurvivorPool, so the pool must not be empty.
            Dim s As SurvivorManager.Survivor = GameState.Survivors.SurvivorPool(0)
            SurvivorManager.QueuePoolSurvivorDiscovery(s)
        End Sub
        Public Shared Sub CreateNewSurvivor()
            ' Caps the party at five survivors. With four, one new survivor is added at the
            ' starting location; with five or more, nothing happens.
            If GameState.Survivors.AllSurvivors.Count < 5 Then
                Dim s As SurvivorManager.Survivor = SurvivorManager.CreateNewSurvivorToAddToGame()
                SurvivorManager.AddSurvivorToGame(s, GameState.Locations.StartingLocation)
            End If
        End Sub

        Public Shared Sub CreatePhotoFromClipboardToClipboard()
            If Clipboard.ContainsImage = True Then
                Dim sourceImage = Clipboard.GetImage
                ' The clipboard image is converted to a stream because the TexturePlus constructor
                ' loads from a stream. The texture is loaded as A8R8G8B8 and then run through the
                ' Polaroid photo effect.
                Using ms As IO.MemoryStream = GDIPlusImageToStream(sourceImage)
                    Dim tex As New DX9Renderer.TexturePlus(ms, SlimDX.Direct3D9.Format.A8R8G8B8, SlimDX.Direct3D9.Pool.Default, SlimDX.Direct3D9.Usage.None)
                    Dim tex2 As DX9Renderer.TexturePlus = InterfaceManager.CreatePhotoTexture(tex, "", DX9Renderer.ShaderEffect.Polaroid, Nothing, 255, Nothing, 0)

                    Using stream As SlimDX.DataStream = SaveTextureToStream(tex2)
                        ' Image.FromStream needs its stream to stay open for the life of the
                        ' Image, so img is used and disposed inside the Using block that owns the
                        ' stream.
                        Dim img As Image = Image.FromStream(stream)
                        ' Passing True to SetDataObject keeps the data on the clipboard after the
                        ' application exits.
                        Clipboard.SetDataObject(img, True)
                        img.Dispose()
                    End Using

                    ' Both textures are disposed explicitly, the derived photo texture first and
                    ' then its source.
                    tex2.Dispose()
                    tex.Dispose()
                End Using

                sourceImage.Dispose()
            End If
        End Sub

        Public Shared Sub CreatePhotoFromClipboard()
            If Clipboard.ContainsImage = True Then
                Dim fileDialog As New SaveFileDialog
                fileDialog.Filter = "PNG files (*.png)|*.png|All files (*.*)|*.*"

                ' The dialog only appears when the clipboard holds an image. Cancelling it writes
                ' nothing, and the clipboard is not read.
                If fileDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                    Dim sourceImage = Clipboard.GetImage
                    Using ms As IO.MemoryStream = GDIPlusImageToStream(sourceImage)
                        Dim tex As New DX9Renderer.TexturePlus(ms, SlimDX.Direct3D9.Format.A8R8G8B8, SlimDX.Direct3D9.Pool.Default, SlimDX.Direct3D9.Usage.None)
                        Dim tex2 As DX9Renderer.TexturePlus = InterfaceManager.CreatePhotoTexture(tex, "", DX9Renderer.ShaderEffect.Polaroid, Nothing, 255, Nothing, 0)
                        Dim fileName As String = fileDialog.FileName
                        DX9Renderer.TextureToFile(tex2, fileName)
                        tex2.Dispose()
                        tex.Dispose()
                    End Using

                    sourceImage.Dispose()
                End If
            End If
        End Sub

        Public Shared Sub CreatePhotoFromFile()
            Dim fileDialog As New OpenFileDialog
            If fileDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                Dim fileName As String = fileDialog.FileName
                Using ms As New IO.FileStream(fileName, IO.FileMode.Open, IO.FileAccess.Read)
                    Dim tex As New DX9Renderer.TexturePlus(ms, SlimDX.Direct3D9.Format.A8R8G8B8, SlimDX.Direct3D9.Pool.Default, SlimDX.Direct3D9.Usage.None)
                    ' This path uses the note effect with the handwritten font and zero padding,
                    ' not the Polaroid photo effect.
                    Dim tex2 As DX9Renderer.TexturePlus = InterfaceManager.CreateNoteTexture(tex, "", New Padding(0), InterfaceManager.GameFonts.Handwritten)

                    ' The output goes next to the input with "_photo.png" added. For example,
                    ' C:\pics\cat.jpg becomes C:\pics\cat_photo.png, whatever the input format
                    ' was.
                    Dim photoPath As String = IO.Path.GetDirectoryName(fileName) & "\" & IO.Path.GetFileNameWithoutExtension(fileName) & "_photo.png"
                    DX9Renderer.TextureToFile(tex2, photoPath)
                    tex2.Dispose()
                    tex.Dispose()
                End Using
            End If
        End Sub

        Public Shared Sub TestNarrator()
            Dim narr As New EventsManager.Narrator
            ' The token "sg" is bound to the whole survivor list, and the template below refers to
            ' it as {sg}.
            narr.AddToken("sg", GameState.Survivors.AllSurvivors)
            narr.Text = "{sg} arrived at the shop. {!} could see no way inside."

            MessageBox.Show(narr.ToString)
        End Sub

        Public Shared Sub CheckEntrances()
            For Each l In GameState.Locations.AllLocations
                For Each e In l.Entrances
                    ' Breaks into the debugger for an entrance whose maximum strength is zero or
                    ' less, or whose current strength exceeds that maximum. For example, a maximum
                    ' of 100 with a strength of 120 breaks, and 100 with 100 does not. Or
                    ' evaluates both sides every time.
                    If e.MaxBarricadeStrength <= 0 Or e.BarricadeStrength > e.MaxBarricadeStrength Then
                        Debugger.Break()
                    End If
                Next
            Next
        End Sub

        Public Shared Sub OutputWidgetCount()
            MessageBox.Show("Widgets: " & WidgetManager.Widgets.Count.ToString)
        End Sub

        Public Shared Sub ClearItemsFromSelectedLocation()
            For Each room In GameState.Locations.SelectedLocation.Rooms
                room.Items.Clear()
            Next
        End Sub

        Public Shared Sub AddNoteEntryDebug()
            ' Uses the first discovered rescue item's widget texture, so at least one rescue item
            ' must already be discovered.
            DiaryManager.AddNoteEntry(GameState.Locations.StartingLocation, RescueItemManager.DiscoveredRescueItems(0).UIWidget.Texture)
        End Sub

        Public Shared Sub DoScreenShake()
            InterfaceManager.DoScreenShake(InterfaceManager.ScreenShakeMagnitudes.Medium)
        End Sub

        Public Shared Sub GetRunningAnimations()
            Dim anims As List(Of String) = InterfaceManager.Animator.GetRunningAnimations
            DebugManager.Log.Write("Running animations:", False)
            For Each anim In anims
                DebugManager.Log.Write(anim, False)
            Next
        End Sub

        Public Shared Sub TestKeeper()
            DebugManager.Log.Write("Average grab difficulty: " & GameManager.RecordKeeper.GetAverageDifficultyOfVerb("grabbed") & "%", False)
            DebugManager.Log.Write("Average escape chance: " & GameManager.RecordKeeper.GetAverageDifficultyOfVerb("escaped") & "%", False)

            Dim totalZombieAttacks As Integer = GameManager.RecordKeeper.GetValue("zombie_hit") + GameManager.RecordKeeper.GetValue("zombie_miss")
            ' This is the hit share of all recorded zombie attacks. For example, 30 hits and 10
            ' misses make 40 attacks and 75%. With no attacks recorded, the division gives NaN.
            ' The "##" format prints 0% as just "%".
            Dim percentHit As Single = (GameManager.RecordKeeper.GetValue("zombie_hit") / totalZombieAttacks) * 100.0F
            DebugManager.Log.Write("Average zombie hits: " & percentHit.ToString("##") & "% (" & totalZombieAttacks & " total attacks)", False)
        End Sub

        Public Shared Sub ForceFlee()
            For Each s In GameState.Locations.SelectedLocation.Survivors
                Dim possibles As New List(Of LocationManager.Location)
                ' Picks one of three search distances at random. Any value outside 0 to 2 matches
                ' no case and leaves possibles empty, so that survivor is not moved.
                Select Case RND.Next(0, 3)
                    Case 0 : possibles = LocationManager.GetRandomLocationsFromLocationByDistance(GameState.Locations.SelectedLocation, LocationManager.LocationSearchDistance.Neighbour).ToList
                    Case 1 : possibles = LocationManager.GetRandomLocationsFromLocationByDistance(GameState.Locations.SelectedLocation, LocationManager.LocationSearchDistance.Near).ToList
                    Case 2 : possibles = LocationManager.GetRandomLocationsFromLocationByDistance(GameState.Locations.SelectedLocation, LocationManager.LocationSearchDistance.Far).ToList
                End Select

                If possibles.Count > 0 Then
                    ' Only the first location of the randomly ordered result is used, and the move
                    ' is queued for the next turn rather than made at once.
                    s.MoveSurvivorToLocationDuringNextTurn(possibles(0), True)
                End If
            Next
        End Sub

        Public Shared Sub DoRadialSpot()
            ' The returned zombies are discarded; only the effects of the call itself matter here.
            GameState.Locations.SelectedLocation.GetZombiesInRadiusAroundLocation(1.5F, True)
        End Sub

        Public Shared Sub SaveGame()
            DataManager.SaveGame()
        End Sub

        Public Shared Sub LoadGame()
            DataManager.LoadGame()
        End Sub

        Public Shared Sub SimulateDeadSurvivor()
            ' The dead record copies the name and location from the first survivor before that
            ' survivor is removed.
            Dim dead As New SurvivorManager.DeadSurvivor
            dead.Name = GameState.Survivors.AllSurvivors(0).Name
            dead.ReanimationDelay = 30
            dead.AtLocation = GameState.Survivors.AllSurvivors(0).Location
            GameState.Survivors.AllSurvivors(0).Location.Survivors.Remove(GameState.Survivors.AllSurvivors(0))
            ' This removal must come last, because the lines above read AllSurvivors(0). After it,
            ' index 0 refers to the next survivor.
            GameState.Survivors.AllSurvivors.Remove(GameState.Survivors.AllSurvivors(0))
            GameState.Survivors.DeadSurvivors.Add(dead)
        End Sub

        Public Shared Sub Infect()
            SurvivorManager.Survivors(0).Infect()
            ' As in InfectFirstSurvivor, the noticed state is assigned after Infect() so that
            ' UnnoticedInfection is the value kept. Here the survivor comes from
            ' SurvivorManager.Survivors(0).
            SurvivorManager.Survivors(0).InfectionNoticedState = SurvivorManager.Survivor.InfectionNoticedStates.UnnoticedInfection
        End Sub

        Public Shared Sub SuppressInfection()
            SurvivorManager.Survivors(0).ZombieInfectionSuppressedTime = 120
        End Sub

        Public Shared Sub ProcessRumour()
            ' The result is discarded. The template marks each key in square brackets, followed by
            ' its options in braces separated by pipes.
            SurvivorManager.Rumour.GetRumourOptions("He was [action]{accused|convicted} of committing a [severity]{serious|minor} crime. The victim was a [prejudice]{sexuality|age|economic status|gender}, which [motivation]{was|was not} a motivating factor.")
        End Sub

        Public Shared Sub GetSelectedBuildingStreetAddress()
            DebugManager.Log.Write(MapManager.CalculateStreetAddressForBuilding(GameState.Locations.SelectedLocation.Building), False)
        End Sub

        Public Shared Sub TestNoteChange()
            RescueItemManager.RescueItemDatabase("Radio").Text = "190.10Hz"
        End Sub

        Public Shared Sub TestOutlineShader()
            InterfaceManager.CreateOutlineTexture(InterfaceManager.TextureAssets("note1.png"))
        End Sub

        Public Shared Sub TestGlobals()
            Dim s As String = GameState.Globals("Frogs")
            MsgBox(s)
        End Sub

        Public Shared Sub AddRescueItem()
            ' Steps the "Note" rescue item through its states. An item not in the game is added,
            ' an item in the game but undiscovered is discovered, and a discovered item is lost.
            ' Repeated calls walk through these states in that order.
            If RescueItemManager.RescueItemDatabase("Note").IsInGame = True Then
                If RescueItemManager.RescueItemDatabase("Note").IsDiscovered = True Then
                    RescueItemManager.RescueItemDatabase("Note").Lose()
                Else
                    RescueItemManager.RescueItemDatabase("Note").Discover(False)
                End If
            Else
                RescueItemManager.RescueItemDatabase("Note").AddToCurrentGame(False)
            End If
        End Sub

        Public Shared Sub TestNewSurvivorMode()
            InterfaceManager.GameWindow.ToggleSurvivorViewMode()
        End Sub

        Public Shared Sub ExportDiary()
            ' Both arguments to DiaryManager.Export are passed as Nothing.
            DiaryManager.Export(Nothing, Nothing)
        End Sub

        Public Shared Sub ImportDiary()
            Dim fileDialog As New OpenFileDialog
            If fileDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                DiaryManager.Import(fileDialog.FileName)
            End If
        End Sub

        Public Shared Sub TestGlowShader()
            ' tex is the survivor's own portrait and is not disposed here. Only the three textures
            ' created by EndDrawing below are disposed.
            Dim tex As DX9Renderer.TexturePlus = SurvivorManager.Survivors(0).RenderedSurvivorPortrait

            DX9Renderer.StartDrawing()
            DX9Renderer.DrawToGraphics(tex, tex.GetBounds)
            ' First pass: the portrait is drawn and finished with the Smudge effect, giving
            ' layerImg.
            Dim layerImg As DX9Renderer.TexturePlus = DX9Renderer.EndDrawing(tex.GetBounds, DX9Renderer.ShaderEffect.Smudge)

            SlimDX.Direct3D9.BaseTexture.ToFile(layerImg.Texture, "c:\temp\test.png", SlimDX.Direct3D9.ImageFileFormat.Png)

            DX9Renderer.StartDrawing()
            DX9Renderer.DrawToGraphics(layerImg, layerImg.GetBounds)
            ' Second pass: the smudged layer is blurred, and the result is sized to the portrait's
            ' bounds.
            Dim blurImg As DX9Renderer.TexturePlus = DX9Renderer.EndDrawing(tex.GetBounds, DX9Renderer.ShaderEffect.Blur)

            DX9Renderer.StartDrawing()
            DX9Renderer.DrawToGraphics(tex, tex.GetBounds)
            DX9Renderer.DrawToGraphics(blurImg, blurImg.GetBounds)
            ' Third pass: the original portrait is drawn and the blurred layer is drawn over it,
            ' with no shader effect.
            Dim compositeImg As DX9Renderer.TexturePlus = DX9Renderer.EndDrawing(tex.GetBounds, DX9Renderer.ShaderEffect.None, 0)

            ' This write replaces the smudge output saved to test.png earlier, so after the call
            ' test.png holds the plain portrait and test1.png holds the composite. Both writes
            ' need the folder c:\temp to exist.
            SlimDX.Direct3D9.BaseTexture.ToFile(tex.Texture, "c:\temp\test.png", SlimDX.Direct3D9.ImageFileFormat.Png)
            SlimDX.Direct3D9.BaseTexture.ToFile(compositeImg.Texture, "c:\temp\test1.png", SlimDX.Direct3D9.ImageFileFormat.Png)

            layerImg.Dispose()
            blurImg.Dispose()
            compositeImg.Dispose()
        End Sub

        Public Shared Sub PlaceBarricadeModOnFirstEntrance()
            GameState.Locations.SelectedLocation.Entrances(0).AddBarricadeModifier("TestMod", 50, LocationManager.Location.Entry.EntryBarricadeQualities.Moderate, 240, Nothing)
        End Sub

        Public Shared Sub MakeFirstSurvivorGlow()
            ' Enables glow on hover for the photo widget of every survivor widget group, not only
            ' one.
            For Each g In InterfaceManager.GameWindow.SurvivorWidgetGroups.Values
                g.PhotoWidget.EnableGlowOnHover()
            Next
        End Sub

        Public Shared Sub ZombiesAroundLocation()
            MsgBox(GameState.Locations.SelectedLocation.GetZombiesInAdjacentCells().Count.ToString)
        End Sub

        Public Shared Sub PlaceRandomTrapsInLocation()
            For Each room In GameState.Locations.SelectedLocation.Rooms
                ' Existing traps are cleared first, so each call replaces a room's traps instead
                ' of adding to them.
                room.ActiveTraps.Clear()

                Dim amt As Integer = RND.Next(0, room.MaximumTraps)
                ' The loop runs amt + 1 times. For example, amt = 2 places three traps.
                For x = 0 To amt
                    Dim damage As LocationManager.Location.Room.Trap.TrapDamageMagnitude = LocationManager.Location.Room.Trap.TrapDamageMagnitude.None
                    Dim immob As LocationManager.Location.Room.Trap.TrapImmobilisationMagnitude = LocationManager.Location.Room.Trap.TrapImmobilisationMagnitude.None
                    Dim name As String = ""

                    ' Each trap is either a damage trap or a slowing trap, never both; the
                    ' magnitude it does not use stays None. The Integer from RND is stored
                    ' directly into the enum variable.
                    Select Case RND.Next(0, 2)
                        Case 0
                            damage = RND.Next(1, 3)
                            name = "damage [debug]"
                        Case 1
                            immob = RND.Next(1, 4)
                            name = "slow [debug]"
                    End Select

                    room.AddNewTrap(damage, immob, RND.Next(1, 3), RND.Next(1, 3), name)
                Next
            Next
        End Sub

        Public Shared Sub TestAudioQueueing()
            ' The three sounds are queued in call order, each with its own number passed as the
            ' second argument.
            AudioManager.QueuePlay("pistol", 2000, AudioManager.VolumeLevels.Full, False)
            AudioManager.QueuePlay("rifle", 3000, AudioManager.VolumeLevels.Full, False)
            AudioManager.QueuePlay("shotgun", 500, AudioManager.VolumeLevels.Full, False)
        End Sub

        Public Shared Sub TestGroupPhoto()
            Dim textures As New List(Of DX9Renderer.TexturePlus)
            ' Needs at least five survivors and two locations. The photo entry receives seven
            ' textures in this order: five portraits, then two location images.
            textures.Add(SurvivorManager.Survivors(0).RenderedSurvivorPortrait)
            textures.Add(SurvivorManager.Survivors(1).RenderedSurvivorPortrait)
            textures.Add(SurvivorManager.Survivors(2).RenderedSurvivorPortrait)
            textures.Add(SurvivorManager.Survivors(3).RenderedSurvivorPortrait)
            textures.Add(SurvivorManager.Survivors(4).RenderedSurvivorPortrait)
            textures.Add(LocationManager.Locations(0).LocationImage)
            textures.Add(LocationManager.Locations(1).LocationImage)
            DiaryManager.AddEntry(New DiaryManager.PhotoDiaryEntry(textures, GameState.Locations.SelectedLocation))
        End Sub

        Public Shared Sub ShowVictoryItemScreen()
            ' Toggles between two views: from the diary it goes to the victory items screen, and
            ' from any other view it goes to the diary.
            If InterfaceManager.GameViewState = InterfaceManager.GameViewStates.Diary Then
                InterfaceManager.SetGameViewState(InterfaceManager.GameViewStates.VictoryItems)
            Else
                InterfaceManager.SetGameViewState(InterfaceManager.GameViewStates.Diary)
            End If
        End Sub

    End Class

End Class
