' Stand-in for the Interspec component services of the business layer: versioned components with their composition (sub-components in percent), components to add to a list, and exploding and reconstituting component declarations.
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces.Interspec.Model
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Enums
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Interspec.Model
    Public Class ComponentHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Version As Decimal?
        Public Property ShortDescription As String
        Public Property Description As String
        Public Property Active As Boolean
    End Class

    Partial Public Class ComponentFullDTO : Inherits ComponentHeaderDTO
        Public Property Composition As New List(Of ComponentListComponentDTO)
    End Class

    ' One row of a component list; Parent is the component the row was exploded from.
    Public Class ComponentListComponentDTO : Inherits BaseDTO
        Public Property Component As Decimal?
        Public Property ShortDescription As String
        Public Property Quantity As Decimal?
        Public Property Parent As Decimal?
    End Class

    Public Class ComponentListComponentsDTO : Inherits BaseDTO
        Public Property Components As List(Of ComponentListComponentDTO)
    End Class

    Public Class ComponentListDataContextDTO : Inherits BaseDTO
        Public Property Component As Decimal?
        Public Property Components As New List(Of ComponentListComponentDTO)
    End Class

    Public Class ExplodeComponentDataContextDTO : Inherits ComponentListDataContextDTO
    End Class

    Public Class ReconstitutionContextDTO : Inherits ComponentListDataContextDTO
    End Class

    Public Class ReconstitutionValidationResultDTO : Inherits BaseDTO
        Public Property CanReconstitute As Boolean
        Public Property Message As String
    End Class
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class InterspecServices
        Public ReadOnly Property Component As ComponentService
            Get
                Return New ComponentService(mUow)
            End Get
        End Property
        Public ReadOnly Property InfoFieldComponentList As ComponentService
            Get
                Return New ComponentService(mUow)
            End Get
        End Property
        Public ReadOnly Property ComponentDeclaration As ComponentDeclarationService
            Get
                Return New ComponentDeclarationService(mUow)
            End Get
        End Property
    End Class

    Public Class ComponentService
        Inherits Table(Of ComponentFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Overloads Function GetHeaders() As IEnumerable(Of ComponentHeaderDTO)
            Return All()
        End Function
        Public Overloads Function GetHeaders(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aSkip As Integer, aTake As Integer, aIncludeCount As Boolean) As ODataWrapper(Of ComponentHeaderDTO)
            Dim lPage = GetHeaders(aFilters, aOrderBy, aSkip, aTake)
            Return New ODataWrapper(Of ComponentHeaderDTO) With {.Count = lPage.Count, .Value = lPage.Value.Cast(Of ComponentHeaderDTO).ToList()}
        End Function
        Public Function GetFull(aId As Decimal, aVersion As Decimal) As ComponentFullDTO
            Return Find(aId, aVersion)
        End Function
        Public Function GetCurrent(aId As Decimal?) As ComponentFullDTO
            Return All().Where(Function(c) c.Id = aId AndAlso c.Active).OrderByDescending(Function(c) c.Version).FirstOrDefault()
        End Function
        Public Function CreateComponent() As ComponentFullDTO
            Return New ComponentFullDTO With {.Version = 1}
        End Function
        Public Function CreateNewVersion(aId As Decimal?, aVersion As Decimal?) As ComponentFullDTO
            Dim lCopy = JsonConvert.DeserializeObject(Of ComponentFullDTO)(JsonConvert.SerializeObject(Find(aId, aVersion)))
            lCopy.Version = All().Where(Function(c) c.Id = aId).Max(Function(c) c.Version) + 1
            lCopy.Active = False
            Return Save(lCopy)
        End Function
        Public Function GetEditableVersion(aId As Decimal?) As ComponentFullDTO
            Return All().Where(Function(c) c.Id = aId AndAlso Not c.Active).OrderByDescending(Function(c) c.Version).FirstOrDefault()
        End Function
        Public Sub UpdateComponent(aComponent As ComponentFullDTO, aOriginal As ComponentFullDTO)
            Save(aComponent)
        End Sub
        Public Function GetComponentsToAdd(aKeys As List(Of GenericDTOKeys), aParent As Decimal?, aObjectType As ObjectType) As List(Of ComponentFullDTO)
            Return aKeys.Where(Function(k) Not Equals(k.Id, aParent)).Select(Function(k) GetCurrent(k.Id)).Where(Function(c) c IsNot Nothing).ToList()
        End Function
    End Class

    Partial Public Class ComponentDeclarationService
        Private ReadOnly mUow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            mUow = aUow
        End Sub

        Public Function ExplodeComponent(aContext As ExplodeComponentDataContextDTO) As ComponentListComponentsDTO
            Dim lComponent = mUow.Interspec.Component.GetCurrent(aContext.Component)
            If lComponent.Composition.Count = 0 Then Throw New BusinessException($"{lComponent.ShortDescription} has no sub-components.")
            Dim lRows = aContext.Components.ToList()
            Dim lRow = lRows.First(Function(r) Equals(r.Component, aContext.Component))
            lRows.InsertRange(lRows.IndexOf(lRow), lComponent.Composition.Select(Function(p) New ComponentListComponentDTO With {.Component = p.Component, .ShortDescription = p.ShortDescription, .Quantity = lRow.Quantity * p.Quantity / 100, .Parent = lComponent.Id}))
            lRows.Remove(lRow)
            Return New ComponentListComponentsDTO With {.Components = lRows}
        End Function

        Public Function CanReconstitute(aContext As ComponentListDataContextDTO) As ReconstitutionValidationResultDTO
            Dim lComponent = mUow.Interspec.Component.GetCurrent(aContext.Component)
            Dim lMissing = lComponent.Composition.Where(Function(p) Not aContext.Components.Any(Function(r) Equals(r.Parent, lComponent.Id) AndAlso Equals(r.Component, p.Component))).Select(Function(p) p.ShortDescription).ToList()
            Return New ReconstitutionValidationResultDTO With {.CanReconstitute = lComponent.Composition.Count > 0 AndAlso lMissing.Count = 0,
                .Message = If(lMissing.Count = 0, Nothing, $"{lComponent.ShortDescription} cannot be reconstituted without {String.Join(", ", lMissing)}.")}
        End Function

        Public Function Reconstitute(aContext As ReconstitutionContextDTO) As ComponentListComponentsDTO
            Dim lCheck = CanReconstitute(aContext)
            If Not lCheck.CanReconstitute Then Throw New BusinessException(lCheck.Message)
            Dim lRows = aContext.Components.ToList()
            Dim lParts = lRows.Where(Function(r) Equals(r.Parent, aContext.Component)).ToList()
            lRows.Insert(lRows.IndexOf(lParts(0)), New ComponentListComponentDTO With {.Component = aContext.Component, .ShortDescription = mUow.Interspec.Component.GetCurrent(aContext.Component).ShortDescription, .Quantity = lParts.Sum(Function(r) r.Quantity)})
            lRows.RemoveAll(Function(r) lParts.Contains(r))
            Return New ComponentListComponentsDTO With {.Components = lRows}
        End Function
    End Class
End Namespace
