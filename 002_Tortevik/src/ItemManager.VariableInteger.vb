' VariableInteger holds an integer that is either fixed when built or drawn once from RND between
' a stored minimum and maximum, and its operators let that number take part in Integer and Single
' arithmetic and comparisons without being unwrapped first. A ranged instance keeps _value at 0
' until CreateValue runs, and after the first draw CreateValue does not change it again. The fixed
' constructor marks the number as already drawn, so CreateValue never replaces it. Item's part
' here gives its constructors, which fill the name and plural name and optionally add properties
' and distribution rules, and declares its fields, most of them tagged with the Save attribute.
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
Imports System.ComponentModel

Partial Public Class ItemManager


    Partial Public Class VariableInteger

#Region "Properties"
        ''' <summary>
        ''' Stays 0 until CreateValue draws it for a ranged instance; the fixed constructor sets it
        ''' directly.
        ''' </summary>
        Private _value As Integer = 0

        ''' <summary>
        ''' Bounds handed to RND.Next when CreateValue draws; the fixed constructor sets both to the
        ''' same number.
        ''' </summary>
        Private _min As Integer = 0
        Private _max As Integer = 1
        ''' <summary>
        ''' Once True, CreateValue keeps the current _value; the fixed constructor starts it True so
        ''' a fixed number is never redrawn.
        ''' </summary>
        Private _created As Boolean = False

        Public ReadOnly Property MinValue As Integer
            Get
                Return _min
            End Get
        End Property
        Public ReadOnly Property MaxValue As Integer
            Get
                Return _max
            End Get
        End Property
#End Region

#Region "Overrides"
        ''' <summary>
        ''' Widening, so a VariableInteger can be passed wherever a Single is expected without a
        ''' cast; the number comes from Value through Convert.ToSingle.
        ''' </summary>
        Public Shared Widening Operator CType(ByVal vi As VariableInteger) As Single
            Return Convert.ToSingle(vi.Value)
        End Operator

        'int
        Public Shared Operator +(ByVal vi As VariableInteger, ByVal i As Integer) As Integer
            Return vi.Value + i
        End Operator
        ''' <summary>
        ''' In this group only + and - accept the Integer on either side; every other operator needs
        ''' the VariableInteger on the left.
        ''' </summary>
        Public Shared Operator +(ByVal i As Integer, ByVal vi As VariableInteger) As Integer
            Return i + vi.Value
        End Operator
        Public Shared Operator -(ByVal vi As VariableInteger, ByVal i As Integer) As Integer
            Return vi.Value - i
        End Operator
        Public Shared Operator -(ByVal i As Integer, ByVal vi As VariableInteger) As Integer
            Return i - vi.Value
        End Operator
        Public Shared Operator /(ByVal vi As VariableInteger, ByVal i As Integer) As Integer
            ' The Double quotient is converted back to Integer by rounding to the nearest even
            ' number, so 7 / 2 gives 4 and 5 / 2 gives 2; a divisor of 0 yields Infinity, whose
            ' conversion throws OverflowException.
            Return vi.Value / i
        End Operator
        ''' <summary>Whole division, dropping the remainder: 7 \ 2 gives 3.</summary>
        Public Shared Operator \(ByVal vi As VariableInteger, ByVal i As Integer) As Integer
            ' A divisor of 0 throws DivideByZeroException here instead of going through a Double.
            Return vi.Value \ i
        End Operator
        Public Shared Operator *(ByVal vi As VariableInteger, ByVal i As Integer) As Integer
            Return vi.Value * i
        End Operator
        Public Shared Operator >(ByVal vi As VariableInteger, ByVal i As Integer) As Boolean
            Return vi.Value > i
        End Operator
        Public Shared Operator <(ByVal vi As VariableInteger, ByVal i As Integer) As Boolean
            Return vi.Value < i
        End Operator
        Public Shared Operator >=(ByVal vi As VariableInteger, ByVal i As Integer) As Boolean
            Return vi.Value >= i
        End Operator
        Public Shared Operator <=(ByVal vi As VariableInteger, ByVal i As Integer) As Boolean
            Return vi.Value <= i
        End Operator
        ''' <summary>
        ''' VB requires = and &lt;&gt; to be declared as a pair, as it does &gt; with &lt; and &gt;=
        ''' with &lt;=; only Value is compared, so min, max and whether it was drawn play no part.
        ''' </summary>
        Public Shared Operator =(ByVal vi As VariableInteger, ByVal i As Integer) As Boolean
            Return vi.Value = i
        End Operator
        Public Shared Operator <>(ByVal vi As VariableInteger, ByVal i As Integer) As Boolean
            Return vi.Value <> i
        End Operator

        'VI
        Public Shared Operator +(ByVal vi As VariableInteger, ByVal i As VariableInteger) As Integer
            ' A Nothing operand in this group throws NullReferenceException as soon as its Value
            ' is read.
            Return vi.Value + i.Value
        End Operator
        Public Shared Operator -(ByVal vi As VariableInteger, ByVal i As VariableInteger) As Integer
            Return vi.Value - i.Value
        End Operator
        Public Shared Operator /(ByVal vi As VariableInteger, ByVal i As VariableInteger) As Integer
            ' Same rounding as Integer division above: values 9 and 4 give 2.25, which converts to
            ' 2.
            Return vi.Value / i.Value
        End Operator
        Public Shared Operator *(ByVal vi As VariableInteger, ByVal i As VariableInteger) As Integer
            Return vi.Value * i.Value
        End Operator
        Public Shared Operator >(ByVal vi As VariableInteger, ByVal i As VariableInteger) As Boolean
            Return vi.Value > i.Value
        End Operator
        Public Shared Operator <(ByVal vi As VariableInteger, ByVal i As VariableInteger) As Boolean
            Return vi.Value < i.Value
        End Operator
        Public Shared Operator >=(ByVal vi As VariableInteger, ByVal i As VariableInteger) As Boolean
            Return vi.Value >= i.Value
        End Operator
        Public Shared Operator <=(ByVal vi As VariableInteger, ByVal i As VariableInteger) As Boolean
            Return vi.Value <= i.Value
        End Operator
        Public Shared Operator =(ByVal vi As VariableInteger, ByVal i As VariableInteger) As Boolean
            Return vi.Value = i.Value
        End Operator
        Public Shared Operator <>(ByVal vi As VariableInteger, ByVal i As VariableInteger) As Boolean
            Return vi.Value <> i.Value
        End Operator

        'single
        Public Shared Operator +(ByVal vi As VariableInteger, ByVal i As Single) As Single
            ' The result is a Single, so fractions survive: a Value of 3 plus 0.5 gives 3.5.
            Return vi.Value + i
        End Operator
        Public Shared Operator +(ByVal i As Single, ByVal vi As VariableInteger) As Single
            Return i + vi.Value
        End Operator
        Public Shared Operator -(ByVal vi As VariableInteger, ByVal i As Single) As Single
            Return vi.Value - i
        End Operator
        Public Shared Operator -(ByVal i As Single, ByVal vi As VariableInteger) As Single
            Return i - vi.Value
        End Operator
        Public Shared Operator /(ByVal vi As VariableInteger, ByVal i As Single) As Single
            ' Single division does not throw on a zero divisor; it gives Infinity, or NaN when
            ' Value is also 0.
            Return vi.Value / i
        End Operator
        Public Shared Operator *(ByVal vi As VariableInteger, ByVal i As Single) As Single
            Return vi.Value * i
        End Operator
        Public Shared Operator >(ByVal vi As VariableInteger, ByVal i As Single) As Boolean
            Return vi.Value > i
        End Operator
        Public Shared Operator <(ByVal vi As VariableInteger, ByVal i As Single) As Boolean
            Return vi.Value < i
        End Operator
        Public Shared Operator >=(ByVal vi As VariableInteger, ByVal i As Single) As Boolean
            Return vi.Value >= i
        End Operator
        Public Shared Operator <=(ByVal vi As VariableInteger, ByVal i As Single) As Boolean
            Return vi.Value <= i
        End Operator
        ''' <summary>
        ''' Exact equality, true only when the Single holds exactly the same number as Value.
        ''' </summary>
        Public Shared Operator =(ByVal vi As VariableInteger, ByVal i As Single) As Boolean
            Return vi.Value = i
        End Operator
        Public Shared Operator <>(ByVal vi As VariableInteger, ByVal i As Single) As Boolean
            Return vi.Value <> i
        End Operator

        ''' <summary>
        ''' Draws at most once per instance: a second call, or any call on a fixed instance, leaves
        ''' _value as it is, so a ranged value must be drawn before it is relied on.
        ''' </summary>
        Public Sub CreateValue()
            If Not _created Then
                _value = RND.Next(_min, _max)
                _created = True
            End If
        End Sub

        ''' <summary>
        ''' Reads the field directly, so a ranged instance that was never drawn prints 0.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return _value.ToString
        End Function
#End Region

        ''' <summary>
        ''' Leaves _created False so nothing is drawn until CreateValue; min and max are stored
        ''' exactly as given.
        ''' </summary>
        Public Sub New(ByVal min As Integer, ByVal max As Integer)
            _min = min
            _max = max
        End Sub
        ''' <summary>
        ''' Min, max and value all equal the fixed number, and _created starts True so CreateValue
        ''' cannot redraw it.
        ''' </summary>
        Public Sub New(ByVal fixed As Integer)
            _value = fixed
            _min = fixed
            _max = fixed
            _created = True
        End Sub
    End Class

    Public Partial Class Item

#Region "Instance"
        ''' <summary>
        ''' Leaves every property at its declared default.
        ''' </summary>
        Public Sub New()
        End Sub
        Public Sub New(ByVal name As String, ByVal pluralName As String)
            Me.Name = name
            Me.PluralName = pluralName

        End Sub
        Public Sub New(ByVal name As String, ByVal pluralName As String, ByVal properties As List(Of ItemProperty))
            Me.Name = name
            Me.PluralName = pluralName

            ' Each property goes through AddProperty rather than a direct list add; a Nothing list
            ' throws when For Each begins.
            For Each prop As ItemProperty In properties
                AddProperty(prop)
            Next
        End Sub
        Public Sub New(ByVal name As String, ByVal pluralName As String, ByVal properties As List(Of ItemProperty), ByVal rules As List(Of ItemDistributionRule))
            Me.Name = name
            Me.PluralName = pluralName

            For Each prop As ItemProperty In properties
                AddProperty(prop)
            Next
            ' Rules are appended straight to DistributionRules, which already exists because
            ' property initialisers run before the constructor body.
            For Each rule As ItemDistributionRule In rules
                DistributionRules.Add(rule)
            Next

        End Sub

#Region "Values"

        <Save()> _
        Public Property NoiseOnUse As MapManager.Loudness

        ''' <summary>
        ''' Carries no Save attribute, as do Durability, MaxDurability, TempOriginalLocation,
        ''' SourceCollection and DistributionRules.
        ''' </summary>
        Public Property OriginalLocation As LocationManager.Location

        <Save()> _
        Public Property IsTaskItem As Boolean = False

        <Save()> _
        Public Property Stacks As Boolean = False

        <Save()> _
        Public Property Quantity As Integer = 0
        ''' <summary>
        ''' Custom name given to that item
        ''' </summary>
        <Save()> _
        Public Property Name As String = ""

        <Save()> _
        Public Property PluralName As String = ""

        <Save()> _
        Public Property UniqueKey As String = ""

        <Save()> _
        Public Property ItemWeight As GameItemWeights

        <Save()> _
        Public Property ItemValue As GameItemValues

        ''' <summary>
        ''' Being VariableIntegers, durability can be a fixed number or a range that stays 0 until
        ''' CreateValue draws it.
        ''' </summary>
        Public Property Durability As VariableInteger
        Public Property MaxDurability As VariableInteger

        ''' <summary>
        ''' What type of visibility this instance is set as.
        ''' </summary>
        ''' <remarks>I don't know why I allowed for this, but here is the adding complexity to your game.</remarks>
        <Save()> _
        Public Property CurrentVisibility As ItemDistributionRule.GameItemVisibility

        <Save()> _
        Public Property SpecialUse As String = ""

        <Save()> _
        Public Property Modified As Boolean = False

        <Save()> _
        Public Property Temporary As Boolean = False

        <Save()> _
        Public Property Destroyed As Boolean = False

        Public Property TempOriginalLocation As Integer = 0

        Public Property SourceCollection As ItemCollection

        ''' <summary>
        ''' Created with each instance, so the constructors can add rules without first creating the
        ''' list.
        ''' </summary>
        Public Property DistributionRules As New List(Of ItemDistributionRule)

        ''' <summary>
        ''' A private field rather than a property, yet still tagged Save; it starts at
        ''' GameItemTypes.None.
        ''' </summary>
        <Save()> Private _itemType As GameItemTypes = GameItemTypes.None

        <Save()> _
        Public Property IsFistWeapon As Boolean = False


        <Save()> _
        Public Property MarkForJunk As Boolean = False

        <Save()> _
         Public Property CannotBeJunked As Boolean = False

        <Save()> _
         Public Property IsSpecial As Boolean = False

        <Save()> _
         Public Property LoadoutGroups As New List(Of LocationManager.RaidActions)

        <Save()> _
         Public Property LoadoutQuantity As Integer = 0

        <Save()> _
         Public Property LoadoutAmmunitionType As WeaponProperties.AmmunitionTypes

        ''' <summary>
        ''' Defaults to Nothing, unlike the other strings here, which start empty.
        ''' </summary>
        <Save()> _
        Public Property InternalTextureName As String = Nothing
        <Save()> _
        Public Property IsEscapeGear As Boolean = False
        <Save()> _
        Public Property CannotBeEquipped As Boolean = False
        <Save()> _
        Public Property Thrown As Boolean = False

        <Save()> _
        Public Property Cloned As Boolean = False

        <Save()> _
        Public Property IgnoreForBarricades As Boolean = False

        ''' <summary>
        ''' Shared, so one string-keyed dictionary serves every Item instance rather than each
        ''' holding its own.
        ''' </summary>
        Private Shared typeLibrary As New Dictionary(Of String, Type)
#End Region

#End Region

    End Class
End Class
