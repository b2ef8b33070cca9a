''' <summary>
''' The random generator and the path finder's grid, as the game uses them.
''' </summary>
Public Class RandomAndPathTests

    <Fact>
    Public Sub NextWithBoundsStaysInsideThemAndReachesBoth()
        Dim r As New CMWC()
        Dim seen As New HashSet(Of Integer)
        For i = 1 To 2000
            Dim v = r.Next(1, 6)
            Assert.InRange(v, 1, 6)
            seen.Add(v)
        Next
        Assert.Equal(6, seen.Count)
        Assert.Equal(3, r.Next(3, 3))
        Assert.Equal(3, r.LastResult)
    End Sub

    <Fact>
    Public Sub NextDoubleStaysBelowOne()
        Dim r As New CMWC()
        For i = 1 To 2000
            Assert.InRange(r.NextDouble(), 0.0, 0.9999999999)
        Next
    End Sub

    <Fact>
    Public Sub HeapPopsLowestPriorityFirst()
        Dim q As New PathFinder.HeapPriorityQueue()
        q.Push("c", 30)
        q.Push("a", 10)
        q.Push("d", 40)
        q.Push("b", 20)
        Dim order As New List(Of String)
        While q.Count > 0
            order.Add(CStr(q.Pop()))
        End While
        Assert.Equal({"a", "b", "c", "d"}, order.ToArray())
    End Sub

    <Fact>
    Public Sub CollisionIsDisabledOverTheRectAndAnEdgeCellAndEnabledAgain()
        Dim p As New PathFinder With {.GridDivider = 10, .CollisionGrid = New Byte(9, 9) {}}
        p.DisableCollision(New Rectangle(20, 20, 20, 20))
        Assert.Equal(255, p.CollisionGrid(1, 1))
        Assert.Equal(255, p.CollisionGrid(4, 4))
        Assert.Equal(0, p.CollisionGrid(5, 5))
        Assert.Equal(0, p.CollisionGrid(0, 0))
        p.EnableCollision(New Rectangle(20, 20, 20, 20))
        Assert.Equal(0, p.CollisionGrid(2, 2))
    End Sub
End Class
