Partial Public Class GameManager


    Public Class Collections

        ''' <summary>Get game collection from XML string</summary>
        Public Shared Function GameCollectionFromXML(ByVal xml As String) As IGameCollection
            ' Format is "Type|id^score|id^score|". For example, "Location|3^12.5|0^4|" gives
            ' location 3 a score of 12.5 and location 0 a score of 4. Types other than Survivor
            ' and Location load as String.
            Dim collections As List(Of String) = xml.Split("|").ToList
            Dim uType As String = collections.Item(0)
            collections.RemoveAt(0) 'remove first element as we've extracted from it
            Dim resultCollection As IGameCollection

            Select Case uType
                Case "Survivor"
                    resultCollection = New GameManager.Collections.ScoreCollection(Of SurvivorManager.Survivor)
                Case "Location"
                    resultCollection = New GameManager.Collections.ScoreCollection(Of LocationManager.Location)
                Case Else
                    resultCollection = New GameManager.Collections.ScoreCollection(Of String)
            End Select

            For Each element In collections
                If element.Length > 0 Then
                    ' The trailing empty element is skipped above. String ids must not contain "|"
                    ' or "^".
                    Dim e_id As String = element.Split("^")(0), score As Single = Convert.ToSingle(element.Split("^")(1))

                    Select Case uType
                        Case "Survivor"
                            ' Ids are indexes into the current lists, so those lists must be
                            ' loaded first and in the saved order. An id of -1 throws.
                            Dim s As SurvivorManager.Survivor = GameState.Survivors.AllSurvivors(Convert.ToInt32(e_id))
                            resultCollection.Add(s, score)
                        Case "Location"
                            Dim l As LocationManager.Location = GameState.Locations.AllLocations(Convert.ToInt32(e_id))
                            resultCollection.Add(l, score)
                        Case Else
                            resultCollection.Add(e_id, score)
                    End Select
                End If
            Next
            Return resultCollection
        End Function

        ''' <summary>Class for storing duplicate values of items</summary>
        Public Class LoggedList(Of T)
            Implements IList(Of T)

            ''' <summary>
            ''' Writes a log line naming the caller on Clear and Remove. RemoveAt and the indexer
            ''' setter are not logged.
            ''' </summary>
            Private _internalList As New List(Of T)

            Public Sub Add(ByVal item As T) Implements System.Collections.Generic.ICollection(Of T).Add
                _internalList.Add(item)
            End Sub

            Public Sub Clear() Implements System.Collections.Generic.ICollection(Of T).Clear
                ' Frame 1 is the direct caller. Inlining in optimised builds can change the name
                ' that is reported.
                Dim st As New System.Diagnostics.StackTrace
                Dim className As String = st.GetFrame(1).GetMethod().DeclaringType.Name
                Dim methodName As String = st.GetFrame(1).GetMethod().Name
                DebugManager.Log.Write("Assert: List cleared, calling method " & className & "." & methodName, False)

                _internalList.Clear()
            End Sub

            Public Function Contains(ByVal item As T) As Boolean Implements System.Collections.Generic.ICollection(Of T).Contains
                Return _internalList.Contains(item)
            End Function

            Public Sub CopyTo(ByVal array() As T, ByVal arrayIndex As Integer) Implements System.Collections.Generic.ICollection(Of T).CopyTo
                _internalList.CopyTo(array, arrayIndex)
            End Sub

            Public ReadOnly Property Count As Integer Implements System.Collections.Generic.ICollection(Of T).Count
                Get
                    Return _internalList.Count
                End Get
            End Property

            Public ReadOnly Property IsReadOnly As Boolean Implements System.Collections.Generic.ICollection(Of T).IsReadOnly
                Get
                    Return False
                End Get
            End Property

            Public Function Remove(ByVal item As T) As Boolean Implements System.Collections.Generic.ICollection(Of T).Remove
                Dim st As New System.Diagnostics.StackTrace
                Dim className As String = st.GetFrame(1).GetMethod().DeclaringType.Name
                Dim methodName As String = st.GetFrame(1).GetMethod().Name
                DebugManager.Log.Write("Assert: Item removed, calling method " & className & "." & methodName, False)

                Return _internalList.Remove(item)
            End Function

            Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of T) Implements System.Collections.Generic.IEnumerable(Of T).GetEnumerator
                Return _internalList.GetEnumerator()
            End Function

            Public Function IndexOf(ByVal item As T) As Integer Implements System.Collections.Generic.IList(Of T).IndexOf
                Return _internalList.IndexOf(item)
            End Function

            Public Sub Insert(ByVal index As Integer, ByVal item As T) Implements System.Collections.Generic.IList(Of T).Insert
                _internalList.Insert(index, item)
            End Sub

            Default Public Property Item(ByVal index As Integer) As T Implements System.Collections.Generic.IList(Of T).Item
                Get
                    Return _internalList(index)
                End Get
                Set(ByVal value As T)
                    _internalList(index) = value
                End Set
            End Property

            Public Sub RemoveAt(ByVal index As Integer) Implements System.Collections.Generic.IList(Of T).RemoveAt
                _internalList.RemoveAt(index)
            End Sub

            Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
                Return _internalList.GetEnumerator()
            End Function
        End Class

        ''' <summary>Class for storing values</summary>
        Public Class ScoreCollection(Of T)
            Implements IEnumerable(Of T), IGameCollection

            ''' <summary>
            ''' Keeps elements paired with scores. Add allows duplicates; RecordKeeper.AddScore
            ''' avoids them with Contains.
            ''' </summary>
            Private _internalList As New List(Of ScoreElement)

            ''' <summary>
            ''' _sortMode starts at 0 (Descending), so collections built here keep the highest score
            ''' first.
            ''' </summary>
            Sub New()

                'Override AutoSortOnAdd to True due to the ordering property of this class.
                Me.AutoSortOnAdd = True

            End Sub

            Public Property AutoSortOnAdd As Boolean

            ''' <summary>
            ''' Gets a property of the object in question using reflection and uses it as the score
            ''' </summary>
            ''' <param name="propertyName">Property of T to use as score</param>
            Private Function GetValueWithReflection(ByVal propertyName As String, ByRef obj As Object) As Object
                ' Split always yields at least one part, so the first branch always runs. "A.B"
                ' reads obj.A and then its B. A missing property or a Nothing step throws.
                Dim propertyTree() As String = propertyName.Split(".")
                Dim result As Object = Nothing

                'If length is more than 0, property is a branch and not a leaf.
                If propertyTree.Length > 0 Then
                    Dim branchObject As Object = obj
                    For i As Integer = 0 To propertyTree.Length - 1
                        Dim iType As Type = branchObject.GetType()
                        branchObject = iType.GetProperty(propertyTree(i)).GetValue(branchObject, Nothing)
                    Next
                    result = branchObject
                Else
                    result = obj.GetType().GetProperty(propertyName).GetValue(obj, Nothing)
                End If

                Return result
            End Function

            ''' <summary>
            ''' Gets a property of the object in question using reflection and uses it as the score. In addition also copies initial values.
            ''' </summary>
            ''' <param name="propertyName">Property of T to use as score</param>
            Sub New(ByVal list As IEnumerable(Of T), ByVal propertyName As String)

                'Override AutoSortOnAdd to True due to the ordering property of this class.
                Me.AutoSortOnAdd = True

                'Loop through list and add into new collection
                For Each element In list
                    Dim v As Single = 0
                    ' The value is converted to Single implicitly. Each Add re-sorts the whole
                    ' list.
                    Me.Add(element, GetValueWithReflection(propertyName, element))
                Next

            End Sub

            Public ReadOnly Property LastItem As T
                Get
                    ' Lowest score under Descending order. An empty collection returns the default
                    ' of T.
                    If _internalList.Count > 0 Then Return _internalList(_internalList.Count - 1).Element
                    Return Nothing
                End Get
            End Property

            Public ReadOnly Property FirstItem As T
                Get
                    If _internalList.Count > 0 Then Return _internalList(0).Element
                    Return Nothing
                End Get
            End Property

            Public Function GetAverageScore() As Single Implements IGameCollection.GetAverageScore
                Dim sumScores As Single = 0
                ' Returns 0 when the collection is empty.
                If _internalList.Count > 0 Then
                    For Each ex In _internalList
                        sumScores += ex.Score
                    Next
                    Return sumScores / _internalList.Count
                End If
                Return 0
            End Function

            'Assumption with serialization - collection elements are either
            'Survivors
            'Locations
            'String based
            Public Function ToXML() As String Implements IGameCollection.ToXML
                ' Survivors and locations are stored as list indexes, with -1 if not found.
                ' Everything else is stored as ToString. Scores use the current culture both here
                ' and in Convert.ToSingle on load.
                Dim res As New System.Text.StringBuilder
                If GetType(T) Is GetType(SurvivorManager.Survivor) Then
                    res.Append("Survivor")
                ElseIf GetType(T) Is GetType(LocationManager.Location) Then
                    res.Append("Location")
                Else
                    res.Append("String")
                End If
                res.Append("|")

                For Each element In _internalList

                    If TypeOf (element.Element) Is SurvivorManager.Survivor Then
                        Dim surv As SurvivorManager.Survivor = Convert.ChangeType(element.Element, GetType(SurvivorManager.Survivor))
                        res.Append(GameState.Survivors.AllSurvivors.IndexOf(surv).ToString())
                    ElseIf TypeOf (element.Element) Is LocationManager.Location Then
                        Dim loc As LocationManager.Location = Convert.ChangeType(element.Element, GetType(LocationManager.Location))
                        res.Append(GameState.Locations.AllLocations.IndexOf(loc).ToString())
                    Else
                        res.Append(element.Element.ToString())
                    End If

                    res.Append("^")
                    res.Append(element.Score.ToString())
                    res.Append("|")
                Next
                Return res.ToString()
            End Function

            Public Function GetRandomElementViaScoreProbability() As T

                'If internal list has one element, return it.
                If _internalList.Count = 1 Then
                    ' A single element is returned without a roll. An empty collection falls
                    ' through and returns the default of T.
                    Return _internalList(0).Element
                Else

                    'Create new collection
                    Dim nColl As New ScoreCollection(Of T)
                    nColl.AutoSortOnAdd = False
                    Dim result As T

                    'Copy values into nColl
                    For Each element In _internalList
                        nColl.Add(element.Element, element.Score)
                    Next
                    nColl.Sort(SortModes.Ascending)

                    ' Holds each element's running total; a duplicate element makes Add throw.
                    Dim s As New Dictionary(Of T, Single)
                    Dim sumScores As Single = 0

                    'Add cumulative probabilities into new dictionary
                    For Each element In _internalList
                        sumScores += element.Score
                        s.Add(element.Element, sumScores)
                    Next

                    'From 0 to sumScores
                    'Roll for random number
                    Dim rndNum As Integer = Core.RND.Next(0, Math.Max(0, sumScores - 1))

                    'Loop through cumulative probability values
                    For Each cVal In s.Keys

                        'Check if number is greater than previous added value
                        Dim rElement As Integer = s(cVal)

                        ' For example, scores 5, 3 and 2 give totals 5, 8 and 10. A roll below 5
                        ' picks the first element, 5 to 7 the second, and 8 or more the third.
                        ' Totals are rounded to Integer here.
                        If rElement > rndNum Then
                            'If it is, the cValue is the element. Return and break.
                            result = cVal
                            Exit For
                        End If

                    Next

                    Return result

                End If

            End Function

            ''' <summary>
            ''' Rolls random numbers between 0 and 100, compares to score between current element. If random number is less than score, element is added to individual method 
            ''' list and the current element of the pick list is returned.
            ''' </summary>
            Public Function RollForRandomElementBasedOnScores() As T

                'Create a list
                Dim l As New List(Of T)
                ' Each element passes on its own, with its score rounded to Integer as the Roll
                ' difficulty out of 100. Passing elements are shuffled and one is picked. The
                ' default of T is returned when none pass.
                For Each element In _internalList
                    If Functions.Roll(element.Score) Then l.Add(element.Element)
                Next

                'Check if list has items, if so shuffle and pick
                If l.Count > 0 Then
                    Functions.ShuffleList(l)
                    Return l(Core.RND.Next(0, l.Count - 1))
                End If

                'Return nothing at this point to confirm
                Return Nothing

            End Function

            ''' <summary>
            ''' Does not check for duplicates.
            ''' </summary>
            Public Sub Add(ByVal item As T, ByVal score As Single)
                Dim e As New ScoreElement
                e.Score = score
                e.Element = item
                _internalList.Add(e)
                ' With AutoSortOnAdd, the whole list is re-sorted using the current SortMode.
                If Me.AutoSortOnAdd Then Me.Sort(_sortMode)
            End Sub

            ''' <summary>Adds a value to the score, forces calculation against type T</summary>
            Public Sub GameCollectionAdd(ByVal element As Object, ByVal score As Single) Implements IGameCollection.Add
                ' The element must be a T, or CType throws. GameCollectionFromXML adds through
                ' this method.
                Me.Add(CType(element, T), score)
            End Sub

            Private _sortMode As SortModes

            ''' <summary>Gets or sets the sort mode for the list</summary>
            ''' <value>Sort mode of list</value>
            ''' <returns>Sort mode of tupled list</returns>
            Public Property SortMode() As SortModes
                Get
                    Return _sortMode
                End Get
                Set(value As SortModes)
                    ' Setting SortMode re-sorts at once. Calling Sort(mode) directly leaves
                    ' _sortMode and the order of later Adds unchanged.
                    _sortMode = value
                    Me.Sort(_sortMode)
                End Set
            End Property

            ''' <summary>Returns the number of elements in the collection</summary>
            ''' <value>The number of elements in the collection </value>
            ''' <returns>The number of elements in the collection</returns>
            Public ReadOnly Property Count As Integer
                Get
                    Return _internalList.Count
                End Get
            End Property

            ''' <summary>Returns whether or not an element is present in the current collection</summary>
            ''' <param name="element">Element of type T</param>
            ''' <returns>True if element is present, false if it is not</returns>
            Public Function Contains(ByVal element As T) As Boolean
                For Each e As ScoreElement In _internalList
                    ' A stored Nothing element throws here.
                    If e.Element.Equals(element) Then Return True
                Next

                Return False

            End Function

            ''' <summary>Sort the internal collection</summary>
            ''' <param name="mode">Sort mode to be used in sorting</param>
            Public Sub Sort(Optional ByVal mode As SortModes = 0)

                ' Descending uses CompareTo, which puts the highest score first. Ascending uses
                ' ReverseComparer, which puts the lowest first. List.Sort is unstable, so equal
                ' scores can swap places on each Add.
                Select Case mode
                    Case SortModes.Ascending
                        _internalList.Sort(New ScoreElement.ReverseComparer)
                    Case SortModes.Descending
                        _internalList.Sort()
                    Case Else
                        'Nothing to do
                End Select

            End Sub

            ''' <summary>Removes an item, does not resort the resulting collection</summary>
            ''' <param name="item">Item to be removed</param>
            Public Sub Remove(ByVal item As T, Optional ByVal RemoveAllInstances As Boolean = True)
                ' Loops over a copy, so removing inside the loop is allowed.
                For Each e As ScoreElement In _internalList.ToArray()
                    If e.Element.Equals(item) Then
                        _internalList.Remove(e)
                        If Not RemoveAllInstances Then Exit For
                    End If
                Next
            End Sub

            ''' <summary>Removes an item at specified index, does not resort the resulting list</summary>
            ''' <param name="index">Index to remove</param>
            ''' <exception cref="IndexOutOfRangeException">Raised if index is less than 0 or more than length of array</exception>
            Public Sub RemoveAt(ByVal index As Integer)

                'Check indexes
                If index >= 0 And index < _internalList.Count Then _internalList.RemoveAt(index) Else Throw New IndexOutOfRangeException

            End Sub

            ''' <summary>Returns element at index</summary>
            ''' <param name="index">Current index to be read or changed</param>
            ''' <value>Element at at specified index</value>
            ''' <returns>Element at specified index</returns>
            Default Public Property Item(ByVal index As Integer) As T
                Get
                    Return _internalList(index).Element
                End Get
                Set(value As T)
                    _internalList(index).Element = value
                End Set
            End Property

            ''' <summary>Returns the score value of element_item Or 0 if item not found</summary>
            ''' <param name="element_item">Item to be found</param>
            ''' <value>Score value to be set for item</value>
            ''' <returns>Score associated with the item</returns>
            Default Public Property Item(ByVal element_item As T) As Single
                Get
                    ' Returns the first match's score. A missing element gives 0, the same as a
                    ' real score of 0.
                    For Each e As ScoreElement In _internalList
                        If e.Element.Equals(element_item) Then Return e.Score
                    Next

                    Return 0
                End Get
                Set(value As Single)
                    For Each e As ScoreElement In _internalList
                        ' Sets every matching element and does not re-sort.
                        If e.Element.Equals(element_item) Then e.Score = value
                    Next
                End Set
            End Property

            ''' <summary>Returns the score at specified index</summary>
            ''' <param name="index">Element to be retrieved</param>
            ''' <returns>Score value associated with element at index</returns>
            Public Function GetScoreAtIndex(ByVal index As Integer) As Single
                Return _internalList(index).Score
            End Function

            ''' <summary>Returns the item at specified index</summary>
            ''' <param name="index">Index of item to be retrieved</param>
            ''' <returns>Item at index</returns>
            ''' <remarks>Intended for internal use</remarks>
            Public Function GetItemAtIndex(ByVal index As Integer) As T
                Return _internalList(index).Element
            End Function

            ''' <summary>
            ''' Sets the score value of the element at index
            ''' </summary>
            ''' <param name="index">Index of element whose score is to be set</param>
            ''' <param name="score">Score associate with the item</param>
            ''' <exception cref="IndexOutOfRangeException">Raised if index is less than 0 or more than length of array</exception>
            Public Sub SetElementScore(ByVal index As Integer, ByVal score As Single)

                If index >= 0 And index < _internalList.Count Then _internalList(index).Score = score Else Throw New IndexOutOfRangeException

            End Sub

            ''' <summary>Returns List(Of T) from the same collection</summary>
            ''' <returns>Current list minus scores</returns>
            ''' <remarks>Useful for passing data without scores, does not cast between types</remarks>
            Public Function ToList() As List(Of T)
                Dim nList As New List(Of T)
                For Each element In _internalList
                    nList.Add(element.Element)
                Next
                Return nList
            End Function

            ''' <summary>ScoreElement stores a score for each element in a ScoreCollection and implements basic sorting functions</summary>
            Public Class ScoreElement
                Implements IComparable(Of ScoreElement)

                Public Property Score As Single

                Public Property Element As T

                Public Overrides Function ToString() As String
                    Return Element.ToString & ", " & Score.ToString
                End Function

                ''' <summary>
                ''' Compares the other score to this one, so scores 3 and 7 sort as 7, 3.
                ''' </summary>
                Public Function CompareTo(ByVal other As ScoreElement) As Integer Implements System.IComparable(Of ScoreElement).CompareTo
                    Return other.Score.CompareTo(Me.Score)
                End Function

                Public Class ReverseComparer
                    Implements IComparer(Of ScoreElement)

                    Public Function Compare(ByVal x As ScoreElement, ByVal y As ScoreElement) As Integer Implements IComparer(Of ScoreElement).Compare
                        Return x.Score.CompareTo(y.Score)
                    End Function

                End Class
            End Class

            ''' <summary>Allows enumeration of collection items</summary>
            Public Class ScoreElementEnumerator
                Implements IEnumerator(Of T)

                ''' <summary>
                ''' Enumerates the live list. Changes made during enumeration are not detected.
                ''' </summary>
                Private _internalList As List(Of ScoreElement)
                Private _index As Integer = -1

                Public Sub New(ByVal scoreList As List(Of ScoreElement))
                    _internalList = scoreList
                End Sub

                Public ReadOnly Property Current As T Implements System.Collections.Generic.IEnumerator(Of T).Current
                    Get
                        Return _internalList(_index).Element
                    End Get
                End Property

                Private ReadOnly Property Current1() As Object Implements System.Collections.IEnumerator.Current
                    Get
                        Return _internalList(_index).Element
                    End Get
                End Property

                Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                    _index += 1
                    ' Returns False once the index passes the last element.
                    Return _index < _internalList.Count
                End Function

                Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                    _index = -1
                End Sub

                Private disposedValue As Boolean

                Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
                    If Not Me.disposedValue Then

                    End If
                    Me.disposedValue = True
                End Sub

                Public Overloads Sub Dispose() Implements IDisposable.Dispose
                    Dispose(True)
                    GC.SuppressFinalize(Me)
                End Sub

            End Class

            Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of T) Implements System.Collections.Generic.IEnumerable(Of T).GetEnumerator
                Return New ScoreElementEnumerator(_internalList)
            End Function

            Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
                ' The untyped enumerator yields T, the same as the typed one.
                Return Me.GetEnumerator()
            End Function
        End Class

        ''' <summary>
        ''' An untyped view that lets collections of different T share one dictionary and be saved.
        ''' </summary>
        Public Interface IGameCollection

            Function GetAverageScore() As Single

            Function ToXML() As String

            Sub Add(ByVal element As Object, ByVal score As Single)

        End Interface

        ''' <summary>
        ''' Descending is 0, the default.
        ''' </summary>
        Public Enum SortModes
            Descending
            Ascending
        End Enum

    End Class
End Class
