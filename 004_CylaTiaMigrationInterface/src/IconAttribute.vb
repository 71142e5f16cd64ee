''' <summary>
''' Names the small and large icon images for a wizard source class. Applies to classes only.
''' </summary>
<AttributeUsage(AttributeTargets.Class)> _
Public Class IconAttribute
    Inherits Attribute

    Public Property SmallIconName() As String
    Public Property LargeIconName() As String

End Class
