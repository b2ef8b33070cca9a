Imports System.Runtime.CompilerServices

''' <summary>
''' Conversions of numbers and points to and from text, also usable as extension methods.
''' </summary>
Public Module Utility

    Private ReadOnly SmallNumbers() As String = {"zero", "one", "two", "three", "four", "five", "six", "seven", "eight", "nine", "ten",
        "eleven", "twelve", "thirteen", "fourteen", "fifteen", "sixteen", "seventeen", "eighteen", "nineteen"}
    Private ReadOnly Tens() As String = {"", "", "twenty", "thirty", "forty", "fifty", "sixty", "seventy", "eighty", "ninety"}

    ''' <summary>
    ''' The number with its English ordinal suffix: 1st, 2nd, 3rd, 4th, 11th, 12th, 13th, 21st.
    ''' </summary>
    Public Function ToOrdinal(n As Integer) As String
        Dim suffix As String = "th"
        If n Mod 100 < 11 Or n Mod 100 > 13 Then
            Select Case n Mod 10
                Case 1 : suffix = "st"
                Case 2 : suffix = "nd"
                Case 3 : suffix = "rd"
            End Select
        End If
        Return n.ToString & suffix
    End Function

    ''' <summary>
    ''' Reads a point back from the text Point.ToString writes, such as "{X=12,Y=7}".
    ''' </summary>
    <Extension>
    Public Function ToPoint(s As String) As Point
        Dim parts() As String = s.Trim("{"c, "}"c).Split(","c)
        Return New Point(CInt(parts(0).Split("="c)(1)), CInt(parts(1).Split("="c)(1)))
    End Function

    ''' <summary>
    ''' The number in English words, capitalised to start a sentence: 3 gives "Three", 42 gives
    ''' "Forty-two" and 115 gives "One hundred and fifteen".
    ''' </summary>
    <Extension>
    Public Function ToWord(n As Integer) As String
        Dim words As String = NumberToWords(n)
        Return Char.ToUpper(words(0)) & words.Substring(1)
    End Function

    Private Function NumberToWords(n As Long) As String
        If n < 0 Then Return "minus " & NumberToWords(-n)
        If n < 20 Then Return SmallNumbers(n)
        If n < 100 Then Return Tens(n \ 10) & If(n Mod 10 > 0, "-" & SmallNumbers(n Mod 10), "")
        If n < 1000 Then Return SmallNumbers(n \ 100) & " hundred" & If(n Mod 100 > 0, " and " & NumberToWords(n Mod 100), "")
        ' Thousands, millions and billions each name their multiple and go on with the rest.
        Dim scale As Long = 1000, scaleName As String = " thousand"
        If n >= 1000000000 Then
            scale = 1000000000 : scaleName = " billion"
        ElseIf n >= 1000000 Then
            scale = 1000000 : scaleName = " million"
        End If
        Dim rest As Long = n Mod scale
        Return NumberToWords(n \ scale) & scaleName & If(rest = 0, "", If(rest < 100, " and ", " ") & NumberToWords(rest))
    End Function

End Module
