' Stand-in for the LIMS business layer's base DTO types, the session and the DTOs with members that callers use.
Imports System.Linq.Expressions
Imports RnD.Common.Interfaces
Imports RnD.Common.Enums

Namespace RnD.Common.Interfaces
    Public Interface IBaseDTO
        Property TypeName As String
    End Interface

    Public Class BaseDTO
        Implements IBaseDTO
        Public Sub New()
            TypeName = Me.GetType().Name
        End Sub
        Public Property TypeName As String Implements IBaseDTO.TypeName
    End Class
End Namespace

Namespace RnD.Common
    Public Class Utils
        Public Shared Function GetPropertyName(Of T, TProperty)(aProperty As Expression(Of Func(Of T, TProperty))) As String
            Return DirectCast(aProperty.Body, MemberExpression).Member.Name
        End Function
    End Class
End Namespace

Namespace RnD.Common.Utilities
    Public Class CustomKeyValuePair(Of TKey, TValue)
        Public Property Key As TKey
        Public Property Value As TValue
    End Class
End Namespace

Namespace RnD.Common.Enums
    Public Enum ThreeState
        No
        Yes
    End Enum

    Public Enum ScCreatePg
        RC
        TV
        ST
    End Enum

    Public Class EnumConverter
        Public Shared Function ConvertScCreatePg(aValue As String) As ScCreatePg
            Return [Enum].Parse(GetType(ScCreatePg), aValue, True)
        End Function
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces
    Public Interface ISession
        ReadOnly Property Task As SessionTask
        ReadOnly Property User As SessionUser
    End Interface
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class DataLanguageDTO : Inherits BaseDTO
        Public Property Id As String
        Public Property Description As String
    End Class

    Public Class InfoFieldFullDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property IsMandatory As ThreeState
        Public Property InfoFieldValue As String
    End Class

    Public Class InfoCardFullDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property InfoFields As New List(Of InfoFieldFullDTO)
    End Class

    Public Class ParameterGroupFullDTO : Inherits BaseDTO
        Public Property Id As Decimal?
    End Class

    Public Class SampleFullDTO : Inherits SampleHeaderDTO
        Public Property ParameterGroups As New List(Of ParameterGroupFullDTO)
        Public Property InfoCards As New List(Of InfoCardFullDTO)
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Interspec.Model
    Public Class UnitDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property ShortDescription As String
        Public Property Description As String
    End Class
End Namespace
