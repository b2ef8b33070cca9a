''' <summary>
''' Memberless marker attribute allowed only on properties and fields.
''' </summary>
<AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field)> _
Public Class VisibleToItemEditor
    Inherits Attribute

End Class
