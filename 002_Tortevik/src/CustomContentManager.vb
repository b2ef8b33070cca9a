' Keeps the player's custom photos and custom jobs. It reads them from elements.txt,
' custom_jobs.xml and image files in a user data folder, turns the images into Direct3D textures,
' hands them out during play and writes everything back. Initialise must run first: it sets the
' folder path and builds TaskList, then LoadCustomAssets fills the shared CustomAssets and
' CustomOccupations dictionaries and attaches a texture to each photo. During a game,
' GetCustomSurvivor and GetCustomLocation draw from CustomAssets and record each pick in the used
' lists, which ClearGame empties. SaveCustomContent rewrites both files and every image from the
' in-memory state.
Imports System.IO
Imports SlimDX.Direct3D9
Imports SlimDX.Windows
Imports SlimDX.DirectInput
Imports SlimDX.DirectSound
Imports SlimDX
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.Text
Imports System.Xml

Public Class CustomContentManager

#Region "Variables"
    Private Shared ApplicationPath As String = Application.StartupPath
    ''' <summary>
    ''' Set by Initialise to the Custom folder under the user data path. Every file path in this
    ''' class is built from it, so Initialise must run before any load, save or folder creation.
    ''' </summary>
    Private Shared CustomContentPath As String = ""
    ''' <summary>
    ''' Only grows during a run and starts again at 0 on each launch, so GetValidFileName finds a
    ''' free name by probing rather than by remembering.
    ''' </summary>
    Private Shared FileNumberIncrement As Integer = 0

    ''' <summary>
    ''' Keyed by bare file name. An element added through AddNewCustomAsset(fileName) keeps the full
    ''' passed path in its Filename while its key is only the name part.
    ''' </summary>
    Public Shared CustomAssets As New Dictionary(Of String, CustomContentElement)
    ''' <summary>
    ''' Keyed "CustomJob0", "CustomJob1" and so on, in the order the jobs appear in custom_jobs.xml.
    ''' </summary>
    Public Shared CustomOccupations As New Dictionary(Of String, CustomOccupation)

    Private Shared _Initialised As Boolean = False
    Private Shared Property Initialised() As Boolean
        Get
            Return _Initialised
        End Get
        Set(ByVal value As Boolean)
            _Initialised = value
        End Set
    End Property
#Region "Gameplay"
    Private Shared _TaskList As Dictionary(Of String, TaskManager.Task)
    ''' <summary>
    ''' Filled by Initialise from the preloaded task set, with three tasks removed and three added.
    ''' </summary>
    Public Shared Property TaskList() As Dictionary(Of String, TaskManager.Task)
        Get
            Return _TaskList
        End Get
        Set(ByVal value As Dictionary(Of String, TaskManager.Task))
            _TaskList = value
        End Set
    End Property
    ''' <summary>
    ''' Each element is handed out at most once a game; ClearGame empties these lists for the next.
    ''' </summary>
    Private Shared UsedSurvivorElements As New List(Of CustomContentElement)
    Private Shared UsedLocationElements As New List(Of CustomContentElement)
#End Region
#End Region

#Region "Data Classes"
    ''' <summary>
    ''' One user-defined job, read from and written back to custom_jobs.xml. A child element missing
    ''' from the file leaves its default, for example an age range of 0 to 120 and Enabled True.
    ''' </summary>
    Public Class CustomOccupation
        Public Property Title() As String = ""
        Public Property RIASECPriorities() As New List(Of String)
        Public Property StatPriorities() As New List(Of String)
        Public Property MinimumEducation() As String = Nothing
        Public Property MinimumAge() As Integer = 0
        Public Property MaximumAge() As Integer = 120
        ''' <summary>
        ''' Keyed by the override's key attribute. Values pass through an Integer on load and
        ''' through CInt on save, so only whole numbers survive a round trip.
        ''' </summary>
        Public Property TaskEfficiencies() As New Dictionary(Of String, Single)
        Public Property Enabled() As Boolean = True

        Public Overrides Function ToString() As String
            Return Title
        End Function
    End Class
    ''' <summary>
    ''' One custom photo with its text, its kind and free-form options, stored as one
    ''' comma-separated line of elements.txt.
    ''' </summary>
    Public Class CustomContentElement

        Public Property Filename() As String = ""
        Public Property AssociatedText() As String = ""
        Public Property Texture() As TexturePlus
        Public Enum ContentTypes
            SurvivorPhoto
            LocationPhoto
        End Enum
        Public Property ContentType() As ContentTypes = ContentTypes.SurvivorPhoto

        ''' <summary>
        ''' String settings such as UseEveryGame, UseRandomly, LocationType, Gender or Age.
        ''' GetCustomSurvivor and the location methods read several keys by indexer, so the photos
        ''' they pick must carry those keys.
        ''' </summary>
        Public Property Options() As New Dictionary(Of String, String)

        Public Sub New()

        End Sub
        ''' <summary>
        ''' Parses "file,text,Type,key|value,key|value,". For example, "CustomImage0.png,First
        ''' Last,SurvivorPhoto,Gender|Female,Age|30," splits into six parts; the last is empty and
        ''' is skipped by the length check. The text field cannot hold a comma, because every comma
        ''' starts a new field.
        ''' </summary>
        Public Sub New(ByVal elementString As String)
            Dim data() As String = elementString.Split(",")
            If data.Length > 0 Then
                ' If there are fewer than three fields, the type name is unknown, an option has no
                ' "|", or an option key repeats, the error is reported. The fields set so far are
                ' kept, and the caller still adds the element.
                Try
                    Filename = data(0)
                    AssociatedText = data(1)
                    ContentType = [Enum].Parse(GetType(ContentTypes), data(2))
                    For d As Integer = 3 To data.Length - 1
                        If data(d).Length > 0 Then
                            Dim optionData() As String
                            optionData = data(d).Split("|")
                            Options.Add(optionData(0), optionData(1))
                        End If
                    Next
                Catch ex As Exception
                    MessageBox.Show("An error occurred while trying to read information from the custom data definition file. This file may have been altered outside of the game or has somehow become corrupted.", "Zafehouse: Diaries", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        End Sub

    End Class
#End Region

#Region "Main Functions"
    ''' <summary>
    ''' Creates the Custom and Mods folders under the user data path if they are missing;
    ''' CreateDirectory also makes any missing parent folders.
    ''' </summary>
    Public Shared Sub CreateCustomContentDirectory()
        If Directory.Exists(CustomContentPath) = False Then Directory.CreateDirectory(CustomContentPath)
        If Directory.Exists(DataManager.GameUserDataPath & "\Mods") = False Then Directory.CreateDirectory(DataManager.GameUserDataPath & "\Mods")
    End Sub
    ''' <summary>
    ''' Probes CustomImage0.png, CustomImage1.png and so on until a name is free both on disk and in
    ''' CustomAssets. Example: with the counter at 0 and CustomImage0.png on disk, the counter moves
    ''' to 1, CustomImage1.png is returned and the counter ends at 2, so the next call starts past
    ''' it.
    ''' </summary>
    Private Shared Function GetValidFileName() As String
        Do
            Dim name As String = "CustomImage" & FileNumberIncrement & ".png"
            FileNumberIncrement += 1
            If File.Exists(CustomContentPath & "\" & name) = False And CustomAssets.ContainsKey(name) = False Then Return name
        Loop
    End Function
    ''' <summary>
    ''' Loads a user-chosen image into a DXT5 texture in the default pool and registers it as a
    ''' SurvivorPhoto, the default type. On any failure the message is shown and Nothing is
    ''' returned.
    ''' </summary>
    Public Shared Function AddNewCustomAsset(ByVal fileName As String) As CustomContentElement
        Dim newElement As CustomContentElement

        Try

            newElement = New CustomContentElement
            newElement.Filename = fileName

            Using fileToRead As New FileStream(fileName, FileMode.Open)
                newElement.Texture = New TexturePlus(fileToRead, Format.Dxt5, Pool.Default, Usage.None)
            End Using

            ' Add throws when an asset with the same bare name already exists. That lands in the
            ' Catch, which disposes the texture just created, so nothing is registered.
            CustomAssets.Add(Path.GetFileName(fileName), newElement)

            Return newElement

        Catch ex As Exception
            If newElement IsNot Nothing AndAlso newElement.Texture IsNot Nothing Then newElement.Texture.Dispose()
            MessageBox.Show("An error occurred while trying to load this image. Please make sure it is a valid PNG or JPEG and try again.", "Zafehouse: Diaries", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Return Nothing

    End Function
    ''' <summary>
    ''' Registers a texture built in memory under a freshly generated file name. The image reaches
    ''' the disk only when SaveCustomContent runs. No return type is declared, so callers receive
    ''' Object.
    ''' </summary>
    Public Shared Function AddNewCustomAsset(ByVal texture As DX9Renderer.TexturePlus, ByVal text As String)

        Dim fileName As String = GetValidFileName()

        Dim newElement As New CustomContentElement With {
            .Filename = fileName,
            .AssociatedText = text,
            .Texture = texture
        }

        CustomAssets.Add(fileName, newElement)

        Return newElement

    End Function
    ''' <summary>
    ''' Order matters: the folders must exist before the definition files are read, and elements
    ''' must be in CustomAssets before textures are attached to them. A failure in one image shows a
    ''' message and leaves that element's Texture as Nothing. A failure anywhere else, such as
    ''' malformed XML, disposes the loaded textures and empties CustomAssets; CustomOccupations is
    ''' left as filled so far.
    ''' </summary>
    Public Shared Sub LoadCustomAssets()
        Try

            CreateCustomContentDirectory()
            ReadInCustomElements()
            ReadInCustomJobs()

            For Each element As CustomContentElement In CustomAssets.Values
                Dim elementPath As String = CustomContentPath & "\" & element.Filename
                If File.Exists(elementPath) Then
                    Try
                        ' Elements that already hold a texture, such as ones added earlier in the
                        ' session, keep it.
                        If element.Texture Is Nothing Then
                            ' Read through System.IO, which maps the Windows path under mono.
                            ' The Using releases the stream and the Bitmap, and with them the
                            ' file, so SaveCustomContent can later delete and rewrite it.
                            Using fs As New FileStream(elementPath, FileMode.Open, FileAccess.Read), bmp As Bitmap = Bitmap.FromStream(fs)
                                ' The bitmap is drawn unscaled into a DX9Renderer drawing surface,
                                ' and that surface is then converted into the texture, so the
                                ' texture has the bitmap's pixel size.
                                Dim bmpGraphic As Drawing.Graphics = DX9Renderer.CreateDrawableDX9Graphic(bmp.Size)
                                bmpGraphic.DrawImageUnscaled(bmp, New Point(0, 0))
                                element.Texture = DX9Renderer.FinaliseDrawableDX9Graphic(bmpGraphic)
                            End Using
                        End If
                    Catch ex As Exception
                        MessageBox.Show("An error occurred while trying to convert a custom image to a DirectX-compatible texture.", "Zafehouse: Diaries", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    ' The shared placeholder texture stands in for a missing image file.
                    ' SaveCustomContent and DeleteCustomAsset compare against it by reference, so
                    ' it is neither written out nor disposed by them.
                    element.Texture = InterfaceManager.TextureAssets("random_portrait.jpg")
                End If
            Next

        Catch ex As Exception
            For Each element As CustomContentElement In CustomAssets.Values
                If element.Texture IsNot Nothing Then
                    ' Textures that are already disposed are skipped, so Dispose is not called on
                    ' them a second time.
                    If element.Texture.Texture.Disposed = False Then element.Texture.Dispose()
                End If
            Next
            CustomAssets.Clear()
            MessageBox.Show("An error occurred while trying to read information from the custom data definition file ('" & ex.Message & "'). This file may have been altered outside of the game or has somehow become corrupted.", "Zafehouse: Diaries", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Expects a custom_jobs root whose job children have an optional enabled attribute and the
    ''' children title, education, min_age, max_age, riasec, stats and task_overrides. Child names
    ''' not in that list are ignored.
    ''' </summary>
    Private Shared Sub ReadInCustomJobs()
        If File.Exists(CustomContentPath & "\custom_jobs.xml") Then
            Dim checkDoc As New XmlDocument
            ' With no resolver, external DTDs and entities referenced by the file are not fetched
            ' while it loads.
            checkDoc.XmlResolver = Nothing
            checkDoc.Load(CustomContentPath & "\custom_jobs.xml")

            ' Takes the first custom_jobs element anywhere in the document. If there is none, the
            ' loop below throws, and LoadCustomAssets reports it.
            Dim jobsElement As XmlElement = checkDoc.SelectSingleNode("//custom_jobs")

            Dim jobIncrement As Integer = 0
            For Each jobNode As XmlElement In jobsElement
                Dim job As New CustomOccupation
                If jobNode.HasAttribute("enabled") Then
                    ' Convert.ToBoolean accepts "True" or "False" in any letter case, which
                    ' matches what job.Enabled.ToString writes on save.
                    job.Enabled = Convert.ToBoolean(jobNode.Attributes("enabled").Value)
                Else : job.Enabled = True
                End If
                For Each dataNode As XmlElement In jobNode
                    Dim value As String = dataNode.InnerText
                    Select Case dataNode.Name
                        Case "title"
                            job.Title = value
                        Case "education"
                            job.MinimumEducation = value
                        Case "min_age"
                            job.MinimumAge = CInt(value)
                        Case "max_age"
                            job.MaximumAge = CInt(value)
                        Case "riasec"
                            ' Pieces are trimmed and empty ones dropped, so the trailing comma
                            ' written on save is harmless. For example, "Realistic, Social,"
                            ' becomes two entries.
                            Dim values() As String = value.Split(",")
                            For Each priority As String In values
                                priority = priority.Trim
                                If priority.Length > 0 Then job.RIASECPriorities.Add(priority)
                            Next
                        Case "stats"
                            Dim values() As String = value.Split(",")
                            For Each priority As String In values
                                priority = priority.Trim
                                If priority.Length > 0 Then job.StatPriorities.Add(priority)
                            Next
                        Case "task_overrides"
                            For Each efficiencyNode As XmlElement In dataNode.ChildNodes
                                Dim key As String = efficiencyNode.Attributes("key").Value
                                ' The parsed Single is converted to Integer, so a fractional value
                                ' is rounded (1.6 becomes 2) before it is stored back as a Single.
                                Dim efficiency As Integer = CSng(efficiencyNode.InnerText)
                                ' A key repeated within one job's overrides makes Add throw, which
                                ' aborts the whole load.
                                job.TaskEfficiencies.Add(key, efficiency)
                            Next
                    End Select
                Next
                CustomOccupations.Add("CustomJob" & jobIncrement.ToString, job)
                jobIncrement += 1
            Next

        End If
    End Sub
    ''' <summary>
    ''' Opens the file read-only. Returning from inside the Using still closes the stream after the
    ''' texture is built.
    ''' </summary>
    Public Shared Function LoadImage(ByVal fileName As String) As TexturePlus
        Using fileToRead As New FileStream(fileName, FileMode.Open, FileAccess.Read)
            Return New TexturePlus(fileToRead, Format.Dxt5, Pool.Default, Usage.None)
        End Using
    End Function
    ''' <summary>
    ''' Reads one element per line. A line whose file name is already a key is skipped, so the first
    ''' occurrence wins over later ones and over assets added earlier in the session.
    ''' </summary>
    Private Shared Sub ReadInCustomElements()
        If File.Exists(CustomContentPath & "\elements.txt") Then
            Using reader As New StreamReader(CustomContentPath & "\elements.txt")
                Dim element As String = reader.ReadLine
                While element IsNot Nothing
                    Dim custom As New CustomContentElement(element)
                    If CustomAssets.ContainsKey(custom.Filename) = False Then CustomAssets.Add(custom.Filename, custom)
                    element = reader.ReadLine
                End While
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Rewrites elements.txt from scratch, not appending. For each element it also deletes the
    ''' image file and exports the current texture, so the disk copy matches what is in memory. It
    ''' then rebuilds custom_jobs.xml. Any exception stops the rest of the save and shows a single
    ''' message.
    ''' </summary>
    Public Shared Sub SaveCustomContent()
        Try
            Using writer As New StreamWriter(CustomContentPath & "\elements.txt", False)
                For Each element In CustomAssets.Values
                    Dim line As New StringBuilder
                    line.Append(element.Filename)
                    line.Append(",")
                    line.Append(element.AssociatedText)
                    line.Append(",")
                    line.Append(element.ContentType.ToString)
                    line.Append(",")
                    ' Each option is written as key|value followed by a comma, so every line ends
                    ' with a comma. The constructor skips that final empty field when the line is
                    ' read back.
                    For Each key In element.Options.Keys
                        line.Append(key)
                        line.Append("|")
                        line.Append(element.Options(key))
                        line.Append(",")
                    Next
                    writer.WriteLine(line.ToString)

                    If element.Filename IsNot Nothing AndAlso element.Filename.Length > 0 Then
                        ' The old file is deleted before TextureToFile writes the new one. This
                        ' relies on LoadCustomAssets having released its handle on the file.
                        If File.Exists(CustomContentPath & "\" & element.Filename) Then File.Delete(CustomContentPath & "\" & element.Filename)
                    End If
                    If element.Texture IsNot Nothing Then
                        ' Elements backed by the shared placeholder get no file written, because
                        ' the comparison is by reference.
                        If element.Texture IsNot InterfaceManager.TextureAssets("random_portrait.jpg") Then DX9Renderer.TextureToFile(element.Texture, CustomContentPath & "\" & element.Filename)
                    End If
                Next
            End Using

            ' The whole document is built in memory and written only at the end, so a failure
            ' while building leaves the old custom_jobs.xml untouched.
            Dim xmlDoc As New XmlDocument
            Dim xmlElement As XmlElement = xmlDoc.CreateElement("custom_jobs")
            xmlDoc.AppendChild(xmlElement)

            For Each job As CustomOccupation In CustomOccupations.Values
                Dim jobNode As XmlElement = xmlDoc.CreateElement("job")
                xmlElement.AppendChild(jobNode)

                Dim xmlAttribute As XmlAttribute = xmlDoc.CreateAttribute("enabled")
                xmlAttribute.Value = job.Enabled.ToString
                jobNode.Attributes.Append(xmlAttribute)

                Dim titleElement As XmlElement = xmlDoc.CreateElement("title")
                titleElement.InnerText = job.Title
                jobNode.AppendChild(titleElement)

                Dim education As XmlElement = xmlDoc.CreateElement("education")
                education.InnerText = job.MinimumEducation
                jobNode.AppendChild(education)

                Dim minAge As XmlElement = xmlDoc.CreateElement("min_age")
                minAge.InnerText = job.MinimumAge.ToString
                jobNode.AppendChild(minAge)
                Dim maxAge As XmlElement = xmlDoc.CreateElement("max_age")
                maxAge.InnerText = job.MaximumAge.ToString
                jobNode.AppendChild(maxAge)

                Dim riasec As XmlElement = xmlDoc.CreateElement("riasec")
                For Each priority As String In job.RIASECPriorities
                    ' Each priority is followed by a comma, matching the trim-and-drop parsing in
                    ' ReadInCustomJobs.
                    riasec.InnerText &= priority & ","
                Next
                jobNode.AppendChild(riasec)

                Dim [overrides] As XmlElement = xmlDoc.CreateElement("task_overrides")
                For Each key As String In job.TaskEfficiencies.Keys
                    ' CInt rounds the stored Single, and the result is turned into a string for
                    ' the node text.
                    Dim efficiency As String = CInt(job.TaskEfficiencies(key))
                    Dim efficiencyNode As XmlElement = xmlDoc.CreateElement("override")
                    Dim xmlAttribute2 As XmlAttribute = xmlDoc.CreateAttribute("key")
                    xmlAttribute2.Value = key
                    efficiencyNode.Attributes.Append(xmlAttribute2)
                    efficiencyNode.InnerText = efficiency
                    [overrides].AppendChild(efficiencyNode)
                Next
                jobNode.AppendChild([overrides])

                Dim stats As XmlElement = xmlDoc.CreateElement("stats")
                For Each priority As String In job.StatPriorities
                    stats.InnerText &= priority & ","
                Next
                jobNode.AppendChild(stats)
            Next

            ' The existing file is deleted first, and then the new document is saved in its place.
            If File.Exists(CustomContentPath & "\" & "custom_jobs.xml") Then File.Delete(CustomContentPath & "\" & "custom_jobs.xml")
            xmlDoc.Save(CustomContentPath & "\" & "custom_jobs.xml")

        Catch ex As Exception
            MessageBox.Show("An error occurred while trying to save custom content.", "Zafehouse: Diaries", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Must run before any other member is used, and the path must be set before LoadCustomAssets
    ''' builds paths from it. Remove does nothing for a key that is absent, while each Add throws if
    ''' its key is already in the preloaded set.
    ''' </summary>
    Public Shared Sub Initialise()
        CustomContentPath = DataManager.GameUserDataPath & "\Custom"

        TaskList = EventsManager.PreloadExternalAssemblies()
        TaskList.Remove("Rest")
        TaskList.Remove("DinnerParty")
        TaskList.Remove("LeaveTown")

        ' The three added tasks are bare Task objects; only their Gerund is set.
        TaskList.Add("Investigate", New TaskManager.Task)
        TaskList("Investigate").Gerund = "Investigating"
        TaskList.Add("Assault", New TaskManager.Task)
        TaskList("Assault").Gerund = "Assaulting"
        TaskList.Add("Breach", New TaskManager.Task)
        TaskList("Breach").Gerund = "Breaching"

        LoadCustomAssets()
    End Sub
    ''' <summary>
    ''' A "Use in every game" photo comes back in the next game.
    ''' </summary>
    Public Shared Sub ClearGame()
        UsedSurvivorElements.Clear()
        UsedLocationElements.Clear()
    End Sub
    ''' <summary>
    ''' Throws if the key is not present. The texture is disposed unless it is the shared
    ''' placeholder. The image file on disk is left alone, because SaveCustomContent only touches
    ''' the files of elements still listed.
    ''' </summary>
    Public Shared Sub DeleteCustomAsset(ByVal key As String)
        Dim assetToRemove As CustomContentElement = CustomAssets(key)
        CustomAssets.Remove(key)
        If assetToRemove.Texture IsNot InterfaceManager.TextureAssets("random_portrait.jpg") Then assetToRemove.Texture.Dispose()
    End Sub
    ''' <summary>
    ''' None means no unused candidates. Random means only UseRandomly ones remain. MustUse means at
    ''' least one unused UseEveryGame item exists.
    ''' </summary>
    Public Enum AvailableState
        None
        Random
        MustUse
    End Enum
    ''' <summary>
    ''' Returns MustUse as soon as any unused UseEveryGame survivor photo is found, whatever its
    ''' position. Example: one random photo followed by one every-game photo gives MustUse, not
    ''' Random.
    ''' </summary>
    Public Shared Function AreCustomSurvivorsAvailable() As AvailableState
        Dim outcome As AvailableState = AvailableState.None
        For Each element As CustomContentElement In CustomAssets.Values
            If UsedSurvivorElements.Contains(element) = False Then
                If element.ContentType = CustomContentElement.ContentTypes.SurvivorPhoto Then
                    If element.Options.ContainsKey("UseEveryGame") Then Return AvailableState.MustUse
                    If element.Options.ContainsKey("UseRandomly") Then outcome = AvailableState.Random
                End If
            End If
        Next
        Return outcome
    End Function
    Public Shared Function AreCustomLocationsAvailable(ByVal bType As LocationManager.LocationTypes) As AvailableState
        Dim outcome As AvailableState = AvailableState.None
        For Each element As CustomContentElement In CustomAssets.Values
            If UsedLocationElements.Contains(element) = False Then
                ' AndAlso means only location photos are asked for LocationType, so survivor
                ' photos need not carry that key; every location photo must have it, though, or
                ' the indexer throws. The value is compared with the enum member's name.
                If element.ContentType = CustomContentElement.ContentTypes.LocationPhoto AndAlso element.Options("LocationType") = bType.ToString Then
                    If element.Options.ContainsKey("UseEveryGame") Then Return AvailableState.MustUse
                    If element.Options.ContainsKey("UseRandomly") Then outcome = AvailableState.Random
                End If
            End If
        Next
        Return outcome
    End Function
    ''' <summary>
    ''' The first unused UseEveryGame photo that matches is returned at once. Otherwise one of the
    ''' matching UseRandomly photos is picked. The returned photo is marked used and its texture's
    ''' AssetName is set to the file name. Returns Nothing when no photo matches.
    ''' </summary>
    Public Shared Function GetCustomLocation(ByVal bType As LocationManager.LocationTypes) As TexturePlus
        Dim randomElements As New List(Of CustomContentElement)
        For Each element As CustomContentElement In CustomAssets.Values
            If element.ContentType = CustomContentElement.ContentTypes.LocationPhoto Then
                If UsedLocationElements.Contains(element) = False Then
                    If element.Options("LocationType") = bType.ToString Then
                        If element.Options.ContainsKey("UseEveryGame") Then
                            element.Texture.AssetName = element.Filename
                            UsedLocationElements.Add(element)
                            Return element.Texture
                        ElseIf element.Options.ContainsKey("UseRandomly") Then
                            randomElements.Add(element)
                        End If
                    End If
                End If
            End If
        Next
        If randomElements.Count > 0 Then
            Dim element As CustomContentElement = randomElements(RND.Next(0, randomElements.Count - 1))
            UsedLocationElements.Add(element)
            element.Texture.AssetName = element.Filename
            Return element.Texture
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Every-game photos always take priority. A random photo enters the pool only if it passes a
    ''' Roll(10) check, so the method can return Nothing even when unused random photos exist. The
    ''' chosen photo is marked used before the survivor is built.
    ''' </summary>
    Public Shared Function GetCustomSurvivor() As SurvivorManager.Survivor
        Dim survivorElements As New List(Of CustomContentElement)
        Dim randomElements As New List(Of CustomContentElement)
        Dim selectedElement As CustomContentElement = Nothing
        For Each element As CustomContentElement In CustomAssets.Values
            If element.ContentType = CustomContentElement.ContentTypes.SurvivorPhoto And UsedSurvivorElements.Contains(element) = False Then
                If element.Options.ContainsKey("UseEveryGame") Then
                    survivorElements.Add(element)
                ElseIf element.Options.ContainsKey("UseRandomly") Then
                    If GameManager.Functions.Roll(10) Then randomElements.Add(element)
                End If
            End If
        Next
        If survivorElements.Count > 0 Then
            selectedElement = survivorElements(RND.Next(0, survivorElements.Count - 1))
        ElseIf randomElements.Count > 0 Then
            selectedElement = randomElements(RND.Next(0, randomElements.Count - 1))
        End If
        If selectedElement IsNot Nothing Then
            UsedSurvivorElements.Add(selectedElement)
            Dim CustomSurvivor As New SurvivorManager.Survivor

            ' From here on, Gender, Occupation, Education, Wealth, Ancestry, Orientation and
            ' VAWGMod are read by indexer and must be present; Age is needed unless RandomAge is
            ' True. A value outside the listed cases leaves that property at the Survivor default.
            Select Case selectedElement.Options("Gender")
                Case "Male"
                    CustomSurvivor.Gender = SurvivorManager.Gender.Male
                Case "Female"
                    CustomSurvivor.Gender = SurvivorManager.Gender.Female
                Case "Random"
                    CustomSurvivor.Gender = GameManager.Functions.GetRandomFromEnum(GetType(SurvivorManager.Gender))
            End Select

            If selectedElement.Options.ContainsKey("RandomName") AndAlso CBool(selectedElement.Options("RandomName")) = True Then
                SurvivorManager.GenerateNameForSurvivor(CustomSurvivor, True, False)
            Else
                ' Splits on single spaces. "A B C" gives FirstName "A" and LastName "B", and the
                ' third word is dropped. A single word gets a one-space LastName.
                Dim nameArray() As String = selectedElement.AssociatedText.Split(" ")
                If nameArray.Length > 0 Then
                    CustomSurvivor.FirstName = nameArray(0)
                    If nameArray.Length > 1 Then
                        CustomSurvivor.LastName = nameArray(1)
                    Else
                        CustomSurvivor.LastName = " "
                    End If
                Else
                    SurvivorManager.GenerateNameForSurvivor(CustomSurvivor, True, False)
                End If
            End If
            If selectedElement.Options.ContainsKey("RandomAge") AndAlso CBool(selectedElement.Options("RandomAge")) = True Then
                CustomSurvivor.Age = SurvivorManager.GetNormalisedAge()
            Else
                ' The option string is converted to the Age type implicitly, so a non-numeric
                ' value throws here.
                CustomSurvivor.Age = selectedElement.Options("Age")
            End If
            ' A named occupation is used only if it exists in the database. Otherwise a random
            ' valid occupation is chosen for the survivor as built so far, with gender, name and
            ' age set but education and wealth not yet.
            If SurvivorManager.OccupationsDatabase.ContainsKey(selectedElement.Options("Occupation")) AndAlso selectedElement.Options("Occupation") <> "Random" Then
                CustomSurvivor.Occupation = SurvivorManager.OccupationsDatabase(selectedElement.Options("Occupation"))
            Else
                Dim list As List(Of String) = SurvivorManager.GetValidOccupationNames(CustomSurvivor)
                CustomSurvivor.Occupation = SurvivorManager.OccupationsDatabase(list(RND.Next(0, list.Count - 1)))
            End If
            Select Case selectedElement.Options("Education")
                Case "Uneducated"
                    CustomSurvivor.Education = SurvivorManager.EducationLevels.Uneducated
                Case "High school"
                    CustomSurvivor.Education = SurvivorManager.EducationLevels.HighSchool
                Case "University"
                    CustomSurvivor.Education = SurvivorManager.EducationLevels.University
                Case "Random"
                    CustomSurvivor.Education = SurvivorManager.GetRandomEducationLevel()
            End Select
            ' Wealth comes after education because the random case takes the chosen education
            ' level.
            Select Case selectedElement.Options("Wealth")
                Case "Rich"
                    CustomSurvivor.Wealth = SurvivorManager.WealthLevels.Rich
                Case "Middle-class"
                    CustomSurvivor.Wealth = SurvivorManager.WealthLevels.MiddleClass
                Case "Poor"
                    CustomSurvivor.Wealth = SurvivorManager.WealthLevels.Poor
                Case "Random"
                    CustomSurvivor.Wealth = SurvivorManager.GetRandomWealth(CustomSurvivor.Education)
            End Select
            ' The option strings hold positions 1 to 6, which map to the six Ancestries members in
            ' the order listed here.
            Select Case selectedElement.Options("Ancestry")
                Case "Ancestry 1"
                    CustomSurvivor.Ancestry = SurvivorManager.Ancestries.African
                Case "Ancestry 2"
                    CustomSurvivor.Ancestry = SurvivorManager.Ancestries.CentralAndSouthAsian
                Case "Ancestry 3"
                    CustomSurvivor.Ancestry = SurvivorManager.Ancestries.EastAsian
                Case "Ancestry 4"
                    CustomSurvivor.Ancestry = SurvivorManager.Ancestries.European
                Case "Ancestry 5"
                    CustomSurvivor.Ancestry = SurvivorManager.Ancestries.MiddleEastern
                Case "Ancestry 6"
                    CustomSurvivor.Ancestry = SurvivorManager.Ancestries.NativeAmerican
                Case "Random"
                    CustomSurvivor.Ancestry = GameManager.Functions.GetRandomFromEnum(GetType(SurvivorManager.Ancestries))
            End Select
            Select Case selectedElement.Options("Orientation")
                Case "Straight"
                    CustomSurvivor.SexualOrientation = SurvivorManager.SexualOrientations.Straight
                Case "Gay"
                    CustomSurvivor.SexualOrientation = SurvivorManager.SexualOrientations.Gay
                Case "Random"
                    If RND.Next(1, 100) <= 9 Then
                        CustomSurvivor.SexualOrientation = SurvivorManager.SexualOrientations.Gay
                    Else
                        CustomSurvivor.SexualOrientation = SurvivorManager.SexualOrientations.Straight
                    End If
            End Select
            ' Personality and the four statistics are copied from the occupation, so the
            ' occupation must be set first. VAWGMod then adds 1 to a single base value.
            CustomSurvivor.Personality = New SurvivorManager.SurvivorPersonality(CustomSurvivor.Occupation.RIASEC.Realistic, CustomSurvivor.Occupation.RIASEC.Investigative, CustomSurvivor.Occupation.RIASEC.Artistic, CustomSurvivor.Occupation.RIASEC.Social, CustomSurvivor.Occupation.RIASEC.Enterprising, CustomSurvivor.Occupation.RIASEC.Conventional)
            CustomSurvivor.Statistics = New SurvivorManager.Survivor.SurvivorStatistics(CustomSurvivor.Occupation.Statistics.Vigour.Full, CustomSurvivor.Occupation.Statistics.Acumen.Full, CustomSurvivor.Occupation.Statistics.Wits.Full, CustomSurvivor.Occupation.Statistics.Grit.Full, CustomSurvivor)
            Select Case selectedElement.Options("VAWGMod")
                Case "Strong"
                    CustomSurvivor.Statistics.Vigour.BaseValue += 1
                Case "Perceptive"
                    CustomSurvivor.Statistics.Acumen.BaseValue += 1
                Case "Smart"
                    CustomSurvivor.Statistics.Wits.BaseValue += 1
                Case "Resilient"
                    CustomSurvivor.Statistics.Grit.BaseValue += 1
                Case "Random"
                    CustomSurvivor.Statistics(RND.Next(0, CustomSurvivor.Statistics.Count - 1)).BaseValue += 1
            End Select
            ' When the photo has no real texture, a stock portrait is searched for in stages:
            ' first with the current traits, then with every ancestry in random order without
            ' repeats, then with up to 1024 rerolls of gender, age and ancestry, and finally the
            ' placeholder. These stages can override the ancestry, gender and age that the options
            ' asked for.
            If selectedElement.Texture Is Nothing Or selectedElement.Texture Is InterfaceManager.TextureAssets("random_portrait.jpg") Then
                Dim portraitbool As Boolean = False
                CustomSurvivor.LoadingSurvivorPortraitTexture = InterfaceManager.GetValidSurvivorPortrait(CustomSurvivor)
                If CustomSurvivor.LoadingSurvivorPortraitTexture Is Nothing Then
                    portraitbool = True
                    ' Each failed ancestry is removed from the list, so this loop runs at most
                    ' once per Ancestries member.
                    Dim ancestryList As New List(Of SurvivorManager.Ancestries)(CType([Enum].GetValues(GetType(SurvivorManager.Ancestries)), IEnumerable(Of SurvivorManager.Ancestries)))
                    Do While ancestryList.Count > 0
                        CustomSurvivor.Ancestry = ancestryList(RND.Next(0, ancestryList.Count - 1))
                        CustomSurvivor.LoadingSurvivorPortraitTexture = InterfaceManager.GetValidSurvivorPortrait(CustomSurvivor)
                        If CustomSurvivor.LoadingSurvivorPortraitTexture IsNot Nothing Then Exit Do
                        ancestryList.Remove(CustomSurvivor.Ancestry)
                    Loop
                End If
                If CustomSurvivor.LoadingSurvivorPortraitTexture Is Nothing Then
                    portraitbool = True
                    ' The success check sits at the top of the body, so the loop exits on the pass
                    ' after a portrait is found.
                    For seed As Integer = 1 To 1024
                        If CustomSurvivor.LoadingSurvivorPortraitTexture IsNot Nothing Then Exit For
                        CustomSurvivor.Gender = GameManager.Functions.GetRandomFromEnum(GetType(SurvivorManager.Gender))
                        CustomSurvivor.Age = SurvivorManager.GetNormalisedAge()
                        CustomSurvivor.Ancestry = GameManager.Functions.GetRandomFromEnum(GetType(SurvivorManager.Ancestries))
                        CustomSurvivor.LoadingSurvivorPortraitTexture = InterfaceManager.GetValidSurvivorPortrait(CustomSurvivor)
                        portraitbool = True
                    Next
                End If
                If CustomSurvivor.LoadingSurvivorPortraitTexture Is Nothing Then
                    CustomSurvivor.LoadingSurvivorPortraitTexture = InterfaceManager.TextureAssets("random_portrait.jpg")
                    portraitbool = True
                End If
                ' Stock portraits are recorded as "-1", while the photo branch below stores the
                ' element's Filename.
                CustomSurvivor.UserCustomTextureFileName = "-1"
                If portraitbool Then
                End If
            Else
                ' The survivor shares the element's texture object; no new texture is made.
                CustomSurvivor.LoadingSurvivorPortraitTexture = selectedElement.Texture
                CustomSurvivor.UserCustomTextureFileName = selectedElement.Filename
            End If

            Return CustomSurvivor
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' Returns True if any job is enabled or any survivor photo has either use option. Location
    ''' photos are not considered. No return type is declared, so the Boolean comes back as Object.
    ''' </summary>
    Public Shared Function IsCustomContentBeingUsed()
        For Each job In CustomOccupations.Values
            If job.Enabled Then Return True
        Next
        For Each element In CustomAssets.Values
            If element.ContentType = CustomContentElement.ContentTypes.SurvivorPhoto Then
                If element.Options.ContainsKey("UseEveryGame") Or element.Options.ContainsKey("UseRandomly") Then Return True
            End If
        Next
        Return False
    End Function
#End Region
End Class
