''' <summary>
''' Creates and tracks every game location. The shared constructor prepares street names and
''' regional supplies, PopulateTownMap gives each map building a Location and picks the starting
''' safehouse, and CreateNewLocation builds each one from a registered Builder or a parsed text
''' definition. Positions in Locations, and of rooms within a location, are how saves refer to them,
''' so those orders must match between saving and loading. The nested Location, Room, Entry and
''' Entrance classes keep rooms, openings, zombies, items and barricades, and derive security,
''' capacity and noise from them. Fortification checks are found by reflection and cached.
''' </summary>
Public Class LocationManager

#Region "Location Fields"
    ''' <summary>
    ''' Every Location created by CreateNewLocation, in creation order; ClearGame empties it. ToXML,
    ''' ToGlobal, FromGlobal and Room.ToGlobal all use positions in this list, so removing or
    ''' reordering entries changes what saved references point to.
    ''' GetRandomLocationsFromLocationByDistance and GetRoomLocation scan it in full.
    ''' </summary>
    Public Shared WithEvents Locations As New List(Of Location)
    Public Shared LocationDatabase As New Dictionary(Of String, Location)
    ''' <summary>
    ''' The starting location chosen by ConfigureStartingLocation; ClearGame resets it to Nothing.
    ''' </summary>
    Public Shared Safehouse As Location
    Public Shared RegionStrings() As String = {"Rural", "Suburban", "City"}
    Public Shared RegionDistanceIncrement As Single = 4.5
    Public Shared minimumbaseLocationDistance As Integer = 1
    Public Shared maximumbaseLocationDistance As Integer = 10
    Public Shared CurrentLocation As Location
    ''' <summary>
    ''' VB arrays are declared by upper bound, so (2) gives three slots, one per ZafehouseRegion
    ''' value; the shared constructor sets all three to 1.
    ''' </summary>
    Public Shared SearchDecayRate(2) As Single
    ''' <summary>
    ''' Builders keyed by the spaced location name that CreateNewLocation derives from the type,
    ''' such as "Police Station", plus the special key "Large house". The default string comparer is
    ''' case-sensitive, so a builder registered under "Police station" would not be found and that
    ''' type would fall back to its definition file.
    ''' </summary>
    Public Shared BuilderDatabase As New Dictionary(Of String, Builder)
    ''' <summary>
    ''' One Single array per region, added by the shared constructor in the order Rural, Suburban,
    ''' City, so the ZafehouseRegion value (0, 1, 2) is also the list index.
    ''' </summary>
    Public Shared GlobalSupplies As New List(Of Single())
    Private Shared _selectedLocation As Location
#End Region

    ''' <summary>
    ''' Runs once before the first use of any shared member. Shared field initialisers run before
    ''' this body, so BaseStreetNames and the street arrays already exist when InitialiseStreetNames
    ''' fills them.
    ''' </summary>
    Shared Sub New()
        InitialiseStreetNames()

        ' The size given is an upper bound, so each array has GetSupplyTypesCount() + 1 slots; the
        ' loop below writes slot 6, so that count has to be at least 6.
        Dim ruralSupplies(GameManager.GetSupplyTypesCount()) As Single
        Dim suburbanSupplies(GameManager.GetSupplyTypesCount()) As Single
        Dim citySupplies(GameManager.GetSupplyTypesCount()) As Single
        GlobalSupplies.Add(ruralSupplies)
        GlobalSupplies.Add(suburbanSupplies)
        GlobalSupplies.Add(citySupplies)

        SearchDecayRate(0) = 1
        SearchDecayRate(1) = 1
        SearchDecayRate(2) = 1

        ' r serves both as the region (through the cast) and as the GlobalSupplies index, which
        ' relies on the enum order matching the Add order above. Each region gets 75 in slots 0,
        ' 1, 2, 5 and 6; every other slot keeps the Single default of 0.
        For r = 0 To 2
            Select Case CType(r, ZafehouseRegion)
                Case ZafehouseRegion.Rural
                    GlobalSupplies(r)(0) = 75
                    GlobalSupplies(r)(1) = 75
                    GlobalSupplies(r)(2) = 75
                    GlobalSupplies(r)(5) = 75
                    GlobalSupplies(r)(6) = 75
                Case ZafehouseRegion.Suburban
                    GlobalSupplies(r)(0) = 75
                    GlobalSupplies(r)(1) = 75
                    GlobalSupplies(r)(2) = 75
                    GlobalSupplies(r)(5) = 75
                    GlobalSupplies(r)(6) = 75
                Case ZafehouseRegion.City
                    GlobalSupplies(r)(0) = 75
                    GlobalSupplies(r)(1) = 75
                    GlobalSupplies(r)(2) = 75
                    GlobalSupplies(r)(5) = 75
                    GlobalSupplies(r)(6) = 75
            End Select
        Next
    End Sub

    Public Shared Sub MoveToOldLocations(ByVal oldplace As Location)

    End Sub


#Region "Street Fields and Methods"
    ''' <summary>
    ''' Pool of street name stems. InitialiseStreetNames takes 36 of them (12 for each of the three
    ''' regions) and GenerateStreetName takes one per call, each removing its pick, so no stem is
    ''' handed out twice in a session.
    ''' </summary>
    Public Shared BaseStreetNames As New List(Of String)
    Private Shared UsedStreetNames As New List(Of String)
    ''' <summary>
    ''' One list per region index, each filled with 12 names made of a stem, a space and a suffix
    ''' from StreetTypes.
    ''' </summary>
    Public Shared StreetNames(2) As List(Of String)
    ''' <summary>
    ''' Parallel to StreetNames: StreetDistances(a)(i) belongs to StreetNames(a)(i), since both are
    ''' added in the same loop pass.
    ''' </summary>
    Public Shared StreetDistances(2) As List(Of Single)
    ''' <summary>
    ''' Seven suffixes at indices 0 to 6; callers draw an index to pick one.
    ''' </summary>
    Public Shared StreetTypes() As String = {"Street", "Road", "Court", "Place", "Drive", "Lane", "Way"}

    ''' <summary>
    ''' Builds the per-region street lists from the stem pool. It must run before
    ''' GenerateStreetName, because it creates the six lists and consumes stems from
    ''' BaseStreetNames; the shared constructor calls it first.
    ''' </summary>
    Private Shared Sub InitialiseStreetNames()
        StreetNames(0) = New List(Of String)
        StreetNames(1) = New List(Of String)
        StreetNames(2) = New List(Of String)
        StreetDistances(0) = New List(Of Single)
        StreetDistances(1) = New List(Of Single)
        StreetDistances(2) = New List(Of Single)

        BaseStreetNames.Add("Alexa")
        BaseStreetNames.Add("Almond")
        BaseStreetNames.Add("Apache")
        BaseStreetNames.Add("Apion")
        BaseStreetNames.Add("Appaloosa")
        BaseStreetNames.Add("Arabian")
        BaseStreetNames.Add("Ardmore")
        BaseStreetNames.Add("Arloe")
        BaseStreetNames.Add("Ashwood")
        BaseStreetNames.Add("Austin")
        BaseStreetNames.Add("Autumn")
        BaseStreetNames.Add("Beacon")
        BaseStreetNames.Add("Beechwood")
        BaseStreetNames.Add("Bel Air")
        BaseStreetNames.Add("Benchmark")
        BaseStreetNames.Add("Benicia")
        BaseStreetNames.Add("Beverly")
        BaseStreetNames.Add("Bison")
        BaseStreetNames.Add("Blackburn")
        BaseStreetNames.Add("Black Oak")
        BaseStreetNames.Add("Blossom")
        BaseStreetNames.Add("Blue")
        BaseStreetNames.Add("Blue Oak")
        BaseStreetNames.Add("Blacktail")
        BaseStreetNames.Add("Bolen")
        BaseStreetNames.Add("Brahma")
        BaseStreetNames.Add("Branch Creek")
        BaseStreetNames.Add("Buena Vista")
        BaseStreetNames.Add("Burket")
        BaseStreetNames.Add("Buttercup")
        BaseStreetNames.Add("Caddie")
        BaseStreetNames.Add("California")
        BaseStreetNames.Add("Calle")
        BaseStreetNames.Add("Camino")
        BaseStreetNames.Add("Candlewood")
        BaseStreetNames.Add("Canyon")
        BaseStreetNames.Add("Capitol")
        BaseStreetNames.Add("Cardinal")
        BaseStreetNames.Add("Carion")
        BaseStreetNames.Add("Carner")
        BaseStreetNames.Add("Cary")
        BaseStreetNames.Add("Casa Blanca")
        BaseStreetNames.Add("Casper")
        BaseStreetNames.Add("Cathedral")
        BaseStreetNames.Add("Cattleman")
        BaseStreetNames.Add("Cayman")
        BaseStreetNames.Add("Cecil")
        BaseStreetNames.Add("Cherry")
        BaseStreetNames.Add("Cheyenne")
        BaseStreetNames.Add("Chestnut")
        BaseStreetNames.Add("Cloud")
        BaseStreetNames.Add("Clydesdale")
        BaseStreetNames.Add("Combine")
        BaseStreetNames.Add("Commerce")
        BaseStreetNames.Add("Condict")
        BaseStreetNames.Add("Corona")
        BaseStreetNames.Add("Cottage")
        BaseStreetNames.Add("Cottonwood")
        BaseStreetNames.Add("Corral")
        BaseStreetNames.Add("Country")
        BaseStreetNames.Add("Crazy Horse")
        BaseStreetNames.Add("Creek")
        BaseStreetNames.Add("Creeksand")
        BaseStreetNames.Add("Crown")
        BaseStreetNames.Add("Deerfield")
        BaseStreetNames.Add("Dorothy")
        BaseStreetNames.Add("Dorsey")
        BaseStreetNames.Add("Dove")
        BaseStreetNames.Add("Driftwood")
        BaseStreetNames.Add("Dry Creek")
        BaseStreetNames.Add("Dry Wall")
        BaseStreetNames.Add("Dark")
        BaseStreetNames.Add("Distant")
        BaseStreetNames.Add("District")
        BaseStreetNames.Add("Dubbin")
        BaseStreetNames.Add("Dock")
        BaseStreetNames.Add("Deed")
        BaseStreetNames.Add("Door")
        BaseStreetNames.Add("Drubber")
        BaseStreetNames.Add("Dipper")
        BaseStreetNames.Add("Dog")
        BaseStreetNames.Add("Eagle")
        BaseStreetNames.Add("Eastview")
        BaseStreetNames.Add("Ebony")
        BaseStreetNames.Add("Echo")
        BaseStreetNames.Add("Edgewater")
        BaseStreetNames.Add("Elaine")
        BaseStreetNames.Add("El Dorado")
        BaseStreetNames.Add("Elevator")
        BaseStreetNames.Add("Elm")
        BaseStreetNames.Add("Engine")
        BaseStreetNames.Add("Entrance")
        BaseStreetNames.Add("Evert")
        BaseStreetNames.Add("Fairview")
        BaseStreetNames.Add("Fairway")
        BaseStreetNames.Add("Falcon")
        BaseStreetNames.Add("Fallbrook")
        BaseStreetNames.Add("Fein")
        BaseStreetNames.Add("Ferro")
        BaseStreetNames.Add("Fieldstone")
        BaseStreetNames.Add("Filbert")
        BaseStreetNames.Add("Fire")
        BaseStreetNames.Add("Flag")
        BaseStreetNames.Add("Flap")
        BaseStreetNames.Add("Fontana")
        BaseStreetNames.Add("Frances")
        BaseStreetNames.Add("Fresno")
        BaseStreetNames.Add("Fuselage")
        BaseStreetNames.Add("Gahan")
        BaseStreetNames.Add("Gamble")
        BaseStreetNames.Add("Garden")
        BaseStreetNames.Add("Gardenia")
        BaseStreetNames.Add("Gates")
        BaseStreetNames.Add("Gateway")
        BaseStreetNames.Add("Germaine")
        BaseStreetNames.Add("Gilead")
        BaseStreetNames.Add("Gina")
        BaseStreetNames.Add("Ginger")
        BaseStreetNames.Add("Glen")
        BaseStreetNames.Add("Glencrest")
        BaseStreetNames.Add("Golden Hill")
        BaseStreetNames.Add("Golf")
        BaseStreetNames.Add("Goodman")
        BaseStreetNames.Add("Grass")
        BaseStreetNames.Add("Green")
        BaseStreetNames.Add("Greenwood")
        BaseStreetNames.Add("Gregory")
        BaseStreetNames.Add("Grove")
        BaseStreetNames.Add("Grumman")
        BaseStreetNames.Add("Guernsey")
        BaseStreetNames.Add("Hanson")
        BaseStreetNames.Add("Harvest")
        BaseStreetNames.Add("Heidi")
        BaseStreetNames.Add("Helen")
        BaseStreetNames.Add("Highland")
        BaseStreetNames.Add("Hill")
        BaseStreetNames.Add("High")
        BaseStreetNames.Add("Hilltop")
        BaseStreetNames.Add("Hogan")
        BaseStreetNames.Add("Hondo")
        BaseStreetNames.Add("Honeysuckle")
        BaseStreetNames.Add("Hughes")
        BaseStreetNames.Add("Hummingbird")
        BaseStreetNames.Add("Industrial")
        BaseStreetNames.Add("Ivy")
        BaseStreetNames.Add("Igloo")
        BaseStreetNames.Add("Ice")
        BaseStreetNames.Add("Insert")
        BaseStreetNames.Add("Intellect")
        BaseStreetNames.Add("Identity")
        BaseStreetNames.Add("Icon")
        BaseStreetNames.Add("Influence")
        BaseStreetNames.Add("Idea")
        BaseStreetNames.Add("Irrational")
        BaseStreetNames.Add("Ignite")
        BaseStreetNames.Add("Jack")
        BaseStreetNames.Add("Jackson")
        BaseStreetNames.Add("Jerry")
        BaseStreetNames.Add("Jason")
        BaseStreetNames.Add("Jumpline")
        BaseStreetNames.Add("Jeffery")
        BaseStreetNames.Add("Jace")
        BaseStreetNames.Add("Jill")
        BaseStreetNames.Add("Jersey")
        BaseStreetNames.Add("Jena")
        BaseStreetNames.Add("Janice")
        BaseStreetNames.Add("James")
        BaseStreetNames.Add("Joseph")
        BaseStreetNames.Add("Karlie")
        BaseStreetNames.Add("Katherine")
        BaseStreetNames.Add("Kayla")
        BaseStreetNames.Add("Kenton")
        BaseStreetNames.Add("Kimberly")
        BaseStreetNames.Add("Kings")
        BaseStreetNames.Add("Kleck")
        BaseStreetNames.Add("Knight")
        BaseStreetNames.Add("Khol")
        BaseStreetNames.Add("Kilt")
        BaseStreetNames.Add("Knollglen")
        BaseStreetNames.Add("Lana")
        BaseStreetNames.Add("Larable")
        BaseStreetNames.Add("Lark")
        BaseStreetNames.Add("Larkfield")
        BaseStreetNames.Add("Lake Spur")
        BaseStreetNames.Add("Lassen")
        BaseStreetNames.Add("Latigo")
        BaseStreetNames.Add("Laura")
        BaseStreetNames.Add("Leland")
        BaseStreetNames.Add("Lenox")
        BaseStreetNames.Add("Linda")
        BaseStreetNames.Add("Little")
        BaseStreetNames.Add("Locust")
        BaseStreetNames.Add("Longhorn")
        BaseStreetNames.Add("Lyle")
        BaseStreetNames.Add("Mallard")
        BaseStreetNames.Add("Maple")
        BaseStreetNames.Add("Maplewood")
        BaseStreetNames.Add("Mariah")
        BaseStreetNames.Add("Marion")
        BaseStreetNames.Add("Marigold")
        BaseStreetNames.Add("Marlbark")
        BaseStreetNames.Add("Meadow")
        BaseStreetNames.Add("Merry Hill")
        BaseStreetNames.Add("Mesa")
        BaseStreetNames.Add("Grey Mesa")
        BaseStreetNames.Add("Mill")
        BaseStreetNames.Add("Miller")
        BaseStreetNames.Add("Mohawk")
        BaseStreetNames.Add("Moody")
        BaseStreetNames.Add("Moss")
        BaseStreetNames.Add("Morgan")
        BaseStreetNames.Add("Mountain")
        BaseStreetNames.Add("Mount")
        BaseStreetNames.Add("Myrtle")
        BaseStreetNames.Add("Nanette")
        BaseStreetNames.Add("Navajo")
        BaseStreetNames.Add("Niblick")
        BaseStreetNames.Add("Nickerson")
        BaseStreetNames.Add("Nicklaus")
        BaseStreetNames.Add("Night")
        BaseStreetNames.Add("Nighthawk")
        BaseStreetNames.Add("Nightingale")
        BaseStreetNames.Add("Northview")
        BaseStreetNames.Add("Nutwood")
        BaseStreetNames.Add("Oak")
        BaseStreetNames.Add("Oak Grove")
        BaseStreetNames.Add("Oak Hill")
        BaseStreetNames.Add("Olive")
        BaseStreetNames.Add("Orchard")
        BaseStreetNames.Add("Origin")
        BaseStreetNames.Add("Oxen")
        BaseStreetNames.Add("Opal")
        BaseStreetNames.Add("Oasis")
        BaseStreetNames.Add("Othello")
        BaseStreetNames.Add("Oriole")
        BaseStreetNames.Add("Otero")
        BaseStreetNames.Add("Pacific")
        BaseStreetNames.Add("Palm")
        BaseStreetNames.Add("Palm Desert")
        BaseStreetNames.Add("Palo Alto")
        BaseStreetNames.Add("Palomino")
        BaseStreetNames.Add("Pamela")
        BaseStreetNames.Add("Panorama")
        BaseStreetNames.Add("Par")
        BaseStreetNames.Add("Park")
        BaseStreetNames.Add("Partridge")
        BaseStreetNames.Add("Patrica")
        BaseStreetNames.Add("Patricia")
        BaseStreetNames.Add("Patria")
        BaseStreetNames.Add("Peachtree")
        BaseStreetNames.Add("Peachy")
        BaseStreetNames.Add("Pasadena")
        BaseStreetNames.Add("Pawn")
        BaseStreetNames.Add("Peacock")
        BaseStreetNames.Add("Pebble")
        BaseStreetNames.Add("Peon")
        BaseStreetNames.Add("Pine")
        BaseStreetNames.Add("Pinnacle")
        BaseStreetNames.Add("Pino")
        BaseStreetNames.Add("Player")
        BaseStreetNames.Add("Plumas")
        BaseStreetNames.Add("Proctor")
        BaseStreetNames.Add("Primrose")
        BaseStreetNames.Add("Propeller")
        BaseStreetNames.Add("Prospect")
        BaseStreetNames.Add("Putter")
        BaseStreetNames.Add("Quail")
        BaseStreetNames.Add("Quick")
        BaseStreetNames.Add("Quicksilver")
        BaseStreetNames.Add("Quaint")
        BaseStreetNames.Add("Quit")
        BaseStreetNames.Add("Quiet")
        BaseStreetNames.Add("Quest")
        BaseStreetNames.Add("Question")
        BaseStreetNames.Add("Quarter")
        BaseStreetNames.Add("Rachel")
        BaseStreetNames.Add("Rainbow")
        BaseStreetNames.Add("Railroad")
        BaseStreetNames.Add("Ramada")
        BaseStreetNames.Add("Rambouillet")
        BaseStreetNames.Add("Red Cloud")
        BaseStreetNames.Add("Red River")
        BaseStreetNames.Add("Red Robin")
        BaseStreetNames.Add("Redwood")
        BaseStreetNames.Add("Ridgeway")
        BaseStreetNames.Add("Ridge")
        BaseStreetNames.Add("Rio")
        BaseStreetNames.Add("Rockstone")
        BaseStreetNames.Add("Raker")
        BaseStreetNames.Add("Risk")
        BaseStreetNames.Add("Reed")
        BaseStreetNames.Add("Robot")
        BaseStreetNames.Add("River Oaks")
        BaseStreetNames.Add("Rascal")
        BaseStreetNames.Add("Riverside")
        BaseStreetNames.Add("Robin")
        BaseStreetNames.Add("Root")
        BaseStreetNames.Add("Rose")
        BaseStreetNames.Add("Rolling Hills")
        BaseStreetNames.Add("Rudder")
        BaseStreetNames.Add("Samantha")
        BaseStreetNames.Add("San Carlos")
        BaseStreetNames.Add("Sand")
        BaseStreetNames.Add("Sandbar")
        BaseStreetNames.Add("Sandcove")
        BaseStreetNames.Add("Santa Bella")
        BaseStreetNames.Add("Satellite")
        BaseStreetNames.Add("School")
        BaseStreetNames.Add("Scott")
        BaseStreetNames.Add("Second Wind")
        BaseStreetNames.Add("Sentimental")
        BaseStreetNames.Add("Sequoia")
        BaseStreetNames.Add("Serenade")
        BaseStreetNames.Add("Sierra")
        BaseStreetNames.Add("Shadow")
        BaseStreetNames.Add("Shadow Creek")
        BaseStreetNames.Add("Shepherd")
        BaseStreetNames.Add("Sherwood")
        BaseStreetNames.Add("Silver Oak")
        BaseStreetNames.Add("Silver")
        BaseStreetNames.Add("Sims")
        BaseStreetNames.Add("Snead")
        BaseStreetNames.Add("Sophia")
        BaseStreetNames.Add("South View")
        BaseStreetNames.Add("South Vine")
        BaseStreetNames.Add("Spring")
        BaseStreetNames.Add("Spyglass")
        BaseStreetNames.Add("St. Andrews")
        BaseStreetNames.Add("St. Ann")
        BaseStreetNames.Add("Stardust")
        BaseStreetNames.Add("Stella")
        BaseStreetNames.Add("Stillwater")
        BaseStreetNames.Add("Stoney")
        BaseStreetNames.Add("Stormy")
        BaseStreetNames.Add("Stonebridge")
        BaseStreetNames.Add("Stratus")
        BaseStreetNames.Add("Sulphur")
        BaseStreetNames.Add("Summer")
        BaseStreetNames.Add("Summit")
        BaseStreetNames.Add("Sundance")
        BaseStreetNames.Add("Sunrise")
        BaseStreetNames.Add("Sunset")
        BaseStreetNames.Add("Susannah")
        BaseStreetNames.Add("Sweetheart")
        BaseStreetNames.Add("Sycamore")
        BaseStreetNames.Add("Sylvia")
        BaseStreetNames.Add("Tanglewood")
        BaseStreetNames.Add("Tanner")
        BaseStreetNames.Add("Tanya")
        BaseStreetNames.Add("Terra")
        BaseStreetNames.Add("Tarrabella")
        BaseStreetNames.Add("Tarsus")
        BaseStreetNames.Add("Taylor")
        BaseStreetNames.Add("Teak")
        BaseStreetNames.Add("Teal")
        BaseStreetNames.Add("Tee")
        BaseStreetNames.Add("Terrace")
        BaseStreetNames.Add("Theatre")
        BaseStreetNames.Add("Torrey")
        BaseStreetNames.Add("Tower")
        BaseStreetNames.Add("Townhouse")
        BaseStreetNames.Add("Tractor")
        BaseStreetNames.Add("Tradition")
        BaseStreetNames.Add("Tranquil")
        BaseStreetNames.Add("Trevion")
        BaseStreetNames.Add("Trigo")
        BaseStreetNames.Add("Trinity")
        BaseStreetNames.Add("Tucker")
        BaseStreetNames.Add("Tulip")
        BaseStreetNames.Add("Turtle Creek")
        BaseStreetNames.Add("Union")
        BaseStreetNames.Add("Underling")
        BaseStreetNames.Add("Underwater")
        BaseStreetNames.Add("Upper")
        BaseStreetNames.Add("Uber")
        BaseStreetNames.Add("Vander")
        BaseStreetNames.Add("Vendel")
        BaseStreetNames.Add("Via")
        BaseStreetNames.Add("Veronica")
        BaseStreetNames.Add("Victoria")
        BaseStreetNames.Add("Villa")
        BaseStreetNames.Add("Vine")
        BaseStreetNames.Add("Vineyard")
        BaseStreetNames.Add("Vista")
        BaseStreetNames.Add("Victor")
        BaseStreetNames.Add("Valid")
        BaseStreetNames.Add("Verdant")
        BaseStreetNames.Add("Voice")
        BaseStreetNames.Add("Vase")
        BaseStreetNames.Add("Vicarious")
        BaseStreetNames.Add("Vacant")
        BaseStreetNames.Add("Video")
        BaseStreetNames.Add("Wade")
        BaseStreetNames.Add("William")
        BaseStreetNames.Add("Wicker")
        BaseStreetNames.Add("Wise")
        BaseStreetNames.Add("Waterfall")
        BaseStreetNames.Add("Whip")
        BaseStreetNames.Add("Warbler")
        BaseStreetNames.Add("Walnut")
        BaseStreetNames.Add("Wallace")
        BaseStreetNames.Add("Waterford")
        BaseStreetNames.Add("Wedge")
        BaseStreetNames.Add("Wild Deer")
        BaseStreetNames.Add("White")
        BaseStreetNames.Add("Willowbank")
        BaseStreetNames.Add("Willow")
        BaseStreetNames.Add("Winding")
        BaseStreetNames.Add("Wing")
        BaseStreetNames.Add("Winter")
        BaseStreetNames.Add("Wide")
        BaseStreetNames.Add("Wait")
        BaseStreetNames.Add("Woodhaven")
        BaseStreetNames.Add("Zane")
        BaseStreetNames.Add("Zero")
        BaseStreetNames.Add("Yacht")
        BaseStreetNames.Add("Yankee")
        BaseStreetNames.Add("Xavier")

        ' For each region a, 12 streets are made. The base distance grows with the region, 4.5 for
        ' Rural, 9 for Suburban and 13.5 for City (4.5 times a + 1), and a tenths value from the
        ' roll is added on top: a suburban street whose roll is 7 gets 9 + 0.7 = 9.7.
        For a = 0 To 2
            Dim distanceIncrement As Single
            For b = 0 To 11
                Dim regionType As ZafehouseRegion
                ' The index is drawn from the stems still left; removing the stem at the end of
                ' the pass keeps names unique across all three regions.
                Dim randomIndex As Integer = RND.Next(0, BaseStreetNames.Count - 1)
                distanceIncrement = 0
                regionType = CType(a, ZafehouseRegion)
                Select Case regionType
                    Case ZafehouseRegion.Rural
                        distanceIncrement = 4.5
                    Case ZafehouseRegion.Suburban
                        distanceIncrement = 9
                    Case ZafehouseRegion.City
                        distanceIncrement = 13.5
                End Select
                StreetNames(a).Add(BaseStreetNames(randomIndex) & " " & StreetTypes(RND.Next(0, 6)))
                ' In VB the / operator yields a Double, so a roll of 7 divides to 0.7 rather than
                ' 0 before conversion to Single.
                StreetDistances(a).Add(distanceIncrement + CSng(RND.Next(0, 15) / 10))
                BaseStreetNames.RemoveAt(randomIndex)
            Next
        Next

    End Sub

    ''' <summary>
    ''' Takes a stem from what InitialiseStreetNames left in the pool, removes it so later calls get
    ''' a different one, and appends a suffix from StreetTypes. Each call shrinks BaseStreetNames by
    ''' one.
    ''' </summary>
    Public Shared Function GenerateStreetName() As String
        Dim streetName As String
        Dim randomIndex As Integer = RND.Next(BaseStreetNames.Count - 1)
        streetName = BaseStreetNames(randomIndex)
        BaseStreetNames.RemoveAt(randomIndex)
        Return streetName & " " & StreetTypes(RND.Next(StreetTypes.Length - 1))
    End Function

#End Region

    ''' <summary>
    ''' Gives every building in map.Buildings a City, Discovered Location in three stages. Major
    ''' buildings get a police station, then a hospital, then the shuffled civic types; majors left
    ''' over join the minor buildings. Minor buildings, in shuffled order, become three stores, a
    ''' warehouse and a factory first, then a random mix. Finally one ordinary house becomes the
    ''' safehouse. Each CreateNewLocation call appends to Locations, so this method fixes the
    ''' location indices later used by saves.
    ''' </summary>
    Public Shared Sub PopulateTownMap(ByRef map As MapManager.TownMap)

        Dim townBuilder As New MapManager.TownBuilder
        If EventsManager.ExternalDelegates.IsTownMapPopulatorOverrideValid Then
            EventsManager.ExternalDelegates.OverrideTownMapPopulator(townBuilder)
        End If

        ' Civic types for majors after the first two; each is removed once used, so no civic type
        ' appears twice and at most nine majors get one.
        Dim remainingLocations As New List(Of LocationTypes)
        remainingLocations.Add(LocationTypes.School)
        remainingLocations.Add(LocationTypes.Bank)
        remainingLocations.Add(LocationTypes.Library)
        remainingLocations.Add(LocationTypes.Church)
        remainingLocations.Add(LocationTypes.University)
        remainingLocations.Add(LocationTypes.Hotel)
        remainingLocations.Add(LocationTypes.Diner)
        remainingLocations.Add(LocationTypes.Bar)
        remainingLocations.Add(LocationTypes.Museum)
        GameManager.Functions.ShuffleList(remainingLocations)

        Dim majorBuildings As New List(Of MapManager.Building)
        Dim minorBuildings As New List(Of MapManager.Building)

        ' Every building lands in exactly one of the two lists, decided by IsMajor.
        For Each bu In map.Buildings
            If bu.IsMajor Then majorBuildings.Add(bu)
            If Not (bu.IsMajor) Then minorBuildings.Add(bu)
        Next

        ' In SoleSurvivor mode the first building with IsCompound becomes a Compound location and
        ' is taken out of the major list, so the police station and hospital passes below cannot
        ' reassign it. This mode requires a compound building on the map.
        If GameManager.CurrentGameMode = GameManager.GameModes.SoleSurvivor Then
            Dim originalPoliceStation As MapManager.Building = Nothing
            For Each bu In map.Buildings
                If bu.IsCompound Then originalPoliceStation = bu : Exit For
            Next
            majorBuildings.Remove(originalPoliceStation)
            ' Each location is linked to its building in both directions and given the building's
            ' road as its Address; the same road text is passed as addressText, which labels the
            ' location photo.
            originalPoliceStation.Location = LocationManager.CreateNewLocation(ZafehouseRegion.City, LocationTypes.Compound, DiscoveryStates.Discovered, False, False, False, originalPoliceStation.ConnectedToRoad)
            originalPoliceStation.Location.Building = originalPoliceStation
            originalPoliceStation.Location.Address = originalPoliceStation.ConnectedToRoad
        End If
        ' The count is read once before the loop because majorBuildings shrinks every pass. Pass 0
        ' gives a police station, pass 1 a hospital, each later pass a civic type. With 14 majors,
        ' passes 0 to 10 use the police station, hospital and all nine civic types, the civic list
        ' runs empty and the loop exits, leaving 3 majors for the minor stage.
        Dim buildingsCount = majorBuildings.Count
        For a = 0 To buildingsCount - 1
            ' A random remaining major is chosen each pass and removed at the end, so no building
            ' is assigned twice here.
            Dim target As MapManager.Building = majorBuildings(RND.Next(0, majorBuildings.Count - 1))
            Select Case a
                Case 0
                    target.Location = LocationManager.CreateNewLocation(ZafehouseRegion.City, LocationTypes.PoliceStation, DiscoveryStates.Discovered, False, False, False, target.ConnectedToRoad)
                Case 1
                    target.Location = LocationManager.CreateNewLocation(ZafehouseRegion.City, LocationTypes.Hospital, DiscoveryStates.Discovered, False, False, False, target.ConnectedToRoad)
                Case Else
                    Dim rndn As Integer = RND.Next(0, remainingLocations.Count - 1)
                    Dim m As LocationTypes = remainingLocations(rndn)
                    target.Location = LocationManager.CreateNewLocation(ZafehouseRegion.City, m, DiscoveryStates.Discovered, False, False, False, target.ConnectedToRoad)
                    remainingLocations.RemoveAt(rndn)
            End Select
            target.Location.Building = target
            target.Location.Address = target.ConnectedToRoad
            majorBuildings.Remove(target)
            ' Ending when either list is empty is what limits special buildings to the police
            ' station, the hospital and the civic types.
            If majorBuildings.Count = 0 Or remainingLocations.Count = 0 Then Exit For
        Next
        ' Left-over majors are added to the minor list but also stay in majorBuildings, which is
        ' how the house branch below recognises them and makes them large houses.
        minorBuildings.AddRange(majorBuildings)

        Dim buildingsCount2 As Integer = minorBuildings.Count
        Dim storesCount As Integer = 0
        ' The cap applies only to stores chosen by the roll. The first three buildings are always
        ' stores, leaving room for one more, so a town has at most four stores.
        Dim maxStores As Integer = 4

        ' Shuffling means the fixed first five assignments (three stores, a warehouse and a
        ' factory) fall on random buildings.
        GameManager.Functions.ShuffleList(minorBuildings)

        ' Counts buildings processed, starting at 1: values 1 to 3 force a store, 4 a warehouse, 5
        ' a factory, and from 6 on the roll decides.
        Dim centreMoving As Integer = 1
        Dim housesList As New List(Of MapManager.Building)
        ' The loop always takes the first entry and removes it, so it walks the shuffled list in
        ' order until it is empty.
        While minorBuildings.Count > 0
            Dim target2 As MapManager.Building = minorBuildings(0)
            Dim loc As LocationTypes = LocationManager.LocationTypes.House
            Dim largeHouse As Boolean = False
            Select Case centreMoving
                Case 1, 2, 3
                    loc = LocationManager.LocationTypes.Store
                    storesCount += 1
                Case 4
                    loc = LocationManager.LocationTypes.Warehouse
                Case 5
                    loc = LocationManager.LocationTypes.Factory
                Case Else
                    ' A roll of 7 or 8 gives a store while under the cap and a house after it, 9 a
                    ' factory, 10 a warehouse, and any other value a house.
                    Select Case RND.Next(1, 10)
                        Case 7, 8
                            If storesCount < maxStores Then
                                loc = LocationManager.LocationTypes.Store
                                storesCount += 1
                            Else
                                loc = LocationManager.LocationTypes.House
                            End If
                        Case 9
                            loc = LocationTypes.Factory
                        Case 10
                            loc = LocationTypes.Warehouse
                        Case Else
                            loc = LocationManager.LocationTypes.House
                            ' A house placed on a left-over major building is created as a large
                            ' house.
                            If majorBuildings.Contains(target2) Then largeHouse = True
                    End Select

            End Select
            ' isSafehouse is False here, and on the builder path CreateNewLocation passes that
            ' flag to Builder.Build as skipZombieSeeding, so these locations are seeded with
            ' zombies; ConfigureStartingLocation clears them from the chosen house afterwards.
            target2.Location = LocationManager.CreateNewLocation(LocationManager.ZafehouseRegion.City, loc, DiscoveryStates.Discovered, False, False, largeHouse, target2.ConnectedToRoad)
            target2.Location.Building = target2
            target2.Location.Address = target2.ConnectedToRoad
            minorBuildings.Remove(target2)

            ' Only ordinary, not large, houses become candidates for the starting house.
            If loc = LocationManager.LocationTypes.House And largeHouse = False And map.Buildings.Contains(target2) Then
                housesList.Add(target2)
            End If

            centreMoving += 1
        End While

        GameManager.Functions.ShuffleList(housesList)
        ' After the shuffle the first house is taken, so the town must contain at least one
        ' ordinary house for this index to exist.
        Dim startingHouse As MapManager.Building = housesList(0)

        ConfigureStartingLocation(startingHouse)

    End Sub
    ''' <summary>
    ''' Marks the chosen house as the safehouse, investigated and entered, then removes every zombie
    ''' seeded there from both its room and the global ZombieManager.Zombies list, so the game
    ''' starts with an empty house.
    ''' </summary>
    Private Shared Sub ConfigureStartingLocation(ByVal startingHouse As MapManager.Building)

        'Configure starting location
        LocationManager.Safehouse = startingHouse.Location
        LocationManager.Safehouse.IsSafehouse = True
        LocationManager.Safehouse.DiscoveryState = LocationManager.DiscoveryStates.Investigated
        LocationManager.Safehouse.Entered = True

        For Each ro In LocationManager.Safehouse.Rooms
            ' Removing from ZombieManager.Zombies while enumerating ro.Zombies is allowed because
            ' they are different collections; the room's own list is cleared only after its loop
            ' ends, since changing it mid-enumeration would throw.
            For Each z In ro.Zombies
                ZombieManager.Zombies.Remove(z)
            Next
            ro.Zombies.Clear()
        Next

    End Sub


    Private Shared Function GenerateStreetAddress(ByVal b As MapManager.Building) As String
        Return MapManager.CalculateStreetAddressForBuilding(b)
    End Function

#Region "Closest And Safest Methods"
    ''' <summary>
    ''' Set by FindValidClosestAndSafestLocation to the band of its last pass, so callers can tell
    ''' which band the returned location came from; when nothing was found it ends as Neighbour.
    ''' </summary>
    Public Shared Property ValidAndSafeLocationDistance As LocationSearchDistance = LocationSearchDistance.Near
    Private Shared NewMoveGroupLocation As Location = Nothing
    ''' <summary>
    ''' One-slot hand-off: a value set here is returned once by GetNewLocationForCurrentMoveGroup,
    ''' which then clears the slot, so a second read gives Nothing until something is set again.
    ''' </summary>
    Public Shared Sub SetNewLocationForCurrentMoveGroup(ByVal l As Location)
        NewMoveGroupLocation = l
    End Sub
    Public Shared Function GetNewLocationForCurrentMoveGroup() As Location
        Dim R As Location = NewMoveGroupLocation
        NewMoveGroupLocation = Nothing
        Return R
    End Function
    ''' <summary>
    ''' Tries the Far band, then Near, then Neighbour, stopping at the first band with any
    ''' accessible location. Each candidate scores a base of 2000, 1100 or 1000, plus 4 per security
    ''' point and 2 per trap, minus zombie and entrance penalties. An entered location with 3
    ''' survivors and 2 zombies inside, security 50, 2 traps, 3 adjacent zombies and 4 entrances
    ''' scores 2000 + 200 + 4 − 8 − 3 − 8 = 2185. Without survivors neither the 2000 base nor the
    ''' doubled penalties can apply.
    ''' </summary>
    Public Shared Function FindValidClosestAndSafestLocation(ByVal origin As Location, Optional ByVal survivors As SurvivorManager.SurvivorCollection = Nothing) As Location
        Dim targetLocation As Location = Nothing
        Dim scoreSearchrange As LocationSearchDistance = LocationSearchDistance.Far
        For a = 0 To 2
            Select Case a
                Case 0 : scoreSearchrange = LocationSearchDistance.Far
                Case 1 : scoreSearchrange = LocationSearchDistance.Near
                Case 2 : scoreSearchrange = LocationSearchDistance.Neighbour
            End Select
            Dim localLocations As GameManager.Collections.ScoreCollection(Of Location) = GetRandomLocationsFromLocationByDistance(origin, scoreSearchrange)
            Dim validLocations As New GameManager.Collections.ScoreCollection(Of Location)

            Dim score As Single
            Dim zombieCount As Integer
            Dim zombieCapped As Boolean

            For Each Loc As Location In localLocations
                If Loc.Inaccessible = False Then
                    score = 0
                    zombieCount = Loc.GetZombieCount
                    zombieCapped = False
                    ' The 2000 base needs an entered location, a survivor group, and no more
                    ' zombies inside than survivors; an entered location otherwise gets 1100 and
                    ' one never entered gets 1000.
                    If Loc.Entered = True AndAlso survivors IsNot Nothing AndAlso zombieCount <= survivors.Count Then
                        score += 2000
                    ElseIf Loc.Entered = True Then
                        score += 1100
                    Else
                        score += 1000
                    End If
                    score += Loc.GetSecurityLevel * 4
                    score += Loc.GetCurrentTraps * 2

                    If survivors IsNot Nothing Then
                        ' More than twice as many zombies as survivors doubles both zombie
                        ' penalties below; with 3 survivors, 7 inside zombies trigger it and 6 do
                        ' not.
                        If zombieCount > survivors.Count * 2 Then zombieCapped = True
                    End If

                    If zombieCapped = True Then
                        score -= Loc.GetZombieCount * 8
                        score -= Loc.GetAdjacentZombies(Location.ZombieFilters.All).Count * 2
                    Else
                        score -= Loc.GetZombieCount * 4
                        score -= Loc.GetAdjacentZombies(Location.ZombieFilters.All).Count
                    End If

                    score -= Loc.Entrances.Count * 2

                    validLocations.Add(Loc, score)
                End If
            Next

            ' The first entry of the band's collection is returned; a band with no accessible
            ' location moves the search on to the next, nearer band.
            If validLocations.Count > 0 Then
                targetLocation = validLocations(0)
                Exit For
            End If
        Next
        ValidAndSafeLocationDistance = scoreSearchrange
        Return targetLocation
    End Function
    ''' <summary>
    ''' Nothing here is random: it measures every other location from the origin, sorts by distance
    ''' and keeps those inside the band that are not Inaccessible, scoring each by its distance.
    ''' Distances are squared counts of grid cells between building entry points, so the bands are
    ''' squared too. The origin and every other location need a Building, since EntryPoint is read
    ''' without a check.
    ''' </summary>
    Public Shared Function GetRandomLocationsFromLocationByDistance(ByVal originLocation As Location, ByVal distance As LocationSearchDistance) As GameManager.Collections.ScoreCollection(Of Location)
        Dim locCollection As New GameManager.Collections.ScoreCollection(Of Location)
        'Returns a ScoreCollection of Locations that are at most, at a different distance to the origin.
        Dim dmin As Integer
        Dim dmax As Integer

        'Get Location distances to origin.
        Dim loccoords As Point = originLocation.Building.EntryPoint
        ' Point.X is an Integer, so the Double quotient is rounded back: an entry point at x = 250
        ' with a grid size of 20 gives 12.5, which VB rounds to 12.
        loccoords.X /= MapManager.GameMap.GridSize
        loccoords.Y /= MapManager.GameMap.GridSize

        Dim locDistances As New List(Of LocationDistanceElement)
        For Each l In Locations
            If l IsNot originLocation Then
                Dim ldec As New LocationDistanceElement
                Dim lcoords As Point = l.Building.EntryPoint
                lcoords.X /= MapManager.GameMap.GridSize
                lcoords.Y /= MapManager.GameMap.GridSize
                ldec.Location = l
                ' Squared Euclidean distance with no square root: a location 30 cells across and
                ' 20 down scores 900 + 400 = 1300.
                ldec.Distance = (lcoords.X - loccoords.X) * (lcoords.X - loccoords.X) + (lcoords.Y - loccoords.Y) * (lcoords.Y - loccoords.Y)
                locDistances.Add(ldec)
            End If
        Next
        ' Sorts ascending through LocationDistanceElement.CompareTo, so nearer locations are added
        ' first.
        locDistances.Sort()
        ' The bands are 0–500, 501–1600 and 1601–10000 in squared cells, roughly up to 22, 40 and
        ' 100 cells in a straight line; the 1300 example above falls in Near. Even All stops at
        ' 10000, so locations more than 100 cells away are never returned.
        Select Case distance
            Case LocationSearchDistance.Neighbour
                dmin = 0 : dmax = 500
            Case LocationSearchDistance.Near
                dmin = 501 : dmax = 1600
            Case LocationSearchDistance.Far
                dmin = 1601 : dmax = 10000
            Case LocationSearchDistance.All
                dmin = 0 : dmax = 10000
        End Select

        For Each ldec As LocationDistanceElement In locDistances
            If ldec.Location.Inaccessible = False And ldec.Distance >= dmin And ldec.Distance <= dmax Then
                locCollection.Add(ldec.Location, ldec.Distance)
            End If
        Next
        Return locCollection
    End Function

#End Region

    Private Shared Function GetImageFileForLocationName(ByVal name As String) As Image
        name = name.ToLower.Replace(" ", "")
        Dim images As New List(Of String)
        For Each s In InterfaceManager.ImageAssets.Keys
            If s.StartsWith(name) Then images.Add(s)
        Next
        Return InterfaceManager.ImageAssets(images(RND.Next(0, images.Count - 1)))
    End Function
    ''' <summary>
    ''' Lowercases the name and removes its spaces, then collects every texture key starting with
    ''' the result, so "Police Station" matches keys beginning "policestation"; the comparison is
    ''' case-sensitive, so those keys must be lowercase. "Large house" instead matches any key
    ''' containing both "house" and "large". One match is picked at random, so at least one key has
    ''' to match.
    ''' </summary>
    Private Shared Function GetTextureForLocationName(ByVal name As String) As DX9Renderer.TexturePlus
        name = name.ToLower.Replace(" ", "")
        Dim images As New List(Of String)
        For Each s In InterfaceManager.TextureAssets.Keys
            If name = "largehouse" AndAlso
                s.Contains("house") AndAlso s.Contains("large") Then
                images.Add(s)
            Else
                If s.StartsWith(name) Then images.Add(s)
            End If
        Next
        Return InterfaceManager.TextureAssets(images(RND.Next(0, images.Count - 1)))
    End Function

    ''' <summary>
    ''' This creates one location and always appends it to Locations, which shifts no existing index
    ''' but adds a new saved identity. If no builder matches the name and it isn't a large house,
    ''' the location is read from its definition in the data (locations/<name>.txt) where there is
    ''' one; otherwise it has a name, type and state but no rooms or entrances.
    ''' </summary>
    Public Shared Function CreateNewLocation(ByVal locationRegion As LocationManager.ZafehouseRegion, _
                                             Optional ByVal buildingType As LocationTypes = LocationTypes.House, _
                                             Optional ByVal state As DiscoveryStates = DiscoveryStates.Undiscovered, _
                                             Optional ByVal showInDiary As Boolean = True, _
                                             Optional ByVal isSafehouse As Boolean = False, _
                                             Optional ByVal isLargeHouse As Boolean = False, _
                                             Optional ByVal addressText As String = "") As Location

        ' Starts as a blank location; both creation paths below may replace it with a loaded or
        ' built one, which is why Region is set again on the definition path.
        Dim newLocation As New Location
        newLocation.Region = locationRegion

        Dim name As String = buildingType.ToString.Replace("LocationTypes", "")
        ' Inserts a space before a capital that follows a lowercase letter, or before a capital
        ' (not at the start) that is followed by a lowercase letter, turning "PoliceStation" into
        ' "Police Station" while "House" stays "House". That spaced text is the BuilderDatabase
        ' key, part of the definition path and the texture prefix.
        name = System.Text.RegularExpressions.Regex.Replace(name, "((?<=\p{Ll})\p{Lu})|((?!\A)\p{Lu}(?>\p{Ll}))", " $0")

        If BuilderDatabase.ContainsKey(name) = False And isLargeHouse = False Then
            ' Only a missing definition file is caught; any other error from DataManager or from
            ' parsing, such as a non-numeric entrance count, propagates to the caller.
            Try
                newLocation = LoadLocationDefinition(DataManager.GetString("locations/" & name & ".txt"))
                ' LoadLocationDefinition always starts its location in the City region, so the
                ' requested region is applied after loading.
                newLocation.Region = locationRegion
            Catch ex As IO.FileNotFoundException
            End Try
            ' These overwrite whatever the file's name line set, so on this path the display name
            ' and type always come from buildingType.
            newLocation.Name = name
            newLocation.DiscoveryState = state
            newLocation.LocationType = buildingType
        Else
            If isLargeHouse = True Then
                ' Large houses always come from the "Large house" builder, whatever buildingType
                ' is, and are renamed "House"; that builder has to be registered.
                newLocation = BuilderDatabase("Large house").Build(isSafehouse, buildingType)
                newLocation.Name = "House"
            Else
                newLocation = BuilderDatabase(name).Build(isSafehouse, buildingType)
            End If
            newLocation.DiscoveryState = state
            newLocation.LocationType = buildingType

            ' The photo is made only on the builder path. With no custom content the stock texture
            ' is used and its asset name stored in TextureFileName; with Random a roll of 1 picks
            ' a custom texture instead; with MustUse the custom texture is always used.
            ' PostLoadState rebuilds the photo from UserCustomTextureFileName when that is set and
            ' from TextureFileName otherwise.
            Select Case CustomContentManager.AreCustomLocationsAvailable(buildingType)
                Case CustomContentManager.AvailableState.None
                    If isLargeHouse = True Then
                        newLocation.LocationImage = InterfaceManager.CreatePhotoTexture(GetTextureForLocationName("Large house"), addressText, DX9Renderer.ShaderEffect.Polaroid)
                    Else
                        newLocation.LocationImage = InterfaceManager.CreatePhotoTexture(GetTextureForLocationName(name), addressText, DX9Renderer.ShaderEffect.Polaroid)
                    End If
                    newLocation.TextureFileName = newLocation.LocationImage.BaseCompositeAssetName
                Case CustomContentManager.AvailableState.Random
                    If RND.Next(1, 4) = 1 Then
                        'Use Custom Profile
                        Dim newTexturePlus As DX9Renderer.TexturePlus = CustomContentManager.GetCustomLocation(buildingType)
                        ' Stored so PostLoadState can find the same asset again in
                        ' CustomContentManager.CustomAssets.
                        newLocation.UserCustomTextureFileName = newTexturePlus.AssetName
                        newTexturePlus.AssetName = ""
                        newTexturePlus.BaseCompositeAssetName = ""
                        newTexturePlus.CustomAssetName = newTexturePlus.AssetName
                        newLocation.LocationImage = InterfaceManager.CreatePhotoTexture(newTexturePlus, addressText, DX9Renderer.ShaderEffect.Polaroid)
                    Else
                        newLocation.LocationImage = InterfaceManager.CreatePhotoTexture(GetTextureForLocationName(name), addressText, DX9Renderer.ShaderEffect.Polaroid)
                        newLocation.TextureFileName = newLocation.LocationImage.BaseCompositeAssetName
                    End If
                Case CustomContentManager.AvailableState.MustUse
                    Dim newTexturePlus As DX9Renderer.TexturePlus = CustomContentManager.GetCustomLocation(buildingType)
                    newLocation.UserCustomTextureFileName = newTexturePlus.AssetName
                    newTexturePlus.AssetName = ""
                    newTexturePlus.BaseCompositeAssetName = ""
                    newTexturePlus.CustomAssetName = newTexturePlus.AssetName
                    newLocation.LocationImage = InterfaceManager.CreatePhotoTexture(newTexturePlus, addressText, DX9Renderer.ShaderEffect.Polaroid)
            End Select

        End If

        ' A definition file can leave the name empty, and this fallback gives the location a
        ' visible name.
        If newLocation.Name.Length = 0 Then newLocation.Name = "<unknown>"

        Dim regionName As String = ""
        Select Case locationRegion
            Case ZafehouseRegion.City
                regionName = "city"
            Case ZafehouseRegion.Suburban
                regionName = "suburbs"
            Case ZafehouseRegion.Rural
                regionName = "rural"
        End Select
        Locations.Add(newLocation)

        Return newLocation

    End Function
    Public Shared Sub MoveToNewLocations(ByVal newplace As Location)

    End Sub

    ''' <summary>
    ''' Linear search over every location for the first whose Rooms holds r; a room that belongs to
    ''' no listed location, such as one inside a Location.Clone copy, gives Nothing.
    ''' </summary>
    Public Shared Function GetRoomLocation(r As Location.Room) As Location
        Dim l As Location
        For Each l In LocationManager.Locations
            If l.Rooms.Contains(r) Then
                Return l
            End If
        Next
        Return Nothing
    End Function

#Region "Location Definition File Loader And Procedural Generator"
    ''' <summary>
    ''' Raw definition text keyed by location name, filled by LoadLocationDefinition; the first text
    ''' seen for a name is kept and later loads of that name do not replace it.
    ''' </summary>
    Private Shared LocationDefinitionCache As New Dictionary(Of String, String)

    ''' <summary>
    ''' Parses a line-based definition: blank lines and lines starting with // are skipped,
    ''' bracketed headers switch the section, other lines are key=value pairs. Entrances are
    ''' generated once, when a [Room] header arrives while [Entrances] is the active section, or at
    ''' the end if that section is last; with another section between [Entrances] and the first
    ''' [Room], none are made. Each room is committed at the next [Room] or at the end, its windows
    ''' joining Entrances only with it.
    ''' </summary>
    Public Shared Function LoadLocationDefinition(ByVal locationFileData As String) As Location

        Dim sr As New System.IO.StringReader(locationFileData)

        Dim newLocation As Location
        Dim defin As LocationDefinitionSections = LocationDefinitionSections.None

        newLocation = New Location
        newLocation.Region = ZafehouseRegion.City
        newLocation.DiscoveryState = DiscoveryStates.Undiscovered

        Dim minEntrances As Integer = 1
        Dim maxEntrances As Integer = 1

        ' These defaults double as unset markers during generation. An uncommon size left at Small
        ' takes the common size and a rare one left at Small takes the uncommon size; access works
        ' the same way with VeryHard, except that a common access left at VeryHard becomes
        ' VeryEasy. So sizecommon=medium alone makes all three sizes Medium, and an access of
        ' difficult behaves like no value.
        Dim entranceSizeCommon As Location.Entry.EntrySizes = Location.Entry.EntrySizes.Small
        Dim entranceSizeUncommon As Location.Entry.EntrySizes = Location.Entry.EntrySizes.Small
        Dim entranceSizeRare As Location.Entry.EntrySizes = Location.Entry.EntrySizes.Small

        Dim entranceAccessCommon As Location.Entry.EntryAccessibilities = Location.Entry.EntryAccessibilities.VeryHard
        Dim entranceAccessUncommon As Location.Entry.EntryAccessibilities = Location.Entry.EntryAccessibilities.VeryHard
        Dim entranceAccessRare As Location.Entry.EntryAccessibilities = Location.Entry.EntryAccessibilities.VeryHard

        ' Not reset at a new [Room] header, so optional=yes carries over to the following rooms
        ' until one of them sets optional again.
        Dim optionalRoom As Boolean = False
        Dim processRoom As Location.Room = Nothing

        ' Windows of the room being read, kept apart so they join Entrances only if the room
        ' itself is kept. Clearing it at the next header is fine because AddRange has already
        ' copied the references.
        Dim processWindows As New List(Of Location.Entrance)
        ' Makes entrance generation happen at most once, even if [Entrances] appears again later.
        Dim entrancesProcessed As Boolean = False

        While True
            Dim line As String = sr.ReadLine()
            If line Is Nothing Then Exit While

            'Use the line
            If line.Length > 0 And line.StartsWith("//") = False Then
                ' Headers are compared with the whole line, so case and any leading or trailing
                ' spaces must match exactly.
                Select Case line
                    Case "[Location]" : defin = LocationDefinitionSections.Location
                    Case "[Entrances]" : defin = LocationDefinitionSections.Entrances
                    Case "[Room]"

                        'Process entrances
                        If defin = LocationDefinitionSections.Entrances And entrancesProcessed = False Then
                            'Generate random number of entrances
                            Dim e As Integer = RND.Next(minEntrances, maxEntrances)
                            For a = 1 To e
                                Dim nEntrance As New Location.Entrance
                                nEntrance.Size = Location.Entry.EntrySizes.Small
                                nEntrance.Accessibility = Location.Entry.EntryAccessibilities.VeryEasy
                                'factor in commonness
                                If entranceSizeCommon = Location.Entry.EntrySizes.Small Then
                                    entranceSizeCommon = Location.Entry.EntrySizes.Small
                                End If
                                If entranceSizeUncommon = Location.Entry.EntrySizes.Small Then
                                    entranceSizeUncommon = entranceSizeCommon
                                End If
                                If entranceSizeRare = Location.Entry.EntrySizes.Small Then
                                    entranceSizeRare = entranceSizeUncommon
                                End If
                                If entranceAccessCommon = Location.Entry.EntryAccessibilities.VeryHard Then
                                    entranceAccessCommon = Location.Entry.EntryAccessibilities.VeryEasy
                                End If
                                If entranceAccessUncommon = Location.Entry.EntryAccessibilities.VeryHard Then
                                    entranceAccessUncommon = entranceAccessCommon
                                End If
                                If entranceAccessRare = Location.Entry.EntryAccessibilities.VeryHard Then
                                    entranceAccessRare = entranceAccessUncommon
                                End If

                                ' Each entrance rolls separately for size and access: 1 to 5 take
                                ' the common value, 6 to 8 the uncommon one, 9 or 10 the rare one.
                                Select Case RND.Next(1, 10)
                                    Case 1, 2, 3, 4, 5 : nEntrance.Size = entranceSizeCommon
                                    Case 6, 7, 8 : nEntrance.Size = entranceSizeUncommon
                                    Case 9, 10 : nEntrance.Size = entranceSizeRare
                                End Select
                                Select Case RND.Next(1, 10)
                                    Case 1, 2, 3, 4, 5 : nEntrance.Accessibility = entranceAccessCommon
                                    Case 6, 7, 8 : nEntrance.Accessibility = entranceAccessUncommon
                                    Case 9, 10 : nEntrance.Accessibility = entranceAccessRare
                                End Select
                                ' Entrances get a barricade maximum of 100, twice the 50 that
                                ' windows get.
                                nEntrance.MaxBarricadeStrength = 100
                                newLocation.Entrances.Add(nEntrance)
                            Next
                            entrancesProcessed = True
                        End If

                        defin = LocationDefinitionSections.Room
                        ' Commits the previous room before starting a new one; an optional room is
                        ' dropped when the roll is 75 or less, and its windows are dropped with
                        ' it.
                        If processRoom IsNot Nothing Then
                            Dim okayAdd As Boolean = True
                            If optionalRoom = True Then
                                If RND.Next(1, 100) <= 75 Then okayAdd = False
                            End If
                            If okayAdd = True Then
                                newLocation.Rooms.Add(processRoom)
                                newLocation.Entrances.AddRange(processWindows)
                            End If
                        End If

                        processRoom = New Location.Room
                        processWindows.Clear()
                    Case Else

                        ' Lines without exactly one "=" are ignored, so a value that itself
                        ' contains "=" drops the whole line.
                        Dim items() As String = System.Text.RegularExpressions.Regex.Split(line, "=")
                        If items.Length = 2 Then

                            ' The key is lowercased but not trimmed, while the value is trimmed,
                            ' so "name = Bank" has the key "name " and matches nothing; keys must
                            ' be written as "name=Bank".
                            Dim property_Name As String = items(0).ToLower
                            Dim property_Argument As String = items(1).Trim

                            Select Case defin

                                Case LocationDefinitionSections.Location
                                    Select Case property_Name
                                        Case "name"
                                            newLocation.Name = property_Argument
                                            ' Recognised names also set LocationType; unknown
                                            ' names leave it at its default. CreateNewLocation
                                            ' overwrites both on its definition path.
                                            Select Case property_Argument.ToLower
                                                Case "bank" : newLocation.LocationType = LocationTypes.Bank
                                                Case "church" : newLocation.LocationType = LocationTypes.Church
                                                Case "factory" : newLocation.LocationType = LocationTypes.Factory
                                                Case "farm" : newLocation.LocationType = LocationTypes.Farm
                                                Case "hospital" : newLocation.LocationType = LocationTypes.Hospital
                                                Case "hotel" : newLocation.LocationType = LocationTypes.Hotel
                                                Case "house" : newLocation.LocationType = LocationTypes.House
                                                Case "library" : newLocation.LocationType = LocationTypes.Library
                                                Case "police station" : newLocation.LocationType = LocationTypes.PoliceStation
                                                Case "policestation" : newLocation.LocationType = LocationTypes.PoliceStation
                                                Case "police" : newLocation.LocationType = LocationTypes.PoliceStation
                                                Case "prison" : newLocation.LocationType = LocationTypes.Prison
                                                Case "school" : newLocation.LocationType = LocationTypes.School
                                                Case "store" : newLocation.LocationType = LocationTypes.Store
                                                Case "university" : newLocation.LocationType = LocationTypes.University
                                                Case "warehouse" : newLocation.LocationType = LocationTypes.Warehouse
                                            End Select
                                        Case "zone"
                                            Try
                                                ' Enum.Parse is case-sensitive by default, so
                                                ' "residential" fails; failures are only logged and
                                                ' ZoningType stays None.
                                                newLocation.ZoningType = [Enum].Parse(GetType(Location.ZoningTypes), property_Argument)
                                            Catch ex As Exception
                                                DebugManager.Log.Write("Location zoning type """ & property_Argument & """ not found.", False)
                                            End Try
                                    End Select

                                Case LocationDefinitionSections.Entrances
                                    Select Case property_Name
                                        ' The text is converted implicitly to Integer; a
                                        ' non-numeric value throws InvalidCastException, which
                                        ' CreateNewLocation does not catch.
                                        Case "min" : minEntrances = property_Argument
                                        Case "max" : maxEntrances = property_Argument
                                        Case "sizecommon"
                                            ' Unrecognised values leave the previous setting in
                                            ' place; the same holds for every size and access key
                                            ' below.
                                            Select Case property_Argument.ToLower
                                                Case "small" : entranceSizeCommon = Location.Entry.EntrySizes.Small
                                                Case "medium" : entranceSizeCommon = Location.Entry.EntrySizes.Medium
                                                Case "large" : entranceSizeCommon = Location.Entry.EntrySizes.Large
                                            End Select

                                        Case "sizeuncommon"
                                            Select Case property_Argument.ToLower
                                                Case "small" : entranceSizeUncommon = Location.Entry.EntrySizes.Small
                                                Case "medium" : entranceSizeUncommon = Location.Entry.EntrySizes.Medium
                                                Case "large" : entranceSizeUncommon = Location.Entry.EntrySizes.Large
                                            End Select

                                        Case "sizerare"
                                            Select Case property_Argument.ToLower
                                                Case "small" : entranceSizeRare = Location.Entry.EntrySizes.Small
                                                Case "medium" : entranceSizeRare = Location.Entry.EntrySizes.Medium
                                                Case "large" : entranceSizeRare = Location.Entry.EntrySizes.Large
                                            End Select


                                        Case "accesscommon"
                                            Select Case property_Argument.ToLower
                                                Case "veryeasy" : entranceAccessCommon = Location.Entry.EntryAccessibilities.VeryEasy
                                                Case "easy" : entranceAccessCommon = Location.Entry.EntryAccessibilities.Easy
                                                Case "moderate" : entranceAccessCommon = Location.Entry.EntryAccessibilities.Moderate
                                                Case "hard" : entranceAccessCommon = Location.Entry.EntryAccessibilities.Hard
                                                Case "difficult" : entranceAccessCommon = Location.Entry.EntryAccessibilities.VeryHard
                                            End Select

                                        Case "accessuncommon"
                                            Select Case property_Argument.ToLower
                                                Case "veryeasy" : entranceAccessUncommon = Location.Entry.EntryAccessibilities.VeryEasy
                                                Case "easy" : entranceAccessUncommon = Location.Entry.EntryAccessibilities.Easy
                                                Case "moderate" : entranceAccessUncommon = Location.Entry.EntryAccessibilities.Moderate
                                                Case "hard" : entranceAccessUncommon = Location.Entry.EntryAccessibilities.Hard
                                                Case "difficult" : entranceAccessUncommon = Location.Entry.EntryAccessibilities.VeryHard
                                            End Select



                                        Case "accessrare"
                                            Select Case property_Argument.ToLower
                                                Case "veryeasy" : entranceAccessRare = Location.Entry.EntryAccessibilities.VeryEasy
                                                Case "easy" : entranceAccessRare = Location.Entry.EntryAccessibilities.Easy
                                                Case "moderate" : entranceAccessRare = Location.Entry.EntryAccessibilities.Moderate
                                                Case "hard" : entranceAccessRare = Location.Entry.EntryAccessibilities.Hard
                                                Case "difficult" : entranceAccessRare = Location.Entry.EntryAccessibilities.VeryHard
                                            End Select
                                    End Select

                                Case LocationDefinitionSections.Room
                                    Select Case property_Name.ToLower
                                        Case "name"
                                            processRoom.Name = property_Argument
                                        Case "optional"
                                            Select Case property_Argument.ToLower
                                                Case "yes" : optionalRoom = True
                                                Case Else : optionalRoom = False
                                            End Select
                                        Case "doors"
                                            'process doors. doors can have a valid range
                                            Dim dl() As String = System.Text.RegularExpressions.Regex.Split(property_Argument, ",")
                                            Dim numberOfDoors As Integer = 0
                                            If dl.Length = 1 Then
                                                numberOfDoors = property_Argument
                                            ElseIf dl.Length = 2 Then
                                                numberOfDoors = RND.Next(dl(0), dl(1))
                                            End If

                                            For b = 1 To numberOfDoors
                                                Dim newDoor As New Location.Entry(False)
                                                newDoor.MaxBarricadeStrength = 100
                                                newDoor.Size = Location.Entry.EntrySizes.Small
                                                processRoom.Doors.Add(newDoor)
                                            Next


                                        Case "windows"
                                            'process windows. windows can have a valid range
                                            Dim dl() As String = System.Text.RegularExpressions.Regex.Split(property_Argument, ",")
                                            Dim numberOfWindows As Integer = 0
                                            If dl.Length = 1 Then
                                                numberOfWindows = property_Argument
                                            ElseIf dl.Length = 2 Then
                                                numberOfWindows = RND.Next(dl(0), dl(1))
                                            End If
                                            ' Windows use the same count syntax as doors but
                                            ' become Entrance objects tied to this room through
                                            ' LeadsToRoom, held in processWindows until the room
                                            ' is committed.
                                            For b = 1 To numberOfWindows
                                                Dim newWindow As New Location.Entrance
                                                newWindow.IsWindow = True
                                                newWindow.MaxBarricadeStrength = 50
                                                newWindow.LeadsToRoom = processRoom
                                                newWindow.Size = Location.Entry.EntrySizes.Small
                                                processWindows.Add(newWindow)
                                            Next

                                        Case "size"
                                            Select Case property_Argument.ToLower
                                                Case "small" : processRoom.RoomSize = Location.Room.RoomSizes.Small
                                                Case "medium" : processRoom.RoomSize = Location.Room.RoomSizes.Medium
                                                Case "large" : processRoom.RoomSize = Location.Room.RoomSizes.Large
                                            End Select
                                        Case "access"
                                            Select Case property_Argument.ToLower
                                                Case "veryeasy" : processRoom.Accessibility = Location.Room.RoomAccessibilities.VeryEasy
                                                Case "easy" : processRoom.Accessibility = Location.Room.RoomAccessibilities.Easy
                                                Case "moderate" : processRoom.Accessibility = Location.Room.RoomAccessibilities.Moderate
                                                Case "hard" : processRoom.Accessibility = Location.Room.RoomAccessibilities.Hard
                                                Case "difficult" : processRoom.Accessibility = Location.Room.RoomAccessibilities.VeryHard
                                            End Select

                                        Case "assignentrances"
                                            ' Gives up to this many of the location's entrances
                                            ' that lead to no room yet to the current room, in
                                            ' list order. They exist by now because generation
                                            ' happens at the first [Room] header. With 3
                                            ' entrances, a first room asking for 2 takes entrances
                                            ' 0 and 1, and a second room asking for 2 gets only
                                            ' entrance 2. Windows of earlier rooms already have a
                                            ' room and are skipped.
                                            Dim e As Integer = property_Argument
                                            For Each x In newLocation.Entrances
                                                If e = 0 Then Exit For
                                                If x.LeadsToRoom Is Nothing Then
                                                    x.LeadsToRoom = processRoom
                                                    e -= 1
                                                End If
                                            Next

                                        Case "privacy"
                                            Select Case property_Argument.ToLower
                                                Case "public" : processRoom.PrivacyLevel = Location.Room.PrivacyLevels.PublicRoom
                                                Case "private" : processRoom.PrivacyLevel = Location.Room.PrivacyLevels.PrivateRoom
                                                Case "all" : processRoom.PrivacyLevel = Location.Room.PrivacyLevels.All
                                            End Select

                                        Case "purpose"
                                            Try
                                                ' Purposes are parsed by exact, case-sensitive enum
                                                ' name; an unknown name is logged and the room keeps
                                                ' its default Purpose.
                                                processRoom.Purpose = [Enum].Parse(GetType(Location.Room.Purposes), property_Argument)
                                            Catch ex As Exception
                                                DebugManager.Log.Write("Room purpose """ & property_Argument & """ not found.", False)
                                            End Try
                                    End Select

                            End Select

                        End If

                End Select
            End If
        End While

        'Process last room
        If defin = LocationDefinitionSections.Room Then
            ' The last room is committed under the same optional rule, since no further [Room]
            ' header will trigger it.
            Dim okayAdd As Boolean = True
            If optionalRoom = True Then
                If RND.Next(1, 100) <= 75 Then okayAdd = False
            End If
            If okayAdd = True Then
                newLocation.Rooms.Add(processRoom)
                newLocation.Entrances.AddRange(processWindows)
            End If
        ElseIf defin = LocationDefinitionSections.Entrances And entrancesProcessed = False Then

            'Generate random number of entrances
            Dim e As Integer = RND.Next(minEntrances, maxEntrances)
            ' Same generation as at the [Room] header, for files whose last section is
            ' [Entrances]. Unlike Builder.Build, this parser keeps entrances that lead to no room.
            For a = 1 To e
                Dim nEntrance As New Location.Entrance
                nEntrance.Size = Location.Entry.EntrySizes.Small
                nEntrance.Accessibility = Location.Entry.EntryAccessibilities.VeryEasy
                'factor in commonness
                If entranceSizeCommon = Location.Entry.EntrySizes.Small Then
                    entranceSizeCommon = Location.Entry.EntrySizes.Small
                End If
                If entranceSizeUncommon = Location.Entry.EntrySizes.Small Then
                    entranceSizeUncommon = entranceSizeCommon
                End If
                If entranceSizeRare = Location.Entry.EntrySizes.Small Then
                    entranceSizeRare = entranceSizeUncommon
                End If
                If entranceAccessCommon = Location.Entry.EntryAccessibilities.VeryHard Then
                    entranceAccessCommon = Location.Entry.EntryAccessibilities.VeryEasy
                End If
                If entranceAccessUncommon = Location.Entry.EntryAccessibilities.VeryHard Then
                    entranceAccessUncommon = entranceAccessCommon
                End If
                If entranceAccessRare = Location.Entry.EntryAccessibilities.VeryHard Then
                    entranceAccessRare = entranceAccessUncommon
                End If

                Select Case RND.Next(1, 10)
                    Case 1, 2, 3, 4, 5 : nEntrance.Size = entranceSizeCommon
                    Case 6, 7, 8 : nEntrance.Size = entranceSizeUncommon
                    Case 9, 10 : nEntrance.Size = entranceSizeRare
                End Select
                Select Case RND.Next(1, 10)
                    Case 1, 2, 3, 4, 5 : nEntrance.Accessibility = entranceAccessCommon
                    Case 6, 7, 8 : nEntrance.Accessibility = entranceAccessUncommon
                    Case 9, 10 : nEntrance.Accessibility = entranceAccessRare
                End Select
                nEntrance.MaxBarricadeStrength = 100
                newLocation.Entrances.Add(nEntrance)
            Next
            entrancesProcessed = True
        End If

        sr.Dispose()

        ' Each entrance knows its location, as the builder's do: the battles look their results up by it.
        For Each ent In newLocation.Entrances
            ent.Location = newLocation
        Next

        ' Keyed by the name the file set, before CreateNewLocation renames the location.
        If LocationDefinitionCache.ContainsKey(newLocation.Name) = False Then
            LocationDefinitionCache.Add(newLocation.Name, locationFileData)
        End If

        Return newLocation

    End Function

#Region "Location Builder"
    ''' <summary>
    ''' Holds a template configured through the Set methods and turns it into a new Location on each
    ''' Build call. Build makes the outer entrances first, then each room with its doors and
    ''' windows, lets rooms take entrances in creation order, drops entrances no room took, and
    ''' finally seeds zombies. Build throws unless at least one room is defined, and it writes some
    ''' clamped values back into the template.
    ''' </summary>
    Public Class Builder

#Region "Builder Method And Classes"
        ''' <summary>
        ''' One definition per room name, lowercased as the dictionary key; a Count above 1 makes
        ''' that many numbered copies from one definition.
        ''' </summary>
        Private Class RoomDefinition
            Public Property Name As String
            Public Property Size As Location.Room.RoomSizes
            Public Property Access As Location.Room.RoomAccessibilities
            Public Property ChanceOfAppearing As Integer = 100
            Public Property MinDoors As Integer
            Public Property MaxDoors As Integer
            Public Property MinWindows As Integer
            Public Property MaxWindows As Integer
            Public Property AssignEntrances As Integer
            Public Property Privacy As Location.Room.PrivacyLevels
            Public Property Purpose As Location.Room.Purposes
            Public Property Count As Integer = 1
        End Class
        Public Delegate Function DescriptionDelegate(ByRef _l As Location) As String

#End Region

        Private _name As String = Nothing
        Private _zone As Location.ZoningTypes = Location.ZoningTypes.None
        Private _minEntrances As Integer
        Private _maxEntrances As Integer
        Private _entranceSizeCommon As Location.Entry.EntrySizes = Location.Entry.EntrySizes.Small
        Private _entranceSizeUncommon As Location.Entry.EntrySizes = Location.Entry.EntrySizes.Small
        Private _entranceSizeRare As Location.Entry.EntrySizes = Location.Entry.EntrySizes.Small
        ''' <summary>
        ''' Until SetEntrances is called, access rolls give VeryEasy, Moderate or VeryHard and every
        ''' size is Small.
        ''' </summary>
        Private _entranceAccessCommon As Location.Entry.EntryAccessibilities = Location.Entry.EntryAccessibilities.VeryEasy
        Private _entranceAccessUncommon As Location.Entry.EntryAccessibilities = Location.Entry.EntryAccessibilities.Moderate
        Private _entranceAccessRare As Location.Entry.EntryAccessibilities = Location.Entry.EntryAccessibilities.VeryHard
        Private _minZombies As Integer
        Private _maxZombies As Integer
        Private _iconTextureReference As String = ""
        Public Property DescriberHandler As DescriptionDelegate = Nothing
        Private _roomDefinitions As New Dictionary(Of String, RoomDefinition)

        Public Function GetName() As String
            Return _name
        End Function
        Public Sub SetName(ByVal name As String)
            _name = name
        End Sub
        Public Sub SetZone(ByVal zone As Location.ZoningTypes)
            _zone = zone
        End Sub

        ''' <summary>
        ''' The minimum is raised to 0 and the maximum to at least the given minimum, so
        ''' SetZombies(4, 2) stores 4 and 4.
        ''' </summary>
        Public Sub SetZombies(ByVal min As Integer, ByVal max As Integer)
            _minZombies = Math.Max(0, min)
            _maxZombies = Math.Max(min, max)
        End Sub
        Public Sub SetIcon(ByVal fileName As String)
            ' Appends ".png" unless the name already ends with it in any case, so "bank" becomes
            ' "bank.png"; Build looks this name up in InterfaceManager.TextureAssets.
            If fileName.ToLower.EndsWith(".png") = False Then fileName &= ".png"
            _iconTextureReference = fileName
        End Sub
        Public Sub SetEntrances(ByVal minEntrances As Integer, ByVal maxEntrances As Integer, ByVal sizeCommon As Location.Entry.EntrySizes,
            ByVal sizeUncommon As Location.Entry.EntrySizes, ByVal sizeRare As Location.Entry.EntrySizes, ByVal accessCommon As Location.Entry.EntryAccessibilities,
            ByVal accessUncommon As Location.Entry.EntryAccessibilities, ByVal accessRare As Location.Entry.EntryAccessibilities)
            ' Stored as given; Build raises both counts to at least 1.
            _minEntrances = minEntrances
            _maxEntrances = maxEntrances
            _entranceSizeCommon = sizeCommon
            _entranceSizeUncommon = sizeUncommon
            _entranceSizeRare = sizeRare
            _entranceAccessCommon = accessCommon
            _entranceAccessUncommon = accessUncommon
            _entranceAccessRare = accessRare
        End Sub

        Public Sub SetRoom(ByVal name As String, ByVal size As Location.Room.RoomSizes, ByVal access As Location.Room.RoomAccessibilities, _
                           ByVal appearChance As Integer, ByVal minDoors As Integer, ByVal maxDoors As Integer, ByVal minWindows As Integer, _
                           ByVal maxWindows As Integer, ByVal assignEntrance As Integer, ByVal privacy As Location.Room.PrivacyLevels, ByVal purpose As Location.Room.Purposes, _
                           Optional ByVal count As Integer = 1)
            Dim newdef As New RoomDefinition
            With newdef
                .Name = name
                .Size = size
                .Access = access
                .ChanceOfAppearing = appearChance
                .MinDoors = minDoors
                .MaxDoors = maxDoors
                .MinWindows = minWindows
                .MaxWindows = maxWindows
                .AssignEntrances = assignEntrance
                .Privacy = privacy
                .Purpose = purpose
                .Count = count
            End With
            ' Keys are lowercased, so defining "Kitchen" and then "kitchen" keeps only the second;
            ' the stored Name keeps the casing it was given.
            If _roomDefinitions.ContainsKey(name.ToLower) Then _roomDefinitions.Remove(name.ToLower)
            _roomDefinitions.Add(name.ToLower, newdef)
        End Sub

        ''' <summary>
        ''' skipZombieSeeding receives CreateNewLocation's isSafehouse flag; locationType is used
        ''' only to look up the Survive-mode zombie modifier.
        ''' </summary>
        Public Function Build(Optional ByVal skipZombieSeeding As Boolean = False, Optional ByVal locationType As LocationTypes = LocationTypes.House) As Location
            If _roomDefinitions.Count > 0 Then
                'It's okay to build.
                Dim newLocation As New Location
                newLocation.Name = _name
                ' Every built location starts in the City region; CreateNewLocation sets type and
                ' discovery state afterwards but not the region.
                newLocation.Region = LocationManager.ZafehouseRegion.City
                newLocation.ZoningType = _zone
                If _iconTextureReference IsNot Nothing AndAlso _iconTextureReference.Length > 0 Then
                    newLocation.TownMapIcon = InterfaceManager.TextureAssets(_iconTextureReference)
                End If

                ' The clamp is written back to the fields, so every later Build of this builder
                ' also sees at least 1.
                _minEntrances = Math.Max(1, _minEntrances)
                _maxEntrances = Math.Max(1, _maxEntrances)
                Dim numberOfEntrances As Integer = RND.Next(_minEntrances, _maxEntrances)
                ' Outer entrances not yet given to a room; rooms take from the front of this list,
                ' and windows never enter it.
                Dim entrances As New List(Of Location.Entrance)
                For a = 1 To numberOfEntrances
                    Dim nEntrance As New Location.Entrance
                    Select Case RND.Next(1, 10)
                        Case 1, 2, 3, 4, 5 : nEntrance.Size = _entranceSizeCommon
                        Case 6, 7, 8 : nEntrance.Size = _entranceSizeUncommon
                        Case 9, 10 : nEntrance.Size = _entranceSizeRare
                    End Select
                    Select Case RND.Next(1, 10)
                        Case 1, 2, 3, 4, 5 : nEntrance.Accessibility = _entranceAccessCommon
                        Case 6, 7, 8 : nEntrance.Accessibility = _entranceAccessUncommon
                        Case 9, 10 : nEntrance.Accessibility = _entranceAccessRare
                    End Select
                    nEntrance.MaxBarricadeStrength = 100
                    nEntrance.Location = newLocation
                    newLocation.Entrances.Add(nEntrance)
                    entrances.Add(nEntrance)
                Next

                For Each s In _roomDefinitions.Values
                    ' One roll per definition decides all of its copies, so numbered copies appear
                    ' together or not at all; a room appears when the roll is no higher than
                    ' ChanceOfAppearing.
                    If RND.Next(1, 100) <= s.ChanceOfAppearing Then
                        For a = 1 To s.Count
                            Dim nRoom As New Location.Room
                            ' Copies are named from Utility.ToOrdinal(a) followed by the
                            ' lowercased name; a single room keeps the name as defined.
                            If s.Count > 1 Then
                                nRoom.Name = Utility.ToOrdinal(a) & " " & s.Name.ToLower
                            Else
                                nRoom.Name = s.Name
                            End If
                            nRoom.Accessibility = s.Access
                            nRoom.RoomSize = s.Size
                            nRoom.PrivacyLevel = s.Privacy
                            nRoom.Purpose = s.Purpose

                            'Process doors
                            s.MinDoors = Math.Max(1, s.MinDoors)
                            s.MaxDoors = Math.Max(s.MinDoors, s.MaxDoors)
                            Dim numberOfDoors As Integer = RND.Next(s.MinDoors, s.MaxDoors)
                            For a2 = 1 To numberOfDoors
                                Dim nDoor As New Location.Entry(False)
                                nDoor.Accessibility = Location.Entry.EntryAccessibilities.VeryEasy
                                nDoor.Size = Location.Entry.EntrySizes.Small
                                nDoor.MaxBarricadeStrength = 100
                                nRoom.Doors.Add(nDoor)
                            Next

                            'Process windows
                            If s.MaxWindows > 0 Then
                                Dim numberOfWindows As Integer = RND.Next(s.MinWindows, s.MaxWindows)
                                For a2 = 1 To numberOfWindows
                                    Dim nWindow As New Location.Entrance
                                    nWindow.Accessibility = Location.Entry.EntryAccessibilities.Hard
                                    nWindow.Size = Location.Entry.EntrySizes.Small
                                    nWindow.IsWindow = True
                                    nWindow.MaxBarricadeStrength = 50
                                    nWindow.LeadsToRoom = nRoom
                                    nWindow.Location = newLocation
                                    newLocation.Entrances.Add(nWindow)
                                Next
                            End If

                            If s.AssignEntrances > 0 Then
                                ' Takes min(AssignEntrances, remaining) entrances from the front
                                ' of the list, so each entrance goes to one room only. With 3
                                ' entrances, a room asking for 2 takes two and a later room asking
                                ' for 2 gets the last one. A definition with Count 3 asking for 1
                                ' takes one entrance for each copy.
                                Dim assignMe As Integer = Math.Min(s.AssignEntrances, entrances.Count) - 1
                                For b = 0 To assignMe
                                    entrances(0).LeadsToRoom = nRoom
                                    entrances.RemoveAt(0)
                                Next
                            End If

                            ' Binds the room's item collection to its new location.
                            nRoom.Items.SetOwnerLocation(newLocation)
                            newLocation.Rooms.Add(nRoom)
                        Next
                    End If
                Next

                'Remove entrances that lead to no room
                For Each ent In newLocation.Entrances.ToArray
                    If ent.LeadsToRoom Is Nothing Then
                        newLocation.Entrances.Remove(ent)
                    End If
                Next

                If skipZombieSeeding = False Then

                    ' Candidate rooms for zombies; a room leaves the list as soon as it is full,
                    ' so zombies are not placed beyond room capacity.
                    Dim validBuildingRooms As New List(Of Location.Room)
                    validBuildingRooms.AddRange(newLocation.Rooms)
                    GameManager.Functions.ShuffleList(validBuildingRooms)

                    ' Drawn from the unscaled range and used only for
                    ' DerivedZombieWalkInCapacityCap below.
                    Dim numZombies As Integer = RND.Next(_minZombies, _maxZombies)

                    Dim scaledMinZombies As Integer = _minZombies
                    Dim scaledMaxZombies As Integer = _maxZombies
                    ' Option values other than the four listed leave the range unscaled.
                    Select Case GameManager.GameOptions.ZombiesInLocation
                        Case "low"
                            ' These values are Integer, so multiplying by a Single rounds back to
                            ' a whole number. For example, 5 × 0.5 = 2.5 becomes 2, and 3 × 1.5 =
                            ' 4.5 becomes 4.
                            scaledMinZombies *= 0.5F
                            scaledMaxZombies *= 0.5F
                        Case "medium", "default"
                            scaledMinZombies *= 1.0F
                            scaledMaxZombies *= 1.0F
                        Case "high"
                            scaledMinZombies *= 1.5F
                            scaledMaxZombies *= 1.5F
                    End Select
                    Dim numbersZomsToSeed As Integer = RND.Next(scaledMinZombies, scaledMaxZombies)
                    ' In Survive mode the count is multiplied by the modifier for this location
                    ' type, or by the base modifier when the type has none; with a fractional
                    ' modifier the product is rounded back to Integer, so 6 × 1.25 = 7.5 becomes
                    ' 8.
                    If GameManager.CurrentGameMode = GameManager.GameModes.Survive Then
                        If ZombieManager.Tweakables.ZombieSeedModifierForSurviveGameModeByLocationType IsNot Nothing AndAlso ZombieManager.Tweakables.ZombieSeedModifierForSurviveGameModeByLocationType.ContainsKey(locationType) Then
                            numbersZomsToSeed *= ZombieManager.Tweakables.ZombieSeedModifierForSurviveGameModeByLocationType(locationType)
                        Else
                            numbersZomsToSeed *= ZombieManager.Tweakables.ZombieSeedModifierForSurviveGameModeBase
                        End If
                    End If
                    ' Half the unscaled draw, at least 1: a draw of 5 gives 2.5, which CInt rounds
                    ' to 2, and a draw of 1 gives 1.
                    newLocation.DerivedZombieWalkInCapacityCap = CInt(Math.Max(1.0F, numZombies * 0.5F))

                    ' Stops when the count is used up or every room is full, so a small building
                    ' can hold fewer zombies than drawn. Each zombie joins the global
                    ' ZombieManager.Zombies list as well as its room.
                    While numbersZomsToSeed > 0 And validBuildingRooms.Count > 0
                        Dim targetRoom As Location.Room = validBuildingRooms(RND.Next(0, validBuildingRooms.Count - 1))
                        Dim newZom As New ZombieManager.Zombie(True)
                        ZombieManager.Zombies.Add(newZom)
                        targetRoom.Zombies.Add(newZom)
                        If targetRoom.AtMaximumCapacity = True Then validBuildingRooms.Remove(targetRoom)
                        numbersZomsToSeed -= 1
                    End While
                End If
                Return newLocation
            Else
                Throw New Exception("Cannot build location without first configuring rooms.")
            End If
        End Function

    End Class
#End Region

#End Region


    ''' <summary>
    ''' A single place in the town: its rooms hold items, zombies, corpses and traps, Entrances
    ''' holds outer entrances and windows (doors live on rooms), and Building ties it to the map for
    ''' noise, adjacency and map symbols. The survivor, room, entrance and breach item lists are
    ''' written explicitly by SaveState and rebuilt by LoadState and PostLoadState.
    ''' </summary>
    <GameObject> Public Class Location

#Region "Location Fields"
        <Save> Public Property Name() As String = ""
        <Save> Public Property DiaryNameOverride() As String = ""
        <Save> Public Property Address() As String = ""
        Public Property Rooms() As New List(Of Room)
        ''' <summary>
        ''' Outer entrances and windows together; IsSecured, GetSecurityLevel and IsSurrounded all
        ''' count both kinds.
        ''' </summary>
        Public Property Entrances() As New List(Of Entrance)
        Public Property ActiveTasks() As New List(Of TaskManager.Task)
        Public Property CompletedTasks() As New List(Of TaskManager.Task)
        Public Property LocationImage() As DX9Renderer.TexturePlus
        <Save> Public Property DiscoveryState() As DiscoveryStates = DiscoveryStates.Undiscovered
        <Save> Public Property Entered() As Boolean = False
        Public Property DeadSurvivors() As New SurvivorManager.SurvivorCollection
        <Save> Public Property LocationType() As LocationTypes = LocationTypes.House
        Public Property Distance() As Single = 0 'Calculated Property only during operation.
        <Save> Public Property IsSafehouse() As Boolean = False
        Public Property Survivors() As New SurvivorManager.SurvivorCollection
        Public Property Region() As ZafehouseRegion = ZafehouseRegion.City
        ''' <summary>
        ''' Linked both ways by PopulateTownMap and restored from BuildingIndex in PostLoadState.
        ''' Noise, MakeMassiveNoise, GetZombiesInRadiusAroundLocation, GetRandomAdjacentCell and the
        ''' map-symbol methods use it without a check.
        ''' </summary>
        Public Property Building() As MapManager.Building = Nothing
        <Save> Public Property ZoningType() As ZoningTypes = ZoningTypes.None
        <Save> Public Property TownMapIcon() As DX9Renderer.TexturePlus
        <Save> Public Property LastSpottedZombiesCount() As Integer = 0
        <Save> Public Property LastInsideZombiesCount() As Integer = 0
        <Save> Public Property LastCorpseCount() As Integer = 0
        <Save> Public Property LastBarricadePartsCount() As Integer = 0
        <Save> Public Property LastTrapsCount() As Integer = 0
        <Save> Public Property LastFurnitureCount() As Integer = 0
        <Save> Public Property UserCustomTextureFileName() As String = Nothing
        <Save> Public Property TextureFileName() As String = Nothing
        <Save> Public Property Inaccessible() As Boolean = False
        <Save> Public Property StayDuration() As Integer = 0
        <Save> Public Property TotalStayDuration() As Integer = 0
        <Save> Public Property ZombiesKilledInTrapsWhileAbsent() As Integer = 0
        <Save> Public Property DampenNoisePercentage() As Single = 0
        <Save> Public Property QuarrelsFired() As Integer = 0
        <Save> Public Property TooltipTitle() As String = ""
        <Save> Public Property TooltipText() As String = ""
        <Save> Public Property ShowTooltip As Boolean = False
        <Save> Public Property DerivedZombieWalkInCapacityCap As Integer = 0
        <Save> Public Property BreachingZombieLeakCount() As Integer = 0
        <Save> Public Property BreachingZombieLeakCountMax() As Integer = 0
        <Save> Public Property OutdoorTrapCount As Integer = 0
        <Save> Public Property MaxOutdoorTrapCount As Integer = 0
        <Save> Public Property TotalZombiesSniped As Integer = 0
        Public Property EquipmentBroughtForBreach As New ItemManager.ItemCollection
        ''' <summary>
        ''' -1 means not yet computed; each is filled from room capacities on first request and not
        ''' recomputed afterwards.
        ''' </summary>
        Private Property CachedMaximumCorpses As Integer = -1
        Private Property CachedMaximumCapacity As Integer = -1
        ''' <summary>
        ''' Declared without a type, so it returns Object; gives the building's flag, or False when
        ''' there is no building.
        ''' </summary>
        Public ReadOnly Property IsCompound
            Get
                If Building IsNot Nothing Then
                    Return Building.IsCompound
                End If
                Return False
            End Get
        End Property
        Public ReadOnly Property RoadName As String
            Get
                If Building IsNot Nothing Then
                    Return Building.RoadName
                End If
                Return ""
            End Get
        End Property
#End Region

#Region "Custom Fields, Attributes And Values"
        Public Property CustomValues As New Dictionary(Of String, Object)
        Public Property MoveItemPools As New Dictionary(Of Location, ItemManager.ItemCollection)
        Public Property RaidActions As New Dictionary(Of Location, LocationManager.RaidActions)
        Public Property DisableCombatAtLocationForTurn As Boolean = False
        Private Property BestItemPlacementRoom As Location.Room = Nothing
        Public Property OverwhelmedDilemmaCooldown As Integer = 0
#End Region

        ''' <summary>
        ''' Picks the room with the lowest RoomAccessibilities value (VeryEasy is 0), breaking ties
        ''' by the larger RoomSize and keeping the earlier room on a full tie: rooms of Hard/Large
        ''' and Easy/Small give Easy/Small, since 1 is below 3. The choice is cached in
        ''' BestItemPlacementRoom, shared with GetBestItemRoom. The location needs at least one room
        ''' here.
        ''' </summary>
        ReadOnly Property MostAccessibleRoomItems As ItemManager.ItemCollection
            Get
                If BestItemPlacementRoom Is Nothing Then
                    Dim CandidateRoom As Location.Room = Nothing
                    For Each ro In Rooms
                        If CandidateRoom Is Nothing Then
                            CandidateRoom = ro
                        Else
                            If CInt(ro.Accessibility) < CInt(CandidateRoom.Accessibility) Then
                                'Is easier to access
                                CandidateRoom = ro
                            ElseIf ro.Accessibility = CandidateRoom.Accessibility Then
                                'Is the same difficulty
                                If ro.RoomSize > CandidateRoom.RoomSize Then
                                    'Is bigger
                                    CandidateRoom = ro
                                End If
                            End If
                        End If
                    Next
                    BestItemPlacementRoom = CandidateRoom
                    Return CandidateRoom.Items
                Else
                    Return BestItemPlacementRoom.Items
                End If
            End Get
        End Property
        ''' <summary>
        ''' True when every entrance and window is barricaded to its maximum, and also when there
        ''' are none.
        ''' </summary>
        ReadOnly Property IsSecured As Boolean
            Get
                For Each e In Entrances
                    If e.BarricadeStrength < e.MaxBarricadeStrength Then Return False
                Next
                Return True
            End Get
        End Property

#Region "Zombie Methods"
        ''' <summary>
        ''' Plain sum over rooms, without the locking that GetZombies uses.
        ''' </summary>
        Public Function GetZombieCount() As Integer
            Dim i As Integer = 0
            For Each x In Rooms
                i += x.Zombies.Count
            Next
            Return i
        End Function
        ''' <summary>
        ''' Locks each room's collection while copying and returns a new collection, so adding to or
        ''' removing from the result leaves the rooms unchanged.
        ''' </summary>
        Public Function GetZombies() As ZombieManager.ZombieCollection
            Dim zoms As New ZombieManager.ZombieCollection
            For Each a In Rooms
                SyncLock a.Zombies
                    zoms.AddRange(a.Zombies)
                End SyncLock
            Next
            Return zoms
        End Function
        ''' <summary>
        ''' Sum of Room.Capacity, which each room draws once and then keeps; cached after the first
        ''' call.
        ''' </summary>
        Public Function GetMaximumCapacity() As Integer
            If CachedMaximumCapacity = -1 Then
                Dim i As Integer = 0
                For Each r As Room In Rooms
                    i += r.Capacity
                Next
                CachedMaximumCapacity = i
            End If
            Return CachedMaximumCapacity
        End Function
#End Region

#Region "World Methods"
        Public ReadOnly Property Noise() As Integer
            Get
                'Returns the noise level of the location, averaged over the cells adjacent to its building.
                Dim noiseValue As Integer = 0
                For Each tb In Building.AdjacentTownBits
                    noiseValue += tb(True)
                Next
                ' Integer over Integer yields a Double here, so a sum of 250 over 4 cells gives
                ' 62.5, which VB converts to 62 for the Integer result; the building needs at
                ' least one adjacent cell.
                Return noiseValue / Building.AdjacentTownBits.Count
            End Get
        End Property

#End Region

#Region "Game State Methods"

        ''' <summary>
        ''' Registers itself as "currentLocation" so that Entrance.SaveState, run for each entrance
        ''' below, can write LeadsToRoom as an index into this location's Rooms; the reference is
        ''' removed at the end. The building and each survivor are stored as indices into the map's
        ''' building list and the full survivor list, so both lists must be in the same order when
        ''' loading.
        ''' </summary>
        Public Sub SaveState(ByRef saver As DataManager.ObjectSaver)

            DataManager.SavedGame.References.Add("currentLocation", Me)

            saver.Save("Building", MapManager.GameMap.Buildings.IndexOf(Building))

            saver.StartList("Survivors")
            For Each s In Survivors
                saver.AddToList(GameState.Survivors.AllSurvivors.IndexOf(s))
            Next
            saver.EndList()


            saver.StartList("Rooms")
            For Each ro In Rooms
                saver.AddToList(ro)
            Next
            saver.EndList()

            saver.StartList("Entrances")
            For Each ent In Entrances
                saver.AddToList(ent)
            Next
            saver.EndList()

            'Breach Items.
            saver.StartList("BreachItems")
            For Each i In EquipmentBroughtForBreach
                saver.AddToList(i)
            Next
            saver.EndList()

            DataManager.SavedGame.References.Remove("currentLocation")
        End Sub
        ''' <summary>
        ''' Holds the saved building index between LoadState and PostLoadState, which resolves it
        ''' against the map's buildings.
        ''' </summary>
        Public Property BuildingIndex As Integer = -1
        ''' <summary>
        ''' The highest EntryBarricadeQualities value, Fortified, which is 6 since the enum has
        ''' seven members.
        ''' </summary>
        Public eMax As Integer = [Enum].GetValues(GetType(Location.Entry.EntryBarricadeQualities)).Length - 1
        ''' <summary>
        ''' The location's index in Locations as text, or "-1" when it is not in the list, as with a
        ''' clone; FromXML maps "-1" back to Nothing.
        ''' </summary>
        Public Function ToXML() As String
            Return Locations.IndexOf(Me).ToString
        End Function
        Public Function FromXML(ByVal state As String) As Location
            If state = "-1" Then Return Nothing
            Return Locations(state)
        End Function

        Public Function ToGlobal() As String
            Return Locations.IndexOf(Me).ToString
        End Function
        ''' <summary>
        ''' An empty value and "-1" both give Nothing; any other value is converted to an index into
        ''' Locations.
        ''' </summary>
        Public Shared Function FromGlobal(ByVal value As String) As Location
            If value = "" Then
                Return Nothing
            End If
            If value = "-1" Then
                Return Nothing
            End If
            Return Locations(value)
        End Function
        ''' <summary>
        ''' "currentLocation" must be registered before entrances are loaded, because
        ''' Entrance.LoadState reads it, and Rooms must be assigned before Entrances, because that
        ''' loader resolves LeadsToRoom through Rooms. Survivors are looked up by their saved index.
        ''' </summary>
        Public Shared Sub LoadState(ByRef loader As DataManager.ObjectLoader(Of Location))
            DataManager.SavedGame.References.Add("currentLocation", loader.GameObject)

            loader.GameObject.BuildingIndex = loader.Load(Of Integer)("Building")

            For Each s In loader.GetList("Survivors")
                loader.GameObject.Survivors.Add(GameState.Survivors.AllSurvivors(s))
                ' The inner loop refreshes every survivor added so far each time one more is
                ' added, so all of them end up refreshed.
                For Each sur In loader.GameObject.Survivors
                    sur.RefreshLocationCache()
                Next
            Next

            loader.GameObject.Rooms = loader.GetList(Of Room)("Rooms")
            loader.GameObject.Entrances = loader.GetList(Of Entrance)("Entrances")
            For Each l In loader.GameObject.Rooms
                l.Items.SetOwnerLocation(loader.GameObject)
            Next

            'Breach Items.
            Try
                ' Any failure here is swallowed, leaving the breach list with whatever was added
                ' before it.
                loader.GameObject.EquipmentBroughtForBreach.DumbAddRange(loader.GetList(Of ItemManager.Item)("BreachItems"))
                ' They are the rooms' own items saved a second time: these copies join no raid loadout.
                For Each i In loader.GameObject.EquipmentBroughtForBreach : i.LoadoutGroups.Clear() : Next
            Catch : End Try

            DataManager.SavedGame.References.Remove("currentLocation")
        End Sub

        ''' <summary>
        ''' Expects MapManager.GameMap.Buildings to be loaded, since it indexes it with
        ''' BuildingIndex. It then rebuilds the photo: a saved custom asset if it is still
        ''' available, "random_portrait.jpg" if it is not, and the stock texture named by
        ''' TextureFileName otherwise. The old image is disposed before the new one replaces it.
        ''' </summary>
        Public Shared Sub PostLoadState(ByRef gameObject As Object)
            Dim loc As Location = DirectCast(gameObject, Location)
            loc.Building = MapManager.GameMap.Buildings(loc.BuildingIndex)

            Dim newLocationImage As DX9Renderer.TexturePlus = Nothing
            If loc.UserCustomTextureFileName IsNot Nothing Then
                If CustomContentManager.CustomAssets.ContainsKey(loc.UserCustomTextureFileName) Then
                    newLocationImage = InterfaceManager.CreatePhotoTexture(CustomContentManager.CustomAssets(loc.UserCustomTextureFileName).Texture, loc.Address, DX9Renderer.ShaderEffect.Polaroid)
                Else
                    newLocationImage = InterfaceManager.CreatePhotoTexture(InterfaceManager.TextureAssets("random_portrait.jpg"), loc.Address, DX9Renderer.ShaderEffect.Polaroid)
                End If
            Else
                newLocationImage = InterfaceManager.CreatePhotoTexture(InterfaceManager.TextureAssets(loc.TextureFileName), loc.Address, DX9Renderer.ShaderEffect.Polaroid)
            End If
            If loc.LocationImage IsNot Nothing Then loc.LocationImage.Dispose()
            loc.LocationImage = newLocationImage
        End Sub

#End Region

#Region "Location Check Methods"
        ''' <summary>
        ''' These four checks call into the scripts assembly through cached delegates; see
        ''' _ext_HasFence.
        ''' </summary>
        Public Function HasFence() As Boolean
            Return LocationManager._ext_HasFence(Me)
        End Function
        Public Function HasWatchTower() As Boolean
            Return LocationManager._ext_HasWatchTower(Me)
        End Function
        Public Function HasSniperNest() As Boolean
            Return LocationManager._ext_HasSniperNest(Me)
        End Function
        Public Function GetFenceLevel() As Integer
            Return LocationManager._ext_FenceLevel(Me)
        End Function
#End Region

        Public Function GetCurrentTraps() As Integer
            Dim traps As Integer = 0
            For Each r In Rooms
                traps += r.ActiveTraps.Count
            Next
            Return traps
        End Function
        ''' <summary>
        ''' Sums 1, 2 or 3 slots per Small, Medium or Large room: one Small and two Large rooms give
        ''' 7.
        ''' </summary>
        Public Function GetMaximumTraps() As Integer
            Dim traps As Integer = 0
            For Each r In Rooms
                traps += r.MaximumTraps
            Next
            Return traps
        End Function

#Region "Zombie Locator Methods"
        ''' <summary>
        ''' The default radius of 1.5 multiplies the building's own width and height; it is not a
        ''' number of cells.
        ''' </summary>
        Public Function GetAdjacentZombies(Optional ByVal filter As ZombieFilters = ZombieFilters.All) As ZombieManager.ZombieCollection
            Return Me.GetAdjacentZombies(filter, 1.5)
        End Function
        ''' <summary>
        ''' Collects zombies through GetZombiesInRadiusAroundLocation without painting noise, then
        ''' keeps them in that order while applying the Spotted filter.
        ''' </summary>
        Public Function GetAdjacentZombies(ByVal filter As ZombieFilters, ByVal radius As Single) As ZombieManager.ZombieCollection

            Dim sc As GameManager.Collections.ScoreCollection(Of ZombieManager.Zombie) = GetZombiesInRadiusAroundLocation(radius, False)
            Dim adjZombies As New ZombieManager.ZombieCollection
            For Each z As ZombieManager.Zombie In sc
                Select Case filter
                    Case ZombieFilters.All : adjZombies.Add(z)
                    Case ZombieFilters.Spotted : If z.Spotted = True Then adjZombies.Add(z)
                    Case ZombieFilters.Unspotted : If z.Spotted = False Then adjZombies.Add(z)
                End Select
            Next
            Return adjZombies
        End Function

        ''' <summary>
        ''' Only zombies standing in cells next to the building count; without a Building the result
        ''' is empty.
        ''' </summary>
        Public Function GetZombiesInAdjacentCells(Optional ByVal filter As ZombieFilters = ZombieFilters.All) As ZombieManager.ZombieCollection
            'Gets zombies that are in adjacent cells to this location.
            Dim zombieCollection As New ZombieManager.ZombieCollection
            If Building IsNot Nothing Then
                For Each Cell As MapManager.TownBit In Building.AdjacentTownBits
                    For Each z As ZombieManager.Zombie In Cell.Zombies
                        Select Case filter
                            Case ZombieFilters.All : zombieCollection.Add(z)
                            Case ZombieFilters.Spotted : If z.Spotted = True Then zombieCollection.Add(z)
                            Case ZombieFilters.Unspotted : If z.Spotted = False Then zombieCollection.Add(z)
                        End Select
                    Next
                Next
            End If
            Return zombieCollection
        End Function
#End Region

        ''' <summary>
        ''' Same choice as MostAccessibleRoomItems and sharing its cache, but returns Nothing when
        ''' the location has no rooms. Once chosen, the room is kept even if Rooms changes later.
        ''' </summary>
        Public Function GetBestItemRoom() As Location.Room
            If BestItemPlacementRoom Is Nothing Then
                Dim smallestDiff As Location.Room = Nothing
                For Each ro In Rooms
                    If smallestDiff Is Nothing Then
                        smallestDiff = ro
                    Else
                        If ro.Accessibility < smallestDiff.Accessibility Then
                            smallestDiff = ro
                        ElseIf ro.Accessibility = smallestDiff.Accessibility Then
                            If ro.RoomSize > smallestDiff.RoomSize Then
                                smallestDiff = ro
                            End If
                        End If
                    End If
                Next
                BestItemPlacementRoom = smallestDiff
                Return smallestDiff
            End If
            Return BestItemPlacementRoom
        End Function
        ''' <summary>
        ''' Temporary and destroyed items are ignored. Otherwise the item cache is marked stale, the
        ''' item is made Obvious and put in the best item room unless that room already holds this
        ''' same instance; a location without rooms only logs.
        ''' </summary>
        Public Sub AddItem(ByVal item As ItemManager.Item)
            If item.Temporary = True Then Exit Sub
            If item.Destroyed = True Then Exit Sub
            _refreshItemCaches = True
            Dim targetRoom As Location.Room = GetBestItemRoom()
            If targetRoom Is Nothing Then
                DebugManager.Log.Write("Could not add item """ & item.Name & """ to location """ & _Name & ". No rooms exist at this location.", False)
            Else
                'Check location doest already have item
                'Allow multiple instance of item in location.
                If BestItemPlacementRoom.Items.Contains(item) = False Then
                    item.CurrentVisibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious
                    targetRoom.Items.Add(item)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Clones the default ammo item for the type, sets its quantity and hides it. It goes into
        ''' the first room that is not the best item room; a same-named item already there is moved
        ''' to the best room if obvious, or set hidden otherwise. With only one room it falls back
        ''' to AddItem, which makes the ammo Obvious. Unlisted ammo types add nothing.
        ''' </summary>
        Public Sub AddHiddenAmmo(ByVal ammoType As ItemManager.Item.WeaponProperties.AmmunitionTypes, ByVal quantity As Integer)
            Dim ammoItem As ItemManager.Item = Nothing
            Select Case ammoType
                Case ItemManager.Item.WeaponProperties.AmmunitionTypes.Pistol : ammoItem = ItemManager.DefaultPistolAmmoItem.Clone(True)
                Case ItemManager.Item.WeaponProperties.AmmunitionTypes.Rifle : ammoItem = ItemManager.DefaultRifleAmmoItem.Clone(True)
                Case ItemManager.Item.WeaponProperties.AmmunitionTypes.Shotgun : ammoItem = ItemManager.DefaultShotgunAmmoItem.Clone(True)
                Case ItemManager.Item.WeaponProperties.AmmunitionTypes.Crossbow : ammoItem = ItemManager.DefaultCrossbowAmmoItem.Clone(True)
            End Select
            If ammoItem IsNot Nothing Then
                ammoItem.Quantity = quantity
                ammoItem.CurrentVisibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Hidden
            End If
            If ammoItem IsNot Nothing AndAlso ammoItem.PrimaryItemType = ItemManager.Item.GameItemTypes.Ammunition Then
                Dim addedToRoom As Room = Nothing
                For Each ro In Rooms
                    If ro IsNot GetBestItemRoom() Then
                        Dim e As ItemManager.Item = ro.Items.GetItemWithName(ammoItem.Name)
                        addedToRoom = ro
                        If e IsNot Nothing Then
                            If e.CurrentVisibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious Then
                                ro.Items.Remove(e)
                                GetBestItemRoom.Items.Add(e)
                            Else
                                e.CurrentVisibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Hidden
                            End If
                        End If
                        ro.Items.Add(ammoItem)
                        Exit For
                    End If
                Next
                If addedToRoom Is Nothing Then AddItem(ammoItem)
            End If
        End Sub
        ''' <summary>
        ''' A stackable item removes up to its Quantity from same-named items across all rooms and
        ''' returns True only once that whole quantity is gone; a non-stackable item removes that
        ''' exact instance from the first room holding it. With Quantity 10 and rooms yielding 6 and
        ''' 4, the result is True.
        ''' </summary>
        Public Function RemoveItem(ByVal item As ItemManager.Item) As Boolean
            'Removes all items of the type specified from the location. 
            'Stackable items are their full quantity throughout the location.
            _refreshItemCaches = True
            If item.Stacks = True Then
                Dim remainingQuantity As Integer = item.Quantity
                For Each ro In Rooms
                    ' ToList makes a copy, so RemoveQuantity can change the room's collection
                    ' while the loop runs.
                    For Each i In ro.Items.ToList
                        If item.Stacks = True And item.Name = i.Name Then
                            remainingQuantity -= ro.Items.RemoveQuantity(item, remainingQuantity)
                            If remainingQuantity = 0 Then Return True
                        End If
                    Next
                Next
            Else
                For Each ro In Rooms
                    If ro.Items.Contains(item) Then
                        ro.Items.Remove(item)
                        Return True
                    End If
                Next
            End If
            Return False
        End Function
        ''' <summary>
        ''' Returns the total actually removed, using only the first same-named item in each room
        ''' before moving to the next room; asking for 5 from rooms yielding 3 and 1 returns 4. A
        ''' non-stackable item returns 0.
        ''' </summary>
        Public Function RemoveItem(ByVal item As ItemManager.Item, ByVal quantity As Integer) As Integer
            _refreshItemCaches = True
            Dim remainingQuantity As Integer = quantity
            For Each ro In Rooms
                For Each i In ro.Items
                    If item.Stacks = True And item.Name = i.Name Then
                        remainingQuantity -= ro.Items.RemoveQuantity(item, remainingQuantity)
                        If remainingQuantity = 0 Then Return quantity
                        Exit For
                    End If
                Next
            Next
            Return quantity - remainingQuantity
        End Function

#Region "Security And Fortification Methods"
        ''' <summary>
        ''' A fenced location is never surrounded. Otherwise each window counts 1 and every other
        ''' entrance 3, each survivor adds 1 and each zombie in adjacent cells subtracts 1; zero or
        ''' less means surrounded. Two doors, three windows and two survivors give 11, so 11
        ''' adjacent zombies are enough.
        ''' </summary>
        Public Function IsSurrounded() As Boolean
            If HasFence() = True Then Return False
            Dim surroundingPoints As Integer = 0
            For Each b In Entrances
                If b.IsWindow Then
                    surroundingPoints += 1
                Else
                    surroundingPoints += 3
                End If
            Next
            surroundingPoints += Survivors.Count
            surroundingPoints -= GetZombiesInAdjacentCells.Count
            If surroundingPoints <= 0 Then Return True
            Return False
        End Function
        Public Enum FortificationLevels
            Unsecured
            Secured
            Fortified
        End Enum
        ''' <summary>
        ''' Fortified needs a security level of exactly 100, which GetSecurityLevel gives only when
        ''' every entrance is at full strength with Fortified quality; full strength alone gives
        ''' Secured.
        ''' </summary>
        Public Function GetFortificationLevel() As FortificationLevels
            If GetSecurityLevel() = 100 Then
                Return FortificationLevels.Fortified
            Else
                If IsSecured = True Then
                    Return FortificationLevels.Secured
                Else
                    Return FortificationLevels.Unsecured
                End If
            End If
        End Function
        ''' <summary>
        ''' Averages each entrance's fill ratio, with strength capped at its maximum, and caps the
        ''' result at 95 when any entrance's quality is below Fortified. Entrances at 100/100 and
        ''' 25/100 give (1 + 0.25) / 2 = 0.625, so 62.5, which converts to 62.
        ''' </summary>
        Public Function GetSecurityLevel() As Integer
            Dim securedStrength As Single = 0
            Dim qualitiesOkay As Boolean = False
            For Each x In Entrances
                securedStrength += Math.Min(x.BarricadeStrength, x.MaxBarricadeStrength) / x.MaxBarricadeStrength
                If x.BarricadeQuality <> Location.Entry.EntryBarricadeQualities.Fortified Then
                    qualitiesOkay = True
                End If
            Next
            securedStrength /= Entrances.Count
            Dim cap As Integer = 100
            If qualitiesOkay = True Then
                cap = 95
            End If
            Return Math.Min(cap, securedStrength * 100)
        End Function

#End Region

        ''' <summary>
        ''' A room counts as searched when all its items are Obvious, which includes an empty room.
        ''' Three searched rooms of four give 75, one of three gives 33.
        ''' </summary>
        Public Function GetSearchedLevel() As Integer
            'Return # of rooms that are completely searched (has no hidden items) expressed as a percentage.
            Dim numberOfSearchedRooms As Integer = 0
            For Each room In Rooms
                If room.Items.GetItemsOfVisibility(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious).Count = room.Items.Count Then numberOfSearchedRooms += 1
            Next
            Return CInt(numberOfSearchedRooms / Rooms.Count * 100)
        End Function
        Public Function GetAllItems() As ItemManager.ItemCollection
            Return GetAllItems(False)
        End Function
        ''' <summary>
        ''' Cached unbound item list, rebuilt after AddItem, RemoveItem or RefreshItemCache set
        ''' _refreshItemCaches.
        ''' </summary>
        Private _locationItemCache As ItemManager.ItemCollection
        Private _locationItemDictionaryCache As ItemManager.ItemCollection
        Private _refreshItemCaches As Boolean = True
        ''' <summary>
        ''' A bound call builds a new collection created with this location each time and returns it
        ''' without caching it. Unbound calls return the cached list, so item changes made directly
        ''' on a room's Items need RefreshItemCache before they show here.
        ''' </summary>
        Public Function GetAllItems(ByVal bindToLocation As Boolean) As ItemManager.ItemCollection
            If _refreshItemCaches Or _locationItemCache Is Nothing Or bindToLocation = True Then
                _refreshItemCaches = False
                Dim i As ItemManager.ItemCollection
                If bindToLocation = True Then
                    i = New ItemManager.ItemCollection(Me)
                Else
                    i = New ItemManager.ItemCollection
                End If
                For Each ro In Rooms
                    i.DumbAddRange(ro.Items)
                Next
                If bindToLocation = False Then
                    _locationItemCache = i
                Else
                    Return i
                End If
            End If
            Return _locationItemCache
        End Function

        ''' <summary>
        ''' Forwards to the building with this location's DampenNoisePercentage; without a building
        ''' nothing happens.
        ''' </summary>
        Public Sub MakeNoise(ByVal loudness As MapManager.Loudness, Optional ByVal spotNoise As Boolean = False)
            'Makes noise at this location
            If Building IsNot Nothing Then Building.MakeNoise(loudness, spotNoise, DampenNoisePercentage)
        End Sub

        Public Function GetCorpseCount() As Integer
            Dim i As Integer = 0
            For Each r In Rooms
                i += r.Corpses
            Next
            Return i
        End Function

        ''' <summary>
        ''' Raises noise on grid cells around the building. The range is the building's width and
        ''' height times 8, 16, 32, 64 or 128 for VeryLow to VeryHigh. Every grid cell is visited
        ''' and only cells set in CollisionGrid change: each gets the average of
        ''' HelperFunctions.Lerp(250, 0, t) and its current noise, passed through
        ''' HelperFunctions.Clamp, written only when higher than before, so noise here never lowers
        ''' a cell. Those cells also get a NoiseFadeRate of 0.25.
        ''' </summary>
        Public Sub MakeMassiveNoise(ByVal loudness As MapManager.Loudness)
            'Location Noise
            Dim ownBuilding As MapManager.Building = Building
            Dim center As New Point With {.X = CInt(ownBuilding.BoundingBox.X + ownBuilding.BoundingBox.Width / 2),
                                          .Y = CInt(ownBuilding.BoundingBox.Y + ownBuilding.BoundingBox.Height / 2)}
            Dim rSize As Point = New Point(4, 4)
            ' The origin is the building's centre moved 4 units lower on each axis, then converted
            ' to grid cells with rounding; if it lands outside the grid nothing is painted.
            Dim origin As Point = (center - rSize)
            origin.X = CInt(origin.X / MapManager.GameMap.GridSize)
            origin.Y = CInt(origin.Y / MapManager.GameMap.GridSize)
            Dim rangeMultiplierOutpost As Single = 0
            Select Case loudness
                Case MapManager.Loudness.None : Exit Sub
                Case MapManager.Loudness.VeryLow : rangeMultiplierOutpost = 8
                Case MapManager.Loudness.Low : rangeMultiplierOutpost = 2 ^ 4
                Case MapManager.Loudness.Medium : rangeMultiplierOutpost = 2 ^ 5
                Case MapManager.Loudness.High : rangeMultiplierOutpost = 2 ^ 6
                Case MapManager.Loudness.VeryHigh : rangeMultiplierOutpost = 2 ^ 7
            End Select

            Dim rx As Integer = ownBuilding.BoundingBox.Width * rangeMultiplierOutpost
            Dim ry As Integer = ownBuilding.BoundingBox.Height * rangeMultiplierOutpost

            If origin.X >= 0 And origin.X <= MapManager.GameMap.GridInformation.GetUpperBound(0) And _
               origin.Y >= 0 And origin.Y <= MapManager.GameMap.GridInformation.GetUpperBound(1) Then
                For a = 0 To MapManager.GameMap.GridInformation.GetUpperBound(0)
                    For b = 0 To MapManager.GameMap.GridInformation.GetUpperBound(1)

                        Dim x As Double = a - origin.X
                        Dim y As Double = b - origin.Y

                        Dim t As Double = Math.Sqrt(x * x / rx + y * y / ry)

                        If MapManager.GameMap.CollisionGrid(a, b) Then
                            Dim Color As Integer = HelperFunctions.Clamp(
                                (HelperFunctions.Lerp(250.0, 0.0, t) + MapManager.GameMap.GridInformation(a, b)(True)) / 2.0F, 250.0F, 0.0F)
                            MapManager.GameMap.GridInformation(a, b).NoiseFadeRate = 0.25
                            If Color > MapManager.GameMap.GridInformation(a, b)(True) Then
                                MapManager.GameMap.GridInformation(a, b)(True) = Color
                            End If
                        End If
                    Next
                Next
            End If
        End Sub

        ''' <summary>
        ''' Scans a box of cells around the building, clamped to the grid, keeping unblocked cells
        ''' with zombies whose normalised distance d = sqrt(x²/rx + y²/ry) is at most 1, and scores
        ''' each zombie there by d. For a 40×40 building with radius 1.5, rx = ry = 60: a cell 3
        ''' across and 4 down gives about 0.65 and counts, one 6 and 6 away gives about 1.10 and
        ''' does not. Painting sets accepted cells to 100 and every other box cell to 0.
        ''' </summary>
        Public Function GetZombiesInRadiusAroundLocation(ByVal zombieRadius As Single, Optional ByVal paintAffectedCellsUsingNoise As Boolean = False) As GameManager.Collections.ScoreCollection(Of ZombieManager.Zombie)

            Dim result As New GameManager.Collections.ScoreCollection(Of ZombieManager.Zombie)
            result.SortMode = GameManager.Collections.SortModes.Ascending
            ' Sorting is switched off while adding and done once at the end with Sort(Descending).
            result.AutoSortOnAdd = False

            Dim ownBuilding As MapManager.Building = Building
            Dim center As New Point With {.X = CInt(ownBuilding.BoundingBox.X + ownBuilding.BoundingBox.Width / 2),
                                          .Y = CInt(ownBuilding.BoundingBox.Y + ownBuilding.BoundingBox.Height / 2)}

            Dim rsize As Point = New Point(4, 4)
            Dim origin As Point = (center - rsize)
            origin.X = CInt(origin.X / MapManager.GameMap.GridSize)
            origin.Y = CInt(origin.Y / MapManager.GameMap.GridSize)
            Dim zombieAreaMultiplier = zombieRadius
            Dim rx As Integer = ownBuilding.BoundingBox.Width * zombieAreaMultiplier
            Dim ry As Integer = ownBuilding.BoundingBox.Height * zombieAreaMultiplier
            ' Half-widths of the scan box in cells; with the 60 above and a grid size of 10 the
            ' box reaches 6 cells each way from the origin.
            Dim margX As Integer = CInt(rx / MapManager.GameMap.GridSize)
            Dim margY As Integer = CInt(ry / MapManager.GameMap.GridSize)
            If origin.X >= 0 And origin.X <= MapManager.GameMap.GridInformation.GetUpperBound(0) And _
               origin.Y >= 0 And origin.Y <= MapManager.GameMap.GridInformation.GetUpperBound(1) Then
                Dim xMin As Integer = Math.Max(0, origin.X - margX)
                Dim xMax As Integer = Math.Min(MapManager.GameMap.GridInformation.GetUpperBound(0), origin.X + margX)
                Dim yMin As Integer = Math.Max(0, origin.Y - margY)
                Dim yMax As Integer = Math.Min(MapManager.GameMap.GridInformation.GetUpperBound(1), origin.Y + margY)
                For a = xMin To xMax
                    For b = yMin To yMax
                        Dim tbO As MapManager.TownBit = MapManager.GameMap.GridInformation(a, b)
                        Dim canAdd As Boolean = True
                        Dim d As Double = 0.0F
                        If tbO.Blocked = True Then
                            canAdd = False
                        ElseIf tbO.Zombies.Count = 0 Then
                            canAdd = False
                        End If
                        If canAdd = True Then
                            Dim x As Double = a - origin.X
                            Dim y As Double = b - origin.Y

                            x *= x
                            y *= y

                            If canAdd = True Then
                                d = Math.Sqrt(x / rx + y / ry)
                                If d > 1.0F Then
                                    canAdd = False
                                End If
                            End If
                        End If
                        If canAdd = True Then
                            If paintAffectedCellsUsingNoise = True Then tbO(True) = 100.0F
                            For Each z As ZombieManager.Zombie In tbO.Zombies
                                result.Add(z, CSng(d))
                            Next
                        Else
                            If paintAffectedCellsUsingNoise = True Then tbO(True) = 0.0F
                        End If
                    Next
                Next
            End If

            'Sort List

            result.AutoSortOnAdd = True
            result.Sort(GameManager.Collections.SortModes.Descending)

            Return result
        End Function
        Public Sub RefreshItemCache()
            _refreshItemCaches = True
        End Sub

        ''' <summary>
        ''' Needs a Building with at least one adjacent cell.
        ''' </summary>
        Public Function GetRandomAdjacentCell() As MapManager.TownBit
            Return Building.AdjacentTownBits(RND.Next(0, Building.AdjacentTownBits.Count - 1))
        End Function

        ''' <summary>
        ''' The copy shares the same Building and gets cloned rooms and entrances, but it is not
        ''' added to Locations, so ToXML gives "-1" for it. Entrance.Clone copies the LeadsToRoom
        ''' reference, so the copied entrances still point at the original rooms.
        ''' </summary>
        Public Function Clone() As Location
            Dim nLocation As New Location
            With Me
                nLocation.Name = .Name
                nLocation.Address = .Address
                nLocation.DiscoveryState = .DiscoveryState
                nLocation.Building = .Building
                For Each ro In .Rooms
                    nLocation.Rooms.Add(ro.Clone)
                Next
                For Each ent In .Entrances
                    nLocation.Entrances.Add(ent.Clone)
                Next
            End With
            Return nLocation
        End Function

#Region "Zoning Info And Map Symbols"

        ''' <summary>
        ''' Definition files name these by exact, case-sensitive text on their zone line.
        ''' </summary>
        Public Enum ZoningTypes
            None
            Residential
            Commercial
            Industrial
            GovernmentalHealth
            GovernmentalLaw
            CivicEducation
            CivicWorship
            All
        End Enum

        Public Enum MapSymbolStates
            None
            Dashed
            Solid
        End Enum
        ''' <summary>
        ''' The symbol pair depends on the building's shape; the dashed symbol is checked first, so
        ''' it wins when both are present.
        ''' </summary>
        Public Function GetMapSymbolState() As MapSymbolStates
            Dim dashedSymbol As MapManager.MapSymbolNames = MapManager.MapSymbolNames.SmallCircle
            Dim solidSymbol As MapManager.MapSymbolNames = MapManager.MapSymbolNames.SmallCircle
            Select Case Building.BuildingShapeType
                Case MapManager.Building.BuildingShapeTypes.Small
                    solidSymbol = MapManager.MapSymbolNames.SmallCircle
                    dashedSymbol = MapManager.MapSymbolNames.SmallCircleDashed
                Case MapManager.Building.BuildingShapeTypes.Large
                    solidSymbol = MapManager.MapSymbolNames.LargeCircle
                    dashedSymbol = MapManager.MapSymbolNames.LargeCircleDashed
                Case MapManager.Building.BuildingShapeTypes.BigHorizontal
                    solidSymbol = MapManager.MapSymbolNames.BigCircleHorizontal
                    dashedSymbol = MapManager.MapSymbolNames.BigCircleHorizontalDashed
                Case MapManager.Building.BuildingShapeTypes.BigVertical
                    solidSymbol = MapManager.MapSymbolNames.BigCircleVertical
                    dashedSymbol = MapManager.MapSymbolNames.BigCircleVerticalDashed
                Case MapManager.Building.BuildingShapeTypes.Compound
                    solidSymbol = MapManager.MapSymbolNames.MassiveCircle
                    dashedSymbol = MapManager.MapSymbolNames.MassiveCircleDashed
            End Select
            If Building.HasMapSymbol(dashedSymbol) Then Return MapSymbolStates.Dashed
            If Building.HasMapSymbol(solidSymbol) Then Return MapSymbolStates.Solid
            Return MapSymbolStates.None
        End Function
        ''' <summary>
        ''' Calls Building.ClearAllMapSymbols before adding the symbol for the new state; None adds
        ''' nothing.
        ''' </summary>
        Public Sub SetMapSymbolState(ByVal state As MapSymbolStates)
            Dim dashedSymbol As MapManager.MapSymbolNames = MapManager.MapSymbolNames.SmallCircle
            Dim solidSymbol As MapManager.MapSymbolNames = MapManager.MapSymbolNames.SmallCircle
            Select Case Building.BuildingShapeType
                Case MapManager.Building.BuildingShapeTypes.Small
                    solidSymbol = MapManager.MapSymbolNames.SmallCircle
                    dashedSymbol = MapManager.MapSymbolNames.SmallCircleDashed
                Case MapManager.Building.BuildingShapeTypes.Large
                    solidSymbol = MapManager.MapSymbolNames.LargeCircle
                    dashedSymbol = MapManager.MapSymbolNames.LargeCircleDashed
                Case MapManager.Building.BuildingShapeTypes.BigHorizontal
                    solidSymbol = MapManager.MapSymbolNames.BigCircleHorizontal
                    dashedSymbol = MapManager.MapSymbolNames.BigCircleHorizontalDashed
                Case MapManager.Building.BuildingShapeTypes.BigVertical
                    solidSymbol = MapManager.MapSymbolNames.BigCircleVertical
                    dashedSymbol = MapManager.MapSymbolNames.BigCircleVerticalDashed
                Case MapManager.Building.BuildingShapeTypes.Compound
                    solidSymbol = MapManager.MapSymbolNames.MassiveCircle
                    dashedSymbol = MapManager.MapSymbolNames.MassiveCircleDashed
            End Select
            Building.ClearAllMapSymbols(False)
            Select Case state
                Case MapSymbolStates.Dashed : Building.AddMapSymbol(dashedSymbol)
                Case MapSymbolStates.Solid : Building.AddMapSymbol(solidSymbol)
            End Select
        End Sub
        Public Function GetQuestionMarkState() As Boolean
            Return Building.HasMapSymbol(MapManager.MapSymbolNames.QuestionMark)
        End Function
        Public Function GetCrossMarkState() As Boolean
            Return Building.HasMapSymbol(MapManager.MapSymbolNames.Cross)
        End Function
        ''' <summary>
        ''' The question mark and cross are kept exclusive: turning one on removes the other.
        ''' </summary>
        Public Sub SetQuestionMarkState(ByVal enabled As Boolean)
            If enabled = True Then
                Building.AddMapSymbol(MapManager.MapSymbolNames.QuestionMark)
                Building.RemoveMapSymbol(MapManager.MapSymbolNames.Cross)
            Else
                Building.RemoveMapSymbol(MapManager.MapSymbolNames.QuestionMark)
            End If
        End Sub
        Public Sub SetCrossState(ByVal enabled As Boolean)
            If enabled = True Then
                Building.AddMapSymbol(MapManager.MapSymbolNames.Cross)
                Building.RemoveMapSymbol(MapManager.MapSymbolNames.QuestionMark)
            Else
                Building.RemoveMapSymbol(MapManager.MapSymbolNames.Cross)
            End If
        End Sub

#End Region

        ''' <summary>
        ''' Total capacity of all rooms, cached on first call, minus the corpses now present and
        ''' never below 0: capacities 12 and 15 with 20 corpses leave 7.
        ''' </summary>
        Public Function GetRemainingCorpseSlots() As Integer
            If CachedMaximumCorpses = -1 Then
                CachedMaximumCorpses = 0
                For Each r In Rooms
                    CachedMaximumCorpses += r.Capacity
                Next
            End If
            Return Math.Max(0, CachedMaximumCorpses - GetCorpseCount)
        End Function

        Public Enum ZombieFilters
            All
            Spotted
            Unspotted
        End Enum

        ''' <summary>
        ''' Base for room doors and, through Entrance, outer entrances and windows. Barricade
        ''' strength runs from 0 to MaxBarricadeStrength, quality climbs the EntryBarricadeQualities
        ''' ladder as upgrade points build up, and BarricadeModifiers are named, timed bonuses on
        ''' top.
        ''' </summary>
        Public Class Entry
            Implements IComparable(Of Entry)

            Public BarricadeModifiers As New Dictionary(Of String, BarricadeModifier)
            Public Property BarricadeQualityUpgradeLevel() As Integer
            ''' <summary>
            ''' Points needed to move from the current quality to the next; a value outside the enum
            ''' gives 0.
            ''' </summary>
            ReadOnly Property BarricadeQualityUpgradeRequirement As Integer
                Get
                    Select Case Me.BarricadeQuality
                        Case EntryBarricadeQualities.None : Return 1
                        Case EntryBarricadeQualities.Weak : Return 5
                        Case EntryBarricadeQualities.Light : Return 10
                        Case EntryBarricadeQualities.Moderate : Return 15
                        Case EntryBarricadeQualities.Heavy : Return 20
                        Case EntryBarricadeQualities.Reinforced : Return 25
                        Case EntryBarricadeQualities.Fortified : Return 30
                        Case Else : Return 0
                    End Select
                End Get
            End Property
            ''' <summary>
            ''' Only items with barricade properties do anything. Strength rises by the bonus but
            ''' not past the maximum, and quality points accumulate with at most one step per call,
            ''' keeping the remainder: at Light (needs 10) with 8 points, a bonus of 5 gives 13, so
            ''' quality becomes Moderate with 3 left. Fortified gains no points. The item is
            ''' destroyed once applied.
            ''' </summary>
            Public Sub ApplyBarricade(ByVal b As ItemManager.Item)
                If b.Properties.ContainsKey(ItemManager.Item.GameItemTypes.Barricade) Then
                    Dim bprop As ItemManager.Item.BarricadeProperties = DirectCast(b.GetProperty(ItemManager.Item.GameItemTypes.Barricade), ItemManager.Item.BarricadeProperties)
                    Me.BarricadeStrength = Math.Min(MaxBarricadeStrength, BarricadeStrength + bprop.StrengthBonus)
                    If BarricadeQuality <> EntryBarricadeQualities.Fortified Then
                        BarricadeQualityUpgradeLevel += bprop.QualityBonus
                        If BarricadeQualityUpgradeLevel >= Me.BarricadeQualityUpgradeRequirement Then
                            BarricadeQualityUpgradeLevel -= Me.BarricadeQualityUpgradeRequirement
                            Me.BarricadeQuality += 1
                        End If
                    End If
                    b.Destroy()
                End If
            End Sub
            ''' <summary>
            ''' Counts every modifier down by one and removes those at 0 or below, so a modifier
            ''' added with duration 1 is gone after the first upkeep. Keys are collected first and
            ''' removed after the loop, because removing during enumeration would throw; changing
            ''' Duration on the objects is fine mid-loop.
            ''' </summary>
            Public Sub DoBarricadeModifierUpkeep()
                Dim expiringBarricades As New List(Of String)
                For Each k In BarricadeModifiers.Keys
                    Dim bMod As BarricadeModifier = BarricadeModifiers(k)
                    bMod.Duration -= 1
                    If bMod.Duration <= 0 Then expiringBarricades.Add(k)
                Next
                For Each b In expiringBarricades
                    BarricadeModifiers.Remove(b)
                Next
            End Sub
            ''' <summary>
            ''' A modifier with the same name is replaced, not stacked.
            ''' </summary>
            Public Sub AddBarricadeModifier(ByVal modifierName As String, ByVal bonus As Integer, ByVal quality As EntryBarricadeQualities, ByVal duration As Integer, Optional ByVal sourceItem As ItemManager.Item = Nothing)
                If BarricadeModifiers.ContainsKey(modifierName) Then BarricadeModifiers.Remove(modifierName)
                Dim newmod As New BarricadeModifier
                newmod.Name = modifierName
                newmod.Duration = duration
                newmod.StrengthBonus = bonus
                newmod.QualityModifier = quality
                newmod.SourceItem = sourceItem
                BarricadeModifiers.Add(modifierName, newmod)
            End Sub
            Public Sub ClearBarricadeModifiers()
                BarricadeModifiers.Clear()
            End Sub
            Public Sub RemoveBarricadeModifier(ByVal bMod As BarricadeModifier)
                BarricadeModifiers.Remove(bMod.Name)
            End Sub
            ''' <summary>
            ''' Highest QualityModifier wins, then highest StrengthBonus; on a full tie the one met
            ''' first stays, and Nothing is returned when there are none.
            ''' </summary>
            Public Function GetStrongestBarricadeModifier() As BarricadeModifier
                'gets the highest barricade quality, then bonus
                Dim t As BarricadeModifier = Nothing
                For Each bMod In BarricadeModifiers.Values
                    If t Is Nothing Then
                        t = bMod
                    Else
                        If bMod.QualityModifier > t.QualityModifier Then
                            t = bMod
                        ElseIf bMod.QualityModifier = t.QualityModifier And bMod.StrengthBonus > t.StrengthBonus Then
                            t = bMod
                        End If
                    End If
                Next
                Return t
            End Function

            ''' <summary>
            ''' Serialised as "name,duration,bonus,quality" text; FromXML splits on commas, so a
            ''' name containing a comma would shift the fields. SourceItem is not included.
            ''' </summary>
            Public Class BarricadeModifier
                <Save> Public Property Name() As String = ""
                <Save> Public Property Duration() As Integer = 0
                <Save> Public Property StrengthBonus() As Integer = 0
                <Save> Public Property QualityModifier() As EntryBarricadeQualities = EntryBarricadeQualities.None
                Public Property SourceItem() As ItemManager.Item = Nothing
                Public Sub SaveState(ByRef saver As DataManager.ObjectSaver)

                End Sub
                Public Function ToXML() As String
                    Return Name & "," & Duration & "," & StrengthBonus & "," & QualityModifier.ToString
                End Function
                ''' <summary>
                ''' The result is handed back through the ByRef parameter.
                ''' </summary>
                Public Shared Sub FromXML(ByVal state As String, ByRef gameObject As Object)
                    Dim newBarricade As New Entry.BarricadeModifier
                    Dim s() As String = state.Split(",")
                    newBarricade.Name = s(0)
                    newBarricade.Duration = s(1)
                    newBarricade.StrengthBonus = s(2)
                    newBarricade.QualityModifier = [Enum].Parse(GetType(EntryBarricadeQualities), s(3))
                    gameObject = newBarricade
                End Sub
            End Class

            ''' <summary>
            ''' Ordered from VeryHard (0) to VeryEasy (4), the reverse of RoomAccessibilities, so
            ''' for entries a higher value means easier.
            ''' </summary>
            Public Enum EntryAccessibilities
                VeryHard
                Hard
                Moderate
                Easy
                VeryEasy
            End Enum
            Public Enum EntryBarricadeQualities
                None
                Weak
                Light
                Moderate
                Heavy
                Reinforced
                Fortified
            End Enum
            Public Enum EntrySizes
                Small
                Medium
                Large
            End Enum
            Public Enum EntryStates
                None
                Open
                Closed
            End Enum
            ''' <summary>
            ''' Size and accessibility each add twice their value, a weaker quality adds more, and
            ''' half the current strength is subtracted. A Medium (1), Easy (3), Weak entrance at
            ''' strength 30 scores 2 + 6 + 20 − 15 = 13.
            ''' </summary>
            Public Function GetScoreForZombies() As Integer
                'Returns a higher value the easier it is for the zombies to attack this entry.
                Dim score As Integer
                score += Size * 2
                score += Accessibility * 2
                Select Case BarricadeQuality
                    Case EntryBarricadeQualities.None : score += 100
                    Case EntryBarricadeQualities.Weak : score += 20
                    Case EntryBarricadeQualities.Light : score += 15
                    Case EntryBarricadeQualities.Moderate : score += 10
                    Case EntryBarricadeQualities.Heavy : score += 5
                    Case EntryBarricadeQualities.Reinforced : score += 2
                    Case EntryBarricadeQualities.Fortified : score += 0
                End Select
                score -= BarricadeStrength / 2
                Return score
            End Function
            ''' <summary>
            ''' Size plus Accessibility; since EntryAccessibilities rises towards VeryEasy, larger
            ''' and easier entries score higher.
            ''' </summary>
            Public Overridable Function GetCompareScore() As Integer
                Return CInt(Size) + CInt(Me.Accessibility)
            End Function
            Public Function CompareTo(ByVal other As Entry) As Integer Implements System.IComparable(Of Entry).CompareTo
                Return other.GetCompareScore.CompareTo(Me.GetCompareScore) 'So that highest score is at top of list.
            End Function


            <Save> Public Property Accessibility As EntryAccessibilities
            <Save> Public Property Size As EntrySizes
            <Save> Public Property PreventZombieAttackInMinutes() As Integer = 0
            Public Property ZombiesPassedThrough As Integer
            Public Property ZombiesAttackedThrough As Integer
            ''' <summary>
            ''' Every listed accessibility returns 1; the exception is reached only for a value
            ''' outside the enum.
            ''' </summary>
            Public ReadOnly Property MaxZombiesPassedThrough As Integer
                Get
                    Select Case Accessibility
                        Case EntryAccessibilities.Easy, EntryAccessibilities.VeryEasy : If IsWindow = True Then Return 1 Else Return 1
                        Case EntryAccessibilities.Hard, EntryAccessibilities.VeryHard : Return 1
                        Case EntryAccessibilities.Moderate : If IsWindow = True Then Return 1 Else Return 1
                    End Select
                    Throw New Exception("Size not defined for Entry! This shouldn't happen.")
                End Get
            End Property
            ''' <summary>
            ''' Two, three or four attackers by size.
            ''' </summary>
            Public ReadOnly Property MaxZombiesAttackedThrough As Integer
                Get
                    Select Case Size
                        Case EntrySizes.Small : Return 2
                        Case EntrySizes.Medium : Return 3
                        Case EntrySizes.Large : Return 4
                    End Select
                    Throw New Exception("Size not defined for Entry! This shouldn't happen.")
                End Get
            End Property
            ''' <summary>
            ''' Doors are made with False; windows are flagged by setting IsWindow after
            ''' construction.
            ''' </summary>
            Public Sub New(Optional ByVal window As Boolean = False)
                IsWindow = window
            End Sub
            ''' <summary>
            ''' Needs both full strength and Fortified quality; Room.IsFullyBarricaded requires this
            ''' of every door.
            ''' </summary>
            Public ReadOnly Property IsFullyBarricaded As Boolean
                Get
                    Return BarricadeStrength >= MaxBarricadeStrength AndAlso BarricadeQuality = EntryBarricadeQualities.Fortified
                End Get
            End Property

            <Save> Public Property IsWindow As Boolean
            <Save> Public Property BarricadeStrength As Integer
            <Save> Public Property MaxBarricadeStrength As Integer
            <Save> Public Property BarricadeQuality As EntryBarricadeQualities

            ''' <summary>
            ''' Set by Builder.Build, LoadLocationDefinition and Entrance.LoadState; BaseClone
            ''' copies it.
            ''' </summary>
            Public Property Location As Location

#Region "Cloning"
            ''' <summary>
            ''' Copies the window flag, size, access, barricade state and owning location; barricade
            ''' modifiers are not copied.
            ''' </summary>
            Public Function BaseClone() As Entry
                Dim m As New Entry(Me.IsWindow)
                With Me
                    m.Size = .Size
                    m.Accessibility = .Accessibility
                    m.BarricadeQuality = .BarricadeQuality
                    m.BarricadeStrength = .BarricadeStrength
                    m.MaxBarricadeStrength = .MaxBarricadeStrength
                    m.Location = .Location
                End With
                Return m
            End Function
            Public Overridable Function Clone() As Entry
                Return Me.BaseClone
            End Function
#End Region

        End Class
        ''' <summary>
        ''' Outer entrance or window of a location; LeadsToRoom names the room it opens into, and
        ''' saving and loading turn that into an index through the "currentLocation" reference.
        ''' </summary>
        Public Class Entrance
            Inherits Entry
            Implements IComparable(Of Entrance)


            ''' <summary>
            ''' Runs inside Location.SaveState, which registers "currentLocation"; IndexOf writes -1
            ''' for a room not in that location.
            ''' </summary>
            Public Sub SaveState(ByRef saver As DataManager.ObjectSaver)
                Dim l As Location = DirectCast(DataManager.SavedGame.References("currentLocation"), Location)
                saver.Save("LeadsToRoom", l.Rooms.IndexOf(LeadsToRoom))
                saver.StartList("BarricadeModifiers")
                For Each bM In Me.BarricadeModifiers.Values
                    saver.AddToList(bM.ToXML)
                Next
                saver.EndList()
            End Sub
            Public Shared Sub LoadState(ByRef loader As DataManager.ObjectLoader(Of Entrance))
                Dim l As Location = DirectCast(DataManager.SavedGame.References("currentLocation"), Location)
                ' The loading location's Rooms must already be assigned, as Location.LoadState
                ' does before loading entrances.
                loader.GameObject.LeadsToRoom = l.Rooms(loader.Load(Of String)("LeadsToRoom"))
                loader.GameObject.Location = l
                'Barricade modifiers
                For Each b In loader.GetList("BarricadeModifiers")
                    Dim obj As Entry.BarricadeModifier = Nothing
                    Entry.BarricadeModifier.FromXML(b, obj)
                    loader.GameObject.BarricadeModifiers.Add(obj.Name, obj)
                Next
            End Sub


            Public Property LeadsToRoom() As Room = Nothing

#Region "Cloning and Comparison"

            ''' <summary>
            ''' Copies size, access, barricade state and the LeadsToRoom reference.
            ''' </summary>
            Public Shadows Function Clone() As Entrance
                Dim m As New Entrance
                With Me
                    m.Size = .Size
                    m.Accessibility = .Accessibility
                    m.BarricadeQuality = .BarricadeQuality
                    m.BarricadeStrength = .BarricadeStrength
                    m.MaxBarricadeStrength = .MaxBarricadeStrength
                    m.LeadsToRoom = .LeadsToRoom
                End With
                Return m
            End Function
            Public Overrides Function GetCompareScore() As Integer
                Dim s As Integer = 0
                Return CInt(Me.Accessibility) + CInt(Me.Size) + s
            End Function
            Public Overloads Function CompareTo(ByVal other As Entrance) As Integer Implements System.IComparable(Of Entrance).CompareTo
                Return other.GetCompareScore.CompareTo(Me.GetCompareScore)
            End Function

#End Region


        End Class

        ''' <summary>
        ''' A room inside a location with its doors, zombies, survivors, items, corpses and traps.
        ''' Capacity is drawn once from the room size and limits how many zombies and survivors fit,
        ''' and corpses are capped by the owning location's remaining slots.
        ''' </summary>
        Public Class Room

#Region "Room Properties Enumerations"
            Public Enum Purposes
                None
                Social
                Sleep
                Work
                Storage
                Shopfloor
                Produce
                Treat
                Eat
                Hygiene
                All
            End Enum
            Public Enum RoomAccessibilities
                VeryEasy
                Easy
                Moderate
                Hard
                VeryHard
            End Enum
            Public Enum RoomSizes
                Small
                Medium
                Large
            End Enum
            Public Enum PrivacyLevels
                None
                PublicRoom
                PrivateRoom
                All
            End Enum
#End Region

#Region "Room Fields And Methods"
            <Save> Public Property Purpose() As Purposes
            <Save> Public Property PrivacyLevel() As PrivacyLevels

            Public Property Items() As ItemManager.ItemCollection = New ItemManager.ItemCollection
            <Save> Public Property Name() As String = ""

            <Save> Private Property roomCorpses() As Integer = 0
            Private Property Location As Location = Nothing 'Cached during first request

            ''' <summary>
            ''' Finds and caches the owning location by scanning GameState.Locations.AllLocations;
            ''' without an owner only this room's own capacity counts.
            ''' </summary>
            Private Function GetRemainingCorpseSlots() As Integer
                If Me.Location Is Nothing Then
                    For Each l In GameState.Locations.AllLocations
                        If l.Rooms.Contains(Me) Then Me.Location = l : Exit For
                    Next
                End If
                If Me.Location Is Nothing Then Return Math.Max(0, Capacity - roomCorpses)
                Return Me.Location.GetRemainingCorpseSlots
            End Function
            Public Property Corpses As Integer
                Get
                    Return roomCorpses
                End Get
                Set(value As Integer)
                    ' The cap is this room's current corpses plus the location's remaining slots,
                    ' because the remaining count already excludes this room's current corpses.
                    roomCorpses = Math.Min(value, roomCorpses + GetRemainingCorpseSlots)
                End Set
            End Property

            ''' <summary>
            ''' True when every door is fully barricaded, and also for a room without doors.
            ''' </summary>
            Public ReadOnly Property IsFullyBarricaded As Boolean
                Get
                    For Each d As Entry In _Doors
                        If Not (d.IsFullyBarricaded) Then Return False
                    Next
                    Return True
                End Get
            End Property

            <Save> Public Property Accessibility As RoomAccessibilities
            <Save> Public Property RoomSize As RoomSizes
            Public Property Doors As New List(Of Entry)
            Public Property Survivors As New SurvivorManager.SurvivorCollection
            Public Property DeadSurvivors As New SurvivorManager.SurvivorCollection
            ''' <summary>
            ''' -1 until Capacity is first read; the drawn value is then kept and saved.
            ''' </summary>
            <Save> Private _capacity As Integer = -1
            Public ReadOnly Property Capacity As Integer
                Get
                    If _capacity = -1 Then
                        Select Case RoomSize
                            Case RoomSizes.Small : _capacity = RND.Next(10, 13)
                            Case RoomSizes.Medium : _capacity = RND.Next(14, 16)
                            Case RoomSizes.Large : _capacity = RND.Next(16, 20)
                        End Select
                    End If
                    Return _capacity
                End Get
            End Property
            ''' <summary>
            ''' Occupants as a share of capacity: 6 zombies and 3 survivors in a capacity of 12 give
            ''' 0.75.
            ''' </summary>
            Public Function GetCurrentCapacity() As Single
                Return CSng((Zombies.Count + Survivors.Count) / Capacity)
            End Function
            ''' <summary>
            ''' addSpace raises the threshold: with capacity 12 and addSpace 2 the room counts as
            ''' full at 14 occupants.
            ''' </summary>
            Public Function AtMaximumCapacity(Optional ByVal addSpace As Integer = 0) As Boolean
                Return (Zombies.Count + Survivors.Count) >= Capacity + addSpace
            End Function
            Public ReadOnly Property MaximumZombiesToLeak As Integer
                Get
                    Return 3
                End Get
            End Property
            Public PreventZombiesFromEnterting As Boolean = False
            Public Property Zombies() As New ZombieManager.ZombieCollection

            ''' <summary>
            ''' Zombies and survivors both take space: with capacity 12 and 10 present, 2 more fit
            ''' and 3 do not.
            ''' </summary>
            Public Function CanFitInRoom(ByVal requiredSpace As Integer) As Boolean
                'Returns whether the room has enough resources to accomodate a certain amount of bodies.
                Dim currentResourcesRequried As Integer = Zombies.Count + Survivors.Count
                If currentResourcesRequried + requiredSpace > Capacity Then Return False 'Not enough resources

                Return True 'Has space.
            End Function

            ''' <summary>
            ''' Appends without consulting MaximumTraps.
            ''' </summary>
            Public Sub AddNewTrap(ByVal damage As Trap.TrapDamageMagnitude, ByVal slow As Trap.TrapImmobilisationMagnitude, ByVal targets As Integer, ByVal uses As Integer, Optional ByVal name As String = "")
                Dim newTrap As New Trap
                newTrap.Name = name
                newTrap.Damage = damage
                newTrap.Immobilisation = slow
                newTrap.MaximumTargets = targets
                newTrap.Uses = uses
                ActiveTraps.Add(newTrap)
            End Sub
            Public ReadOnly Property MaximumTraps As Integer
                Get
                    Select Case RoomSize
                        Case RoomSizes.Small : Return 1
                        Case RoomSizes.Medium : Return 2
                        Case RoomSizes.Large : Return 3
                    End Select
                    Return 0
                End Get
            End Property

            Public Property ActiveTraps() As New List(Of Trap)
            Public Class Trap
                <Save> Public Property Name() As String = ""
                <Save> Public Property Damage() As TrapDamageMagnitude = TrapDamageMagnitude.None
                <Save> Public Property Immobilisation() As TrapImmobilisationMagnitude = TrapImmobilisationMagnitude.None
                <Save> Public Property MaximumTargets() As Integer = 1
                <Save> Public Property Uses() As Integer = 1
                Public Enum TrapDamageMagnitude
                    None
                    Low
                    Medium
                    High
                End Enum
                Public Enum TrapImmobilisationMagnitude
                    None
                    Slight
                    Slow
                    VerySlow
                    Immobile
                End Enum
                Public Sub SaveState(ByRef saver As DataManager.ObjectSaver)
                End Sub

                ''' <summary>
                ''' Pipe-separated fields; FromGlobal splits on "|" and parses the enum names
                ''' case-sensitively, so a name containing "|" would shift the fields. The trap is
                ''' rebuilt through BattleManager.CreateTrap.
                ''' </summary>
                Public Function ToGlobal() As String
                    Return Name & "|" & Damage.ToString & "|" & Immobilisation.ToString & "|" & MaximumTargets.ToString & "|" & Uses.ToString
                End Function
                Public Shared Function FromGlobal(ByVal value As String) As Trap
                    Dim trapDamage As TrapDamageMagnitude
                    Dim trapSlow As TrapImmobilisationMagnitude
                    Dim trapTargets As Integer
                    Dim trapName As String
                    Dim values() As String
                    Dim trapUses As Integer
                    values = value.Split("|")
                    trapName = values(0)
                    trapDamage = [Enum].Parse(GetType(TrapDamageMagnitude), values(1))
                    trapSlow = [Enum].Parse(GetType(TrapImmobilisationMagnitude), values(2))
                    trapTargets = Convert.ToInt32(values(3))
                    trapUses = Convert.ToInt32(values(4))
                    Return BattleManager.CreateTrap(trapDamage, trapSlow, trapTargets, trapUses, trapName)
                End Function

            End Class
#End Region

            ''' <summary>
            ''' Zombies are stored as indices into ZombieManager.Zombies, skipping any not in that
            ''' list, so the global list has to be restored in the same order, and before rooms,
            ''' when loading.
            ''' </summary>
            Public Sub SaveState(ByRef saver As DataManager.ObjectSaver)
                saver.StartList("Zombies")
                For Each z As ZombieManager.Zombie In Zombies
                    Dim mp As Integer = ZombieManager.Zombies.IndexOf(z)
                    If mp <> -1 Then saver.AddToList(mp)
                Next
                saver.EndList()

                saver.StartList("Items")
                For Each i In Items
                    saver.AddToList(i)
                Next
                saver.EndList()

                saver.StartList("Traps")
                For Each i In ActiveTraps
                    saver.AddToList(i)
                Next
                saver.EndList()
            End Sub
            ''' <summary>
            ''' Saved indices of -1 are skipped; every other index is read from
            ''' ZombieManager.Zombies, which must already be loaded.
            ''' </summary>
            Public Shared Sub LoadState(ByRef loader As DataManager.ObjectLoader(Of Room))
                Dim loadedRoom As Room = loader.GameObject
                For Each zi In loader.GetList("Zombies")
                    If CInt(zi) <> -1 Then loadedRoom.Zombies.Add(ZombieManager.Zombies(zi))
                Next

                loadedRoom.Items.DumbAddRange(loader.GetList(Of ItemManager.Item)("Items"))

                loadedRoom.ActiveTraps = loader.GetList(Of Trap)("Traps")

                loader.GameObject = loadedRoom
            End Sub

            ''' <summary>
            ''' "locationIndex,roomIndex", or Nothing when no listed location holds the room;
            ''' FromGlobal reads both numbers back.
            ''' </summary>
            Public Function ToGlobal() As String
                For a = 0 To LocationManager.Locations.Count - 1
                    If LocationManager.Locations(a).Rooms.Contains(Me) = True Then
                        Return a.ToString & "," & LocationManager.Locations(a).Rooms.IndexOf(Me).ToString
                    End If
                Next
                Return Nothing
            End Function
            Public Shared Function FromGlobal(ByVal value As String) As Room
                If value IsNot Nothing Then
                    Return LocationManager.Locations(value.Split(",")(0)).Rooms(value.Split(",")(1))
                End If
                Return Nothing
            End Function

            ''' <summary>
            ''' Copies only the name, size, accessibility and cloned doors; a fresh capacity is
            ''' drawn when the copy's Capacity is first read.
            ''' </summary>
            Public Function Clone() As Location.Room
                Dim nRoom As New Room

                With Me
                    nRoom.Name = .Name
                    nRoom.RoomSize = .RoomSize
                    nRoom.Accessibility = .Accessibility
                    For Each door In .Doors
                        nRoom.Doors.Add(door.Clone)
                    Next
                End With
                Return nRoom
            End Function
        End Class

    End Class

#Region "MovementCoordinator Methods"
    ''' <summary>
    ''' Pairs a location with its squared grid distance so the list can be sorted ascending by
    ''' distance.
    ''' </summary>
    Private Class LocationDistanceElement
        Implements IComparable(Of LocationDistanceElement)
        Public Property Location As Location
        Public Property Distance As Integer
        Public Overrides Function ToString() As String
            Return Location.Name & " - " & Distance.ToString
        End Function
        Public Function CompareTo(ByVal other As LocationDistanceElement) As Integer _
                        Implements System.IComparable(Of LocationManager.LocationDistanceElement).CompareTo
            Return Distance.CompareTo(other.Distance)
        End Function
    End Class
#End Region

#Region "Main Script Interface"
    Public Enum LocationActionTypes
        None
        Scout
        Raid
        Track
        RaidHouses
    End Enum
    Public Enum RaidActions
        Investigate
        Breach
        Assault
        Infiltrate
    End Enum
    Public Enum DiscoveryStates
        Undiscovered
        Discovered
        Investigated
    End Enum

    Public Enum LocationTypes
        House
        Store
        Warehouse
        Factory
        Hospital
        PoliceStation
        Hotel
        Church
        Prison
        School
        Bank
        University
        Library
        Farm
        Diner
        Bar
        Compound
        Museum
    End Enum

    Public Enum ZafehouseRegion
        Rural
        Suburban
        City
    End Enum

    ''' <summary>
    ''' Each value selects a squared-distance range in GetRandomLocationsFromLocationByDistance.
    ''' </summary>
    Public Enum LocationSearchDistance
        Neighbour = 0
        Near = 1
        Far = 2
        All = 3
    End Enum

    Private Enum LocationDefinitionSections
        None
        Location
        Entrances
        Room
    End Enum
#End Region

    Public Shared Property SelectedLocation As Location
        Get
            Return _selectedLocation
        End Get
        Set(value As Location)
            _selectedLocation = value
        End Set
    End Property
    ''' <summary>
    ''' Passes each location to GameManager.Cleaner.CleanObject, then clears the selection, the
    ''' safehouse and the list. Street pools, supplies and builders are left as they are.
    ''' </summary>
    Public Shared Sub ClearGame()
        For Each l In Locations
            GameManager.Cleaner.CleanObject(l)
        Next
        SelectedLocation = Nothing
        Safehouse = Nothing
        Locations.Clear()
    End Sub

#Region "Location Extension Methods By Other Managers"

    Private Shared Function GenerateLocationDescription(ByVal l As Location, ByVal arrivingSurvivors As SurvivorManager.SurvivorCollection) As String
        Return EventsManager.ExternalDelegates.LocationDescriber(l, arrivingSurvivors)
    End Function


    Private Shared CachedHasFenceMethod As [Core].Func(Of Location, Boolean)
    ''' <summary>
    ''' On first use finds the FortificationManager type in DataManager.ScriptsAssembly, gets its
    ''' HasFence method and binds it to a Func(Of Location, Boolean); CreateDelegate with only a
    ''' MethodInfo works for a shared method whose signature matches. Later calls reuse the cached
    ''' delegate. A missing type or method, or a mismatched signature, throws here.
    ''' </summary>
    Private Shared Function _ext_HasFence(ByVal l As Location) As Boolean
        If CachedHasFenceMethod Is Nothing Then
            Dim oMethodInfo As System.Reflection.MethodInfo
            Dim FortificationTypeInstance As Type = DataManager.ScriptsAssembly.GetType("FortificationManager")
            oMethodInfo = FortificationTypeInstance.GetMethod("HasFence")
            CachedHasFenceMethod = [Delegate].CreateDelegate(GetType([Core].Func(Of Location, Boolean)), oMethodInfo)
        End If
        Return CachedHasFenceMethod.Invoke(l)
    End Function

    Private Shared CachedFenceLevelMethod As [Core].Func(Of Location, Integer)
    ''' <summary>
    ''' Same pattern as _ext_HasFence, bound to GetFortificationFenceLevel as a Func(Of Location,
    ''' Integer).
    ''' </summary>
    Private Shared Function _ext_FenceLevel(ByVal l As Location) As Integer
        If CachedFenceLevelMethod Is Nothing Then
            Dim oMethodInfo As System.Reflection.MethodInfo
            Dim FortificationTypeInstance As Type = DataManager.ScriptsAssembly.GetType("FortificationManager")
            oMethodInfo = FortificationTypeInstance.GetMethod("GetFortificationFenceLevel")
            CachedFenceLevelMethod = [Delegate].CreateDelegate(GetType([Core].Func(Of Location, Integer)), oMethodInfo)
        End If
        Return CachedFenceLevelMethod.Invoke(l)
    End Function

    Private Shared CachedHasWatchTowerMethod As [Core].Func(Of Location, Boolean)
    ''' <summary>
    ''' Same pattern as _ext_HasFence, bound to HasWatchTower.
    ''' </summary>
    Private Shared Function _ext_HasWatchTower(ByVal l As Location) As Boolean
        If CachedHasWatchTowerMethod Is Nothing Then
            Dim oMethodInfo As System.Reflection.MethodInfo
            Dim FortificationTypeInstance As Type = DataManager.ScriptsAssembly.GetType("FortificationManager")
            oMethodInfo = FortificationTypeInstance.GetMethod("HasWatchTower")
            CachedHasWatchTowerMethod = [Delegate].CreateDelegate(GetType([Core].Func(Of Location, Boolean)), oMethodInfo)
        End If
        Return CachedHasWatchTowerMethod.Invoke(l)
    End Function

    Private Shared CachedHasSniperNestMethod As [Core].Func(Of Location, Boolean)
    ''' <summary>
    ''' Same pattern as _ext_HasFence, bound to HasSniperNest.
    ''' </summary>
    Private Shared Function _ext_HasSniperNest(ByVal l As Location) As Boolean
        If CachedHasSniperNestMethod Is Nothing Then
            Dim oMethodInfo As System.Reflection.MethodInfo
            Dim FortificationTypeInstance As Type = DataManager.ScriptsAssembly.GetType("FortificationManager")
            oMethodInfo = FortificationTypeInstance.GetMethod("HasSniperNest")
            CachedHasSniperNestMethod = [Delegate].CreateDelegate(GetType([Core].Func(Of Location, Boolean)), oMethodInfo)
        End If
        Return CachedHasSniperNestMethod.Invoke(l)
    End Function

#End Region

End Class
