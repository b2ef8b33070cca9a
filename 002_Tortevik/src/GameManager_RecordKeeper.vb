' Keeps the game's running statistics and turns them into the end-of-game summary. Named integer
' counters live in Values and change through SetValue and its helpers. Per-object scores live in
' ScoreCollections, keyed by name; each is a ScoreCollection that re-sorts on Add with the highest
' score first. SaveState writes both dictionaries as pipe-delimited lists, and LoadState adds them
' back into the same shared dictionaries. At the end of a game, CompileGameStatistics clears
' FinalGameStatistics and refills it in section order from the counters, the score boards and the
' four ExternalFunctions delegates. FinalStatisticsToString then renders that dictionary as text.
Partial Public Class GameManager

    ''' <summary>
    ''' SaveState is the only instance member; everything else is shared, so every RecordKeeper
    ''' instance sees the same counters and boards.
    ''' </summary>
    Public Class RecordKeeper

        ''' <summary>Key graph search object</summary>
        Private Shared Matcher As New System.Text.RegularExpressions.Regex("\[(.+?)\|(.+?)\]")

        ''' <summary>
        ''' Chooses how SetValue merges an incoming number into a stored counter; Add is SetValue's
        ''' default.
        ''' </summary>
        Public Enum ValueActions As Integer
            Overwrite = 0
            Add = 1
            Subtract = 2
            ''' <summary>
            ''' Keeps a running maximum: with 4 stored, passing 7 stores 7 and passing 3 leaves 4.
            ''' </summary>
            OverwriteIfGreater = 3
        End Enum

        ''' <summary>External functions for gathering stats - gets around circular referencing</summary>
        Public Class ExternalFunctions

            ''' <summary>
            ''' Each delegate returns label/value rows, which CompileGameStatistics copies into
            ''' FinalGameStatistics through FoldResults.
            ''' </summary>
            Public Delegate Function ExternalStatisticsDelegate() As Dictionary(Of String, String)

            ''' <summary>
            ''' CompileGameStatistics invokes all four delegates without a null check, so each must
            ''' be assigned before it runs.
            ''' </summary>
            Public Shared Property ItemStatistics As ExternalStatisticsDelegate
            Public Shared Property RelationshipStatistics As ExternalStatisticsDelegate
            Public Shared Property CombatStatistics As ExternalStatisticsDelegate
            Public Shared Property HousekeepingStatistics As ExternalStatisticsDelegate

        End Class

        ''' <summary>Current collection of values</summary>
        Private Shared Property Values As New Dictionary(Of String, Integer)
        ''' <summary>
        ''' The first AddScore(Of T) call for a name fixes that collection's element type.
        ''' Collections rebuilt by LoadState hold only Survivor, Location or String elements,
        ''' because GameCollectionFromXML builds only those.
        ''' </summary>
        Private Shared Property ScoreCollections As New Dictionary(Of String, GameManager.Collections.IGameCollection)
        ''' <summary>
        ''' Keys that start with @ are section headers with an empty value; CompileGameStatistics
        ''' adds each header just before the rows of its section.
        ''' </summary>
        Public Shared Property FinalGameStatistics As New Dictionary(Of String, String)
        ''' <summary>
        ''' GetAverageDifficultyOfVerb searches each entry for [VERB|...] and [DIFFICULTY|...]
        ''' tokens.
        ''' </summary>
        Private Shared Property CombatActivities As New List(Of String)

        ''' <summary>System value list that can be used to store system based values and pass across code states. These values are not saved in saved games and should be considered to be internal only.</summary>
        Public Shared Property CustomValues As New Dictionary(Of String, Object)

        ''' <summary>Creates key values for easy searching</summary>
        ''' <param name="key">Key value to be stored</param>
        ''' <param name="value">Value to be stored</param>
        ''' <returns>Key value pair as [KEY|VALUE]</returns>
        Private Shared Function CreateKeyValue(key As String, value As String) As String

            ' Only the key is upper-cased, which matches the upper-cased token pattern that
            ' SetToken builds; for example, key limb and value Arm give [LIMB|Arm].
            Return "[" & key.ToUpper & "|" & value & "]"

        End Function

        ''' <summary>
        ''' Renders one participant of a combat event as a [KEY|VALUE] token, or as the bare value
        ''' when valueOnly is set. The survivor and zombie branches ignore valueOnly and always give
        ''' the token form. A type not listed falls through every Case and yields an empty string.
        ''' </summary>
        Private Shared Function ProcessCombatObject(ByVal combatObject As Object, Optional ByVal valueOnly As Boolean = False) As String

            Dim result As New System.Text.StringBuilder

            If combatObject Is Nothing Then
                If valueOnly Then
                    result.Append("NULL")
                Else
                    result.Append(CreateKeyValue("NULL", "NULL"))
                End If
            Else

                ' Select Case True runs the first Case whose TypeOf test holds.
                Select Case True

                    Case TypeOf (combatObject) Is SurvivorManager.Survivor
                        Dim survivor As SurvivorManager.Survivor = DirectCast(combatObject, SurvivorManager.Survivor)
                        result.Append(CreateKeyValue("survivor", survivor.FirstName & " " & survivor.LastName))

                    Case TypeOf (combatObject) Is ZombieManager.Zombie
                        result.Append(CreateKeyValue("zombie", "Zombie"))

                    Case TypeOf (combatObject) Is ItemManager.Item
                        Dim gItem As ItemManager.Item = DirectCast(combatObject, ItemManager.Item)

                        If valueOnly Then
                            result.Append(gItem.Name)
                        Else
                            result.Append(CreateKeyValue("item", gItem.Name))
                        End If

                    Case TypeOf (combatObject) Is ZombieManager.Zombie.DamageResult

                        Dim dr As ZombieManager.Zombie.DamageResult = DirectCast(combatObject, ZombieManager.Zombie.DamageResult)
                        Dim resValue As String = ""

                        ' A miss, or a result that lists no affected limbs, reads as Miss.
                        ' Otherwise only the first affected limb is named, even when several were
                        ' hit.
                        If dr Is Nothing OrElse dr.Missed OrElse dr.AffectedLimbs.Count = 0 Then
                            resValue = "Miss"
                        Else
                            resValue = dr.AffectedLimbs(0).DamagedLimb.Name
                        End If

                        If valueOnly Then
                            result.Append(resValue)
                        Else
                            result.Append(CreateKeyValue("limb", resValue))
                        End If

                    Case TypeOf (combatObject) Is String
                        If valueOnly Then
                            result.Append(combatObject.ToString())
                        Else
                            result.Append(CreateKeyValue("STRING", combatObject.ToString))
                        End If
                End Select

            End If

            'Final processing
            Return result.ToString()

        End Function

        ''' <summary>
        ''' Date.ToBinary packs the game time and its DateTimeKind into one 64-bit number, which
        ''' Date.FromBinary can turn back into the same date.
        ''' </summary>
        Private Shared Function GenerateTimestamp() As String
            Return "[TIMESTAMP|" & GameState.Time.Now.ToBinary & "]"
        End Function

        Public Shared Sub AddCombatActivity(ByVal sourceObject As Object,
                                            ByVal actionVerb As String,
                                            ByVal targetObject As Object,
                                            ByVal withObject As Object,
                                            ByVal resultObject As Object,
                                            ByVal difficulty As Integer,
                                            ByVal roll As Integer)

        End Sub

        ''' <summary>
        ''' Replaces the shared Matcher with a pattern for one upper-cased token. The token goes in
        ''' as raw regex text, so characters such as . or | inside it act as pattern syntax. After
        ''' any GetTokenValue call, Matcher holds the last token searched rather than the general
        ''' pattern it starts with.
        ''' </summary>
        Private Shared Sub SetToken(ByVal token As String)
            Matcher = New System.Text.RegularExpressions.Regex("\[(" & token.ToUpper & ")\|(.+?)\]")
        End Sub

        ''' <summary>
        ''' Finds the first [TOKEN|value] in query and converts the value text to T with
        ''' Convert.ChangeType. If nothing matches it returns Nothing, which is 0 for Integer. Text
        ''' that does not convert, such as [DIFFICULTY|abc] read as Integer, throws.
        ''' </summary>
        Private Shared Function GetTokenValue(Of T)(ByVal token As String, query As String) As T
            SetToken(token)
            Dim tm As System.Text.RegularExpressions.Match = Matcher.Match(query)

            If tm IsNot Nothing AndAlso tm.Success Then

                ' Group 2 is the value. The lazy .+? stops it at the first ] after the pipe.
                Dim gTokenValue As T = Convert.ChangeType(tm.Groups(2).Value, GetType(T))
                Return gTokenValue

            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Averages the difficulty over every logged activity whose verb matches, ignoring case.
        ''' </summary>
        Public Shared Function GetAverageDifficultyOfVerb(actionVerb As String) As Integer

            'Extract key values
            Dim pTotal As Single = 0
            Dim pCount As Single = 0

            For Each activity As String In CombatActivities

                'Get verb string value for the activity - do not reprocess object unless it is a match
                Dim av As String = GetTokenValue(Of String)("verb", activity)
                If av IsNot Nothing AndAlso av.ToLower = actionVerb.ToLower Then

                    Dim adi As Integer = GetTokenValue(Of Integer)("difficulty", activity)
                    ' Nothing compared with an Integer is 0, so this skips both a missing
                    ' difficulty token and a real difficulty of 0.
                    If adi <> Nothing Then

                        pTotal += adi
                        pCount += 1

                    End If
                End If
            Next

            ' Returns 0 when nothing matched. For example, difficulties 40 and 55 average 47.5,
            ' and CInt rounds half to even, giving 48.
            If pCount = 0 Then Return 0 Else Return CInt(pTotal / pCount)

        End Function

        ''' <summary>
        ''' Creates the counter at 0 on first use, then merges value in as valueAction says.
        ''' </summary>
        Public Shared Sub SetValue(ByVal valueName As String, ByVal value As Integer, Optional ByVal valueAction As ValueActions = ValueActions.Add)

            ' Nothing stored in an Integer dictionary is 0, so a first Add of 5 gives 5 and a
            ' first Subtract of 5 gives -5.
            If Not Values.ContainsKey(valueName) Then Values.Add(valueName, Nothing)

            Select Case valueAction
                Case ValueActions.Add
                    Values(valueName) += value
                Case ValueActions.Subtract
                    Values(valueName) -= value
                Case ValueActions.Overwrite
                    Values(valueName) = value
                Case ValueActions.OverwriteIfGreater
                    ' Since a new counter starts at 0, a first OverwriteIfGreater with a negative
                    ' value leaves it at 0.
                    If value > Values(valueName) Then Values(valueName) = value
            End Select
        End Sub

        ''' <summary>Increments specified value by 1</summary>
        ''' <param name="valueName">Value to be incremented</param>
        Public Shared Sub IncrementValue(ByVal valueName As String)
            SetValue(valueName, 1)
        End Sub

        ''' <summary>Decrements specified value by 1</summary>
        ''' <param name="valueName">Value to be decremented</param>
        Public Shared Sub DecrementValue(ByVal valueName As String)
            SetValue(valueName, 1, ValueActions.Subtract)
        End Sub

        ''' <summary>Prepares a value for averaging - hidden counter is used to track original count of all values sent here</summary>
        ''' <param name="valueName">Value to be recorded</param>
        Public Shared Sub AddToAverageValue(ByVal valueName As String, ByVal value As Integer)
            ' The sum goes under valueName and the sample count under a hidden _AverageCount_ key;
            ' calls with 60 and 90 store 150 and 2.
            SetValue(valueName, value)
            IncrementValue("_AverageCount_" & valueName)
        End Sub

        ''' <summary>Returns the average of the current set</summary>
        ''' <param name="valueName">Value to be averaged</param>
        Public Shared Function GetAverageValue(ByVal valueName As String) As Single

            'Return zero if value was not found in the first place.
            If Values.ContainsKey("_AverageCount_" & valueName) Then

                ' The / operator divides as floating point, so a sum of 5 over a count of 2
                ' returns 2.5, and 150 over 2 returns 75.
                Dim val_sum As Integer = GetValue(valueName)
                Dim val_cnt As Integer = GetValue("_AverageCount_" & valueName)
                Return CSng(val_sum / val_cnt)

            End If

            Return 0
        End Function

        ''' <summary>Returns the value stored under value, returns 0 if not found</summary>
        ''' <param name="valueName">Value to be retrieved</param>
        Public Shared Function GetValue(ByVal valueName As String) As Integer
            ' Reading an unknown name inserts it with 0, so a plain lookup also creates a key that
            ' SaveState will write out.
            If Not Values.ContainsKey(valueName) Then Values.Add(valueName, Nothing)

            Return Values(valueName)
        End Function

        ''' <summary>
        ''' Returns the average value in a score collection
        ''' </summary>
        ''' <returns>Average score value or 0 if key is not found</returns>
        Public Shared Function GetAverageScore(ByVal scoreName As String) As Single
            ' Unlike GetValue, an unknown name returns 0 without creating anything.
            If ScoreCollections.ContainsKey(scoreName) Then
                Return ScoreCollections(scoreName).GetAverageScore
            Else
                Return 0
            End If
        End Function

        ''' <summary>Adds a score to the current value</summary>
        ''' <param name="scoreName">Scorename to be added</param>
        ''' <param name="obj">Score bound to the object</param>
        ''' <param name="score">Score bound to the object</param>
        Public Shared Sub AddScore(Of T)(ByVal scoreName As String, ByVal obj As T, ByVal score As Single)
            If Not ScoreCollections.ContainsKey(scoreName) Then
                ScoreCollections.Add(scoreName, New GameManager.Collections.ScoreCollection(Of T))
            End If

            ' Throws InvalidCastException if this name was first used with a different T, or if it
            ' came back from a load with another element type.
            Dim thisCollection As GameManager.Collections.ScoreCollection(Of T) = DirectCast(ScoreCollections(scoreName), GameManager.Collections.ScoreCollection(Of T))

            'Increment current value if present, otherwise add it first
            If thisCollection.Contains(obj) Then
                ' Reads the first entry equal to obj and writes the sum to every equal entry. The
                ' indexer setter does not re-sort, so FirstItem keeps the order from the last Add
                ' or Sort.
                thisCollection(obj) += score
            Else
                ' Add re-sorts straight away, so the new entry takes its place by score at once.
                thisCollection.Add(obj, score)
            End If
        End Sub

        ''' <summary>
        ''' Writes two lists. Values holds name|number lines. Scores holds name|collection text, and
        ''' the collection text itself is Type|id^score|id^score|..., which is why LoadState splits
        ''' scores only at the first pipe.
        ''' </summary>
        Public Sub SaveState(ByRef saver As DataManager.ObjectSaver)

            'Save values
            saver.StartList("Values")
            For Each vKey In Values.Keys
                saver.AddToList(vKey & "|" & Values(vKey))
            Next
            saver.EndList()

            'Save scores
            saver.StartList("Scores")
            For Each vKey In ScoreCollections.Keys
                ' Survivor and Location elements are written as their index in the current
                ' AllSurvivors or AllLocations list.
                saver.AddToList(vKey & "|" & ScoreCollections(vKey).ToXML)
            Next
            saver.EndList()

        End Sub

        ''' <summary>
        ''' Adds into the existing shared dictionaries; Dictionary.Add throws on a name that is
        ''' already present, so they must not already hold the loaded names.
        ''' </summary>
        Public Shared Sub LoadState(ByRef loader As DataManager.ObjectLoader(Of RecordKeeper))

            'Load values into dictionary
            For Each Item As String In loader.GetList("Values")
                ' Counter names must not contain a pipe, because the line is split on it.
                Values.Add(Item.Split("|")(0), Convert.ToInt32(Item.Split("|")(1)))
            Next

            'Load score collection into dictionary
            For Each Item As String In loader.GetList("Scores")
                Dim vCollection As String = Item.Split("|")(0)
                ' Everything after the first pipe goes whole to GameCollectionFromXML. That
                ' function looks survivors and locations up by index, so those lists must already
                ' be restored in their saved order.
                ScoreCollections.Add(vCollection, GameManager.Collections.GameCollectionFromXML(Item.Substring(Item.IndexOf("|") + 1)))
            Next

        End Sub

        ''' <summary>
        ''' Builds the end-screen text from FinalGameStatistics. For each header it appends one
        ''' Highlight to highlights, positioned by character offset into the text. Header keys lose
        ''' their @; other rows render as key: value.
        ''' </summary>
        Public Shared Function FinalStatisticsToString(ByRef highlights As List(Of Widget.Highlight)) As String
            Dim res As New System.Text.StringBuilder

            For Each item In FinalGameStatistics.Keys

                Dim value As String = FinalGameStatistics(item)

                If item.StartsWith("@") Then

                    Dim hdr As String = item.Substring(1)
                    ' A blank line separates a header from the previous section, but none is added
                    ' before the first header.
                    If res.Length > 0 Then res.AppendLine()

                    ' The offset is taken after the separator and before the header is appended,
                    ' so it starts at the header's first character and covers its length.
                    Dim hl As New Widget.Highlight(res.Length, hdr.Length, Color.DarkRed, Color.DarkRed, Nothing, Nothing)
                    res.AppendLine(hdr)
                    res.AppendLine()

                    highlights.Add(hl)

                Else

                    res.Append(item)
                    res.Append(": ")

                    ' Values with no fraction, or with a .00 fraction, show as whole numbers with
                    ' group separators; others show two decimals. For example, 1234.00 gives 1,234
                    ' and 12.5 gives 12.50. Values with a suffix, such as the accuracy percentage,
                    ' fail IsNumeric and are shown as stored.
                    If IsNumeric(value) Then
                        Dim fVal As Single = Convert.ToSingle(value)
                        If value.Contains(".00") Or Not value.Contains(".") Then
                            value = fVal.ToString("n0")
                        Else
                            value = fVal.ToString("n2")
                        End If
                    End If

                    res.AppendLine(value)


                End If
            Next
            Return res.ToString()
        End Function

        ''' <summary>
        ''' A missing key reads as the string 0 rather than Nothing.
        ''' </summary>
        Public Shared Function TryGetFinalStatisticsValue(ByVal key As String) As String
            If FinalGameStatistics.ContainsKey(key) Then
                Return FinalGameStatistics(key)
            Else
                Return "0"
            End If
        End Function

        ''' <summary>
        ''' Formats only days and hours and drops minutes: 1 day, 5 hours and 40 minutes gives "1
        ''' day, 5 hours", and anything under an hour gives an empty string.
        ''' </summary>
        Private Shared Function TimeSpanToString(ts As System.TimeSpan) As String
            Dim d As Integer = ts.Days
            Dim h As Integer = ts.Hours
            Dim res As String = ""
            If d > 0 Then
                res &= d.ToString & " day"
                If d <> 1 Then res &= "s"
            End If
            If h > 0 Then
                If res.Length > 0 Then res &= ", "
                res &= h.ToString & " hour"
                If h <> 1 Then res &= "s"
            End If
            Return res
        End Function

        ''' <summary>
        ''' Rebuilds the summary from scratch, in the order the sections are shown. CustomValues is
        ''' not cleared and its image keys are added with Add, so those keys must be absent before
        ''' this runs.
        ''' </summary>
        Public Shared Sub CompileGameStatistics()

            FinalGameStatistics.Clear()

            FinalGameStatistics.Add("@General", "")
            FinalGameStatistics.Add("Total zombies in town", ZombieManager.Zombies.Count.ToString)
            ' Measured from GameManager.StartDate, which StateInformation.LoadState restores for a
            ' loaded game.
            FinalGameStatistics.Add("Time survived", TimeSpanToString(GameState.Time.Now - GameManager.StartDate))

            'Compile statistics for longest stay at a single location
            FinalGameStatistics.Add("Longest stay", GetFirstResult("LongestStay", "Nowhere") & " - " & GetFirstResultScore("LongestStay").ToString("n0") & " minutes")
            Dim longestStayBoard As New GameManager.Collections.ScoreCollection(Of String)
            ' Treats the LongestStay board as holding strings.
            If ScoreCollections.ContainsKey("LongestStay") Then longestStayBoard = DirectCast(ScoreCollections("LongestStay"), GameManager.Collections.ScoreCollection(Of String))
            'Check if longestStayBoard has data - if it does, attempt to match the address with a location
            If longestStayBoard.Count > 0 Then
                'Try to find a value in the custom value board it is valid for
                For Each loc As LocationManager.Location In GameState.Locations.AllLocations
                    ' longestStayBoard(0) is the top entry's text. The first location whose
                    ' address appears inside that text supplies the image.
                    If longestStayBoard(0).Contains(loc.Address) Then
                        CustomValues.Add("LongestStayImage", loc.LocationImage)
                        Exit For
                    End If
                Next
            End If

            FinalGameStatistics.Add("@Relationships", "")
            FinalGameStatistics.Add("Positive interactions", GetValue("PositiveExperiences"))
            FinalGameStatistics.Add("Negative interactions", GetValue("NegativeExperiences"))
            ' These rows go in directly under the Relationships header, so their labels must
            ' differ from the two rows above.
            Dim relatedStats = ExternalFunctions.RelationshipStatistics.Invoke()
            FoldResults(relatedStats, FinalGameStatistics)

            FinalGameStatistics.Add("@Health", "")
            FinalGameStatistics.Add("Survivors infected", GetValue("SurvivorsInfected"))
            FinalGameStatistics.Add("Survivors saved from infection", GetValue("SurvivorsCured"))
            FinalGameStatistics.Add("Immune survivors", GetValue("SurvivorsImmune"))

            FinalGameStatistics.Add("@Combat", "")
            FinalGameStatistics.Add("Zombies killed", GetValue("ZombiesKilled"))
            ' The appended % makes the value non-numeric, so FinalStatisticsToString prints it
            ' unchanged.
            FinalGameStatistics.Add("Average accuracy", GetAverageValue("AverageAttackAccuracy").ToString("n2") & "%")
            FinalGameStatistics.Add("Total fights", GetValue("TotalFights"))
            FinalGameStatistics.Add("Largest fight", GetValue("LargestFight"))
            FinalGameStatistics.Add("Traps fired", GetValue("TrapsFired"))

            'Deal with survivor losses
            Dim ScoreKeeper As New GameManager.Collections.ScoreCollection(Of String)
            If ScoreCollections.ContainsKey("SurvivorZombieKills") Then ScoreKeeper = DirectCast(ScoreCollections("SurvivorZombieKills"), GameManager.Collections.ScoreCollection(Of String))
            ' Looks for a picture of the top killer: first among the current survivors by full
            ' name, then in photo diary entries.
            If ScoreKeeper.Count > 0 Then 'Go on if value exists

                'Check if survivor is valid - could be dead, traded out, etc - if the current survivor is not present in most recent list, try to extract its image from a diary
                Dim sValid As Boolean = False

                For Each survivor In GameState.Survivors.AllSurvivors
                    ' FirstItem is the highest-scoring name, so SurvivorZombieKills entries must
                    ' be first name, one space, then last name to match here.
                    If String.Concat(survivor.FirstName, " ", survivor.LastName) = ScoreKeeper.FirstItem Then
                        CustomValues.Add("DamagingSurvivorImage", survivor.RenderedSurvivorPortrait)
                        sValid = True
                        Exit For
                    End If
                Next

                If Not sValid Then

                    'Survivor is invalid, attempt to retrieve last picture from diary
                    For Each diaryEntry In DiaryManager.DiaryEntries
                        ' A photo entry's Tag is a comma-separated list. Parts that start with S:
                        ' name a survivor, and a part's position in the tag picks the photo
                        ' texture at the same index.
                        If TypeOf (diaryEntry) Is DiaryManager.PhotoDiaryEntry Then
                            Dim worthyPD As DiaryManager.PhotoDiaryEntry = DirectCast(diaryEntry, DiaryManager.PhotoDiaryEntry)
                            If worthyPD.Tag.Length > 0 Then
                                Dim diaryMatch() As String = worthyPD.Tag.Split(",")
                                Dim diaryIndex As Integer = 0
                                For Each tn In diaryMatch
                                    Dim tGroup As String = tn
                                    If tGroup.Length > 0 AndAlso tGroup.StartsWith("S:") Then
                                        tGroup = tGroup.Replace("S:", "") 'Remove string start as it will interfere with splitting
                                        ' diaryIndex counts every tag part, not only the S: parts,
                                        ' so textures must line up with all parts of the tag.
                                        If tGroup = ScoreKeeper.FirstItem Then
                                            ' With no per-part textures, the entry's single
                                            ' PhotoTexture is used instead.
                                            If worthyPD.PhotoTextures.Count > 0 Then
                                                CustomValues.Add("DamagingSurvivorImage", worthyPD.PhotoTextures(diaryIndex))
                                            Else
                                                CustomValues.Add("DamagingSurvivorImage", worthyPD.PhotoTexture)
                                            End If
                                            sValid = True
                                            Exit For
                                        End If
                                    End If
                                    diaryIndex += 1
                                Next

                                'If we validated the match, stop adding
                                If sValid Then Exit For

                            End If
                        End If
                    Next

                End If
            End If

            ' Most comes from the first item and least from the last, because the boards are kept
            ' highest-first.
            FinalGameStatistics.Add("Most damaging survivor", GetFirstResult("SurvivorZombieKills", "No one"))
            FinalGameStatistics.Add("Least damaging survivor", GetLastResult("SurvivorZombieKills", "No one"))
            FinalGameStatistics.Add("Most popular zombie killing blow", GetFirstResult("ZombieKillingBlows", "None"))
            FinalGameStatistics.Add("Rarest zombie killing blow", GetLastResult("ZombieKillingBlows", "None"))
            FinalGameStatistics.Add("Most popular weapon", GetFirstResult("AttacksWithWeapon", "None"))
            FinalGameStatistics.Add("Least popular weapon", GetLastResult("AttacksWithWeapon", "None"))

            'Groom fields from external libraries
            Dim combatStats = ExternalFunctions.CombatStatistics.Invoke() : FoldResults(combatStats, FinalGameStatistics)
            ' The combat rows from the delegate, added just above, fall under the Combat section
            ' because no new header comes before them.
            FinalGameStatistics.Add("@Housekeeping", "")
            Dim houseStats = ExternalFunctions.HousekeepingStatistics.Invoke() : FoldResults(houseStats, FinalGameStatistics)
            FinalGameStatistics.Add("@Items", "")
            Dim ItemStats = ExternalFunctions.ItemStatistics.Invoke() : FoldResults(ItemStats, FinalGameStatistics)

        End Sub

        ''' <summary>
        ''' Casts to ScoreCollection(Of String), so any name passed to these helpers must have been
        ''' scored with string elements.
        ''' </summary>
        Private Shared Function GetFirstResult(ByVal scoreName As String, ByVal defaultValue As String) As String
            If ScoreCollections.ContainsKey(scoreName) Then
                Dim sc As GameManager.Collections.ScoreCollection(Of String) = ScoreCollections(scoreName)
                If sc.Count > 0 Then Return sc.FirstItem
            End If
            Return defaultValue
        End Function

        Private Shared Function GetFirstResultScore(ByVal scoreName As String) As Single
            If ScoreCollections.ContainsKey(scoreName) Then
                Dim sc As GameManager.Collections.ScoreCollection(Of String) = ScoreCollections(scoreName)
                ' Looks the score up by element; with duplicate names it returns the first
                ' matching entry's score, which is the top one.
                If sc.Count > 0 Then Return sc(sc.FirstItem)
            End If
            Return 0
        End Function


        Private Shared Function GetLastResult(ByVal scoreName As String, ByVal defaultValue As String) As String
            If ScoreCollections.ContainsKey(scoreName) Then
                Dim sc As GameManager.Collections.ScoreCollection(Of String) = ScoreCollections(scoreName)
                If sc.Count > 0 Then Return sc.LastItem
            End If
            Return defaultValue
        End Function

        ''' <summary>
        ''' Dictionary.Add throws ArgumentException when a delegate returns a label that is already
        ''' in the destination.
        ''' </summary>
        Private Shared Sub FoldResults(ByVal source As Dictionary(Of String, String), ByVal destination As Dictionary(Of String, String))
            For Each kvp As KeyValuePair(Of String, String) In source
                destination.Add(kvp.Key, kvp.Value)
            Next
        End Sub

    End Class

End Class
