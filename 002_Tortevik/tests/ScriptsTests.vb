''' <summary>
''' The members the scripts call on locations and survivor groups.
''' </summary>
Public Class ScriptsTests

    <Fact>
    Public Sub ArrivalRoomIsOneAnEntranceLeadsTo()
        ' Two rooms, but only the hall is the target of an entrance.
        Dim l As New LocationManager.Location With {.Name = "Hospital", .Address = "12 Elm Street"}
        Dim hall As New LocationManager.Location.Room, cellar As New LocationManager.Location.Room
        l.Rooms.AddRange({hall, cellar})
        Dim door As New LocationManager.Location.Entrance With {.LeadsToRoom = hall}
        l.Entrances.Add(door)
        ' Locations is shared static state. The test swaps in its own list and the Finally block
        ' puts the saved one back, even if an assertion fails.
        Dim saved = LocationManager.Locations
        LocationManager.Locations = New List(Of LocationManager.Location) From {l}
        Try
            ' Twenty draws must all give the hall, because with True only a room that an entrance
            ' leads to can be chosen. The cellar must never come up.
            For i = 1 To 20
                Assert.Same(hall, l.GetRandomRoom(True))
            Next
            Assert.Same(door, hall.GetRandomEntrance())
            ' No entrance leads to the cellar, so it has no entrance to return.
            Assert.Null(cellar.GetRandomEntrance())
            ' The name is lowercased and joined to the address with "at".
            Assert.Equal("hospital at 12 Elm Street", l.GetNameAndAddress(True))
        Finally
            LocationManager.Locations = saved
        End Try
    End Sub

    <Fact>
    Public Sub EnemyPairIsTheWorstPairBelowTheLimit()
        Dim a As New SurvivorManager.Survivor With {.Name = "Ann"}
        Dim b As New SurvivorManager.Survivor With {.Name = "Bob"}
        Dim c As New SurvivorManager.Survivor With {.Name = "Cy"}
        ' The shared relationship collection is replaced for the test and restored in Finally.
        Dim saved = SurvivorManager.Relationships
        SurvivorManager.Relationships = New SurvivorManager.RelationshipCollection
        Try
            ' The scores are Ann–Bob 2, Ann–Cy 5 and Bob–Cy 1.
            For Each r In {New SurvivorManager.Relationship(a, b) With {.Score = 2}, New SurvivorManager.Relationship(a, c) With {.Score = 5}, New SurvivorManager.Relationship(b, c) With {.Score = 1}}
                SurvivorManager.Relationships.Add(r)
            Next
            Dim group As New SurvivorManager.SurvivorCollection From {a, b, c}
            ' With limit 3 the candidates are Ann–Bob (2) and Bob–Cy (1). The worst is the lowest
            ' score, so Bob and Cy are returned.
            Dim pair = group.GetEnemyPair(False, 3)
            Assert.True(pair.Contains(b) AndAlso pair.Contains(c))
            ' With limit 1 no pair qualifies, since Bob–Cy's score of 1 is not below it. The limit
            ' is therefore exclusive and the result is Nothing.
            Assert.Null(group.GetEnemyPair(False, 1))
            ' Three or more survivors give "We"; exactly two give both names joined by "and".
            Assert.Equal("We", group.NameOrCoupleOrWe())
            Assert.Equal("Ann and Bob", New SurvivorManager.SurvivorCollection From {a, b}.NameOrCoupleOrWe())
        Finally
            SurvivorManager.Relationships = saved
        End Try
    End Sub

    <Fact>
    Public Sub APoliceStationKeepsAWeaponMadeInTheItemEditor()
        ' A weapon as the item editor makes one: weapon properties only.
        Dim spear As New ItemManager.Item("Spear", "Spears")
        ' The spear carries weapon properties only and nothing else.
        spear.AddProperty(New ItemManager.Item.WeaponProperties)
        Dim station As New LocationManager.Location With {.Name = "Police Station", .LocationType = LocationManager.LocationTypes.PoliceStation}
        station.Rooms.Add(New LocationManager.Location.Room)
        station.AddItem(spear)
        Dim saved = LocationManager.Locations
        LocationManager.Locations = New List(Of LocationManager.Location) From {station}
        Try
            Dim customiser = ScriptType("LocationCustomiser")
            ' The customiser is a shared method inside Scripts.dll, so it is invoked by reflection
            ' with no target. It receives the location types it should customise.
            customiser.GetMethod("CustomiseLocations").Invoke(Nothing, {New List(Of LocationManager.LocationTypes) From {LocationManager.LocationTypes.PoliceStation}})
            ' The weapon the station already held must still be among its items after customising.
            Assert.Contains(spear, station.GetAllItems)
        Finally
            LocationManager.Locations = saved
        End Try
    End Sub

    <Fact>
    Public Sub AnUnarmedHeroTheGroupSidesWithChargesIntoTheFray()
        Dim hero As New SurvivorManager.Survivor With {.Name = "Ann"}
        Dim house As New LocationManager.Location With {.Name = "House"}
        ' The same survivor is both hero and coward, and the house is both the location and the
        ' safehouse. The group has no zombies and does not scatter.
        Dim chain As New EventsManager.DilemmaChain With {.Selected = True, .Variables = New Dictionary(Of String, Object) From {
            {"survivors", New SurvivorManager.SurvivorCollection From {hero}}, {"zombies", New ZombieManager.ZombieCollection}, {"location", house},
            {"hero", hero}, {"coward", hero}, {"safehouse", house}, {"scatter", False}}}
        Dim overwhelmed = ScriptType("ZafehouseScript_Dilemma_Overwhelmed")
        ' Invoke returns the Boolean boxed as an Object, which Assert.True takes through VB's late
        ' conversion.
        Assert.True(overwhelmed.GetMethod("SideWithHero").Invoke(Nothing, {chain}))
        ' PendingEntries is private, so it is read through EditorTests.Member. These are diary
        ' entries queued by the script but not yet written to the diary.
        Dim told = CType(EditorTests.Member(GetType(DiaryManager), "PendingEntries"), List(Of DiaryManager.DiaryEntry)).OfType(Of DiaryManager.StaticDiaryEntry)
        Assert.Contains(told, Function(e) e.StaticText.Contains("bare hands"))
    End Sub

    <Fact>
    Public Sub StarvingSurvivorsWhereThereIsNoFoodAreSaidToBeStarving()
        Dim house As New LocationManager.Location With {.Name = "House"}
        house.Rooms.Add(New LocationManager.Location.Room)
        ' The house has a room but no items, so a survivor at hunger 2 finds nothing to eat.
        house.Survivors.Add(New SurvivorManager.Survivor With {.Name = "Ann", .Hunger = 2})
        Dim eat = ScriptType("ZafehouseScript_Eat")
        ' The script's Eat is run with the house, and its result is read as text.
        Assert.Contains("starving", CStr(EditorTests.Run(eat, "Eat", house)))
    End Sub

    ''' <summary>
    ''' The loaders as the start (CustomContentManager.Initialise) and EventsManager.Initialise run them, on the
    ''' Scripts.dll built beside the tests, in a domain of their own: what the scripts register and hook stays
    ''' out of the other tests.
    ''' </summary>
    <Fact>
    Public Sub TheLoadersRegisterWhatScriptsDllDefines()
        ' The child domain reuses this domain's setup, so it probes the same base directory where
        ' Scripts.dll sits.
        Dim domain = AppDomain.CreateDomain("Scripts", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            domain.DoCallBack(AddressOf LoadScripts)
            ' "missing" holds the names of the checks that failed in the child domain. An empty
            ' array means everything was registered.
            Assert.Empty(CType(domain.GetData("missing"), String()))
        Finally
            ' Unloading drops the loaded Scripts.dll and everything the scripts registered in that
            ' domain's static state.
            AppDomain.Unload(domain)
        End Try
    End Sub

    ''' <summary>A class of the Scripts.dll built beside the tests.</summary>
    Private Shared Function ScriptType(ByVal name As String) As Type
        ' The class is looked up by its exact name. If no such class exists, GetType returns
        ' Nothing, and the caller's GetMethod then throws.
        Return Reflection.Assembly.LoadFrom(IO.Path.Combine(Windows.Forms.Application.StartupPath, "Scripts.dll")).GetType(name)
    End Function

    ''' <summary>
    ''' This runs inside the child domain. Only the string array stored with SetData crosses back to
    ''' the test.
    ''' </summary>
    Private Shared Sub LoadScripts()
        ' Message boxes raised while loading are dismissed automatically until this is disposed.
        Dim dismiss = DebugTests.DismissMessageBoxes()
        ' The returned dictionary is keyed by task name, as the "preloaded task" check below
        ' shows.
        Dim tasks = EventsManager.PreloadExternalAssemblies()
        ' Made by the start before any game loads the scripts; the rescue items look their textures up in it.
        InterfaceManager.TextureAssets = New InterfaceManager.AssetDictionary(Of String, DX9Renderer.TexturePlus)(DataManager.DataFilePath)
        ' LoadExternalLibrary is not public, so it is run through EditorTests.Run with the DLL's
        ' full path.
        EditorTests.Run(GetType(EventsManager), "LoadExternalLibrary", Windows.Forms.Application.StartupPath & "\Scripts.dll")
        dismiss.Dispose()
        ' Each entry maps a readable name to whether one database or hook got filled. Only the
        ' failing names are reported back.
        Dim registered As New Dictionary(Of String, Boolean) From {
            {"preloaded task", tasks.ContainsKey("BarricadeEntrances")}, {"injury", SurvivorManager.InjuryDatabase.ContainsKey("Minor gunshot wound")},
            {"Scripts assembly", DataManager.ScriptsAssembly.GetName.Name = "Scripts"},
            {"task", TaskManager.TaskDatabase.ContainsKey("BarricadeEntrances")},
            {"item", ItemManager.ItemDatabase.GetItemWithName("Fire axe") IsNot Nothing},
            {"dilemma", EventsManager.DilemmaDatabase.ContainsKey("Trader")},
            {"periodic event", EventsManager.PeriodicEventDatabase.ContainsKey("Weather")},
            {"rescue item", RescueItemManager.RescueItemDatabase.ContainsKey("Date")},
            {"rumour", EventsManager.RumourDatabase.ContainsKey("Crime")},
            {"location builder", LocationManager.BuilderDatabase.ContainsKey("Bank")},
            {"game start hook", CType(EditorTests.Member(GetType(EventsManager), "GameStartRoutines"), Collections.IList).Count > 0},
            {"battle results hook", EditorTests.Member(GetType(EventsManager.ExternalDelegates), "_battleResultProcessor") IsNot Nothing}}
        AppDomain.CurrentDomain.SetData("missing", registered.Where(Function(r) Not r.Value).Select(Function(r) r.Key).ToArray)
    End Sub

End Class
