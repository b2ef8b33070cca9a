' Holds the per-category data bundles that hang off an item, each deriving from ItemProperty, with
' persisted members flagged by the Save attribute and per-class SaveState/LoadState hooks that
' take the data manager's saver or typed loader. Most of these hooks have empty bodies. Furniture
' writes and reads its material array as an ordered list of enum names, and tools pass the loaded
' object to ItemManager for VariableInteger setup. Furniture is the one class with gameplay logic:
' ToBarricadesAndScrap breaks a piece into a random batch of barricade items plus clones of the
' database's Scrap item, with the counts set by the piece's size and main material.
Partial Public Class ItemManager
    Partial Public Class Item
#Region "  Item classes   "
        Partial Public Class FoodProperties
            Inherits ItemProperty

            Public Enum FoodTypes
                Ingredient
                Snack
                Meal
            End Enum


#Region "       Saving and loading   "
            ''' <summary>
            ''' Left empty; FoodProperties declares no Save-marked members of its own here.
            ''' </summary>
            Public Sub SaveState(ByRef saver As DataManager.ObjectSaver)
            End Sub
            Public Shared Sub LoadState(ByRef loader As DataManager.ObjectLoader(Of ItemManager.Item.FoodProperties))
            End Sub
#End Region
        End Class
        ''' <summary>
        ''' Treatment data for a medicine item. TreatsInjuries and TreatmentDuration are created by
        ''' their initialisers, so a fresh instance never holds Nothing for them.
        ''' </summary>
        Public Class MedicineProperties
            Inherits ItemProperty
            <Save()> Public Property TreatsInjuries As New List(Of String)
            ' List of injuries this medicine relieves
            <Save()> Public Property TreatmentDuration As New VariableInteger(-1)
            ' Time for which the item takes effect after use
            <Save()> Public Property MaximumTreatmentEffectiveness As Single = 1
            ' Proportion of damage removed (e.g. 1 = full treatment, 0.25 removes 25% of the injury severity)
            <Save()> Public Property ReducesInjuryDuration As Single = 1
            ' Proportion of damage removed
            <Save()> Public Property DoesNotTreat As Boolean = False
            ''' <summary>
            ''' Has no initialiser, so it starts as False like DoesNotTreat.
            ''' </summary>
            <Save()> Public Property TreatOneInjuryOnly As Boolean
            <Save()> Public Property SuppressZombieInfectionDuration As Integer = 0
            ' For pills which block infection temporarily
            <Save()> Public Property BoostsZombieInfectionImmunity As Boolean = False
            ' Infection immunity lasts longer
            <Save()> Public Property SuppressPainMagnitude As Single = 0
            ' As above but for pain
            <Save()> Public Property SuppressPainDuration As Integer = 0

            Public Sub New()
            End Sub
            ''' <summary>
            ''' Property initialisers run before this body, so TreatsInjuries already exists here.
            ''' The name is stored lower-cased, and a Nothing argument throws at ToLower.
            ''' </summary>
            Public Sub New(ByVal treatsInjury As String)
                TreatsInjuries.Add(treatsInjury.ToLower)
            End Sub

#Region "       Saving and loading   "
            Public Sub SaveState(ByRef saver As DataManager.ObjectSaver)

            End Sub
            Public Shared Sub LoadState(ByRef loader As DataManager.ObjectLoader(Of ItemManager.Item.MedicineProperties))
            End Sub
#End Region
        End Class
        Partial Public Class WeaponProperties
            Inherits ItemProperty

            ''' <summary>
            ''' Has no initialiser, so it stays Nothing until it is assigned or loaded;
            ''' ScrapProperties.Utility behaves the same way.
            ''' </summary>
            <Save()> Public Property Rounds As VariableInteger
        End Class
        Public Class AmmunitionProperties
            Inherits ItemProperty
            <Save()> Public Property DamageBonus As Integer
            <Save()> Public Property AccuracyBonus As Integer
            ''' <summary>
            ''' Typed by an enum nested in WeaponProperties, linking a round to a weapon category.
            ''' </summary>
            <Save()> Public Property WeaponType As ItemManager.Item.WeaponProperties.AmmunitionTypes

#Region "       Saving and loading   "
            Public Sub SaveState(ByRef saver As DataManager.ObjectSaver)
            End Sub
            Public Shared Sub LoadState(ByRef loader As DataManager.ObjectLoader(Of ItemManager.Item.AmmunitionProperties))
            End Sub
#End Region
        End Class
        Public Class BarricadeProperties
            Inherits ItemProperty
            <Save()> Public Property QualityBonus As Integer = 0
            <Save()> Public Property StrengthBonus As Integer = 0
            ''' <summary>
            ''' Reuses the furniture material enum so a barricade made by ToBarricadesAndScrap
            ''' records the material it came from; it defaults to Fabric.
            ''' </summary>
            <Save()> Public Property Material As FurnitureProperties.FurnitureMaterials = FurnitureProperties.FurnitureMaterials.Fabric

#Region "       Saving and loading   "
            Public Sub SaveState(ByRef saver As DataManager.ObjectSaver)

            End Sub
            Public Shared Sub LoadState(ByRef loader As DataManager.ObjectLoader(Of ItemManager.Item.BarricadeProperties))
            End Sub
#End Region
        End Class
        Public Class ScrapProperties
            Inherits ItemProperty
            <Save()> Public Property Utility As VariableInteger

#Region "       Saving and loading   "
            Public Sub SaveState(ByRef saver As DataManager.ObjectSaver)
            End Sub
            Public Shared Sub LoadState(ByRef loader As DataManager.ObjectLoader(Of ItemManager.Item.ScrapProperties))
            End Sub
#End Region
        End Class
        Public Class FurnitureProperties
            Inherits ItemProperty
            Public Enum FurnitureSize
                Tiny
                Small
                Medium
                Large
            End Enum
            Public Enum FurnitureMaterials
                ' Material that comprises furniture
                Wood
                Metal
                [Glass]
                Plastic
                Fabric
            End Enum
            Public Enum FurnitureMaterialContribution
                None
                Tiny
                Small
                Moderate
                Large
            End Enum
            <Save()> Public Property Size As FurnitureSize
            ''' <summary>
            ''' Unlike Size, this property carries no Save attribute.
            ''' </summary>
            Public Property KnockedOverAddsDifficulty As Boolean = False
            ' If true, then smashing it up to get more resources adds one difficulty level and destroys any hiding places in it
            Private Shared MaterialStrings As New Dictionary(Of FurnitureMaterialContribution, String)
            ''' <summary>
            ''' The upper bound of the enum's value array is 4 for five materials, and a VB array
            ''' declaration takes an upper bound, so there is one slot per material, indexed by its
            ''' numeric value. Every slot starts as None.
            ''' </summary>
            Private _materials([Enum].GetValues(GetType(FurnitureMaterials)).GetUpperBound(0)) As FurnitureMaterialContribution
            ''' <summary>
            ''' The getter returns the array itself, so element writes through Materials, as
            ''' LoadState does, change this instance. The setter swaps in a whole array, whose
            ''' length then drives the loops in SaveState and ToBarricadesAndScrap.
            ''' </summary>
            Public Property Materials As FurnitureMaterialContribution()
                Get
                    Return _materials
                End Get
                Set(ByVal value As FurnitureMaterialContribution())
                    _materials = value
                End Set
            End Property
            ' Proportion of items of furniture size comprised of material

#Region "       Saving and loading   "
            Public Sub SaveState(ByRef saver As DataManager.ObjectSaver)
                Dim m As FurnitureMaterialContribution
                ' Runs only while the dictionary is empty, so later saves reuse the names built
                ' the first time.
                If MaterialStrings.Count = 0 Then
                    For Each m In [Enum].GetValues(GetType(FurnitureMaterialContribution))
                        MaterialStrings.Add(m, m.ToString)
                    Next
                End If
                Dim i As Integer
                ' Writes one name per slot in material order. Only position identifies the
                ' material, so LoadState depends on the enum order staying the same.
                saver.StartList("Materials")
                For i = 0 To _materials.GetUpperBound(0)
                    saver.AddToList(MaterialStrings(_materials(i)))
                Next
                saver.EndList()
            End Sub
            Public Shared Sub LoadState(ByRef loader As DataManager.ObjectLoader(Of ItemManager.Item.FurnitureProperties))
                Dim m As String
                Dim i As Integer = 0
                ' The i-th saved name goes into the i-th slot, so the list must not hold more
                ' entries than there are materials. Any slots past a shorter list are left
                ' untouched.
                For Each m In loader.GetList("Materials")
                    ' Enum.Parse is case-sensitive here and throws on a name that is not a
                    ' contribution value.
                    loader.GameObject.Materials(i) = [Enum].Parse(GetType(FurnitureMaterialContribution), m)
                    i += 1
                Next
            End Sub
#End Region

            Public Sub New()
            End Sub
            ''' <summary>
            ''' Each argument lands in the slot indexed by its material, which matches the order
            ''' SaveState writes.
            ''' </summary>
            Public Sub New(ByVal fSize As FurnitureSize, ByVal wood As FurnitureMaterialContribution, ByVal metal As FurnitureMaterialContribution, ByVal glass As FurnitureMaterialContribution, ByVal plastic As FurnitureMaterialContribution, ByVal fabric As FurnitureMaterialContribution)
                Size = fSize
                _materials(FurnitureMaterials.Wood) = wood
                _materials(FurnitureMaterials.Metal) = metal
                _materials(FurnitureMaterials.Glass) = glass
                _materials(FurnitureMaterials.Plastic) = plastic
                _materials(FurnitureMaterials.Fabric) = fabric
            End Sub

            ''' <summary>
            ''' At least one material must have a contribution above None, or the weighted list
            ''' built below is empty and the barricade pick has nothing to choose from.
            ''' </summary>
            Public Function ToBarricadesAndScrap() As ItemCollection
                Dim amount, s As Integer
                Dim results As New ItemCollection
                Dim m, bestM As FurnitureMaterials
                Dim c, bestC As FurnitureMaterialContribution
                Dim options As List(Of FurnitureMaterials)
                ' This routine converts any piece of furniture into smashed bits appropriate to type
                ' First determine which material is the primary constituent
                Select Case Me.Size
                    ' amount is the barricade count and s is the base scrap count. Both are drawn
                    ' from the same range for each size.
                    Case FurnitureSize.Tiny
                        amount = RND.Next(1, 2)
                        s = RND.Next(1, 2)
                    Case FurnitureSize.Small
                        amount = RND.Next(2, 4)
                        s = RND.Next(2, 4)
                    Case FurnitureSize.Medium
                        amount = RND.Next(3, 6)
                        s = RND.Next(3, 6)
                    Case FurnitureSize.Large
                        amount = RND.Next(5, 8)
                        s = RND.Next(5, 8)
                End Select
                options = New List(Of FurnitureMaterials)
                ' If every slot is None, bestM stays Fabric and the scrap multiplier is 1.0.
                bestC = FurnitureMaterialContribution.None
                bestM = FurnitureMaterials.Fabric
                For m = 0 To _materials.GetUpperBound(0)
                    c = _materials(m)
                    Dim numUnits As Integer = 0
                    ' Each material enters the list once per unit of weight: Tiny 1, Small 3,
                    ' Moderate 6, Large 12, and None adds nothing. For example, Wood Large plus
                    ' Metal Tiny gives 13 entries, 12 of them Wood.
                    Select Case c
                        Case FurnitureMaterialContribution.Tiny
                            numUnits = 1
                        Case FurnitureMaterialContribution.Small
                            numUnits = 3
                        Case FurnitureMaterialContribution.Moderate
                            numUnits = 6
                        Case FurnitureMaterialContribution.Large
                            numUnits = 12
                    End Select
                    For i As Integer = 1 To numUnits
                        options.Add(m)
                    Next
                    ' The highest contribution wins, and ties keep the earlier material because
                    ' the test is strict. Once Metal is chosen it is kept. Example: Wood Small,
                    ' Metal Moderate, Glass Large ends on Metal, whereas Wood Moderate, Metal
                    ' Small, Glass Large ends on Glass.
                    If c > bestC And bestM <> FurnitureMaterials.Metal Then
                        bestM = m
                        bestC = c
                    End If
                Next
                ' Reorders the weighted list. The index drawn below is random as well, so neither
                ' step alone fixes the picks.
                GameManager.Functions.ShuffleList(options)
                ' Each barricade draws its material independently from the weighted list, so
                ' repeated materials are expected.
                For i As Integer = 1 To amount
                    ' Create a random mix of barricades comprised of whatever was in the furniture
                    Dim mat As FurnitureMaterials = options(RND.Next(options.Count - 1))
                    ' Now create a barricade out of it
                    Dim barricade As New Item
                    ' The name is built from the enum name, for example "Wood barricade", and the
                    ' plural only appends "s".
                    barricade.Name = mat.ToString & " barricade"
                    barricade.PluralName = barricade.Name & "s"
                    barricade.CurrentVisibility = ItemDistributionRule.GameItemVisibility.Obvious
                    Dim newProperty As BarricadeProperties = barricade.CreateProperty(Of BarricadeProperties)
                    newProperty.Material = mat
                    ' Fabric and Glass get fixed minimum bonuses, while the others draw from
                    ' ranges that rise from Plastic through Wood to Metal. Weight is set
                    ' separately from strength, so Glass weighs as much as Wood.
                    Select Case mat
                        Case FurnitureMaterials.Fabric
                            ' This is a weak barricade
                            newProperty.QualityBonus = 0
                            newProperty.StrengthBonus = 1
                            barricade.ItemWeight = GameItemWeights.Negligible
                        Case FurnitureMaterials.Glass
                            newProperty.QualityBonus = 0
                            newProperty.StrengthBonus = 1
                            barricade.ItemWeight = GameItemWeights.Moderate
                        Case FurnitureMaterials.Plastic
                            newProperty.QualityBonus = RND.Next(1, 2)
                            newProperty.StrengthBonus = RND.Next(8, 11)
                            barricade.ItemWeight = GameItemWeights.Light
                        Case FurnitureMaterials.Wood
                            newProperty.QualityBonus = RND.Next(2, 3)
                            newProperty.StrengthBonus = RND.Next(12, 18)
                            barricade.ItemWeight = GameItemWeights.Moderate
                        Case FurnitureMaterials.Metal
                            newProperty.QualityBonus = RND.Next(5, 8)
                            newProperty.StrengthBonus = RND.Next(20, 30)
                            barricade.ItemWeight = GameItemWeights.Heavy
                    End Select
                    results.Add(barricade)
                Next
                ' Determine scrap amount
                Select Case bestM
                    ' Scales scrap by the main material's factor, from 1.0 to 1.6. The Double
                    ' product is rounded back to Integer: s=5 with Wood gives 5.75, so 6; s=5 with
                    ' Metal gives 8; s=3 with Plastic gives 4.35, so 4.
                    Case FurnitureMaterials.Fabric
                        s = s * 1.0
                    Case FurnitureMaterials.Wood
                        s = s * 1.15
                    Case FurnitureMaterials.Glass
                        s = s * 1.3
                    Case FurnitureMaterials.Plastic
                        s = s * 1.45
                    Case FurnitureMaterials.Metal
                        s = s * 1.6
                End Select
                For i As Integer = 1 To s
                    ' Calls Clone(True) separately for each unit of scrap rather than adding one
                    ' item repeatedly.
                    Dim newScrap As Item = ItemDatabase.GetItemWithName("Scrap").Clone(True)
                    results.Add(newScrap)
                Next
                Return results
            End Function
        End Class
        ''' <summary>
        ''' ItemPropertyRealName gives each bonus its display label. The first eleven bonuses also
        ''' carry VisibleToItemEditor.
        ''' </summary>
        Public Class ToolProperties
            Inherits ItemProperty
            <ItemPropertyRealName("Cooking"), Save(), VisibleToItemEditor()> Public Property CookingBonus As VariableInteger
            <ItemPropertyRealName("Barricading"), Save(), VisibleToItemEditor()> Public Property BarricadingBonus As VariableInteger
            <ItemPropertyRealName("Demolition"), Save(), VisibleToItemEditor()> Public Property DemolitionBonus As VariableInteger
            <ItemPropertyRealName("Spotting"), Save(), VisibleToItemEditor()> Public Property SpotBonus As VariableInteger
            <ItemPropertyRealName("Engineering"), Save(), VisibleToItemEditor()> Public Property BuildingBonus As VariableInteger
            <ItemPropertyRealName("Searching"), Save(), VisibleToItemEditor()> Public Property SearchBonus As VariableInteger

            <ItemPropertyRealName("Cleaning"), Save(), VisibleToItemEditor()> Public Property CleaningBonus As VariableInteger
            <ItemPropertyRealName("Capacity"), Save(), VisibleToItemEditor()> Public Property CarryingCapacityBonus As VariableInteger
            <ItemPropertyRealName("Exercising"), Save(), VisibleToItemEditor()> Public Property ExerciseBonus As VariableInteger
            <ItemPropertyRealName("Performing"), Save(), VisibleToItemEditor()> Public Property MusicBonus As VariableInteger
            <ItemPropertyRealName("Showering"), Save(), VisibleToItemEditor()> Public Property ShowerBonus As VariableInteger
            ''' <summary>
            ''' This bonus and the four after it carry only Save and the label, without
            ''' VisibleToItemEditor.
            ''' </summary>
            <ItemPropertyRealName("Night vision"), Save()> Public Property NightVisionBonus As VariableInteger
            <ItemPropertyRealName("Concealment"), Save()> Public Property ConcealmentBonus As VariableInteger
            <ItemPropertyRealName("Defense (melee)"), Save()> Public Property MeleeProtectionBonus As VariableInteger
            <ItemPropertyRealName("Defense (ranged)"), Save()> Public Property RangedProtectionBonus As VariableInteger
            <ItemPropertyRealName("Condition"), Save()> Public Property ConditionBonus As VariableInteger

#Region "       Saving and loading   "
            Public Sub SaveState(ByRef saver As DataManager.ObjectSaver)
            End Sub
            Public Shared Sub LoadState(ByRef loader As DataManager.ObjectLoader(Of ItemManager.Item.ToolProperties))
                ' The only work this class does on load. Its SaveState body is empty, so
                ' persistence relies on the Save attributes.
                ItemManager.InitialiseVariableIntegersForObject(loader.GameObject)
            End Sub
#End Region
        End Class
#End Region

    End Class

End Class
