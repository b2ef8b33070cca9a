Partial Public Class GameManager


    Public Class Functions

        ''' <summary>Last value of rolls</summary>
        Private Shared _lastRoll As Integer = -1

        ''' <summary>
        ''' Shuffles the list in place by swapping each position with one drawn below it.
        ''' </summary>
        Private Shared Sub _shuffle(Of T)(ByRef list As IList(Of T))
            Dim c As Integer = list.Count
            While (c > 1)
                c -= 1
                Dim k As Integer = Core.RND.Next(0, c)
                k = HelperFunctions.Clamp(k, c, 0)
                Dim kPair As T = list(k)
                list(k) = list(c)
                list(c) = kPair
            End While
        End Sub

        Public Shared Sub ShuffleList(ByRef list As SurvivorManager.SurvivorCollection)

            ' Assigning back to the ByRef argument keeps the same instance, since the list itself
            ' was shuffled.
            Dim il As IList(Of SurvivorManager.Survivor) = list
            _shuffle(il)
            list = il

        End Sub

        Public Shared Sub ShuffleList(ByRef list As ItemManager.ItemCollection)

            Dim il As IList(Of ItemManager.Item) = list
            _shuffle(il)
            list = il

        End Sub

        Public Shared Sub ShuffleList(ByRef list As ZombieManager.ZombieCollection)

            Dim il As IList(Of ZombieManager.Zombie) = list
            _shuffle(il)
            list = il

        End Sub

        Public Shared Sub ShuffleList(ByRef list As ItemManager.ValueList(Of String, Integer))
            ShuffleList(Of String, Integer)(list)
        End Sub

        ''' <summary>
        ''' Copies the pairs into a list, shuffles that copy and rebuilds the value list from it.
        ''' </summary>
        Public Shared Sub ShuffleList(Of T, X)(ByRef list As ItemManager.ValueList(Of T, X))

            Dim tList As New List(Of KeyValuePair(Of T, X))
            tList.AddRange(list.Pairs)

            Dim c As Integer = tList.Count

            While (c) > 1
                c -= 1
                Dim k As Integer = Core.RND.Next(0, c)
                k = HelperFunctions.Clamp(k, c, 0)
                Dim kPair As KeyValuePair(Of T, X) = tList(k)
                tList(k) = tList(c)
                tList(c) = kPair
            End While

            'Transfer items to list
            list.Clear()
            ' Re-adding in shuffled order is what gives the value list its new order.
            For Each i In tList
                list.Add(i.Key, i.Value)
            Next

        End Sub

        Public Shared Sub ShuffleList(Of T)(ByRef list As List(Of T))

            Dim il As IList(Of T) = list
            _shuffle(il)
            list = il

        End Sub

        ''' <summary>
        ''' Dates count as equal when under one minute apart in either direction. For example,
        ''' 10:00:30 and 10:01:10 are 40 seconds apart, so they are equal.
        ''' </summary>
        Public Shared Function AreGameDatesEqual(ByVal dt1 As Date, ByVal dt2 As Date)
            Return (dt1 - dt2).Duration() < TimeSpan.FromMinutes(1)
        End Function

        ''' <summary>
        ''' Used to access the last value of a roll. This value is stored in case the roll value is used for something else.
        ''' </summary>
        Public Shared ReadOnly Property LastRoll As Integer
            Get
                Return _lastRoll
            End Get
        End Property

        ''' <summary>
        ''' Rolls for chance using the game's internal RND item. Returns true if the dice roll was not higher than difficulty, false otherwise.
        ''' </summary>
        ''' <param name="difficulty">Target difficulty required for success.</param>
        Public Shared Function Roll(ByVal difficulty As Integer) As Boolean 'Mapping for actions / completion tasks
            'Generates a dice roll and compares against the difficulty
            _lastRoll = Core.RND.Next(1, 100)
            ' LastRoll is updated on every call, whether the roll succeeds or fails.
            Return _lastRoll <= difficulty
        End Function

        ''' <summary>
        ''' Returns an integer based on a random element in an enum object. 
        ''' </summary>
        ''' <param name="enumtype">Type of enum to be returned.</param>
        Public Shared Function GetRandomFromEnum(ByVal enumtype As Type) As Integer

            ' Building a List(Of Integer) from GetValues requires an Integer-based enum.
            Dim l As New List(Of Integer)(System.[Enum].GetValues(enumtype))
            Dim i As Integer = Core.RND.Next(l.Count - 1)
            Return l(i)

        End Function

        Public Shared Function Lerp(ByVal a As Double, ByVal b As Double, ByVal t As Double) As Single
            ' The result is narrowed from Double to Single.
            Return HelperFunctions.Lerp(a, b, t)
        End Function

    End Class

End Class
