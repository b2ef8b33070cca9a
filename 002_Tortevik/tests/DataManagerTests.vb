''' <summary>
''' The save system, the game's data folder and the file check.
''' </summary>
Public Class DataManagerTests

    <Fact>
    Public Sub SavedGameLoadsBackIntoTheSameState()
        ' A new folder with a random name under the temp path keeps this save apart from any
        ' other.
        DataManager.GameUserDataPath = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName)).FullName
        ' The load reads into a fresh game, as a started program has: other tests leave theirs behind.
        Dim freshGame = Sub()
                            LocationManager.Locations.Clear()
                            SurvivorManager.Survivors.Clear()
                            ZombieManager.Zombies.Clear()
                            GameState.Globals.Clear()
                            ' The causes-of-death list may still be Nothing, hence the
                            ' null-conditional call.
                            GameManager.SurvivorCausesOfDeath?.Clear()
                            For Each records In {"Values", "ScoreCollections"}
                                ' The two RecordKeeper stores are reached by name through
                                ' EditorTests.Member and cleared as dictionaries.
                                CType(EditorTests.Member(GetType(GameManager.RecordKeeper), records), Collections.IDictionary).Clear()
                            Next
                        End Sub
        freshGame()
        ' The save gets a diary and an empty town map alongside the locations and survivors below.
        DiaryManager.Renderer = New DiaryManager.DiaryRenderer
        DiaryManager.DiaryEntries = New List(Of DiaryManager.DiaryEntry)
        MapManager.GameMap = New MapManager.TownMap With {.Buildings = New List(Of MapManager.Building)}
        GameManager.SurvivorCausesOfDeath = New List(Of String) From {"bitten~~1~~2"}
        GameManager.CurrentDate = New Date(2015, 1, 3, 9, 0, 0)
        Dim house = LocationManager.LoadLocationDefinition(DataManager.GetString("locations/House.txt"))
        Dim farm = LocationManager.LoadLocationDefinition(DataManager.GetString("locations/Farm.txt"))
        house.Address = "1 Main Street"
        LocationManager.Locations.AddRange({house, farm})
        ' After loading, StartingLocation must point at the loaded house itself, so references are
        ' restored to loaded objects.
        GameState.Locations.StartingLocation = house
        Dim zombie As New ZombieManager.Zombie(True) With {.Aggression = 4}
        ZombieManager.Zombies.Add(zombie)
        ' The zombie sits in both the global list and the first room, and after loading both must
        ' hold the same object.
        house.Rooms(0).Zombies.Add(zombie)
        Dim survivor As New SurvivorManager.Survivor With {.Name = "Anna", .Age = 33}
        Dim injury As New SurvivorManager.Injury With {.Name = "Broken arm", .InjuryDurationInHours = 36.5F}
        ' The effect has a delay of 3 and points back to its injury. Both must survive the round
        ' trip, with the back reference landing on the loaded injury.
        injury.InjuryEffects.Add(New SurvivorManager.Injury.InjuryEffect(injury, SurvivorManager.Injury.InjuryEffect.InjuryEffectTypes.GritModifier, -1.5F, effectDelayInHours:=New ItemManager.VariableInteger(3)))
        survivor.Injuries.Add(injury)
        SurvivorManager.Survivors.Add(survivor)
        house.Survivors.Add(survivor)
        ' A location stored as a global must come back as the loaded farm.
        GameState.Globals("target") = farm
        ' The scripts key what they keep by survivor; one who died since is in no list of the save.
        GameState.Globals("gear") = New Dictionary(Of SurvivorManager.Survivor, Integer) From {{survivor, 1}, {New SurvivorManager.Survivor, 2}}

        DataManager.SaveGame()
        ' The game writes the diary's file with every diary update; the saved game reads it back.
        DiaryManager.Export(Nothing, Nothing)
        freshGame()
        ' Loading into the cleared state rebuilds every list checked below.
        DataManager.LoadGame()

        Dim loadedHouse = LocationManager.Locations(0)
        Assert.Equal("1 Main Street", loadedHouse.Address)
        Assert.Equal(house.Rooms.Select(Function(r) r.Name), loadedHouse.Rooms.Select(Function(r) r.Name))
        Assert.Equal(house.Entrances.Count, loadedHouse.Entrances.Count)
        Assert.Same(loadedHouse, GameState.Locations.StartingLocation)
        Assert.Same(LocationManager.Locations(1), GameState.Globals("target"))
        Assert.Same(ZombieManager.Zombies(0), loadedHouse.Rooms(0).Zombies(0))
        Assert.Equal(4, ZombieManager.Zombies(0).Aggression)
        Dim loadedSurvivor = Assert.Single(SurvivorManager.Survivors)
        Assert.Same(loadedSurvivor, loadedHouse.Survivors(0))
        ' The key for the survivor missing from the save is dropped, leaving only the saved
        ' survivor's.
        Assert.Same(loadedSurvivor, Assert.Single(DirectCast(GameState.Globals("gear"), Dictionary(Of SurvivorManager.Survivor, Integer))).Key)
        Assert.Equal(33, loadedSurvivor.Age)
        Dim loadedInjury = Assert.Single(loadedSurvivor.Injuries)
        Assert.Equal(36.5F, loadedInjury.InjuryDurationInHours)
        Assert.Equal(3, loadedInjury.InjuryEffects(0).EffectDelayInHours.Value)
        Assert.Same(loadedInjury, loadedInjury.InjuryEffects(0).ParentInjury)
        Assert.Equal(New Date(2015, 1, 3, 9, 0, 0), GameManager.CurrentDate)
        Assert.Equal({"bitten~~1~~2"}, GameManager.SurvivorCausesOfDeath)
        Assert.Equal(GameManager.GameModes.Rescue, DataManager.GetGameModeFromSavedGame)
        ' Deleting the save removes savegame.xml from the user data folder.
        DataManager.DeleteSavedGame()
        Assert.False(IO.File.Exists(IO.Path.Combine(DataManager.GameUserDataPath, "savegame.xml")))
    End Sub

    <Fact>
    Public Sub ValuesKeepTheirTypesInsideCollectionsAndListsKeepTheSavedSubclass()
        ' The saver is built on a plain Object, and only its save node is passed to the loader.
        Dim saver As New DataManager.ObjectSaver(New Object)
        ' A boxed Integer, a Date, a Boolean, a List(Of String) and Nothing check that each value
        ' comes back with its own type.
        Dim values As New Dictionary(Of String, Object) From {{"count", 3}, {"when", New Date(2016, 1, 2)}, {"flag", True},
            {"names", New List(Of String) From {"a", "b"}}, {"none", Nothing}}
        saver.Save("values", values)
        saver.StartList("properties")
        ' A MedicineProperties goes into a list that is later read as ItemProperty, which shows
        ' the concrete subclass is rebuilt.
        saver.AddToList(New ItemManager.Item.MedicineProperties("Cut"))
        saver.EndList()

        Dim loader As New DataManager.ObjectLoader(Of Object)(saver.GetSaveNode)
        Dim back = loader.Load(Of Dictionary(Of String, Object))("values")
        Assert.Equal(3, back("count"))
        Assert.Equal(New Date(2016, 1, 2), back("when"))
        Assert.Equal(True, back("flag"))
        Assert.Equal({"a", "b"}, DirectCast(back("names"), List(Of String)).ToArray)
        Assert.Null(back("none"))
        Dim medicine = Assert.IsType(Of ItemManager.Item.MedicineProperties)(Assert.Single(loader.GetList(Of ItemManager.Item.ItemProperty)("properties")))
        ' The treated injury given as Cut comes back as cut.
        Assert.Equal({"cut"}, medicine.TreatsInjuries.ToArray)
        ' A list name that was never saved gives Nothing rather than an empty list.
        Assert.Null(loader.GetList("missing"))
    End Sub

    <Fact>
    Public Sub ShippedDataIsReadByThePathsTheGameUses()
        ' These are the same relative paths the game requests from the data folder.
        Assert.Contains("@surnames", DataManager.GetString("text/names.txt"))
        Assert.Contains("shaders/Polaroid.fx", DataManager.GetShaderList)
        Assert.Contains("textures/random_portrait.jpg", DataManager.GetTextureList)
        Using photo = DataManager.GetImage("textures/random_portrait.jpg")
            ' The shipped portrait is 128 pixels wide, and Using disposes the image afterwards.
            Assert.Equal(128, photo.Width)
        End Using
        ' The jobs are read into an empty database, as at the start.
        SurvivorManager.OccupationsDatabase.Clear()
        SurvivorManager.LoadJobs()
        ' The Priest's minimum age of 25 comes from the shipped jobs data.
        Assert.Equal(25, SurvivorManager.OccupationsDatabase("Priest").MinimumAge)
    End Sub

    <Fact>
    Public Sub CheckFileHashAcceptsTheFileAndRefusesAChangedOne()
        Dim path = IO.Path.GetTempFileName
        Try
            IO.File.WriteAllText(path, "abc")
            ' The same expected hash is accepted for the first contents and refused once one
            ' character changes. Finally deletes the temp file either way.
            Assert.True(DataManager.CheckFileHash(path, "A9993E364706816ABA3E25717850C26C9CD0D89D"))
            IO.File.WriteAllText(path, "abd")
            Assert.False(DataManager.CheckFileHash(path, "A9993E364706816ABA3E25717850C26C9CD0D89D"))
        Finally
            IO.File.Delete(path)
        End Try
    End Sub

End Class
