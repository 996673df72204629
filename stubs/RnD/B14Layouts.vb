' Stand-in for the LIMS business layer's layouts (column sets of screens and tasks), their versions and the columns available to each layout type.
Imports RnD.BusinessLayer.Interfaces.Interspec.BillOfMaterial
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Enums
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces

Namespace RnD.Common.Enums
    Public Enum LayoutType
        Sample
        Request
        Method
        Specification
        Plate
        Material
        BomHeader
        BomItem
        Task
    End Enum

    Public Enum SpecSetType
        Sample
        Specification
    End Enum
End Namespace

Namespace RnD.Customizations.Interfaces.Model.Layout
    ' Holds nothing in the stand-in: the layout types are in RnD.Common.Enums.
    Friend Class LayoutNamespace
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class LayoutHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Version As Decimal?
        Public Property ShortDescription As String
        Public Property LayoutType As LayoutType
        Public Property Active As Boolean
        Public Property Preference As String
    End Class

    Public Class LayoutFullDTO : Inherits LayoutHeaderDTO
        Public Property Details As New List(Of LayoutDetailDTO)
    End Class

    Partial Public Class LayoutDetailDTO
        Public Property Width As Decimal?
    End Class

    Public Class LayoutTypeDTO
        Public Property Id As LayoutType
        Public Property Description As String
    End Class

    Public Class LayoutConfigurationDTO
        Public Property LayoutType As LayoutType
        Public Property ColumnKinds As List(Of String)
    End Class

    Public Class LayoutPreferenceConfigurationDTO
        Public Property LayoutType As String
        Public Property Preferences As List(Of String)
    End Class

    ' A column that layouts of a type may show; Kind tells the list it belongs to (Sample, Method, Attribute, ...).
    Public Class PropertyMetadataDTO : Inherits BaseDTO
        Public Property Name As String
        Public Property Kind As String
        Public Property LayoutType As LayoutType
        Public Property SpecSetType As SpecSetType?
    End Class

    Public Class InfoFieldMetadataDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Description As String
        Public Property LayoutType As LayoutType
    End Class

    Partial Public Class BillOfMaterialItemFullDTO
        Public Property Layout As Decimal?
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property Layouts As LayoutService
        ReadOnly Property Layout As LayoutService
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property Layouts As LayoutService Implements Interfaces.Factory.IBusinessObjectFactory.Layouts, Interfaces.Factory.IBusinessObjectFactory.Layout
            Get
                Return New LayoutService(Me)
            End Get
        End Property
    End Class

    Public Class LayoutService
        Inherits Table(Of LayoutFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub

        Private Shared Function Header(aLayout As LayoutFullDTO) As LayoutHeaderDTO
            Return New LayoutHeaderDTO With {.Id = aLayout.Id, .Version = aLayout.Version, .ShortDescription = aLayout.ShortDescription, .LayoutType = aLayout.LayoutType, .Active = aLayout.Active, .Preference = aLayout.Preference}
        End Function
        Public Overloads Function GetHeaders() As IQueryable(Of LayoutHeaderDTO)
            Return All().Select(AddressOf Header).AsQueryable()
        End Function
        Public Overloads Function GetHeaders(aFilter As String, aTypes As List(Of LayoutType), aSkip As Integer, aTake As Integer, aActiveOnly As Boolean) As IQueryable(Of LayoutHeaderDTO)
            Return All().Where(Function(l) aTypes.Contains(l.LayoutType) AndAlso (Not aActiveOnly OrElse l.Active) AndAlso (String.IsNullOrEmpty(aFilter) OrElse If(l.ShortDescription, "").IndexOf(aFilter, StringComparison.OrdinalIgnoreCase) >= 0)).
                OrderBy(Function(l) l.ShortDescription).Skip(aSkip).Take(aTake).Select(AddressOf Header).AsQueryable()
        End Function
        Public Function GetLayouts(aType As LayoutType, aActive As Boolean) As IEnumerable(Of LayoutHeaderDTO)
            Return All().Where(Function(l) l.LayoutType = aType AndAlso l.Active = aActive).Select(AddressOf Header)
        End Function
        Public Function GetPlateTypeLayoutsByPref(aPref As String) As IEnumerable(Of LayoutHeaderDTO)
            Return All().Where(Function(l) l.LayoutType = LayoutType.Plate AndAlso l.Active AndAlso l.Preference = aPref).Select(AddressOf Header)
        End Function
        Public Function GetFull(aId As Decimal, aVersion As Decimal) As LayoutFullDTO
            Dim lLayout = Find(aId, aVersion)
            If lLayout Is Nothing Then Throw New BusinessException($"Layout {aId} version {aVersion} does not exist.")
            Return lLayout
        End Function
        Public Function GetLayoutDetails(aId As Decimal, aVersion As Decimal) As IEnumerable(Of LayoutDetailDTO)
            Return GetFull(aId, aVersion).Details
        End Function
        Private Function Active(aType As LayoutType, aShortDescription As String, aPreference As String) As LayoutFullDTO
            Dim lLayouts = All().Where(Function(l) l.Active AndAlso l.LayoutType = aType AndAlso l.ShortDescription = aShortDescription).ToList()
            Dim lLayout = If(lLayouts.FirstOrDefault(Function(l) Not String.IsNullOrEmpty(aPreference) AndAlso l.Preference = aPreference), lLayouts.FirstOrDefault())
            If lLayout Is Nothing Then Throw New BusinessException($"There is no active {aType} layout {aShortDescription}.")
            Return lLayout
        End Function
        Public Function GetLayoutDetailsByShortDescription(aShortDescription As String, aType As LayoutType) As IEnumerable(Of LayoutDetailDTO)
            Return Active(aType, aShortDescription, Nothing).Details
        End Function
        ' A task's layout is the active task layout of the task's short description, of the preference if there is one.
        Public Function GetLayoutDetailsForTaskType(aTaskType As String, aShortDescription As String, aPreference As String) As IQueryable(Of LayoutDetailDTO)
            Return Active(LayoutType.Task, aShortDescription, aPreference).Details.AsQueryable()
        End Function
        Public Function GetLayoutDetailsForTaskType(aTaskType As String, aTaskId As Decimal, aPreference As String) As IQueryable(Of LayoutDetailDTO)
            Dim lTask = Uow.TaskDefinition.All().Where(Function(t) t.Id = aTaskId AndAlso t.TaskType = aTaskType).OrderByDescending(Function(t) t.Version).FirstOrDefault()
            If lTask Is Nothing Then Throw New BusinessException($"Task {aTaskId} of type {aTaskType} does not exist.")
            Return GetLayoutDetailsForTaskType(aTaskType, lTask.ShortDescription, aPreference)
        End Function

        Public Function GetLayoutTypes() As IQueryable(Of LayoutTypeDTO)
            Return [Enum].GetValues(GetType(LayoutType)).Cast(Of LayoutType).Select(Function(t) New LayoutTypeDTO With {.Id = t, .Description = t.ToString()}).AsQueryable()
        End Function
        Private Function Columns(aKind As String, aType As LayoutType) As IQueryable(Of PropertyMetadataDTO)
            Return Uow.Table(Of PropertyMetadataDTO)().All().Where(Function(p) p.Kind = aKind AndAlso p.LayoutType = aType).AsQueryable()
        End Function
        ' Columns named by rows the store holds, offered to layouts of the one type that shows them.
        Private Shared Function Columns(aKind As String, aType As LayoutType, aShownOn As LayoutType, aNames As IEnumerable(Of String)) As IQueryable(Of PropertyMetadataDTO)
            Return If(aType = aShownOn, aNames, Enumerable.Empty(Of String)()).Distinct().Select(Function(n) New PropertyMetadataDTO With {.Name = n, .Kind = aKind, .LayoutType = aType}).AsQueryable()
        End Function
        Public Function GetLayoutTypeConfiguration(aType As LayoutType) As LayoutConfigurationDTO
            Return New LayoutConfigurationDTO With {.LayoutType = aType, .ColumnKinds = Uow.Table(Of PropertyMetadataDTO)().All().Where(Function(p) p.LayoutType = aType).Select(Function(p) p.Kind).Distinct().ToList()}
        End Function
        Public Function GetSamplePropertiesForLayoutType(aType As LayoutType) As IQueryable(Of PropertyMetadataDTO)
            Return Columns("Sample", aType)
        End Function
        Public Function GetMethodPropertiesForLayoutType(aType As LayoutType) As IQueryable(Of PropertyMetadataDTO)
            Return Columns("Method", aType)
        End Function
        Public Function GetAttributesForLayoutType(aType As LayoutType) As IQueryable(Of PropertyMetadataDTO)
            Return Columns("Attribute", aType, LayoutType.Sample, Uow.Attributes.GetActiveHeaders().Select(Function(a) a.ShortDescription))
        End Function
        Public Function GetDynamicAttributesForLayoutType(aType As LayoutType) As IQueryable(Of PropertyMetadataDTO)
            Return Columns("DynamicAttribute", aType)
        End Function
        Public Function GetLocationsForLayoutType(aType As LayoutType) As IQueryable(Of PropertyMetadataDTO)
            Return Columns("Location", aType, LayoutType.Sample, Uow.LocationType.GetActiveHeaders().Select(Function(t) t.Description))
        End Function
        Public Function GetSpecSetsForLayoutType(aType As LayoutType, aSpecSetType As SpecSetType) As IQueryable(Of PropertyMetadataDTO)
            Return Columns("SpecSet", aType).Where(Function(p) p.SpecSetType = aSpecSetType)
        End Function
        Public Function GetMethodCellsForLayoutType(aType As LayoutType) As IQueryable(Of PropertyMetadataDTO)
            Return Columns("MethodCell", aType, LayoutType.Sample, Uow.Table(Of MethodCellDefinition)().All().Select(Function(c) c.Description))
        End Function
        Public Function GetButtonsForLayoutType(aType As LayoutType) As IQueryable(Of PropertyMetadataDTO)
            Return Columns("Button", aType, LayoutType.Sample, Uow.ActionBar.GetCustomActionBarButtons().Select(Function(b) b.ShortDescription))
        End Function
        Public Function GetPlantsForLayoutType(aType As LayoutType) As IQueryable(Of PropertyMetadataDTO)
            Return Columns("Plant", aType, LayoutType.Material, Uow.Location.GetPlants().Where(Function(l) l.Active).Select(Function(l) l.ShortDescription))
        End Function
        Public Function GetMaterialPropertiesForLayoutType(aType As LayoutType) As IQueryable(Of PropertyMetadataDTO)
            Return Columns("Material", aType, LayoutType.Material, GetType(Interfaces.Interspec.Model.MaterialDTO).GetProperties(Reflection.BindingFlags.DeclaredOnly Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance).Select(Function(p) p.Name))
        End Function
        Public Function GetMaterialAttributesForLayoutType(aType As LayoutType) As IQueryable(Of PropertyMetadataDTO)
            Return Columns("MaterialAttribute", aType, LayoutType.Material, Uow.Attributes.GetActiveHeaders().Select(Function(a) a.ShortDescription))
        End Function
        Public Function GetInfoFieldsForLayoutType(aType As LayoutType) As IQueryable(Of InfoFieldMetadataDTO)
            Return Uow.Table(Of InfoFieldMetadataDTO)().All().Where(Function(f) f.LayoutType = aType).AsQueryable()
        End Function
        ' The preferences that layouts of the named type are kept under.
        Public Function GetLayoutPreferenceConfiguration(aType As String) As LayoutPreferenceConfigurationDTO
            Dim lType = DirectCast([Enum].Parse(GetType(LayoutType), aType, True), LayoutType)
            Return New LayoutPreferenceConfigurationDTO With {.LayoutType = aType, .Preferences = All().Where(Function(l) l.LayoutType = lType AndAlso l.Preference IsNot Nothing).Select(Function(l) l.Preference).Distinct().ToList()}
        End Function
        Public Function GetBomHeaderLayoutWidth(aId As Decimal, aVersion As Decimal) As Decimal
            Return GetFull(aId, aVersion).Details.Sum(Function(d) If(d.Width, 0D))
        End Function

        Public Function CreateLayout() As LayoutFullDTO
            Return New LayoutFullDTO With {.Version = 1D}
        End Function
        Public Function GetEditableVersion(aId As Decimal?) As LayoutFullDTO
            Return All().Where(Function(l) Equals(l.Id, aId) AndAlso Not l.Active).OrderByDescending(Function(l) l.Version).FirstOrDefault()
        End Function
        Public Function CreateNewVersion(aId As Decimal, aVersion As Decimal) As LayoutFullDTO
            Dim lCopy = Samples.Copy(Of LayoutFullDTO)(GetFull(aId, aVersion))
            lCopy.Version = All().Where(Function(l) l.Id = aId).Max(Function(l) l.Version) + 1D
            lCopy.Active = False
            Return Save(lCopy)
        End Function
        Public Sub UpdateLayout(aLayout As LayoutFullDTO, aOriginal As LayoutFullDTO)
            If String.IsNullOrWhiteSpace(aLayout.ShortDescription) Then Throw New BusinessException("A layout needs a short description.")
            Save(aLayout)
        End Sub
    End Class

    Partial Public Class BillOfMaterialService
        ' The layouts that the items of the header's bill of material name.
        Public Function GetLayoutsOfBomHeaderItems(aHeader As BillOfMaterialHeaderKeyDTO) As IEnumerable(Of LayoutHeaderDTO)
            Dim lBom = All().FirstOrDefault(Function(b) Equals(b.Specification, aHeader.Specification) AndAlso Equals(b.SpecificationVersion, aHeader.SpecificationVersion))
            Dim lIds = If(lBom?.Items, New List(Of BillOfMaterialItemFullDTO)).Select(Function(i) i.Layout).Distinct().ToList()
            Return Uow.Layouts.GetHeaders().Where(Function(l) lIds.Contains(l.Id) AndAlso l.Active).ToList()
        End Function
    End Class
End Namespace
