''' <summary>
''' Produces pseudo-random numbers from four 32-bit state words that are shifted and xored on each
''' draw. The constructor seeds the state from a clock-seeded Random. Every public method draws
''' through GenerateRandom. The integer overloads store what they return in LastResult. NextNormal
''' makes normal values two at a time and keeps the second for the next call.
''' </summary>
Public Class CMWC
    Dim x As UInteger = 123456789, y As UInteger = 362436069, _
        z As UInteger = 521288629, w As UInteger = 88675123, _
        fraction As Double = 1.0 / (UInteger.MaxValue + 1.0)

    Public Property LastResult As Integer

    Sub New()
        ' Masking the tick count with Integer.MaxValue keeps the seed non-negative, so CInt cannot
        ' overflow.
        Dim r As New Random(CInt((Date.Now().Ticks And Integer.MaxValue)))
        x = r.Next
        y = r.Next
        z = r.Next
        w = r.Next
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Public Function NextDouble() As Double
        Return GenerateRandom() * fraction
    End Function

    <System.Diagnostics.DebuggerStepThrough()>
    Public Function [Next]() As Integer
        ' Shifting the unsigned word right by one leaves 31 bits, so the value always fits a
        ' non-negative Integer.
        Return CInt(GenerateRandom() >> 1)
    End Function

    <System.Diagnostics.DebuggerStepThrough()>
    Public Function [Next](ByVal maxValue As Integer) As Integer
        LastResult = [Next](0, maxValue)
        Return LastResult
    End Function

    <System.Diagnostics.DebuggerStepThrough()>
    Private Function GenerateRandom() As UInteger
        Dim t As UInteger = 0
        t = x Xor (x << 11)
        x = y
        y = z
        z = w
        w = w Xor (w >> 19) Xor (t Xor (t >> 8))
        Return w
    End Function

    <System.Diagnostics.DebuggerStepThrough()>
    Public Function [Next](ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
        ' The range is inclusive at both ends. For minValue 1 and maxValue 6, 6 * NextDouble() + 1
        ' lies in [1, 7), so Floor gives 1 to 6.
        LastResult = CInt(Math.Min(Math.Floor((maxValue - minValue + 1) * NextDouble() + minValue), maxValue))
        If LastResult < minValue Then
            LastResult = minValue
        ElseIf LastResult > maxValue Then
            LastResult = maxValue
        End If
        Return LastResult
    End Function

    Private Function Trunc(value As Double) As Double
        If value < 0 Or value > 1 Then
            Return NextNormal(0.0, [Double].NaN)
        End If
        Return value
    End Function

    ''' <summary>
    ''' CacheFilled marks whether CachedNormal holds the spare value from the last pair.
    ''' </summary>
    Dim CachedNormal As Double = 0, CacheFilled As Boolean = False, default_stdev As Double = (1 / (2 * Math.PI))

    <System.Diagnostics.DebuggerStepThrough()>
    Public Function NextNormal(Optional ByVal mean As Double = 0.0, Optional ByVal stdev As Double = [Double].NaN) As Double
        If CacheFilled Then
            CacheFilled = False
            Return CachedNormal
        End If
        If Double.IsNaN(stdev) Then stdev = default_stdev

        Dim A As Double
        Dim N1 As Double
        Dim N2 As Double
        ' Uniform points are drawn in the square until one falls strictly inside the unit circle
        ' and off the origin, so Log(A) is finite and negative.
        Do
            N1 = (2.0R * NextDouble()) - 1.0R
            N2 = (2.0R * NextDouble()) - 1.0R
            A = (N1 * N1) + (N2 * N2)
        Loop While (A >= 1.0R Or A = 0.0R)
        A = Math.Sqrt(-2.0R * Math.Log(A) / A)

        CachedNormal = Trunc(mean + (stdev * N1 * A))
        CacheFilled = True

        Return Trunc(mean + (stdev * N2 * A))
    End Function
End Class
