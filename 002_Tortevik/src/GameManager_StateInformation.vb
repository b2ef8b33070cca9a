' Carries the game-wide state that goes into a saved game and puts it back on load. Properties
' marked Core.Save travel with the object itself. SaveState adds keyed values and lists: location
' indexes, weather, each raid's ammunition loadout and per-task knowledge values. The shared
' LoadState takes the loaded object plus those extras and writes them into GameManager,
' SaveGameValueStorage, the environment, the diary renderer, ItemManager.EquipmentLoadouts and the
' task database.
Partial Public Class GameManager

    Public Class StateInformation

        <Core.Save()> _
        Public Property StartDate As Date

        <Core.Save()> _
        Public Property CurrentDate As Date

        <Core.Save()> _
        Public Property CurrentDiaryPageIndex As Integer

        <Core.Save()> _
        Public Property CurrentGameMode As GameModes

        <Core.Save()> _
        Public Property WeatherState As GameState.Environment.WeatherStates

        ''' <summary>
        ''' Starts as an empty list so a new object never holds Nothing here; LoadState appends it
        ''' with AddRange.
        ''' </summary>
        <Core.Save()> _
        Public Property SurvivorCausesOfDeath As List(Of String) = New List(Of String)

        ''' <summary>
        ''' Locations are saved as indexes into AllLocations. IndexOf gives -1 when no location is
        ''' selected, which is also SaveGameValueStorage's unset value. The list must be in the same
        ''' order when loading.
        ''' </summary>
        Public Sub SaveState(ByRef saver As DataManager.ObjectSaver)

            'Save the indexes of the last location clicked and the starting location
            saver.Save("LastLocation", GameState.Locations.AllLocations.IndexOf(GameState.Locations.SelectedLocation))
            saver.Save("StartingLocation", GameState.Locations.AllLocations.IndexOf(GameState.Locations.StartingLocation))
            ' Weather is stored as its integer value and cast back to WeatherStates on load.
            saver.Save("Weather", CInt(GameState.Environment.Weather))

            'Save assault loadout
            saver.StartList("Loadout_Assault")
            ' Every Loadout_ list is started and ended even when the raid has no loadout, so each
            ' list is always present in the save, possibly empty.
            If ItemManager.EquipmentLoadouts.ContainsKey(LocationManager.RaidActions.Assault) Then
                For Each ammo In ItemManager.EquipmentLoadouts(LocationManager.RaidActions.Assault).GetItemsOfType(ItemManager.Item.GameItemTypes.Ammunition, False)
                    ' Only ammunition is recorded, as type name|quantity. LoadState rebuilds each
                    ' entry as a fresh default item, so other item fields are not kept. The name
                    ' must also parse as WeaponProperties.AmmunitionTypes when loading.
                    saver.AddToList(ammo.GetProperty(Of ItemManager.Item.AmmunitionProperties)().WeaponType.ToString() & "|" & ammo.Quantity)
                Next
            End If
            saver.EndList()

            'Save breach loadout
            saver.StartList("Loadout_Breach")
            If ItemManager.EquipmentLoadouts.ContainsKey(LocationManager.RaidActions.Breach) Then
                For Each ammo In ItemManager.EquipmentLoadouts(LocationManager.RaidActions.Breach).GetItemsOfType(ItemManager.Item.GameItemTypes.Ammunition, False)
                    saver.AddToList(ammo.GetProperty(Of ItemManager.Item.AmmunitionProperties)().WeaponType.ToString() & "|" & ammo.Quantity)
                Next
            End If
            saver.EndList()

            'Save investigate loadout
            saver.StartList("Loadout_Investigate")
            If ItemManager.EquipmentLoadouts.ContainsKey(LocationManager.RaidActions.Investigate) Then
                For Each ammo In ItemManager.EquipmentLoadouts(LocationManager.RaidActions.Investigate).GetItemsOfType(ItemManager.Item.GameItemTypes.Ammunition, False)
                    saver.AddToList(ammo.GetProperty(Of ItemManager.Item.AmmunitionProperties)().WeaponType.ToString() & "|" & ammo.Quantity)
                Next
            End If
            saver.EndList()

            'Save infiltrate loadout
            saver.StartList("Loadout_Infiltrate")
            If ItemManager.EquipmentLoadouts.ContainsKey(LocationManager.RaidActions.Infiltrate) Then
                For Each ammo In ItemManager.EquipmentLoadouts(LocationManager.RaidActions.Infiltrate).GetItemsOfType(ItemManager.Item.GameItemTypes.Ammunition, False)
                    saver.AddToList(ammo.GetProperty(Of ItemManager.Item.AmmunitionProperties)().WeaponType.ToString() & "|" & ammo.Quantity)
                Next
            End If
            saver.EndList()

            'Save adjustments to tasks
            saver.StartList("Task_Adjustments")
            For Each tKey In TaskManager.TaskDatabase.Keys
                Dim t As TaskManager.Task = TaskManager.TaskDatabase(tKey)
                ' Tasks with no knowledge entries are left out. Each saved line is
                ' key|k1|v1|k2|v2|... with a trailing pipe.
                If t.Knowledge.Count > 0 Then
                    Dim tVal As String = tKey & "|"
                    Dim kVal As Single
                    For Each kKey In t.Knowledge.Keys
                        kVal = t.Knowledge(kKey)
                        tVal &= kKey & "|" & kVal.ToString & "|"
                    Next
                    saver.AddToList(tVal)
                End If
            Next
            saver.EndList()

        End Sub

        ''' <summary>
        ''' First copies the loaded object's values into shared state, then rebuilds the loadouts
        ''' and task knowledge from the keyed lists.
        ''' </summary>
        Public Shared Sub LoadState(ByRef loader As DataManager.ObjectLoader(Of StateInformation))

            'Load state into object, then extract values from object into game state
            GameManager.CurrentDate = loader.GameObject.CurrentDate
            ' If reading StartDate fails, GameManager.StartDate keeps its current value and the
            ' rest of the load carries on.
            Try
                GameManager.StartDate = loader.GameObject.StartDate
            Catch

            End Try
            ' Loaded as text and converted with CInt; these are AllLocations indexes, or -1 when
            ' none was selected.
            GameManager.SaveGameValueStorage.LastLocationSelected = CInt(loader.Load(Of String)("LastLocation"))
            GameManager.SaveGameValueStorage.StartingLocation = CInt(loader.Load(Of String)("StartingLocation"))
            GameManager.SaveGameValueStorage.CurrentDiaryPage = loader.GameObject.CurrentDiaryPageIndex
            SaveGameValueStorage.GameMode = loader.GameObject.CurrentGameMode
            GameManager.SurvivorCausesOfDeath.AddRange(loader.GameObject.SurvivorCausesOfDeath)
            GameState.Environment.SetWeather(DirectCast(loader.Load(Of Integer)("Weather"), GameState.Environment.WeatherStates))
            DiaryManager.Renderer.ViewingPageIndex = GameManager.SaveGameValueStorage.CurrentDiaryPage
            ' _gameMode is private to GameManager but reachable here because StateInformation is
            ' nested inside it.
            GameManager._gameMode = SaveGameValueStorage.GameMode

            'Set up loadouts
            For lcStep As Integer = 0 To 3

                Dim rKey As String = ""
                Dim rValue As LocationManager.RaidActions
                ' Maps each step to a raid action and its list key. Lists are read by name, so
                ' their order in the save does not matter.
                Select Case lcStep
                    Case 0
                        rKey = "Assault"
                        rValue = LocationManager.RaidActions.Assault
                    Case 1
                        rKey = "Investigate"
                        rValue = LocationManager.RaidActions.Investigate
                    Case 2
                        rKey = "Breach"
                        rValue = LocationManager.RaidActions.Breach
                    Case 3
                        rKey = "Infiltrate"
                        rValue = LocationManager.RaidActions.Infiltrate
                End Select

                'Read in loadouts
                For Each Item As String In loader.GetList("Loadout_" & rKey)
                    ' The parse is not inside a Try, so a name that does not parse throws and ends
                    ' the load here.
                    Dim iAmmoType As ItemManager.Item.WeaponProperties.AmmunitionTypes = CInt([Enum].Parse(GetType(ItemManager.Item.WeaponProperties.AmmunitionTypes), Item.Split("|")(0)))
                    Dim iCount As Integer = Convert.ToInt32(Item.Split("|")(1))

                    'Generate default item for ammo type
                    Dim iItem As ItemManager.Item = BattleManager.GetDefaultAmmunitionItemForType(iAmmoType).Clone(True)
                    iItem.Quantity = iCount
                    iItem.CurrentVisibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious
                    Dim iCurrentList As ItemManager.ItemCollection = Nothing
                    ' Adds to any loadout already present for the raid rather than replacing it.
                    If ItemManager.EquipmentLoadouts.ContainsKey(rValue) Then
                        iCurrentList = ItemManager.EquipmentLoadouts(rValue)
                    Else
                        iCurrentList = New ItemManager.ItemCollection()
                        ItemManager.EquipmentLoadouts.Add(rValue, iCurrentList)
                    End If
                    iCurrentList.Add(iItem)

                Next

            Next

            'Load in task adjustments and apply
            Dim aData As List(Of String) = loader.GetList("Task_Adjustments")

            ' When the list is Nothing, no task knowledge is changed.
            If aData IsNot Nothing Then

                For Each entry As String In aData
                    Try

                        'Extract data from string
                        Dim itemData() As String = entry.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                        Dim taskKey As String = itemData(0)

                        'Check current database to see if this task exists
                        If TaskManager.TaskDatabase.ContainsKey(taskKey) Then
                            Dim t As TaskManager.Task = TaskManager.TaskDatabase(taskKey)

                            ' Knowledge is replaced rather than merged, so reading the same entry
                            ' twice leaves the saved values in place once.
                            t.Knowledge.Clear() 'Prevent double execution
                            ' Steps through pairs from index 1; five fields give the pairs 1,2 and
                            ' 3,4. An odd field count makes itemData(lcStep + 1) fail, and the
                            ' Catch below absorbs that.
                            For lcStep As Integer = 1 To itemData.Length - 1 Step 2
                                Dim kKey As String = itemData(lcStep)
                                ' Convert.ToSingle reads with the current culture, the same
                                ' culture Single.ToString used on save.
                                Dim kVal As Single = Convert.ToSingle(itemData(lcStep + 1))
                                t.Knowledge.Add(kKey, kVal)
                            Next

                        End If

                    Catch ex As Exception
                        ' A failing entry is skipped and the next one is tried, unless the
                        ' debugging option rethrows the exception.
                        If DebugManager.InternalDebugOptions.UseVisualStudioDebugging Then Throw ex
                    End Try
                Next

            End If

        End Sub

    End Class
End Class
