Public Class PathFinder
    Public Class PathNode
        Public Location As Point
        Public GridLocation As Point
        Public Parent As PathNode = Nothing
        Public Blocked As Boolean
        Public h, f, g As Integer
    End Class

    ''' <summary>
    ''' DisableCollision writes 255 into cells and EnableCollision writes 0.
    ''' </summary>
    Public CollisionGrid As Byte(,)

    ''' <summary>
    ''' World units per grid cell. Must be nonzero.
    ''' </summary>
    Public GridDivider As Integer

    Dim NodeList As New List(Of Point)
    Dim OpenNodes As New HeapPriorityQueue
    ''' <summary>
    ''' Finds open nodes by grid key, since the heap cannot be searched.
    ''' </summary>
    Dim OpenNodesTracker As New Dictionary(Of String, PathNode)
    Dim ClosedNodes As New Dictionary(Of String, PathNode)

    Dim SourceNode As New PathNode
    Dim DestinationNode As New PathNode
    Dim CurrentNode As PathNode

    Private Class HeapPair
        Public Priority As Integer
        Public Value As Object

        Public Sub New()
        End Sub

        Public Sub New(ByVal NewPriority As Integer, ByVal NewValue As Object)
            SetVars(NewPriority, NewValue)
        End Sub

        Public Sub SetVars(ByVal NewPriority As Integer, ByVal NewValue As Object)
            Priority = NewPriority
            Value = NewValue
        End Sub
    End Class

    ''' <summary>
    ''' Binary min-heap in a list: the children of slot i sit at 2i+1 and 2i+2, and its parent at
    ''' (i-1)&gt;&gt;1. Pop returns the lowest priority, and equal priorities come out in no fixed
    ''' order.
    ''' </summary>
    Public Class HeapPriorityQueue
        Private m_Data As System.Collections.Generic.List(Of HeapPair)

        Public Sub New()
            MyBase.New()
            m_Data = New System.Collections.Generic.List(Of HeapPair)
        End Sub

        Public Sub Push(ByVal new_value As Object, ByVal new_priority As Integer)
            ' Put the new value at the end of the list.
            Dim child_position As Integer = m_Data.Count
            ' Placeholder slot. Larger parents shift down into the hole, and the new value is
            ' written once where the climb stops.
            m_Data.Add(New HeapPair(0, Nothing))

            ' Move the new value up the tree until we reach the
            ' top of the tree or the parent resides in a smaller branch.
            Dim parent_position As Integer
            Do While child_position > 0
                ' Calculate the parent position.
                parent_position = (child_position - 1) >> 1

                ' If the parent's value is smaller than the current child
                ' value, move the parent downward.
                If m_Data(parent_position).Priority <= new_priority Then Exit Do
                m_Data(child_position).SetVars( _
                    m_Data(parent_position).Priority, _
                    m_Data(parent_position).Value)

                ' Move to the parent's position.
                child_position = parent_position
            Loop

            ' m_Data(child_position) Is the new value's position.
            ' Save the new value here.
            m_Data(child_position).SetVars(new_priority, new_value)
        End Sub

        ''' <summary>
        ''' Throws on an empty queue, so callers must check Count first. Priority is stored as an
        ''' Integer and widened to Long here.
        ''' </summary>
        Public Function Pop(Optional ByRef priority As Long = 0) As Object
            Dim child_position As Integer
            Dim min_child_position As Integer

            ' The value to pop will be at the top of the heap.
            priority = m_Data(0).Priority
            Dim pop_value As Object = m_Data(0).Value

            ' Find a replacement value by removing the value.
            ' at the end of the list.
            Dim last_value As New HeapPair(m_Data(m_Data.Count - 1).Priority, _
                m_Data(m_Data.Count - 1).Value)
            If m_Data.Count > 0 Then
                m_Data.RemoveAt(m_Data.Count - 1)
            End If

            ' Consider replacement_position an empty position in the tree.
            Dim replacement_position As Integer = 0

            ' Move empty position down to a leaf.
            Do
                ' Find this position's children.
                child_position = (replacement_position << 1) + 1

                If child_position >= m_Data.Count Then
                    ' This node has no children. It's at a leaf.
                    ' Stop moving the empty position.
                    Exit Do
                End If

                ' See which child is smaller.
                Dim min_child As Integer = child_position + 1
                If min_child >= m_Data.Count Then
                    ' This node only has one child.
                    min_child_position = child_position
                ElseIf m_Data(child_position).Priority < m_Data(min_child).Priority Then
                    ' This node has two children, and the first is smaller.
                    min_child_position = child_position
                Else
                    ' This node has two children, and the second is smaller.
                    min_child_position = min_child
                End If

                ' See if the empty position is less than the smaller child.
                If last_value.Priority <= m_Data(min_child_position).Priority Then
                    ' The last_value fits in the empty position.
                    ' Stop moving the empty position.
                    Exit Do
                End If

                ' Move the smaller child up into the empty position.
                m_Data(replacement_position).SetVars( _
                    m_Data(min_child_position).Priority, _
                    m_Data(min_child_position).Value)

                ' Move the empty position down.
                replacement_position = min_child_position
            Loop

            ' Move the replacement value into the empty position.
            If m_Data.Count > 0 Then
                m_Data(replacement_position).SetVars( _
                    last_value.Priority, last_value.Value)
            End If

            Return pop_value
        End Function

        Public ReadOnly Property Count() As Integer
            Get
                Return m_Data.Count
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Scaled by 10 to match the straight step cost. Example: (2,3) to (5,1) is 3 + 2 = 5 cells,
    ''' giving a score of 50.
    ''' </summary>
    Private Function CalculateHeuristicScore(ByVal StartNode As PathNode, ByVal EndNode As PathNode) As Integer
        'Manhattan Method
        Dim score As Integer = Math.Abs(StartNode.GridLocation.X - EndNode.GridLocation.X)
        score += Math.Abs(StartNode.GridLocation.Y - EndNode.GridLocation.Y)
        Return (score * 10)
    End Function

    ''' <summary>
    ''' Example: grid (4,7) gives "4/7". These keys identify cells in the open and closed
    ''' dictionaries.
    ''' </summary>
    Private Function GenerateNodeKey(ByVal Node As PathNode) As String
        Dim str As New System.Text.StringBuilder
        Return str.Append(Node.GridLocation.X).Append("/").Append(Node.GridLocation.Y).ToString
    End Function

    ''' <summary>
    ''' Diagonal steps cost 14, about 10·√2. Every other offset, including non-adjacent ones, costs
    ''' 10.
    ''' </summary>
    Private Function CalculateGScore(ByVal ParentNode As PathNode, ByVal ChildNode As PathNode) As Integer
        Dim movedX As Integer = ParentNode.GridLocation.X - ChildNode.GridLocation.X
        Dim movedY As Integer = ParentNode.GridLocation.Y - ChildNode.GridLocation.Y
        If IsDiagonal(movedX, movedY) Then
            Return 14
        End If
        Return 10
    End Function

    ''' <summary>
    ''' Returns a new list and leaves SourceList unchanged.
    ''' </summary>
    Private Function RemoveFromList(ByVal SourceList As List(Of PathNode), ByVal RemoveNodesList As Dictionary(Of String, PathNode)) As List(Of PathNode)
        Dim ListOutput As New List(Of PathNode)
        For Each Node As PathNode In SourceList
            If Not RemoveNodesList.ContainsKey(GenerateNodeKey(Node)) Then
                ListOutput.Add(Node)
            End If
        Next
        Return ListOutput
    End Function

    ''' <summary>
    ''' Appends from CurrentNode back through its parents, so the destination comes first and the
    ''' root last. The list passed in is filled and returned.
    ''' </summary>
    Public Function ReconstructPath(ByVal CurrentNode As PathNode, ByVal NodeList As List(Of Point)) As List(Of Point)
        If Not CurrentNode Is Nothing Then
            NodeList.Add(CurrentNode.Location)
            NodeList = ReconstructPath(CurrentNode.Parent, NodeList)
        End If
        Return NodeList
    End Function

    Private Function IsDiagonal(ByVal x As Integer, ByVal y As Integer) As Boolean
        If (x = -1 And y = -1) Or
          (x = 1 And y = -1) Or
          (x = 1 And y = 1) Or
          (x = -1 And y = 1) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the node stored under n's grid key, or Nothing when the key is absent.
    ''' </summary>
    Private Function DoesNotHave(ByVal NodeList As Dictionary(Of String, PathNode), ByVal n As PathNode) As PathNode
        Dim RetNode As PathNode = Nothing
        If NodeList.TryGetValue(GenerateNodeKey(n), RetNode) Then
            Return RetNode
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' A* search from start to finish, both in world units, over the cells of CollisionGrid that
    ''' hold a non-zero value; a cell holding 0 is blocked. Steps go to the eight neighbouring cells.
    ''' Returns the corners of the cells walked, start first and finish last, or an empty list when
    ''' no way through exists. Each search needs a new PathFinder.
    ''' </summary>
    Public Function FindPath(ByVal start As Point, ByVal finish As Point) As List(Of Point)
        SourceNode = CreateNode(CInt(start.X / GridDivider), CInt(start.Y / GridDivider))
        DestinationNode = CreateNode(CInt(finish.X / GridDivider), CInt(finish.Y / GridDivider))
        SourceNode.h = CalculateHeuristicScore(SourceNode, DestinationNode)
        SourceNode.f = SourceNode.h
        OpenNodes.Push(SourceNode, SourceNode.f)
        OpenNodesTracker.Add(GenerateNodeKey(SourceNode), SourceNode)

        While OpenNodes.Count > 0
            CurrentNode = OpenNodes.Pop()
            Dim key As String = GenerateNodeKey(CurrentNode)
            ' A node pushed again with a better score leaves its older entry in the heap; that
            ' entry comes out after the node has been closed and is skipped.
            If ClosedNodes.ContainsKey(key) Then Continue While
            If CurrentNode.GridLocation = DestinationNode.GridLocation Then
                Dim path As List(Of Point) = ReconstructPath(CurrentNode, NodeList)
                path.Reverse()
                Return path
            End If
            OpenNodesTracker.Remove(key)
            ClosedNodes.Add(key, CurrentNode)

            For Each n As PathNode In RemoveFromList(GetNeighbours(CurrentNode), ClosedNodes)
                Dim g As Integer = CurrentNode.g + CalculateGScore(CurrentNode, n)
                Dim openNode As PathNode = DoesNotHave(OpenNodesTracker, n)
                If openNode Is Nothing Then
                    n.h = CalculateHeuristicScore(n, DestinationNode)
                    openNode = n
                    OpenNodesTracker.Add(GenerateNodeKey(n), n)
                ElseIf g >= openNode.g Then
                    Continue For
                End If
                openNode.Parent = CurrentNode
                openNode.g = g
                openNode.f = g + openNode.h
                OpenNodes.Push(openNode, openNode.f)
            Next
        End While
        Return NodeList
    End Function

    Private Function CreateNode(ByVal x As Integer, ByVal y As Integer) As PathNode
        Return New PathNode With {.GridLocation = New Point(x, y), .Location = New Point(x * GridDivider, y * GridDivider)}
    End Function

    ''' <summary>
    ''' The cells around the node that lie inside the grid and are not blocked.
    ''' </summary>
    Private Function GetNeighbours(ByVal node As PathNode) As List(Of PathNode)
        Dim res As New List(Of PathNode)
        For x = Math.Max(node.GridLocation.X - 1, 0) To Math.Min(node.GridLocation.X + 1, CollisionGrid.GetUpperBound(0))
            For y = Math.Max(node.GridLocation.Y - 1, 0) To Math.Min(node.GridLocation.Y + 1, CollisionGrid.GetUpperBound(1))
                If CollisionGrid(x, y) <> 0 And (x <> node.GridLocation.X Or y <> node.GridLocation.Y) Then res.Add(CreateNode(x, y))
            Next
        Next
        Return res
    End Function

    ''' <summary>
    ''' The rect is in world units. The range starts one cell before it and is clamped to the grid.
    ''' "/" is floating division, and the Integer conversion rounds half to even: with GridDivider
    ''' 10, X 25 gives 1.5 → 2 and Right 45 gives 4.5 → 4.
    ''' </summary>
    Public Sub DisableCollision(ByVal rect As Rectangle)
        Dim startX As Integer = Math.Max((rect.X / GridDivider) - 1, 0)
        Dim startY As Integer = Math.Max((rect.Y / GridDivider) - 1, 0)
        Dim endX As Integer = Math.Min((rect.Right / GridDivider), CollisionGrid.GetUpperBound(0))
        Dim endY As Integer = Math.Min((rect.Bottom / GridDivider), CollisionGrid.GetUpperBound(1))
        For i = startX To endX
            For j = startY To endY
                CollisionGrid(i, j) = 255
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writes 0 over the same range DisableCollision uses, so earlier cell values are not restored.
    ''' </summary>
    Public Sub EnableCollision(ByVal rect As Rectangle)
        Dim startX As Integer = Math.Max((rect.X / GridDivider) - 1, 0)
        Dim startY As Integer = Math.Max((rect.Y / GridDivider) - 1, 0)
        Dim endX As Integer = Math.Min((rect.Right / GridDivider), CollisionGrid.GetUpperBound(0))
        Dim endY As Integer = Math.Min((rect.Bottom / GridDivider), CollisionGrid.GetUpperBound(1))
        For i = startX To endX
            For j = startY To endY
                CollisionGrid(i, j) = 0
            Next
        Next
    End Sub

End Class
