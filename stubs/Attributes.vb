' Stands in for the Small Basic host's library: the attributes that mark what Small Basic programs see.

''' <summary>Marks a type whose public members Small Basic programs call.</summary>
<AttributeUsage(AttributeTargets.Class)>
Public NotInheritable Class SmallBasicTypeAttribute
    Inherits Attribute
End Class

''' <summary>Keeps a type or member out of the editor's completion list.</summary>
<AttributeUsage(AttributeTargets.All)>
Public NotInheritable Class HideFromIntellisenseAttribute
    Inherits Attribute
End Class

Namespace Internal
    ''' <summary>Work handed to the graphics window's thread, whose result comes back.</summary>
    Public Delegate Function InvokeHelperWithReturn() As Object
End Namespace
