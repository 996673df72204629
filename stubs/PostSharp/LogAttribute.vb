' Stand-in for PostSharp.Patterns.Diagnostics: the Log aspect attribute; no weaving can be had, so it marks methods only.
Namespace PostSharp.Patterns.Diagnostics
    <AttributeUsage(AttributeTargets.All)>
    Public Class LogAttribute
        Inherits Attribute
    End Class
End Namespace
