' Keeps the game's shared survivor state: living, dead and pooled survivors, injuries,
' relationships, occupations, move groups and item pools, all as shared fields. It also fills the
' occupation database, first from the bundled jobs XML and then from custom occupations that
' override entries of the same name. It generates survivor attributes: a bounded random age, names
' and gender, wealth weighted by education, stat adjustments and the closest-matching occupation.
' It turns a survivor's portrait and token into the tinted, polaroid-framed and splatted textures
' stored on the survivor.
Imports System.Drawing.Imaging
Imports Extensions
Imports System.Xml
Imports System.Security.Cryptography
Imports System.Text
Imports System.Runtime.InteropServices
Imports Tortevik.GameManager.Enumerations
Imports Tortevik.GameManager
Imports Tortevik.SurvivorManager
Imports Tortevik.DiseaseManager
Imports System.Xml.XPath

''' <summary>
''' Handles the core survivor classes and their management.
''' </summary>
''' <remarks></remarks>
Partial Public Class SurvivorManager
    Public Shared Survivors As New SurvivorManager.SurvivorCollection
    Public Shared DeadSurvivors As New List(Of DeadSurvivor)

    ''' <summary>
    ''' The survivor pool to generate survivors from
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared SurvivorPool As New SurvivorManager.SurvivorCollection

    Public Shared InjuryDatabase As New Dictionary(Of String, Injury)
    Public Shared Relationships As New RelationshipCollection
    Public Shared FatalInjuryValue As Integer = -1

    ' occupations
    Public Shared OccupationsDatabase As New Dictionary(Of String, Occupation)

    Public Shared ShowLastInitial As Boolean = False

    Public Shared SurvivorsLivingLastTurn As New SurvivorCollection

    Private Shared _SuppressGeneratedSurvivorDeathMessages As Boolean = False
    Public Shared Property SuppressGeneratedSurvivorDeathMessages() As Boolean
        Get
            Return _SuppressGeneratedSurvivorDeathMessages
        End Get
        Set(ByVal value As Boolean)
            _SuppressGeneratedSurvivorDeathMessages = value
        End Set
    End Property
    Public Shared Event OnSurvivorDeath As OnSurvivorDeathEventHandler
    Public Shared Event OnNewSurvivorAccepted As OnNewSurvivorAcceptedEventHandler
    Public Shared Event OnNewSurvivorRejected As OnNewSurvivorRejectedEventHandler
    Public Shared Event OnNewSurvivorBiographyCreated As OnNewSurvivorBiographyCreatedEventHandler
    Public Shared Event OnNewSurvivorRelationshipCreated As OnNewSurvivorRelationshipCreatedEventHandler
    Public Shared Event OnNewSurvivorItemsCreated As OnNewSurvivorItemsCreatedEventHandler

    ' this is set by the triel class upon a death roll and passed to the on survivor death event
    Private Shared _DeathRollSurvivorStrings As New Dictionary(Of Survivor, String)
    ''' <summary>
    ''' Keyed by the survivor object itself. The setter swaps in a whole new dictionary, so any
    ''' reference taken from the getter earlier keeps pointing at the old one.
    ''' </summary>
    Public Shared Property DeathRollSurvivorStrings() As Dictionary(Of Survivor, String)
        Get
            Return _DeathRollSurvivorStrings
        End Get
        Set(ByVal value As Dictionary(Of Survivor, String))
            _DeathRollSurvivorStrings = value
        End Set
    End Property

    ' starting survivor moving squads - used to keep track of temporary squads for new survivors
    Public Shared SurvivorMoveGroups As New List(Of SurvivorGroup)

    ''' <summary>
    ''' Item collections keyed by location, one per location that has an entry.
    ''' </summary>
    Public Shared SurvivorItemPools As New Dictionary(Of LocationManager.Location, ItemCollection)

    Private Shared PendingAddSurvivorMoveGroups As New List(Of SurvivorGroup)

    Public Shared StoredRelationshipScoresForNewSurvivor As New Dictionary(Of Survivor, Single)

#Region "Functions"

    ''' <summary>
    ''' Converts a custom occupation into an Occupation. An unrecognised MinimumEducation string
    ''' leaves Education at the Occupation's default value.
    ''' </summary>
    Public Shared Function CustomJobToOccupation(ByVal co As CustomContentManager.CustomOccupation) As Occupation
        Dim returnValue As New Occupation

        With returnValue
            .Name = co.Title
            .MinimumAge = co.MinimumAge
            .MaximumAge = co.MaximumAge
            Select Case co.MinimumEducation
                Case "Uneducated"
                    .Education = EducationLevels.Uneducated
                Case "High school"
                    .Education = EducationLevels.HighSchool
                Case "University"
                    .Education = EducationLevels.University
            End Select

            'set RIASEC
            ' stupid way to do this, but whatever
            Dim RIASEClist() As Integer = {3, 2, 1}
            ' The first three RIASEC priorities get weights 3, 2 and 1, and every type not listed
            ' stays 0. For example, priorities Social, Realistic, Artistic give R=2, I=0, A=1,
            ' S=3, E=0, C=0. If a type is repeated, the later, lower weight overwrites the earlier
            ' one. RIASECPriorities must hold at least three entries.
            Dim RIASEClistSubSet() As Integer
            RIASEClistSubSet = {0, 0, 0, 0, 0, 0}
            For i = 0 To 2
                Dim currentPersonalityType As String = co.RIASECPriorities(i)
                Select Case currentPersonalityType
                    Case "Realistic"
                        RIASEClistSubSet(0) = RIASEClist(i)
                    Case "Investigative"
                        RIASEClistSubSet(1) = RIASEClist(i)
                    Case "Artistic"
                        RIASEClistSubSet(2) = RIASEClist(i)
                    Case "Social"
                        RIASEClistSubSet(3) = RIASEClist(i)
                    Case "Enterprising"
                        RIASEClistSubSet(4) = RIASEClist(i)
                    Case "Conventional"
                        RIASEClistSubSet(5) = RIASEClist(i)
                End Select
            Next
            .RIASEC = New SurvivorPersonality(RIASEClistSubSet(0), RIASEClistSubSet(1), RIASEClistSubSet(2), RIASEClistSubSet(3), RIASEClistSubSet(4), RIASEClistSubSet(5))

            'work out base stats
            Dim StatRange() As Integer = {2, 5, 7, 10}
            ' Each stat priority is an index into StatRange, so it must be 0 to 3. At most four
            ' priorities fit, and any stat without one keeps 2. Priorities {3, 0, 1, 2} give the
            ' statistics 10, 2, 5, 7 in constructor order.
            Dim StatList() As Integer = {2, 2, 2, 2}

            For i = 0 To co.StatPriorities.Count - 1
                StatList(i) = StatRange(CInt(co.StatPriorities(i)))
            Next

            .Statistics = New SurvivorManager.Survivor.SurvivorStatistics(StatList(0), StatList(1), StatList(2), StatList(3))

            .IsCustom = True
            .ExcludeFromGame = Not co.Enabled ' necessary because the custom check box is oppositional

            ' Task efficiencies are copied across as integer overrides keyed the same way.
            For Each key In co.TaskEfficiencies.Keys
                .TaskOverrides.Add(key, CInt(co.TaskEfficiencies(key)))
            Next

        End With


        Return returnValue
    End Function

    ''' <summary>
    ''' A custom occupation replaces any loaded occupation with the same name. LoadJobs does nothing
    ''' once the database holds entries, so this must run after LoadJobs. Run earlier, it would stop
    ''' the XML jobs from ever loading.
    ''' </summary>
    Public Shared Sub LoadCustomJobs()
        For Each CustomJob As CustomContentManager.CustomOccupation In CustomContentManager.CustomOccupations.Values
            Dim convertedCustomJob = CustomJobToOccupation(CustomJob)

            ' Removing before adding turns the Dictionary.Add into an overwrite and avoids the
            ' duplicate-key exception.
            If OccupationsDatabase.ContainsKey(convertedCustomJob.Name) Then OccupationsDatabase.Remove(convertedCustomJob.Name)
            OccupationsDatabase.Add(convertedCustomJob.Name, convertedCustomJob)
            DebugManager.Log.Write("Added custom occupation """ & convertedCustomJob.Name & """ to jobs database.", False)
        Next
    End Sub

    Public Shared Sub LoadJobs()
        Dim justTitle() As String = {"33-2011.01", _
                                    "53-2012.00", _
                                    "19-2012.00", _
                                    "53-2021.00", _
                                    "49-3052.00", _
                                    "29-1066.00", _
                                    "27-3043.05", _
                                    "25-2031.00", _
                                    "41-4011.00", _
                                    "43-6014.00"}

        Dim justRealName() As String = {"Firefighter", _
                                    "Pilot", _
                                    "Physicist", _
                                    "Air Traffic Controller", _
                                    "Mechanic", _
                                    "Psychiatrist", _
                                    "Author", _
                                    "High-school teacher", _
                                    "Salesperson", _
                                    "Secretary"}

        Dim duplicateList As New Dictionary(Of String, String)

        ' Loading happens only into an empty database, so repeated calls are no-ops.
        If OccupationsDatabase.Count = 0 Then

            'load direct from XML
            Dim document As New XmlDocument
            ' The XML comes from DataManager, and each "job" child of the root element becomes one
            ' Occupation.
            document.LoadXml(DataManager.GetString("xml/jobs.xml"))

            Dim nodes As XmlNode = document.SelectSingleNode("//root")

            For Each node As XmlElement In nodes.ChildNodes
                If node.Name = "job" Then

                    Dim newJob As New Occupation
                    Dim includeInResults As Boolean = True ' default to true for all occupations

                    For Each Job As XmlElement In node.ChildNodes
                        Dim ItemValue = Job.InnerText
                        Select Case Job.Name
                            Case "title"
                                ' A title fills the name only while no name is set yet. A
                                ' simple_title replaces it whatever the element order, unless its
                                ' value is "TBC". If simple_title comes first, a later title is
                                ' ignored.
                                If newJob.Name.Length = 0 Then
                                    newJob.Name = ItemValue
                                End If
                            Case "onet_code"
                                If duplicateList.ContainsKey(ItemValue) Then
                                    includeInResults = True
                                    newJob.Name = duplicateList(ItemValue)
                                    Exit Select
                                End If
                            Case "simple_title"
                                If ItemValue <> "TBC" Then
                                    ' Double-quote characters are stripped from the simple title.
                                    newJob.Name = ItemValue.Replace(Chr(34), "")
                                End If
                            Case "education_level"
                                ' 0=dropout 1=highschool 2=uni
                                Select Case CInt(ItemValue)
                                    Case 0
                                        newJob.Education = EducationLevels.Uneducated
                                    Case 1
                                        newJob.Education = EducationLevels.HighSchool
                                    Case 2
                                        newJob.Education = EducationLevels.University
                                End Select
                            Case "min_age_requirement"
                                newJob.MinimumAge = CInt(ItemValue)
                            Case "max_age_requirement"
                                newJob.MaximumAge = CInt(ItemValue)
                            Case "short_riasec"
                                Dim r, i, a, s, e, c As Integer
                                ' Child elements are matched by the first letter of their name,
                                ' ignoring case. Empty text counts as 0, and a missing letter
                                ' leaves its score at 0.
                                For Each PersonalityItem As XmlElement In Job
                                    ItemValue = PersonalityItem.InnerText
                                    If ItemValue.Length = 0 Then ItemValue = "0"
                                    Select Case PersonalityItem.Name.Substring(0, 1).ToLower
                                        Case "r"
                                            r = Convert.ToInt32(ItemValue)
                                        Case "i"
                                            i = Convert.ToInt32(ItemValue)
                                        Case "a"
                                            a = Convert.ToInt32(ItemValue)
                                        Case "s"
                                            s = Convert.ToInt32(ItemValue)
                                        Case "e"
                                            e = Convert.ToInt32(ItemValue)
                                        Case "c"
                                            c = Convert.ToInt32(ItemValue)
                                    End Select
                                Next
                                newJob.RIASEC = New SurvivorPersonality(r, i, a, s, e, c)
                            Case "vawg_stats_norm"
                                Dim v, a, w, g As Integer
                                For Each StatItem As XmlElement In Job
                                    ItemValue = StatItem.InnerText
                                    If ItemValue.Length = 0 Then ItemValue = "0"
                                    Select Case StatItem.Name.Substring(0, 1).ToLower
                                        Case "v"
                                            ' Source values are divided by 10 and rounded away
                                            ' from zero, so 45 becomes 5 and 64 becomes 6.
                                            v = CInt(Math.Round(Convert.ToInt32(ItemValue) / 10, MidpointRounding.AwayFromZero))
                                        Case "a"
                                            a = CInt(Math.Round(Convert.ToInt32(ItemValue) / 10, MidpointRounding.AwayFromZero))
                                        Case "w"
                                            w = CInt(Math.Round(Convert.ToInt32(ItemValue) / 10, MidpointRounding.AwayFromZero))
                                        Case "g"
                                            g = CInt(Math.Round(Convert.ToInt32(ItemValue) / 10, MidpointRounding.AwayFromZero))
                                    End Select
                                Next
                                newJob.Statistics = New Survivor.SurvivorStatistics(v, a, w, g)
                        End Select


                    Next

                    If includeInResults Then
                        ' A later job with the same final name replaces the earlier one.
                        If OccupationsDatabase.ContainsKey(newJob.Name) Then OccupationsDatabase.Remove(newJob.Name)
                        OccupationsDatabase.Add(newJob.Name, newJob)
                        DebugManager.Log.Write("Added occupation """ & newJob.Name & """ to jobs database.", False)
                    End If
                End If
            Next

        End If

    End Sub
    Public Shared MaximumSurvivors As Integer = 5
    ''' <summary>
    ''' The mean is (100 - 1) / 2 = 49.5, which VB's Integer conversion rounds to even, giving 50.
    ''' The SD is 100 / 2 = 50.
    ''' </summary>
    Public Shared Function GetNormalisedAge() As Integer
        Dim minimumAge As Integer = 1
        Dim maximumAge As Integer = 100
        Dim meanAge As Integer = (maximumAge - minimumAge) / 2
        Dim SD As Integer = maximumAge / 2

        ' Create one based on normal distribution
        Dim newAge As Integer = 0
        Do
            ' Draws are repeated until one lands strictly between 20 and 66, so the result is
            ' always in the range 21 to 65 inclusive.
            newAge = Lerp(minimumAge, maximumAge, RND.NextNormal(meanAge, SD))
        Loop Until newAge > 20 And newAge < 66

        Return newAge
    End Function

    ''' <summary>
    ''' Generates new survivor relationships.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub InitialiseSurvivorRelationships()
        ' Every ordered pair of distinct survivors gets a relationship unless Relationships.Item
        ' already returns one for that pair. Calling this again only adds missing pairs, for
        ' example after new survivors join.
        For Each s In Survivors
            For Each otherSurvivor In Survivors
                If Not s Is otherSurvivor And Relationships.Item(s, otherSurvivor) Is Nothing Then
                    Dim newRelationship As New Relationship(s, otherSurvivor)
                    Relationships.Add(newRelationship)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Scores each occupation by the sum of absolute differences over the four stats' Full values
    ''' and over the personality entries. The first occupation enumerated is always taken. A later
    ''' one replaces it only if it is strictly lower on both sums, so best (6, 4) against candidate
    ''' (5, 7) is kept. The result depends on dictionary order, and it is Nothing when the database
    ''' is empty.
    ''' </summary>
    Public Shared Function MatchSurvivorWithOccupation(ByVal s As SurvivorManager.Survivor) As Occupation
        Dim bestMatch As Occupation = Nothing
        Dim bestPersonalityDiscrepancy As Integer = 0
        Dim bestStatDiscrepancy As Integer = 0
        'cycle through occupation database
        For Each o In OccupationsDatabase.Values
            'check if personality and stats are within a certain range, if so, nominate this occupation.
            Dim statdiff As Integer = 0
            Dim personalitydiff As Integer = 0

            statdiff = statdiff + Math.Abs(s.Statistics.Vigour.Full - o.Statistics.Vigour.Full)
            statdiff = statdiff + Math.Abs(s.Statistics.Acumen.Full - o.Statistics.Acumen.Full)
            statdiff = statdiff + Math.Abs(s.Statistics.Wits.Full - o.Statistics.Wits.Full)
            statdiff = statdiff + Math.Abs(s.Statistics.Grit.Full - o.Statistics.Grit.Full)

            ' o.RIASEC is indexed in step with s.Personality, so it must have at least as many
            ' entries.
            For i = 0 To s.Personality.Count - 1
                personalitydiff = personalitydiff + Math.Abs(s.Personality(i) - o.RIASEC(i))
            Next
            If bestMatch Is Nothing Or (statdiff < bestStatDiscrepancy And personalitydiff < bestPersonalityDiscrepancy) Then
                bestMatch = o
                bestStatDiscrepancy = statdiff
                bestPersonalityDiscrepancy = personalitydiff
            End If
        Next

        Return bestMatch
    End Function

    ''' <summary>
    ''' Tweaks the stats of a survivor
    ''' </summary>
    ''' <param name="newSurvivor"></param>
    ''' <remarks></remarks>
    Private Shared Sub TweakSurvivorVAWGStats(ByRef newSurvivor As SurvivorManager.Survivor)
        ' Adjusts the stats of the first two scoreboard positions and one more chosen by
        ' Core.RND.Next(2, 3), by a random offset. Each new value comes from the Full score at
        ' that position and is written back as that stat's BaseValue.
        Const maximumStatBuff As Integer = 1
        Const maximumStatNerf As Integer = 1

        'determine highest, median, lowest
        Dim ScoreBoard As New Tortevik.GameManager.Collections.ScoreCollection(Of Integer)
        ScoreBoard.SortMode = GameManager.Collections.SortModes.Descending
        For i As Integer = 0 To newSurvivor.Statistics.Count - 1
            ScoreBoard.Add(i, newSurvivor.Statistics(i).Full)
        Next

        'coeff up the scores as part of high median low stat sorting.
        'check age
        Dim ageOver45 As Boolean = False
        ' Age 45 itself counts as over 45 here.
        If newSurvivor.Age >= 45 Then
            ageOver45 = True
        End If

        For i = 0 To 2
            Dim Top As Integer = 0
            Dim Bottom As Integer = 0
            Dim ScoreBoardPosition As Integer = i

            Select Case i
                Case 0 'top stat
                    Top = maximumStatBuff
                    Bottom = maximumStatNerf
                    ' At 45 and over, the highest stat gets Top 0. The offset is drawn as
                    ' Core.RND.Next(-Bottom, Top), so Top is its upper bound.
                    If ageOver45 Then
                        Top = 0
                    End If
                Case 1 'middle stat
                    Top = maximumStatBuff
                    Bottom = maximumStatNerf
                    ' At 45 and over, the middle stat's Top becomes 0 and its Bottom widens from 1
                    ' to 2.
                    If ageOver45 Then
                        Top = 0
                        Bottom = 2
                    End If
                Case 2 'lowest stat
                    ' The lowest-ranked pass uses bounds -2 and 2, and at 45 and over the upper
                    ' bound drops to 1.
                    Top = 2
                    Bottom = 2
                    'lowest stat can be boosted further if the age is over 45
                    If ageOver45 Then Top = 1
                    ScoreBoardPosition = Core.RND.Next(2, 3)
            End Select


            ' The adjusted score is bounded by 1 and 10 before being cast back to Integer.
            Dim newScore As Integer = Clamp(Of Single)(ScoreBoard.GetScoreAtIndex(ScoreBoardPosition) + Core.RND.Next(-Bottom, Top), 10, 1)
            newSurvivor.Statistics(ScoreBoard.GetItemAtIndex(ScoreBoardPosition)).BaseValue = newScore

        Next


    End Sub

    ''' <summary>
    ''' Takes a portrait for a survivor and creates all the needed photos from it.
    ''' </summary>
    ''' <param name="s"></param>
    ''' <param name="portrait"></param>
    ''' <remarks></remarks>
    Public Shared Sub ConfigurePhotosForSurvivor(ByVal s As Survivor, ByVal portrait As DX9Renderer.TexturePlus)
        Dim GrayScale As DX9Renderer.TexturePlus
        Dim Sepia As DX9Renderer.TexturePlus
        ' The label is the first name plus the last name's first letter and a dot. A blank last
        ' name leaves just the first name and a trailing space.
        Dim lastInitial As String = s.LastName
        If lastInitial.Trim.Length = 0 Then
            lastInitial = ""
        Else
            lastInitial = lastInitial.Substring(0, 1) & "."
        End If

        With s
            'lists
            .RenderedSurvivorPortrait = InterfaceManager.CreatePhotoTexture(portrait, .Name & " " & lastInitial, DX9Renderer.ShaderEffect.Polaroid)
            ' we need to build these grayscale and sepias.

            DX9Renderer.StartDrawing()
            DX9Renderer.DrawCoordinates.Clear()
            DX9Renderer.DrawToGraphics(portrait, portrait.GetBounds, New Point(0, 0))
            GrayScale = DX9Renderer.EndDrawing(portrait.GetBounds, DX9Renderer.ShaderEffect.Grayscale)

            DX9Renderer.StartDrawing()
            DX9Renderer.DrawCoordinates.Clear()
            DX9Renderer.DrawToGraphics(portrait, portrait.GetBounds, New Point(0, 0))
            Sepia = DX9Renderer.EndDrawing(portrait.GetBounds, DX9Renderer.ShaderEffect.Sepia)

            ' The polaroid grayscale and sepia photos are built from the intermediate textures
            ' made just above.
            .RenderedSurvivorPortraitGrayScale = InterfaceManager.CreatePhotoTexture(GrayScale, .Name & " " & lastInitial, DX9Renderer.ShaderEffect.Polaroid)
            .RenderedSurvivorPortraitSepia = InterfaceManager.CreatePhotoTexture(Sepia, .Name & " " & lastInitial, DX9Renderer.ShaderEffect.Polaroid)

            For i As Integer = 0 To 2
                'for some reason, if GC runs in the middle of this, it will mangle the data - errors, memory access errors, etc.
                Dim targetSplat As New List(Of DX9Renderer.TexturePlus)
                Select Case i
                    Case 0
                        targetSplat.Add(InterfaceManager.TextureAssets("bsplat_01.png"))
                    Case 1
                        targetSplat.Add(InterfaceManager.TextureAssets("bsplat_01.png"))
                        targetSplat.Add(InterfaceManager.TextureAssets("bsplat_02.png"))
                    Case 2
                        targetSplat.Add(InterfaceManager.TextureAssets("bsplat_01.png"))
                        targetSplat.Add(InterfaceManager.TextureAssets("bsplat_02.png"))
                        targetSplat.Add(InterfaceManager.TextureAssets("bsplat_03.png"))
                End Select
                ' Splat lists gain one entry per pass, so index 0 has one splat, index 1 has two
                ' and index 2 has three, in the same order across all four lists.
                .RenderedSurvivorSplatPortraits.Add(InterfaceManager.CreatePhotoTexture(portrait, .Name & " " & lastInitial, DX9Renderer.ShaderEffect.Polaroid, targetSplat))
                .RenderedSurvivorSplatPortraitsTreated.Add(InterfaceManager.CreatePhotoTexture(portrait, .Name & " " & lastInitial, DX9Renderer.ShaderEffect.Polaroid, targetSplat, 128))
                .RenderedSurvivorSplatPortraitsGrayScale.Add(InterfaceManager.CreatePhotoTexture(GrayScale, .Name & " " & lastInitial, DX9Renderer.ShaderEffect.Polaroid, targetSplat, 200))
                .RenderedSurvivorSplatPortraitsSepia.Add(InterfaceManager.CreatePhotoTexture(Sepia, .Name & " " & lastInitial, DX9Renderer.ShaderEffect.Polaroid, targetSplat, 200))
            Next

        End With
        ' The intermediate textures are disposed only after every CreatePhotoTexture call that
        ' uses them.
        GrayScale.Dispose()
        Sepia.Dispose()
    End Sub

    ''' <summary>
    ''' Creates a set of tokens - a colour, red and gray scale.
    ''' </summary>
    ''' <param name="s"></param>
    ''' <remarks></remarks>
    Public Shared Sub ConfigureTokensForSurvivor(ByVal s As Survivor)
        'create
        With s
            ' TokenTexture must already be set. Its gray and red-tinted copies are each rendered
            ' in their own drawing pass.
            DX9Renderer.StartDrawing()
            DX9Renderer.DrawToGraphics(.TokenTexture, .TokenTexture.GetBounds, New Point(0, 0))
            .GrayScaleTokenTexture = DX9Renderer.EndDrawing(.TokenTexture.GetBounds, DX9Renderer.ShaderEffect.Grayscale)

            DX9Renderer.StartDrawing()
            DX9Renderer.DrawToGraphics(.TokenTexture, .TokenTexture.GetBounds, New Point(0, 0))
            .RedScaleTokenTexture = DX9Renderer.EndDrawing(.TokenTexture.GetBounds, DX9Renderer.ShaderEffect.Redtint)
        End With
    End Sub

    Public Shared Sub GenerateNameForSurvivor(ByRef s As Survivor, Optional ByVal useGender As Boolean = False, Optional ByVal dontAdd As Boolean = False)
        With s
            ' The loop repeats until it gets a first name not already in GeneratedNames, or one of a
            ' sex whose first names have all been used.
            Do
                ' gen is the sex code passed to the name generator. With useGender it is -1 for a
                ' male survivor and 0 otherwise. AllFirstNamesUsed receives gen <> 0, which is
                ' True for -1.
                Dim gen As Integer = RND.Next(0, 1)
                If useGender Then
                    If s.Gender = Gender.Male Then
                        gen = -1
                    Else
                        gen = 0
                    End If
                End If
                .FirstName = RandomNameGenerator.GenerateRandomFirstName(gen)
                ' A new last name is drawn on every pass, so it is never checked against earlier
                ' names.
                .LastName = RandomNameGenerator.GenerateRandomLastName()
                If Not RandomNameGenerator.GeneratedNames.Contains(.FirstName) OrElse RandomNameGenerator.AllFirstNamesUsed(gen <> 0) Then
                    ' With dontAdd the name is not recorded, so later calls may produce the same
                    ' first name again.
                    If Not dontAdd Then RandomNameGenerator.GeneratedNames.Add(.FirstName)
                    Exit Do
                End If
            Loop
            ' Without useGender, gender is derived from the name: male if the first name is in the
            ' male list, otherwise female.
            If Not useGender Then
                If RandomNameGenerator.RandomFirstNamesM.Contains(.FirstName) Then
                    .Gender = Gender.Male
                Else
                    .Gender = Gender.Female
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Builds a weighted list holding each wealth level (0, 1, 2) as many times as its chance. High
    ''' school gives [0,0,0,1,1,1,1,1,2,2], ten entries, and an index is drawn from Core.RND.Next(0,
    ''' 9). WealthLevels values 0 to 2 must line up with these positions. An education level outside
    ''' the three cases leaves all chances 0 and the list empty.
    ''' </summary>
    Public Shared Function GetRandomWealth(ByVal educationLevel As EducationLevels) As WealthLevels
        'check education level
        Dim masterList As New List(Of WealthLevels)
        Dim chances(2) As Integer
        Select Case educationLevel
            Case EducationLevels.Uneducated
                chances(0) = 5
                chances(1) = 4
                chances(2) = 1
            Case EducationLevels.HighSchool
                chances(0) = 3
                chances(1) = 5
                chances(2) = 2
            Case EducationLevels.University
                chances(0) = 1
                chances(1) = 5
                chances(2) = 4
        End Select

        For i = 0 To 2
            For j = 1 To chances(i)
                masterList.Add(CType(i, WealthLevels))
            Next
        Next

        Return masterList(RND.Next(0, masterList.Count - 1))
    End Function

    ''' <summary>
    ''' Picks from the three education levels using the same index draw as GetRandomWealth,
    ''' RND.Next(0, Count - 1).
    ''' </summary>
    Public Shared Function GetRandomEducationLevel() As EducationLevels
        'check education level
        Dim masterList As New List(Of EducationLevels)

        masterList.Add(EducationLevels.Uneducated)
        masterList.Add(EducationLevels.HighSchool)
        masterList.Add(EducationLevels.University)

        Return masterList(RND.Next(0, masterList.Count - 1))
    End Function
#End Region

End Class
