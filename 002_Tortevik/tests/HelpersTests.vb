''' <summary>
''' The helper functions and the path search over the collision grid.
''' </summary>
Public Class HelpersTests

    <Fact>
    Public Sub ClampAndLerpHoldToTheirBounds()
        ' Clamp takes the value, then the upper bound, then the lower: 120 becomes 100, -5 becomes
        ' 0, and 100 stays.
        Assert.Equal(100, HelperFunctions.Clamp(120, 100, 0))
        Assert.Equal(0, HelperFunctions.Clamp(-5, 100, 0))
        Assert.Equal(100, HelperFunctions.Clamp(100, 100, 0))
        Assert.Equal(0.4F, HelperFunctions.Clamp(0.4F, 0.5F, 0.0F))
        ' Lerp keeps its fraction within 0 to 1. A fraction of 1.5 gives the end, 255, and -1 from
        ' 255 to 0 gives the start, 255.
        Assert.Equal(127.5F, HelperFunctions.Lerp(0, 255, 0.5F))
        Assert.Equal(255.0F, HelperFunctions.Lerp(0, 255, 1.0F))
        Assert.Equal(255.0F, HelperFunctions.Lerp(0, 255, 1.5F))
        Assert.Equal(255.0F, HelperFunctions.Lerp(255, 0, -1.0F))
    End Sub

    <Fact>
    Public Sub NumbersBecomeOrdinalsAndWordsAndPointsComeBackFromText()
        ' 11, 12, 13 and 111 take th, while 21 and 102 follow their last digit.
        Dim ordinals = {1, 2, 3, 4, 11, 12, 13, 21, 102, 111}.Select(Function(n) Utility.ToOrdinal(n))
        Assert.Equal({"1st", "2nd", "3rd", "4th", "11th", "12th", "13th", "21st", "102nd", "111th"}, ordinals.ToArray)
        Assert.Equal("Zero", Utility.ToWord(0))
        Assert.Equal("Forty-two", 42.ToWord)
        Assert.Equal("One hundred and fifteen", Utility.ToWord(115))
        Assert.Equal("Two thousand and five", Utility.ToWord(2005))
        Assert.Equal("Three million two hundred thousand", Utility.ToWord(3200000))
        ' A Point's ToString text parses back to the same point, negative Y included.
        Assert.Equal(New Point(12, -7), New Point(12, -7).ToString.ToPoint)
    End Sub

    <Fact>
    Public Sub PathGoesAroundBlockedCellsAndIsEmptyWithNoWayThrough()
        ' A wall down column 2, open only at the bottom row, then closed there too.
        For Each wallHeight In {4, 5}
            ' Byte(4, 4) is a 5 by 5 grid. With GridDivider 10, pixel (x, y) is cell (x \ 10, y \
            ' 10), so the goal (40, 0) is cell (4, 0).
            Dim p As New PathFinder With {.GridDivider = 10, .CollisionGrid = New Byte(4, 4) {}}
            p.DisableCollision(New Rectangle(0, 0, 40, 40))
            For y = 0 To wallHeight - 1
                p.CollisionGrid(2, y) = 0
            Next
            Dim path = p.FindPath(New Point(0, 0), New Point(40, 0))
            If wallHeight = 5 Then
                Assert.Empty(path)
            Else
                Assert.Equal(New Point(0, 0), path.First)
                Assert.Equal(New Point(40, 0), path.Last)
                ' With row 4 still open, the only way past column 2 is cell (2, 4), which is pixel
                ' (20, 40).
                Assert.Contains(New Point(20, 40), path)
                Assert.All(path, Sub(pt) Assert.NotEqual(0, p.CollisionGrid(pt.X \ 10, pt.Y \ 10)))
            End If
        Next
    End Sub

End Class
