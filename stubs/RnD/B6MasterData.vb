' Stand-in for the Interspec master data services of the business layer: regulations, component groups and functions, synonyms, allergens and specification types.
Imports RnD.BusinessLayer.Interfaces.Interspec.Model
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Interspec.Model
    Public Class RegulationDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Description As String
    End Class

    Public Class ComponentGroupDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Description As String
    End Class

    Public Class SynonymHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Description As String
    End Class

    Public Class SynonymFullDTO : Inherits SynonymHeaderDTO
    End Class

    Public Class SpecificationTypeDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Description As String
    End Class

    Public Class SpecificationTypeFullDTO : Inherits SpecificationTypeDTO
    End Class

    Public Class AllergenDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Description As String
    End Class

    Public Class ComponentFunctionDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Description As String
    End Class
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class InterspecServices
        Public ReadOnly Property Regulation As RegulationService
            Get
                Return New RegulationService(mUow)
            End Get
        End Property
        Public ReadOnly Property Group As ComponentGroupService
            Get
                Return New ComponentGroupService(mUow)
            End Get
        End Property
        Public ReadOnly Property Synonym As SynonymService
            Get
                Return New SynonymService(mUow)
            End Get
        End Property
        Public ReadOnly Property SpecificationType As SpecificationTypeService
            Get
                Return New SpecificationTypeService(mUow)
            End Get
        End Property
        Public ReadOnly Property Allergen As AllergenService
            Get
                Return New AllergenService(mUow)
            End Get
        End Property
        Public ReadOnly Property [Function] As ComponentFunctionService
            Get
                Return New ComponentFunctionService(mUow)
            End Get
        End Property
    End Class

    Public Class InterspecTable(Of T As Class)
        Inherits Table(Of T)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Overloads Function GetHeaders() As List(Of T)
            Return All()
        End Function
        Public Function GetFull(aId As Decimal) As T
            Return Find(aId)
        End Function
    End Class

    Public Class RegulationService
        Inherits InterspecTable(Of RegulationDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function CreateRegulation() As RegulationDTO
            Return New RegulationDTO
        End Function
        Public Sub UpdateRegulation(aRegulation As RegulationDTO, aOriginal As RegulationDTO)
            Save(aRegulation)
        End Sub
    End Class

    Public Class ComponentGroupService
        Inherits InterspecTable(Of ComponentGroupDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function CreateGroup() As ComponentGroupDTO
            Return New ComponentGroupDTO
        End Function
        Public Sub UpdateGroup(aGroup As ComponentGroupDTO, aOriginal As ComponentGroupDTO)
            Save(aGroup)
        End Sub
    End Class

    Public Class SynonymService
        Inherits InterspecTable(Of SynonymFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function CreateSynonym() As SynonymFullDTO
            Return New SynonymFullDTO
        End Function
        Public Sub UpdateSynonym(aSynonym As SynonymFullDTO, aOriginal As SynonymFullDTO)
            Save(aSynonym)
        End Sub
    End Class

    Public Class SpecificationTypeService
        Inherits InterspecTable(Of SpecificationTypeFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetEmpty() As SpecificationTypeFullDTO
            Return New SpecificationTypeFullDTO
        End Function
        Public Sub Update(aType As SpecificationTypeFullDTO, aOriginal As SpecificationTypeFullDTO)
            Save(aType)
        End Sub
    End Class

    Public Class AllergenService
        Inherits InterspecTable(Of AllergenDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetFilteredHeaders(aFilter As String, aSkip As Integer, aTake As Integer) As IEnumerable(Of AllergenDTO)
            Return All().Where(Function(a) If(a.Description, "").IndexOf(If(aFilter, ""), StringComparison.OrdinalIgnoreCase) >= 0).OrderBy(Function(a) a.Description).Skip(aSkip).Take(aTake)
        End Function
        Public Function CreateAllergen() As AllergenDTO
            Return New AllergenDTO
        End Function
        Public Sub UpdateAllergen(aAllergen As AllergenDTO, aOriginal As AllergenDTO)
            Save(aAllergen)
        End Sub
    End Class

    Public Class ComponentFunctionService
        Inherits InterspecTable(Of ComponentFunctionDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function CreateFunction() As ComponentFunctionDTO
            Return New ComponentFunctionDTO
        End Function
        Public Sub UpdateFunction(aFunction As ComponentFunctionDTO, aOriginal As ComponentFunctionDTO)
            Save(aFunction)
        End Sub
    End Class
End Namespace
