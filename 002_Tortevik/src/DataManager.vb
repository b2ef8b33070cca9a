''' <summary>
''' The game's data (a folder of entries addressed by virtual paths such as "textures/x.png"), the
''' player's folder, the single saved game and the file check. The saved game is XML written by
''' ObjectSaver and read back by ObjectLoader.
''' </summary>
Public Class DataManager

    ''' <summary>
    ''' The player's folder: options.cfg, the logs, Custom, Mods, Textures, Screenshots and the saved
    ''' game. It is created on first use.
    ''' </summary>
    Public Shared GameUserDataPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Tortevik")

    ''' <summary>
    ''' The game's data, a folder beside the executable.
    ''' </summary>
    Public Shared DataFilePath As String = IO.Path.Combine(Application.StartupPath, "data")

    ''' <summary>
    ''' LoadingGame asks the load worker to read the saved game instead of starting a new one; the
    ''' worker then sets IsPlayingSavedGame. ResultsSent marks the game's results as submitted.
    ''' </summary>
    Public Shared IsPlayingSavedGame As Boolean
    Public Shared LoadingGame As Boolean
    Public Shared ResultsSent As Boolean

    Public Shared ScriptsAssembly As Reflection.Assembly
    ''' <summary>
    ''' Types of the scripts marked ExposeToEngine, by their short name.
    ''' </summary>
    Public Shared ScriptsExposedTypes As New Dictionary(Of String, Type)

    ''' <summary>
    ''' Every loaded object whose type has a PostLoadState, in load order. GameManager runs and
    ''' clears them once the whole saved game is read.
    ''' </summary>
    Public Shared GameObjectsWaitingPostLoad As New List(Of Object)

    ''' <summary>
    ''' The file being written (CurrentSavedGame) and the one whose references and images the
    ''' SaveState and LoadState calls use (SavedGame). SaveGame makes them the same file.
    ''' </summary>
    Public Shared CurrentSavedGame As New SavedGameFile
    Public Shared SavedGame As SavedGameFile = CurrentSavedGame

    Private Shared _openDataPath As String
    Private Shared ReadOnly SavedMemberCache As New Dictionary(Of Type, List(Of Reflection.MemberInfo))
    Private Shared ReadOnly ResolvedTypes As New Dictionary(Of String, Type)
    Private Const MemberFlags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.DeclaredOnly

    Shared Sub New()
        IO.Directory.CreateDirectory(GameUserDataPath)
    End Sub

    Public Shared ReadOnly Property SavedGamePath As String
        Get
            Return IO.Path.Combine(GameUserDataPath, "savegame.xml")
        End Get
    End Property

#Region "Game data"

    ''' <summary>
    ''' Reads the following entries from the given data folder until CloseDataFile; otherwise they
    ''' come from DataFilePath.
    ''' </summary>
    Public Shared Sub OpenDataFile(path As String)
        _openDataPath = path
    End Sub

    Public Shared Sub CloseDataFile()
        _openDataPath = Nothing
    End Sub

    Private Shared Function EntryPath(name As String) As String
        Return IO.Path.Combine(If(_openDataPath, DataFilePath), name.Replace("/"c, IO.Path.DirectorySeparatorChar))
    End Function

    ''' <summary>
    ''' The entries of one folder of the data, as sorted virtual paths ("textures/a.png").
    ''' </summary>
    Private Shared Function ListEntries(folder As String) As List(Of String)
        Dim entries As New List(Of String)
        If IO.Directory.Exists(EntryPath(folder)) Then
            For Each f In IO.Directory.GetFiles(EntryPath(folder))
                entries.Add(folder & "/" & IO.Path.GetFileName(f))
            Next
        End If
        entries.Sort(StringComparer.Ordinal)
        Return entries
    End Function

    Public Shared Function GetString(name As String) As String
        Return IO.File.ReadAllText(EntryPath(name))
    End Function

    Public Shared Function GetImage(path As String) As Image
        Return Image.FromStream(New IO.MemoryStream(IO.File.ReadAllBytes(EntryPath(path))))
    End Function

    Public Shared Function GetTexture(path As String) As DX9Renderer.TexturePlus
        Using stream = IO.File.OpenRead(EntryPath(path))
            Return New DX9Renderer.TexturePlus(stream, SlimDX.Direct3D9.Format.Dxt5, SlimDX.Direct3D9.Pool.Default, SlimDX.Direct3D9.Usage.None)
        End Using
    End Function

    Public Shared Function GetImageList() As List(Of String)
        Return ListEntries("images")
    End Function

    Public Shared Function GetTextureList() As List(Of String)
        Return ListEntries("textures")
    End Function

    Public Shared Function GetShaderList() As List(Of String)
        Return ListEntries("shaders")
    End Function

    ''' <summary>
    ''' Compares the SHA-1 of the file, as 40 hex digits in either case, with the expected value.
    ''' </summary>
    Public Shared Function CheckFileHash(path As String, expectedHash As String) As Boolean
        Using stream = IO.File.OpenRead(path), sha = Security.Cryptography.SHA1.Create()
            Return String.Equals(BitConverter.ToString(sha.ComputeHash(stream)).Replace("-", ""), expectedHash, StringComparison.OrdinalIgnoreCase)
        End Using
    End Function

#End Region

#Region "Saved game"

    ''' <summary>
    ''' Writes the whole game to the saved game in GameUserDataPath. The state information is the
    ''' root object; the collections follow in the order LoadGame needs them.
    ''' </summary>
    Public Shared Sub SaveGame()
        CurrentSavedGame = New SavedGameFile
        SavedGame = CurrentSavedGame
        Dim state As New GameManager.StateInformation With {.StartDate = GameManager.StartDate, .CurrentDate = GameManager.CurrentDate,
            .CurrentDiaryPageIndex = DiaryManager.Renderer.ViewingPageIndex, .CurrentGameMode = GameManager.CurrentGameMode,
            .WeatherState = GameState.Environment.Weather, .SurvivorCausesOfDeath = If(GameManager.SurvivorCausesOfDeath, New List(Of String))}
        Dim saver As New ObjectSaver(state)
        state.SaveState(saver)
        saver.Save("Survivors", SurvivorManager.Survivors)
        saver.Save("SurvivorPool", SurvivorManager.SurvivorPool)
        saver.Save("Zombies", ZombieManager.Zombies)
        saver.Save("Locations", LocationManager.Locations)
        saver.Save("Map", MapManager.GameMap)
        saver.Save("DeadSurvivors", SurvivorManager.DeadSurvivors)
        Dim relationships As New List(Of SurvivorManager.Relationship)
        For Each r In SurvivorManager.Relationships
            relationships.Add(r)
        Next
        saver.Save("Relationships", relationships)
        saver.Save("MoveGroups", SurvivorManager.SurvivorMoveGroups)
        saver.Save("Records", New GameManager.RecordKeeper)
        saver.Save("EventTrackers", EventsManager.ExternalEventTrackers)
        saver.Save("TaskTrackers", EventsManager.ExternalTaskTrackers)
        Dim dilemmas As New Dictionary(Of String, Dictionary(Of Integer, String()))
        If EventsManager.ExternalDilemmaTrackers IsNot Nothing Then
            For Each name In EventsManager.ExternalDilemmaTrackers.Keys
                dilemmas.Add(name, CType(EventsManager.ExternalDilemmaTrackers(name), IDilemmaTracker).OutputData)
            Next
        End If
        saver.Save("DilemmaTrackers", dilemmas)
        saver.SaveGlobal("Globals", GameState.Globals.BaseDictionary)
        saver.Save("RescueItems", RescueItemManager.RescueItemDatabase.Values.Where(Function(r) r.IsInGame).Select(Function(r) r.ToGlobal).ToList)
        saver.Save("DiscoveredRescueItems", RescueItemManager.DiscoveredRescueItems.Select(Function(r) r.ToGlobal).ToList)
        ' Last, because the objects above add their images while they are written.
        saver.Save("Images", CurrentSavedGame.Assets.ToDictionary(Function(a) a.Key, Function(a) TextureToPNGXML(a.Value)))
        saver.GetSaveNode.OwnerDocument.Save(SavedGamePath)
    End Sub

    ''' <summary>
    ''' Reads the saved game into the current (fresh) game. Objects resolve indexes into lists
    ''' loaded before them; the rest waits in GameObjectsWaitingPostLoad.
    ''' </summary>
    Public Shared Sub LoadGame()
        Dim document As New Xml.XmlDocument With {.PreserveWhitespace = True}
        document.Load(SavedGamePath)
        SavedGame = New SavedGameFile
        DiaryManager.Import(DiaryManager.DiaryFilePath)
        Dim game As New ObjectLoader(Of GameManager.StateInformation)(document.DocumentElement)
        For Each image In game.Load(Of Dictionary(Of String, String))("Images")
            SavedGame.Assets.Add(image.Key, TextureFromPNGXML(image.Value))
        Next
        SurvivorManager.Survivors.AddRange(game.Load(Of SurvivorManager.SurvivorCollection)("Survivors"))
        SurvivorManager.SurvivorPool.AddRange(game.Load(Of SurvivorManager.SurvivorCollection)("SurvivorPool"))
        ZombieManager.Zombies.AddRange(game.Load(Of ZombieManager.ZombieCollection)("Zombies"))
        MapManager.GameMap = game.Load(Of MapManager.TownMap)("Map")
        LocationManager.Locations.AddRange(game.Load(Of List(Of LocationManager.Location))("Locations"))
        If GameManager.SaveGameValueStorage.StartingLocation <> -1 Then GameState.Locations.StartingLocation = LocationManager.Locations(GameManager.SaveGameValueStorage.StartingLocation)
        If GameManager.SaveGameValueStorage.LastLocationSelected <> -1 Then GameState.Locations.SelectedLocation = LocationManager.Locations(GameManager.SaveGameValueStorage.LastLocationSelected)
        SurvivorManager.DeadSurvivors.AddRange(game.Load(Of List(Of SurvivorManager.DeadSurvivor))("DeadSurvivors"))
        For Each r In game.Load(Of List(Of SurvivorManager.Relationship))("Relationships")
            If r IsNot Nothing Then SurvivorManager.Relationships.Add(r)
        Next
        SurvivorManager.SurvivorMoveGroups.AddRange(game.Load(Of List(Of SurvivorManager.SurvivorGroup))("MoveGroups"))
        game.Load(Of GameManager.RecordKeeper)("Records")
        CopyEntries(game.Load(Of IDictionary)("EventTrackers"), EventsManager.ExternalEventTrackers)
        CopyEntries(game.Load(Of IDictionary)("TaskTrackers"), EventsManager.ExternalTaskTrackers)
        If EventsManager.ExternalDilemmaTrackers IsNot Nothing Then
            For Each dilemma In game.Load(Of Dictionary(Of String, Dictionary(Of Integer, String())))("DilemmaTrackers")
                If Not EventsManager.ExternalDilemmaTrackers.Contains(dilemma.Key) Then
                    EventsManager.ExternalDilemmaTrackers.Add(dilemma.Key, Activator.CreateInstance(EventsManager.ExternalDilemmaTrackers.GetType.GetGenericArguments(1), New Object() {dilemma.Key}))
                End If
                CType(EventsManager.ExternalDilemmaTrackers(dilemma.Key), IDilemmaTracker).InputData(dilemma.Value)
            Next
        End If
        GameState.Globals.Clear()
        For Each g In game.Load(Of Dictionary(Of String, Object))("Globals")
            GameState.Globals(g.Key) = g.Value
        Next
        ' The rescue items' scripts write their text from the Globals.
        For Each name In game.Load(Of List(Of String))("RescueItems")
            RescueItemManager.RescueItem.FromGlobal(name).AddToCurrentGame()
        Next
        For Each name In game.Load(Of List(Of String))("DiscoveredRescueItems")
            RescueItemManager.RescueItem.FromGlobal(name).Discover(False)
        Next
    End Sub

    Private Shared Sub CopyEntries(source As IDictionary, target As IDictionary)
        If source Is Nothing OrElse target Is Nothing Then Return
        For Each key In source.Keys
            target(key) = source(key)
        Next
    End Sub

    Public Shared Sub DeleteSavedGame()
        If IO.File.Exists(SavedGamePath) Then IO.File.Delete(SavedGamePath)
    End Sub

    ''' <summary>
    ''' Reads only the mode of the saved game, so that the load can set it before anything else.
    ''' </summary>
    Public Shared Function GetGameModeFromSavedGame() As GameManager.GameModes
        Dim document As New Xml.XmlDocument With {.PreserveWhitespace = True}
        document.Load(SavedGamePath)
        Return Decode(document.DocumentElement.SelectSingleNode("v[@n='CurrentGameMode']"), GetType(GameManager.GameModes), Nothing)
    End Function

    ''' <summary>
    ''' The texture as a PNG element: its image, base64-encoded.
    ''' </summary>
    Public Shared Function TextureToPNGXML(t As DX9Renderer.TexturePlus) As String
        Using png = SlimDX.Direct3D9.Texture.ToStream(t.Texture, SlimDX.Direct3D9.ImageFileFormat.Png), bytes As New IO.MemoryStream
            png.CopyTo(bytes)
            Return New XElement("PNG", Convert.ToBase64String(bytes.ToArray)).ToString
        End Using
    End Function

    Public Shared Function TextureFromPNGXML(xml As String) As DX9Renderer.TexturePlus
        If String.IsNullOrEmpty(xml) Then Return Nothing
        Using bytes As New IO.MemoryStream(Convert.FromBase64String(XElement.Parse(xml).Value))
            Return New DX9Renderer.TexturePlus(bytes, SlimDX.Direct3D9.Format.A8R8G8B8, SlimDX.Direct3D9.Pool.Managed, SlimDX.Direct3D9.Usage.None)
        End Using
    End Function

    ''' <summary>
    ''' The name a saved object's type is written under: its full name and assembly name.
    ''' </summary>
    Public Shared Function GetQualifiedName(t As Type) As String
        Return t.FullName & ", " & t.Assembly.GetName.Name
    End Function

    ''' <summary>
    ''' Looks a written type name up in the given library first, then in the loaded assemblies
    ''' (the game, the scripts and the mods), whatever their version.
    ''' </summary>
    Private Shared Function ResolveType(name As String, typeLibrary As Dictionary(Of String, Type)) As Type
        If typeLibrary IsNot Nothing AndAlso typeLibrary.ContainsKey(name) Then Return typeLibrary(name)
        SyncLock ResolvedTypes
            If Not ResolvedTypes.ContainsKey(name) Then
                ResolvedTypes(name) = Type.GetType(name, Function(a) AppDomain.CurrentDomain.GetAssemblies.FirstOrDefault(Function(l) l.GetName.Name = a.Name), Nothing)
            End If
            Return ResolvedTypes(name)
        End SyncLock
    End Function

    ''' <summary>
    ''' The fields and properties marked Save on the type and its bases.
    ''' </summary>
    Private Shared Function SavedMembers(t As Type) As List(Of Reflection.MemberInfo)
        SyncLock SavedMemberCache
            If Not SavedMemberCache.ContainsKey(t) Then
                Dim members As New List(Of Reflection.MemberInfo)
                Dim current = t
                Do While current IsNot Nothing
                    members.AddRange(current.GetFields(MemberFlags).Where(Function(m) m.IsDefined(GetType(Core.Save), False)))
                    members.AddRange(current.GetProperties(MemberFlags).Where(Function(m) m.IsDefined(GetType(Core.Save), False) AndAlso m.CanWrite))
                    current = current.BaseType
                Loop
                SavedMemberCache.Add(t, members)
            End If
            Return SavedMemberCache(t)
        End SyncLock
    End Function

    Private Shared Function FromXMLMethod(t As Type) As Reflection.MethodInfo
        Return t.GetMethod("FromXML", New Type() {GetType(String), GetType(Object).MakeByRefType})
    End Function

    Private Shared Function FromIntegerMethod(t As Type) As Reflection.MethodInfo
        Return t.GetMethod("op_Implicit", New Type() {GetType(Integer)})
    End Function

    ''' <summary>
    ''' Writes one value as a "v" element. Its kind (k) says how it reads back: text (none), Nothing
    ''' (n), ToGlobal (g), ToXML (x), an Integer conversion (c), a dictionary (d), a list (l) or an
    ''' object with its Save members and SaveState (o). Values in collections carry their type (t)
    ''' even when they are text, so that they read back without a declared type.
    ''' </summary>
    Private Shared Function Encode(document As Xml.XmlDocument, value As Object, asGlobal As Boolean, inCollection As Boolean) As Xml.XmlElement
        Dim e = document.CreateElement("v")
        If value Is Nothing Then
            e.SetAttribute("k", "n")
            Return e
        End If
        Dim t = value.GetType
        If TypeOf value Is String Then
            e.InnerText = value
            Return e
        ElseIf t.IsValueType Then
            e.InnerText = ToText(value)
            If Not inCollection Then Return e
        ElseIf asGlobal AndAlso t.GetMethod("ToGlobal", Type.EmptyTypes) IsNot Nothing Then
            e.SetAttribute("k", "g")
            e.InnerText = t.GetMethod("ToGlobal", Type.EmptyTypes).Invoke(value, Nothing)
        ElseIf t.GetMethod("ToXML", Type.EmptyTypes) IsNot Nothing AndAlso FromXMLMethod(t) IsNot Nothing Then
            e.SetAttribute("k", "x")
            e.InnerText = t.GetMethod("ToXML", Type.EmptyTypes).Invoke(value, Nothing)
        ElseIf FromIntegerMethod(t) IsNot Nothing Then
            e.SetAttribute("k", "c")
            e.InnerText = value.ToString
        ElseIf TypeOf value Is IDictionary Then
            e.SetAttribute("k", "d")
            For Each entry As DictionaryEntry In DirectCast(value, IDictionary)
                e.AppendChild(Encode(document, entry.Key, asGlobal, True))
                e.AppendChild(Encode(document, entry.Value, asGlobal, True))
            Next
        ElseIf TypeOf value Is IEnumerable Then
            e.SetAttribute("k", "l")
            For Each item In DirectCast(value, IEnumerable)
                e.AppendChild(Encode(document, item, asGlobal, True))
            Next
        Else
            Dim saver As New ObjectSaver(value, document)
            t.GetMethod("SaveState")?.Invoke(value, New Object() {saver})
            e = saver.GetSaveNode
        End If
        e.SetAttribute("t", GetQualifiedName(t))
        Return e
    End Function

    ''' <summary>
    ''' Reads a value written by Encode. Text converts to the declared type, or to its written type
    ''' where the declared type is Object; other kinds are built as their written type.
    ''' </summary>
    Private Shared Function Decode(e As Xml.XmlElement, declared As Type, typeLibrary As Dictionary(Of String, Type)) As Object
        Dim kind = e.GetAttribute("k")
        Dim t = declared
        If e.HasAttribute("t") AndAlso (kind <> "" OrElse declared Is GetType(Object)) Then t = If(ResolveType(e.GetAttribute("t"), typeLibrary), declared)
        Select Case kind
            Case "n"
                Return Nothing
            Case ""
                If t Is GetType(String) OrElse t Is GetType(Object) Then Return e.InnerText
                Return FromText(e.InnerText, t)
            Case "g"
                Return t.GetMethod("FromGlobal", New Type() {GetType(String)}).Invoke(Nothing, New Object() {e.InnerText})
            Case "x"
                Dim args = New Object() {e.InnerText, Nothing}
                FromXMLMethod(t).Invoke(Nothing, args)
                Return args(1)
            Case "c"
                Return FromIntegerMethod(t).Invoke(Nothing, New Object() {CInt(e.InnerText)})
            Case "d", "l"
                Dim items = e.ChildNodes.OfType(Of Xml.XmlElement).Select(Function(c) Decode(c, GetType(Object), typeLibrary)).ToList
                If t.IsArray Then
                    Dim array = System.Array.CreateInstance(t.GetElementType, items.Count)
                    For i = 0 To items.Count - 1
                        array.SetValue(items(i), i)
                    Next
                    Return array
                End If
                Dim collection As Object = CreateObject(t)
                For i = 0 To items.Count - 1 Step If(kind = "d", 2, 1)
                    ' A key that reads back as Nothing (a survivor who died, whose ToGlobal is -1) has no entry.
                    If kind = "d" Then
                        If items(i) IsNot Nothing Then collection.Add(items(i), items(i + 1))
                    Else
                        collection.Add(items(i))
                    End If
                Next
                Return collection
            Case Else
                Return CObj(Activator.CreateInstance(GetType(ObjectLoader(Of )).MakeGenericType(t), New Object() {e})).GameObject
        End Select
    End Function

    Private Shared Function ToText(value As Object) As String
        If TypeOf value Is Date Then Return CDate(value).ToBinary.ToString(Globalization.CultureInfo.InvariantCulture)
        If TypeOf value Is Single OrElse TypeOf value Is Double Then Return DirectCast(value, IFormattable).ToString("R", Globalization.CultureInfo.InvariantCulture)
        Return ComponentModel.TypeDescriptor.GetConverter(value).ConvertToInvariantString(value)
    End Function

    Private Shared Function FromText(text As String, t As Type) As Object
        If t Is GetType(Date) Then Return Date.FromBinary(Long.Parse(text, Globalization.CultureInfo.InvariantCulture))
        Return ComponentModel.TypeDescriptor.GetConverter(t).ConvertFromInvariantString(text)
    End Function

    ''' <summary>
    ''' A new instance through its parameterless constructor, public or not; types without one
    ''' are created empty.
    ''' </summary>
    Private Shared Function CreateObject(t As Type) As Object
        Try
            Return Activator.CreateInstance(t, True)
        Catch ex As MissingMethodException
            Return Runtime.Serialization.FormatterServices.GetUninitializedObject(t)
        End Try
    End Function

    ''' <summary>
    ''' One saved game: the images its objects stored (by the name AddImage gave them) and the
    ''' objects that SaveState and LoadState calls share while it is written or read.
    ''' </summary>
    Public Class SavedGameFile
        Public Assets As New Dictionary(Of String, DX9Renderer.TexturePlus)
        Public References As New Dictionary(Of String, Object)

        ''' <summary>
        ''' Stores the texture's image in the file, once, and returns the name it is stored under.
        ''' </summary>
        Public Function AddImage(t As DX9Renderer.TexturePlus) As String
            For Each asset In Assets
                If asset.Value Is t Then Return asset.Key
            Next
            Dim name = "image" & Assets.Count
            Assets.Add(name, t)
            Return name
        End Function
    End Class

    ''' <summary>
    ''' A script's dilemma tracker: its data goes out with the game results and into the saved game.
    ''' </summary>
    Public Interface IDilemmaTracker
        Function OutputData() As Dictionary(Of Integer, String())
        Sub InputData(data As Dictionary(Of Integer, String()))
    End Interface

    ''' <summary>
    ''' Writes one object as an XML element: its Save-marked fields and properties on creation, then
    ''' what its SaveState adds by name and in lists.
    ''' </summary>
    Public Class ObjectSaver
        Private ReadOnly _node As Xml.XmlElement
        Private _list As Xml.XmlElement

        Public Sub New(obj As Object)
            Me.New(obj, New Xml.XmlDocument With {.PreserveWhitespace = True})
            _node.OwnerDocument.AppendChild(_node)
        End Sub

        Friend Sub New(obj As Object, document As Xml.XmlDocument)
            _node = document.CreateElement("v")
            _node.SetAttribute("k", "o")
            For Each m In SavedMembers(obj.GetType)
                If TypeOf m Is Reflection.FieldInfo Then
                    Save(m.Name, DirectCast(m, Reflection.FieldInfo).GetValue(obj))
                Else
                    Save(m.Name, DirectCast(m, Reflection.PropertyInfo).GetValue(obj, Nothing))
                End If
            Next
        End Sub

        Public Sub Save(name As String, value As Object)
            Add(name, value, False)
        End Sub

        ''' <summary>
        ''' As Save, with objects that have ToGlobal written as the reference it gives.
        ''' </summary>
        Friend Sub SaveGlobal(name As String, value As Object)
            Add(name, value, True)
        End Sub

        Private Sub Add(name As String, value As Object, asGlobal As Boolean)
            Dim e = Encode(_node.OwnerDocument, value, asGlobal, False)
            e.SetAttribute("n", name)
            _node.AppendChild(e)
        End Sub

        Public Sub StartList(name As String)
            _list = _node.OwnerDocument.CreateElement("l")
            _list.SetAttribute("n", name)
            _node.AppendChild(_list)
        End Sub

        Public Sub AddToList(value As Object)
            _list.AppendChild(Encode(_node.OwnerDocument, value, False, False))
        End Sub

        Public Sub EndList()
            _list = Nothing
        End Sub

        Public Function GetSaveNode() As Xml.XmlNode
            Return _node
        End Function
    End Class

    ''' <summary>
    ''' Rebuilds one object from its element: a new T with its Save-marked members, then T's own
    ''' LoadState, which may read more and replace GameObject. Objects with a PostLoadState are
    ''' queued in GameObjectsWaitingPostLoad. A name that was not saved reads as Nothing.
    ''' </summary>
    Public Class ObjectLoader(Of T)
        Public GameObject As T
        Private ReadOnly _node As Xml.XmlElement

        Public Sub New(node As Xml.XmlNode)
            _node = node
            GameObject = CreateObject(GetType(T))
            For Each m In SavedMembers(GetType(T))
                Dim e = Find("v", m.Name)
                If e Is Nothing Then Continue For
                If TypeOf m Is Reflection.FieldInfo Then
                    Dim f = DirectCast(m, Reflection.FieldInfo)
                    f.SetValue(GameObject, Decode(e, f.FieldType, Nothing))
                Else
                    Dim p = DirectCast(m, Reflection.PropertyInfo)
                    p.SetValue(GameObject, Decode(e, p.PropertyType, Nothing), Nothing)
                End If
            Next
            GetType(T).GetMethod("LoadState", Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)?.Invoke(Nothing, New Object() {Me})
            If GameObject IsNot Nothing AndAlso GameObject.GetType.GetMethod("PostLoadState") IsNot Nothing Then
                SyncLock GameObjectsWaitingPostLoad
                    GameObjectsWaitingPostLoad.Add(GameObject)
                End SyncLock
            End If
        End Sub

        Private Function Find(element As String, name As String) As Xml.XmlElement
            For Each e In _node.ChildNodes.OfType(Of Xml.XmlElement)
                If e.Name = element AndAlso e.GetAttribute("n") = name Then Return e
            Next
            Return Nothing
        End Function

        Public Function Load(Of U)(name As String) As U
            Dim e = Find("v", name)
            If e Is Nothing Then Return Nothing
            Return Decode(e, GetType(U), Nothing)
        End Function

        Public Function GetList(name As String) As List(Of String)
            Return GetList(Of String)(name)
        End Function

        ''' <summary>
        ''' The list's items as U; an item's written type is first looked up in typeLibrary, keyed
        ''' by GetQualifiedName. Items whose LoadState dropped them are left out, and a list that
        ''' was not saved gives Nothing.
        ''' </summary>
        Public Function GetList(Of U)(name As String, Optional typeLibrary As Dictionary(Of String, Type) = Nothing) As List(Of U)
            Dim l = Find("l", name)
            If l Is Nothing Then Return Nothing
            Dim result As New List(Of U)
            For Each e In l.ChildNodes.OfType(Of Xml.XmlElement)
                Dim item = Decode(e, GetType(U), typeLibrary)
                If item IsNot Nothing Then result.Add(item)
            Next
            Return result
        End Function
    End Class

#End Region

End Class
