Imports DralaRiaSuiteBackend
Namespace Global.RnDSuiteBackend.Controllers
''' <summary>
''' Plain data holder with two Boolean flags, one per description field, and no logic.
''' </summary>
Public Class NameValidator

    Public Property IsSameDescription As Boolean
    Public Property IsSameShortDescription As Boolean

End Class
End Namespace
