' Holds three nested parts of the survivor model: rumour templates, occupations and injuries.
' Rumour templates contain "[id]{a|b}" slots; GetRumourOptions lists the choices for each slot,
' and ParseRumourString fills the slots with picked values and highlights them. Occupations are
' saved by name and resolved back through the shared occupations database. An injury owns a list
' of effects that point back at it, and SaveState and LoadState write and rebuild that list by
' hand. An injury's countdown starts lazily; ApplyEffects rolls each effect once, GetModifier
' scales diminishing effects by the countdown left, and CreateInjuryString turns a survivor's
' injuries into one readable fragment.
Partial Public Class SurvivorManager
    Partial Public Class Rumour
        ''' <summary>
        ''' Builds a map from each slot identifier to its option texts. The pattern matches lazily
        ''' from a "[" to the first "}", so "[w]{axe|knife}" yields key "w" with options "axe" and
        ''' "knife". A template with no slots gives an empty dictionary.
        ''' </summary>
        Public Shared Function GetRumourOptions(ByVal rumourString As String) As Dictionary(Of String, List(Of String))
            Dim options As New Dictionary(Of String, List(Of String))
            Dim rx As New Text.RegularExpressions.Regex("(\[.*?})")
            For Each m As Text.RegularExpressions.Match In rx.Matches(rumourString)
                ' The identifier is everything between the opening bracket and the first closing
                ' bracket of the match.
                Dim identifier As String = m.Value.Substring(1, m.Value.IndexOf("]") - 1)
                Dim optionsList As New List(Of String)
                ' Removes the "[id]" prefix and every brace, which leaves the pipe-separated
                ' option text.
                Dim individualOptions As String = m.Value.Replace("[" & identifier & "]", "").Replace("{", "").Replace("}", "")
                Dim optionArray As New List(Of String)(individualOptions.Split("|"c))
                For Each o As String In optionArray
                    optionsList.Add(o)
                Next
                ' Dictionary.Add throws if the same identifier appears twice in one template.
                options.Add(identifier, optionsList)
            Next
            Return options
        End Function

        ''' <summary>
        ''' Replaces each slot whose identifier has a chosen value with that value and records a
        ''' highlight over the inserted text. Slots without a choice stay in the output as written.
        ''' For example, "A [w]{axe|knife} lies here" with w chosen as "axe" returns "A axe lies
        ''' here" and one highlight starting at 2 with length 3.
        ''' </summary>
        Public Shared Function ParseRumourString(ByVal rumourString As String, ByVal choices As Dictionary(Of String, String), ByVal source As Rumour, ByRef highlights As List(Of Widget.Highlight)) As String
            Dim rx As New Text.RegularExpressions.Regex("(\[.*?})")
            Dim parsedRumour As String = rumourString
            ' The ByRef list is always replaced, so any highlights the caller passed in are
            ' discarded.
            highlights = New List(Of Widget.Highlight)
            ' Matches are taken from the untouched template, while the replacements build up in
            ' parsedRumour.
            For Each m As Text.RegularExpressions.Match In rx.Matches(rumourString)
                Dim identifier As String = m.Value.Substring(1, m.Value.IndexOf("]") - 1)
                If choices.ContainsKey(identifier) Then
                    ' Chr(254) is put in front of the choice as a temporary marker, so that
                    ' IndexOf can find where the choice landed in the partly replaced text.
                    parsedRumour = parsedRumour.Replace(m.Value, Chr(254) & choices(identifier))
                    ' The highlight carries an OptionPacket that names the slot and the rumour it
                    ' came from.
                    highlights.Add(New Widget.Highlight(parsedRumour.IndexOf(Chr(254)), choices(identifier).Length, Color.FromArgb(0, 96, 0), Color.ForestGreen, New OptionPacket(identifier, source), Nothing))
                    ' The marker is removed straight away, so it never reaches the result and does
                    ' not shift the position of the next slot.
                    parsedRumour = parsedRumour.Replace(Chr(254), "")
                End If
            Next
            Return parsedRumour
        End Function


        ''' <summary>
        ''' Pairs a slot identifier with the rumour it belongs to, as attached to each highlight.
        ''' </summary>
        Public Class OptionPacket
            Property Identifier As String
            Property SourceRumour As Rumour
            Sub New(ByVal id As String, ByVal source As Rumour)
                Identifier = id
                SourceRumour = source
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' An occupation is saved and reloaded by name only, so all its other settings come from the
    ''' occupations database entry with that name.
    ''' </summary>
    Public Class Occupation
        Private _name As String = ""
        Private _riasec As New SurvivorPersonality
        Private _wealth As WealthLevels
        Private _education As EducationLevels
        Private _stats As New Survivor.SurvivorStatistics
        Private _minAge As Integer
        Private _maxAge As Integer
        Property Name As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = value
            End Set
        End Property

        ''' <summary>
        ''' Only the name is written; FromXML rebuilds the occupation from it.
        ''' </summary>
        Function ToXML() As String
            Return _name
        End Function

        ''' <summary>
        ''' Resolves a saved name through the shared occupations database and hands back the
        ''' database's own instance, not a new one. An unknown name gets a randomly picked
        ''' occupation instead.
        ''' </summary>
        Shared Sub FromXML(ByVal state As String, ByRef gameObject As Object)
            If SurvivorManager.OccupationsDatabase.ContainsKey(state) Then
                gameObject = SurvivorManager.OccupationsDatabase(state)
            Else
                Dim occupationList As New List(Of Occupation)(SurvivorManager.OccupationsDatabase.Values)
                gameObject = occupationList(Core.RND.Next(0, occupationList.Count - 1))
            End If
        End Sub
        Property RIASEC As SurvivorPersonality
            Get
                Return _riasec
            End Get
            Set(ByVal value As SurvivorPersonality)
                _riasec = value
            End Set
        End Property
        Property Wealth As WealthLevels
            Get
                Return _wealth
            End Get
            Set(ByVal value As WealthLevels)
                _wealth = value
            End Set
        End Property
        Property Education As EducationLevels
            Get
                Return _education
            End Get
            Set(ByVal value As EducationLevels)
                _education = value
            End Set
        End Property
        Property Statistics As Survivor.SurvivorStatistics
            Get
                Return _stats
            End Get
            Set(ByVal value As Survivor.SurvivorStatistics)
                _stats = value
            End Set
        End Property
        Property MinimumAge As Integer
            Get
                Return _minAge
            End Get
            Set(ByVal value As Integer)
                _minAge = value
            End Set
        End Property
        Property MaximumAge As Integer
            Get
                Return _maxAge
            End Get
            Set(ByVal value As Integer)
                _maxAge = value
            End Set
        End Property
        Property IsCustom As Boolean = False
        Property ExcludeFromGame As Boolean = False
        Property TaskOverrides As New Dictionary(Of String, Integer)
    End Class
    Partial Public Class Injury
        Implements IComparable(Of Injury)
        Public Const MaximumInjuryMagnitude As Integer = 7
        <Core.Save()> Private _name As String
        <Core.Save()> Private _description As String
        <Core.Save()> Private _treated As Boolean

        <Core.Save()> Property Unique As Boolean
        <Core.Save()> Property AfflictionDate As Date
        <Core.Save()> Property PairsWith As String
        <Core.Save()> Property PairName As String

        ''' <summary>
        ''' This list has no Save attribute, unlike its neighbours; SaveState and LoadState write
        ''' and rebuild it themselves.
        ''' </summary>
        Property InjuryEffects As New List(Of InjuryEffect)

        <Core.Save()> Property ZombieInfectionChance As Integer

        <Core.Save()> Private _injuryMagnitude As InjuryMagnitudes
        <Core.Save()> Private _injuryDuration As Single

        <Core.Save()> Private _maxinjuries As Integer

        <Core.Save()> Property NegatesInjuries As New List(Of String)

        ''' <summary>
        ''' NaN means the countdown has not started. DoInjuryUpkeep and GetModifier both fill it
        ''' from InjuryDurationInHours the first time they find NaN.
        ''' </summary>
        <Core.Save()> Property CurrentInjuryDurationInHours As Single = Single.NaN

        <Core.Save()> Property FirstTreatmentConducted As Boolean = False

        ''' <summary>
        ''' Writes each effect into a list named "InjuryEffects"; that name must match the one
        ''' LoadState reads.
        ''' </summary>
        Public Sub SaveState(ByRef saver As DataManager.ObjectSaver)
            saver.StartList("InjuryEffects")
            For Each injuryEffect As InjuryEffect In Me.InjuryEffects
                saver.AddToList(injuryEffect)
            Next
            saver.EndList()
        End Sub

        ''' <summary>
        ''' Appends the loaded effects to the list made by the property initializer, then points
        ''' each effect back at this injury. ParentInjury is not among the saved members, and
        ''' GetModifier and the unconsciousness diary line both read it.
        ''' </summary>
        Public Shared Sub LoadState(ByRef loader As DataManager.ObjectLoader(Of Injury))
            loader.GameObject.InjuryEffects.AddRange(loader.GetList(Of InjuryEffect)("InjuryEffects", Nothing))
            For Each injuryEffect As InjuryEffect In loader.GameObject.InjuryEffects
                injuryEffect.ParentInjury = loader.GameObject
            Next
        End Sub

        ''' <summary>
        ''' Turns a list of injuries into a comma-separated description, grouping where it can. A
        ''' mutually paired injury and its partner become one entry under PairName, repeated
        ''' non-unique injuries with the same name become one entry, and unique injuries are listed
        ''' by name. Entries are built with "|" separators and joined with ", " at the end. An empty
        ''' list gives an empty string.
        ''' </summary>
        Public Shared Function CreateInjuryString(ByVal injuries As List(Of Injury)) As String
            ' Holds the injuries already folded into an earlier entry; the outer loop skips them
            ' when it reaches them.
            Dim parsedList As New List(Of SurvivorManager.Injury)
            Dim injuryString As String = ""
            ' Counts every injury visited, skipped ones included. So n is 0 only while the first
            ' injury is handled, and that one is never skipped because parsedList starts empty.
            Dim n As Integer = 0
            Dim treated As Boolean = True
            For Each i As SurvivorManager.Injury In injuries
                treated = True
                If parsedList.Contains(i) = False Then
                    Dim insertwithPaired As New List(Of SurvivorManager.Injury)
                    insertwithPaired.Add(i)
                    Dim added As Boolean = False
                    ' Visual Basic treats Nothing as an empty string in this comparison, so an
                    ' empty PairsWith also takes the other branch.
                    If i.PairsWith <> Nothing Then
                        'handle pairs
                        For Each e As SurvivorManager.Injury In injuries
                            If e Is i = False And parsedList.Contains(e) = False Then
                                ' Both injuries must name each other. A one-sided PairsWith finds
                                ' no partner and falls back to the injury's own name.
                                If i.PairsWith = e.Name And e.PairsWith = i.Name Then
                                    parsedList.Add(e)
                                    insertwithPaired.Add(e)
                                    injuryString &= i.PairName.ToLower
                                    added = True
                                    Exit For
                                End If
                            End If
                        Next
                        If added = False Then injuryString &= i.Name.ToLower
                    Else
                        If i.Unique = True Then
                            injuryString &= i.Name.ToLower
                        Else
                            ' gm adds up the magnitude values of every unmerged injury with this
                            ' name, and matches counts them.
                            Dim gm As Integer = i.InjuryMagnitude
                            Dim matches As Integer = 1
                            For Each f As SurvivorManager.Injury In injuries
                                If f.Name = i.Name And parsedList.Contains(f) = False And f Is i = False Then
                                    parsedList.Add(f)
                                    insertwithPaired.Add(f)
                                    gm += f.InjuryMagnitude
                                    matches += 1
                                End If
                            Next
                            Dim s As String = ""
                            Dim ignoreMagnitude As Boolean = False
                            ' Names that already carry a severity word get a count instead of an
                            ' adjective. For example, three "Minor Burn" injuries become "3 minor
                            ' burns", while a single one gets no count and no plural.
                            If i.Name.Contains("Minor") = True Or i.Name.Contains("Major") = True Or i.Name.Contains("Critical") = True Then
                                If matches > 1 Then
                                    injuryString &= matches.ToString & " "
                                    s = "s"
                                End If
                            Else
                                ' The summed magnitude picks the adjective: 0 or 1 gives "minor",
                                ' 2 gives none, 3 or 4 gives "major", 5 gives "serious", and
                                ' anything higher gives "mortal". Contusions and Lacerations above
                                ' 5 are renamed instead, so two Contusions totalling 7 read
                                ' "internal bleeding".
                                Select Case gm
                                    Case 0, 1
                                        injuryString &= "minor "
                                    Case 2
                                    Case 3, 4
                                        injuryString &= "major "
                                    Case 5
                                        injuryString &= "serious "
                                    Case Else
                                        If i.Name = "Contusions" Or i.Name = "Lacerations" Then
                                            ignoreMagnitude = True
                                        Else
                                            injuryString &= "mortal "
                                        End If
                                End Select
                            End If
                            If ignoreMagnitude = True Then
                                If i.Name = "Contusions" Then
                                    injuryString &= "internal bleeding" & s
                                ElseIf i.Name = "Lacerations" Then
                                    injuryString &= "maimed" & s
                                End If
                            Else
                                injuryString &= i.Name.ToLower & s
                            End If
                        End If
                    End If
                    ' The entry is marked " [T]" only if every injury merged into it is treated;
                    ' the first untreated one clears the flag.
                    For Each ii As SurvivorManager.Injury In insertwithPaired
                        If ii.Treated = False Then
                            treated = ii.Treated
                            Exit For
                        End If
                    Next
                    If treated = True Then
                        injuryString &= " [T]"
                    End If
                    injuryString &= "|"
                    ' Capitalises the first entry. Lowercasing the rest of that entry also turns
                    ' its " [T]" into " [t]", which the final Replace turns back.
                    If n = 0 Then injuryString = injuryString.Substring(0, 1).ToUpper & injuryString.Substring(1).ToLower
                    ' Compared by object reference, so a second appearance of the same injury
                    ' object in the input is skipped.
                    parsedList.Add(i)
                End If
                n += 1
            Next
            'tidy
            If injuryString.Length > 0 Then
                ' RemoveEmptyEntries drops the trailing empty piece left after the last "|".
                Dim substringedInjuries As New List(Of String)(injuryString.Split(New Char() {"|"c}, System.StringSplitOptions.RemoveEmptyEntries))
                injuryString = ""
                For i As Integer = 0 To substringedInjuries.Count - 1
                    injuryString &= substringedInjuries(i)
                    If i <> substringedInjuries.Count - 1 Then
                        If i = substringedInjuries.Count - 2 Then
                            injuryString &= ", "
                        Else
                            injuryString &= ", "
                        End If
                    End If
                Next
                injuryString = injuryString.Replace("[t]", "[T]")
            End If

            Return injuryString
        End Function


        ''' <summary>
        ''' Returns True once the injury's countdown has reached zero or below. The first call only
        ''' starts the countdown from the full duration and returns False, even for a zero-length
        ''' injury.
        ''' </summary>
        Function DoInjuryUpkeep() As Boolean
            If Single.IsNaN(CurrentInjuryDurationInHours) Then
                CurrentInjuryDurationInHours = Me.InjuryDurationInHours
            Else
                If Me.CurrentInjuryDurationInHours <= 0 Then Return True
            End If
            Return False
        End Function
        ''' <summary>
        ''' Disables an enabled effect if the injury has outlasted its duration, or if it is treated
        ''' and the effect is removed on treatment. Once any delay has passed, the effect gets a
        ''' single chance roll and is marked inflicted whether or not the roll succeeded. Returns
        ''' True as soon as the survivor is found dead after an effect.
        ''' </summary>
        Function ApplyEffects(ByVal s As Survivor) As Boolean
            For Each ie As InjuryEffect In Me.InjuryEffects
                If ie.Enabled = True Then
                    ' Hours of game time since the injury was received; both expiry and the delay
                    ' are measured with this.
                    Dim netHours As Single = (GameState.Time.Now - Me.AfflictionDate).TotalHours
                    If netHours >= _injuryDuration Then
                        ie.Enabled = False
                    End If
                    If Me._treated = True And ie.RemoveWhenTreated = True Then ie.Enabled = False
                    Dim pauseDelayedEffect As Boolean = True
                    ' A delay of -1, which the constructor uses when none is given, lets the
                    ' effect fire at once. Any other delay waits until that many whole hours have
                    ' passed.
                    If netHours >= Convert.ToSingle(CInt(ie.EffectDelayInHours)) Or ie.EffectDelayInHours = -1 Then
                        pauseDelayedEffect = False
                    End If
                    If ie.Enabled = True And ie.Inflicted = False And pauseDelayedEffect = False Then
                        Dim happened As Boolean = False
                        ' EffectChance works as a percentage threshold against a draw from
                        ' Core.RND that starts at 1.
                        If Core.RND.Next(1, 100) <= ie.EffectChance Then happened = True
                        If happened = True Then
                            Select Case ie.InjuryEffect
                                Case InjuryEffect.InjuryEffectTypes.InstantDeathChance
                                    If Core.RND.Next(1, 100) <= ie.EffectValue Then
                                    End If
                                Case InjuryEffect.InjuryEffectTypes.NormalInfectionChance

                                Case InjuryEffect.InjuryEffectTypes.UnconsciousnessChance
                                    ' Unconsciousness sets stamina to -25, puts the survivor on
                                    ' resting and writes a diary line naming the parent injury, so
                                    ' ParentInjury must be set.
                                    s.Stamina = -25
                                    TaskManager.AssignSurvivorToRestTask(s)
                                    DiaryManager.AddEntry(s.Location, s.Name, " suddenly fell unconscious, no doubt as a result of " & s.HisHer & " " & ie.ParentInjury.Name.ToLower & ".")
                            End Select
                            ' A fired effect can worsen the injury by one step, but never past
                            ' Fatal.
                            If ie.EffectUpgradesToNextMagnitude = True AndAlso Me.InjuryMagnitude <> InjuryMagnitudes.Fatal Then
                                Me.InjuryMagnitude += 1
                            End If
                        End If
                        ' Set even when the roll failed, so each effect is rolled at most once.
                        ie.Inflicted = True
                    End If
                End If
                ' Checked after every effect, whether it was enabled or not.
                If s.Dead = True Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' One timed or chance-based consequence of an injury. ApplyEffects uses its chance, delay
        ''' and upgrade settings, and GetModifier uses its value and diminishing flag.
        ''' </summary>
        Public Class InjuryEffect
            Public Enum InjuryEffectTypes
                None
                GritModifier
                VigourModifier
                WitsModifier
                AcumenModifier
                MovementModifier
                AccuracyModifier
                MeleeDamageModifier
                MaxStaminaModifier
                ActivityModifier
                NormalInfectionChance
                UnconsciousnessChance
                InstantDeathChance
            End Enum

            ''' <summary>
            ''' Back-reference to the owning injury; it is not saved, so Injury.LoadState restores
            ''' it.
            ''' </summary>
            Property ParentInjury As Injury

            <Core.Save()> Property DurationInHours As Single = -1 'equal to Injury duration unless stated
            <Core.Save()> Property RemoveWhenTreated As Boolean = False
            <Core.Save()> Property EffectValue As Single

            <Core.Save()> Property DiminishEffectOverTime As Boolean = False
            ''' <summary>
            ''' Cleared by ApplyEffects when the injury expires, or when it is treated and
            ''' RemoveWhenTreated is set; a disabled effect never fires again there.
            ''' </summary>
            <Core.Save()> Property Enabled As Boolean = True
            <Core.Save()> Property EffectChance As Integer = -1
            ''' <summary>
            ''' Nothing until a constructor supplies a value; the full constructor turns Nothing
            ''' into a delay of -1, which means no wait.
            ''' </summary>
            <Core.Save()> Property EffectDelayInHours As ItemManager.VariableInteger = Nothing
            <Core.Save()> Property EffectUpgradesToNextMagnitude As Boolean = False
            <Core.Save()> Property Inflicted As Boolean = False

            <Core.Save()> Property InjuryEffect As InjuryEffectTypes = InjuryEffectTypes.None

            Public Sub SaveState(ByRef saver As DataManager.ObjectSaver)

            End Sub

            Public Shared Sub LoadState(ByRef loader As DataManager.ObjectLoader(Of InjuryEffect))

            End Sub

            Sub New()

            End Sub

            ''' <summary>
            ''' A durationInHours of -1 takes the parent's current duration, so a non-null parent is
            ''' needed in that case. A supplied delay has CreateValue called on it before it is
            ''' stored.
            ''' </summary>
            Sub New(ByVal parentInjury As Injury, ByVal effectType As InjuryEffectTypes, ByVal effectValue As Single, Optional ByVal durationInHours As Single = -1, Optional ByVal diminishOverTime As Boolean = False, Optional ByVal removeWhenTreated As Boolean = False, Optional ByVal effectChance As Integer = -1, Optional ByVal effectDelayInHours As ItemManager.VariableInteger = Nothing, Optional ByVal effectUpgradesToNextMagnitude As Boolean = False)
                With Me
                    .ParentInjury = parentInjury
                    .InjuryEffect = effectType
                    .EffectValue = effectValue
                    If durationInHours = -1 Then durationInHours = .ParentInjury.InjuryDurationInHours
                    .DurationInHours = durationInHours

                    .DiminishEffectOverTime = diminishOverTime
                    .RemoveWhenTreated = removeWhenTreated
                    .EffectChance = effectChance
                    If effectDelayInHours Is Nothing Then
                        .EffectDelayInHours = New ItemManager.VariableInteger(-1)
                    Else
                        .EffectDelayInHours = effectDelayInHours
                        .EffectDelayInHours.CreateValue()
                    End If
                    .EffectUpgradesToNextMagnitude = effectUpgradesToNextMagnitude

                    .Inflicted = Me.Inflicted
                End With
            End Sub

            ''' <summary>
            ''' Copies every setting into a new effect. When this effect has a parent, the copy's
            ''' parent becomes newParentInjury, which is how Injury.Clone attaches the copies to the
            ''' new injury.
            ''' </summary>
            Public Function Clone(Optional ByVal newParentInjury As Injury = Nothing) As Injury.InjuryEffect
                Dim i As New Injury.InjuryEffect

                With i
                    If Me.ParentInjury Is Nothing Then
                        .ParentInjury = Me.ParentInjury
                    Else
                        .ParentInjury = newParentInjury
                    End If
                    .DiminishEffectOverTime = Me.DiminishEffectOverTime

                    .DurationInHours = Me.DurationInHours
                    .EffectValue = Me.EffectValue
                    .InjuryEffect = Me.InjuryEffect
                    .RemoveWhenTreated = Me.RemoveWhenTreated

                    .EffectChance = Me.EffectChance
                    .EffectDelayInHours = Me.EffectDelayInHours
                    .EffectUpgradesToNextMagnitude = Me.EffectUpgradesToNextMagnitude
                    .Inflicted = Me.Inflicted

                    .Enabled = Me.Enabled
                End With
                Return i
            End Function

            ''' <summary>
            ''' A diminishing effect scales its value by the share of the injury's countdown still
            ''' left. For example, a value of -10 on a 48-hour injury with 12 hours left gives -2.5.
            ''' A non-diminishing effect returns its value unchanged.
            ''' </summary>
            Function GetModifier() As Single
                If DiminishEffectOverTime = True Then
                    If Single.IsNaN(Me.ParentInjury.CurrentInjuryDurationInHours) Then
                        Me.ParentInjury.CurrentInjuryDurationInHours = Me.ParentInjury.InjuryDurationInHours
                    End If

                    Dim diminishValue As Single = Me.ParentInjury.CurrentInjuryDurationInHours / Me.ParentInjury.InjuryDurationInHours
                    Return Convert.ToSingle(Me.EffectValue) * diminishValue
                Else
                    Return Convert.ToSingle(Me.EffectValue)
                End If
            End Function
        End Class

        ''' <summary>
        ''' Copies NegatesInjuries and every effect, and each copied effect points at the clone.
        ''' CurrentInjuryDurationInHours and FirstTreatmentConducted are not copied, so the clone's
        ''' countdown starts as NaN (not started).
        ''' </summary>
        Public Function Clone() As Injury
            Dim i As New Injury
            With i
                .Name = Me.Name
                .Description = Me.Description
                .InjuryDurationInHours = Me.InjuryDurationInHours
                .InjuryMagnitude = Me.InjuryMagnitude
                .Unique = Me.Unique
                .Treated = Me.Treated
                .AfflictionDate = Me.AfflictionDate
                .PairsWith = Me.PairsWith
                .PairName = Me.PairName
                .ZombieInfectionChance = Me.ZombieInfectionChance
                .NegatesInjuries = New List(Of String)(Me.NegatesInjuries)
                For Each je As InjuryEffect In Me.InjuryEffects
                    .InjuryEffects.Add(je.Clone(i))
                Next
            End With
            Return i
        End Function

        Property Description As String
            Get
                Return _description
            End Get
            Set(ByVal value As String)
                _description = value
            End Set
        End Property

        Property Treated As Boolean
            Get
                Return _treated
            End Get
            Set(ByVal value As Boolean)
                _treated = value
            End Set
        End Property
        Property Name As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = value
            End Set
        End Property
        Property InjuryMagnitude As InjuryMagnitudes
            Get
                Return _injuryMagnitude
            End Get
            Set(ByVal value As InjuryMagnitudes)
                _injuryMagnitude = value
            End Set
        End Property
        Property InjuryDurationInHours As Single
            Get
                Return _injuryDuration
            End Get
            Set(ByVal value As Single)
                _injuryDuration = value
            End Set
        End Property
        Public Overrides Function ToString() As String
            Return _name
        End Function

        ''' <summary>
        ''' Orders injuries by magnitude alone, so sorting puts the least severe first, and injuries
        ''' of equal magnitude compare as equal whatever their names.
        ''' </summary>
        Function CompareTo(ByVal other As Injury) As Integer Implements IComparable(Of Injury).CompareTo
            Return Me.InjuryMagnitude.CompareTo(other.InjuryMagnitude)
        End Function
    End Class
End Class
