''' <summary>
''' Data-free marker attribute that its usage setting restricts to classes only.
''' </summary>
<AttributeUsage(AttributeTargets.Class)> _
Public Class InitialStateAttribute
    Inherits Attribute
End Class
