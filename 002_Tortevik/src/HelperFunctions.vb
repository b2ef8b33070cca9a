Imports System.Xml

''' <summary>
''' Small helpers used all over the game: clamping and blending numbers, building XML, forms and
''' keys.
''' </summary>
Public Module HelperFunctions

    ''' <summary>
    ''' Keeps value between min and max. Note the order: the upper bound comes first, so
    ''' Clamp(120, 100, 0) gives 100 and Clamp(-5, 100, 0) gives 0.
    ''' </summary>
    Public Function Clamp(Of T As IComparable)(value As T, max As T, min As T) As T
        If value.CompareTo(max) > 0 Then Return max
        If value.CompareTo(min) < 0 Then Return min
        Return value
    End Function

    ''' <summary>
    ''' The value a fraction t of the way from a to b. t is held to 0 to 1, so the result never
    ''' leaves the range: Lerp(0, 255, 0.5) gives 127.5 and Lerp(0, 255, 1.5) gives 255.
    ''' </summary>
    Public Function Lerp(a As Single, b As Single, t As Single) As Single
        Return a + (b - a) * Clamp(t, 1.0F, 0.0F)
    End Function

    ''' <summary>
    ''' Appends a child element named name, holding value as its text, and returns it.
    ''' </summary>
    Public Function AddNode(parent As XmlElement, name As String, Optional value As String = Nothing) As XmlElement
        Dim node As XmlElement = parent.OwnerDocument.CreateElement(name)
        If value IsNot Nothing Then node.InnerText = value
        parent.AppendChild(node)
        Return node
    End Function

    Public Sub AddAttribute(element As XmlElement, name As String, value As String)
        element.SetAttribute(name, value)
    End Sub

    ''' <summary>
    ''' Places the form in the middle of the primary screen's working area.
    ''' </summary>
    Public Sub CentreFormOnPrimaryScreen(f As Form)
        Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
        f.StartPosition = FormStartPosition.Manual
        f.Location = New Point(area.X + (area.Width - f.Width) \ 2, area.Y + (area.Height - f.Height) \ 2)
    End Sub

    Public Function DegreeToRadians(d As Single) As Single
        Return d * Math.PI / 180
    End Function

    ''' <summary>
    ''' A new key, different from every other: 32 hexadecimal digits.
    ''' </summary>
    Public Function GenerateUniqueKey() As String
        Return Guid.NewGuid.ToString("N")
    End Function

    ''' <summary>
    ''' Replaces every character that a file name may not hold with "_".
    ''' </summary>
    Public Function ToSafeFilenameString(s As String) As String
        For Each c In IO.Path.GetInvalidFileNameChars
            s = s.Replace(c, "_"c)
        Next
        Return s
    End Function

End Module
