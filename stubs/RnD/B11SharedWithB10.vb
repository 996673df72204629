' Stand-in for the LIMS business layer's parameter definition DTO as the info field specification grid gives it; B10 (parameter definitions) may declare it too: keep one.
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class ParameterDefinitionFullDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Description As String
    End Class
End Namespace
