' Stand-in for SlimDX, the DirectX 9 wrapper, which cannot be had here: the shared
' pieces of the SlimDX namespace (disposable base, memory stream, vectors, the 2D part
' of a matrix, a float colour). Only the members the game calls.
Imports System.Drawing
Imports System.IO

Namespace SlimDX

    ''' <summary>Base of every wrapped object: Dispose once, then Disposed is True.</summary>
    Public MustInherit Class ComObject
        Implements IDisposable

        Private _disposed As Boolean

        Public ReadOnly Property Disposed As Boolean
            Get
                Return _disposed
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            OnDispose()
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>Frees what the object holds; called once by Dispose.</summary>
        Protected Overridable Sub OnDispose()
        End Sub
    End Class

    ''' <summary>A stream over memory, as images are handed out.</summary>
    Public Class DataStream
        Inherits MemoryStream

        Public Sub New()
        End Sub

        Public Sub New(buffer As Byte())
            MyBase.New(buffer)
        End Sub
    End Class

    Public Structure Vector2
        Public X As Single
        Public Y As Single

        Public Sub New(x As Single, y As Single)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    Public Structure Vector3
        Public X As Single
        Public Y As Single
        Public Z As Single

        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
    End Structure

    ''' <summary>
    ''' A 4x4 matrix for row vectors (v * M). Only the 2D affine part (M11, M12, M21, M22,
    ''' M41, M42) is ever computed here.
    ''' </summary>
    Public Structure Matrix
        Public M11 As Single, M12 As Single, M13 As Single, M14 As Single
        Public M21 As Single, M22 As Single, M23 As Single, M24 As Single
        Public M31 As Single, M32 As Single, M33 As Single, M34 As Single
        Public M41 As Single, M42 As Single, M43 As Single, M44 As Single

        Public Shared ReadOnly Property Identity As Matrix
            Get
                Return Affine(1, 0, 0, 1, 0, 0)
            End Get
        End Property

        ''' <summary>
        ''' Scale about scalingCenter (the scale axes turned by scalingRotation), then rotate
        ''' by rotation (radians) about rotationCenter, then move by translation.
        ''' </summary>
        Public Shared Function Transformation2D(scalingCenter As Vector2, scalingRotation As Single, scaling As Vector2,
                                                rotationCenter As Vector2, rotation As Single, translation As Vector2) As Matrix
            Dim m As Matrix = Affine(1, 0, 0, 1, -scalingCenter.X, -scalingCenter.Y)
            m = Multiply2D(m, Rotation2D(-scalingRotation))
            m = Multiply2D(m, Affine(scaling.X, 0, 0, scaling.Y, 0, 0))
            m = Multiply2D(m, Rotation2D(scalingRotation))
            m = Multiply2D(m, Affine(1, 0, 0, 1, scalingCenter.X - rotationCenter.X, scalingCenter.Y - rotationCenter.Y))
            m = Multiply2D(m, Rotation2D(rotation))
            Return Multiply2D(m, Affine(1, 0, 0, 1, rotationCenter.X + translation.X, rotationCenter.Y + translation.Y))
        End Function

        Friend Shared Function Affine(m11 As Single, m12 As Single, m21 As Single, m22 As Single, dx As Single, dy As Single) As Matrix
            Dim m As New Matrix
            m.M11 = m11 : m.M12 = m12
            m.M21 = m21 : m.M22 = m22
            m.M41 = dx : m.M42 = dy
            m.M33 = 1 : m.M44 = 1
            Return m
        End Function

        Private Shared Function Rotation2D(angle As Single) As Matrix
            Dim c As Single = CSng(Math.Cos(angle)), s As Single = CSng(Math.Sin(angle))
            Return Affine(c, s, -s, c, 0, 0)
        End Function

        ''' <summary>a then b, for the 2D affine part.</summary>
        Friend Shared Function Multiply2D(a As Matrix, b As Matrix) As Matrix
            Return Affine(a.M11 * b.M11 + a.M12 * b.M21, a.M11 * b.M12 + a.M12 * b.M22,
                          a.M21 * b.M11 + a.M22 * b.M21, a.M21 * b.M12 + a.M22 * b.M22,
                          a.M41 * b.M11 + a.M42 * b.M21 + b.M41, a.M41 * b.M12 + a.M42 * b.M22 + b.M42)
        End Function
    End Structure

    ''' <summary>A colour with components from 0 to 1.</summary>
    Public Structure Color4
        Public Alpha As Single
        Public Red As Single
        Public Green As Single
        Public Blue As Single

        Public Sub New(color As Color)
            Alpha = color.A / 255.0F
            Red = color.R / 255.0F
            Green = color.G / 255.0F
            Blue = color.B / 255.0F
        End Sub

        Public Function ToColor() As Color
            Return Color.FromArgb(ToByte(Alpha), ToByte(Red), ToByte(Green), ToByte(Blue))
        End Function

        Private Shared Function ToByte(v As Single) As Integer
            Return CInt(Math.Max(0.0F, Math.Min(1.0F, v)) * 255)
        End Function

        Public Shared Widening Operator CType(color As Color) As Color4
            Return New Color4(color)
        End Operator
    End Structure

End Namespace
