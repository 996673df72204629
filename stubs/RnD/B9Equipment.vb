' Stand-in for the LIMS business layer's equipment, equipment types, constants and interventions, and the SOP documents of sample types, method definitions and equipment.
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces
Imports System.Web.Http.OData.Query

Namespace RnD.BusinessLayer.Interfaces
    Public Class InterventionDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Description As String
        Public Property Status As String
        Public Property StartDate As Date?
    End Class

    Public Class CustomFunctionUnitsDTO : Inherits BaseDTO
        Public Property Id As String
        Public Property Units As New List(Of String)
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class DocumentKeyDTO
        Public Property ID As Decimal?
        Public Property Version As Decimal?
    End Class

    Partial Public Class DocumentDTO
        Public Property Data As Byte()
    End Class

    Partial Public Class SampleTypeFullDTO
        Public Property SOPDocument As DocumentKeyDTO
    End Class

    Public Class MethodDefinitionFullDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Version As Decimal?
        Public Property SOPDocument As DocumentKeyDTO
    End Class

    Public Class EquipmentHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Version As Decimal?
        Public Property Description As String
        Public Property EquipmentType As Decimal?
        Public Property Active As Boolean
        Public Property ParentEquipment As Decimal?
        Public Property ParentEquipmentVersion As Decimal?
    End Class

    Public Class EquipmentFullDTO : Inherits EquipmentHeaderDTO
        Public Property SOPDocument As DocumentKeyDTO
        Public Property MethodDefinitions As New List(Of Decimal)
        Public Property MethodCells As New List(Of Decimal)
        Public Property Attributes As New List(Of AttributeDTO)
    End Class

    Public Class EquipmentTypeHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Description As String
    End Class

    Public Class EquipmentTypeFullDTO : Inherits EquipmentTypeHeaderDTO
        Public Property Constants As New List(Of String)
    End Class

    Public Class EquipmentTypeLinkDTO : Inherits BaseDTO
        Public Property EquipmentType As Decimal?
    End Class

    Public Class EquipmentConstantDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Equipment As Decimal?
        Public Property EquipmentVersion As Decimal?
        Public Property Description As String
        Public Property Value As String
    End Class

    Public Class CategoryDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Description As String
    End Class

    Public Class CurrencyDTO : Inherits BaseDTO
        Public Property Id As String
        Public Property Description As String
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property Equipment As EquipmentService
        ReadOnly Property Equipments As EquipmentService
        ReadOnly Property EquipmentType As EquipmentTypeService
        ReadOnly Property EquipmentTypes As EquipmentTypeService
        ReadOnly Property EquipmentConstants As EquipmentConstantService
        ReadOnly Property EquipmentInterventions As InterventionService
        ReadOnly Property Document As DocumentService
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property Equipment As EquipmentService Implements Interfaces.Factory.IBusinessObjectFactory.Equipment, Interfaces.Factory.IBusinessObjectFactory.Equipments
            Get
                Return New EquipmentService(Me)
            End Get
        End Property
        Public ReadOnly Property EquipmentType As EquipmentTypeService Implements Interfaces.Factory.IBusinessObjectFactory.EquipmentType, Interfaces.Factory.IBusinessObjectFactory.EquipmentTypes
            Get
                Return New EquipmentTypeService(Me)
            End Get
        End Property
        Public ReadOnly Property EquipmentConstants As EquipmentConstantService Implements Interfaces.Factory.IBusinessObjectFactory.EquipmentConstants
            Get
                Return New EquipmentConstantService(Me)
            End Get
        End Property
        Public ReadOnly Property EquipmentInterventions As InterventionService Implements Interfaces.Factory.IBusinessObjectFactory.EquipmentInterventions
            Get
                Return New InterventionService(Me)
            End Get
        End Property
        Public ReadOnly Property Document As DocumentService Implements Interfaces.Factory.IBusinessObjectFactory.Document
            Get
                Return New DocumentService(Me)
            End Get
        End Property
    End Class

    Public Class EquipmentService
        Inherits VersionedTable(Of EquipmentFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Overloads Function GetHeaders() As IEnumerable(Of EquipmentFullDTO)
            Return All().Select(Function(e) Samples.Copy(Of EquipmentFullDTO)(e)).ToList().Select(Function(e) WithoutAttributes(e))
        End Function
        Private Shared Function WithoutAttributes(aEquipment As EquipmentFullDTO) As EquipmentFullDTO
            aEquipment.Attributes = Nothing
            Return aEquipment
        End Function
        Public Function GetHeadersAttributes() As IEnumerable(Of EquipmentFullDTO)
            Return All()
        End Function
        Public Function GetHeadersForOpenWizard(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aSkip As Integer, aTake As Integer, aScanned As Decimal(), aExpression As String) As ODataWrapper(Of EquipmentFullDTO)
            Return GetHeaders(aFilters, aOrderBy, aSkip, aTake, aScanned, aExpression)
        End Function
        Public Function CreateEquipment() As EquipmentFullDTO
            Return New EquipmentFullDTO With {.Version = 1D, .Active = True}
        End Function
        Public Sub UpdateEquipment(aEquipment As EquipmentFullDTO, aOriginal As EquipmentFullDTO)
            If aEquipment.Version Is Nothing Then aEquipment.Version = 1D
            Save(aEquipment)
        End Sub
        Public Function GetCategory() As IEnumerable(Of CategoryDTO)
            Return Uow.Table(Of CategoryDTO)().All()
        End Function
        Public Function GetCurrency() As IEnumerable(Of CurrencyDTO)
            Return Uow.Table(Of CurrencyDTO)().All()
        End Function
        Public Function GetChildEquipmentHeaders(aId As Decimal, aVersion As Decimal) As IQueryable(Of EquipmentFullDTO)
            Return All().Where(Function(e) Equals(e.ParentEquipment, CType(aId, Decimal?)) AndAlso Equals(e.ParentEquipmentVersion, CType(aVersion, Decimal?))).AsQueryable()
        End Function
        ' The constants that the given equipment types allow, each once.
        Public Function GetEquipmentConstants(aTypes As List(Of EquipmentTypeLinkDTO)) As List(Of String)
            Return aTypes.SelectMany(Function(t) If(Uow.EquipmentType.Find(t.EquipmentType)?.Constants, New List(Of String))).Distinct().ToList()
        End Function
        Public Function GetEquipments(aMethod As MethodHeaderDTO) As IEnumerable(Of EquipmentHeaderDTO)
            Return All().Where(Function(e) e.Active AndAlso e.MethodDefinitions.Contains(CDec(If(aMethod.MethodId, 0D)))).Cast(Of EquipmentHeaderDTO)().ToList()
        End Function
        Public Function GetEquipments(aMethodCell As MethodCellHeaderDTO) As IEnumerable(Of EquipmentHeaderDTO)
            Return All().Where(Function(e) e.Active AndAlso e.MethodDefinitions.Contains(CDec(If(aMethodCell.MethodId, 0D))) AndAlso e.MethodCells.Contains(CDec(If(aMethodCell.CellId, 0D)))).Cast(Of EquipmentHeaderDTO)().ToList()
        End Function
    End Class

    Public Class EquipmentTypeService
        Inherits Table(Of EquipmentTypeFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetFull(aId As Decimal) As EquipmentTypeFullDTO
            Return Find(aId)
        End Function
        Public Overloads Function GetHeaders(aFilter As String, aSkip As Integer, aTake As Integer) As IQueryable(Of EquipmentTypeHeaderDTO)
            Return All().Where(Function(t) String.IsNullOrEmpty(aFilter) OrElse If(t.Description, "").IndexOf(aFilter, StringComparison.OrdinalIgnoreCase) >= 0).OrderBy(Function(t) t.Description).Skip(aSkip).Take(aTake).Cast(Of EquipmentTypeHeaderDTO)().AsQueryable()
        End Function
        Public Overloads Function GetHeaders(aOqo As ODataQueryOptions(Of EquipmentTypeHeaderDTO)) As IEnumerable(Of EquipmentTypeHeaderDTO)
            Return CType(aOqo.ApplyTo(All().Cast(Of EquipmentTypeHeaderDTO)().AsQueryable()), IQueryable(Of EquipmentTypeHeaderDTO))
        End Function
        Public Function CreateEquipmentType() As EquipmentTypeFullDTO
            Return New EquipmentTypeFullDTO
        End Function
        Public Sub UpdateEquipmentType(aType As EquipmentTypeFullDTO, aOriginal As EquipmentTypeFullDTO)
            Save(aType)
        End Sub
    End Class

    Public Class EquipmentConstantService
        Inherits Table(Of EquipmentConstantDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetAssignedConstants(aEquipment As Decimal, aVersion As Decimal) As IEnumerable(Of EquipmentConstantDTO)
            Return All().Where(Function(c) Equals(c.Equipment, CType(aEquipment, Decimal?)) AndAlso Equals(c.EquipmentVersion, CType(aVersion, Decimal?)))
        End Function
        Public Function GetConstants(aConstants As List(Of EquipmentConstantDTO)) As IEnumerable(Of EquipmentConstantDTO)
            Return All().Where(Function(c) aConstants.Any(Function(k) Equals(k.Id, c.Id))).ToList()
        End Function
    End Class

    Public Class InterventionService
        Inherits Table(Of InterventionDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetAllHeaders() As IEnumerable(Of InterventionDTO)
            Return All()
        End Function
        Public Sub StartIntervention(aIntervention As InterventionDTO, aSetStartDate As Boolean)
            aIntervention.Status = "Started"
            If aSetStartDate AndAlso aIntervention.StartDate Is Nothing Then aIntervention.StartDate = Date.UtcNow
            Save(aIntervention)
        End Sub
        Private Sub SetStatus(aIntervention As InterventionDTO, aStatus As String)
            Dim lStored = Samples.Copy(Of InterventionDTO)(Find(aIntervention.Id))
            If lStored Is Nothing Then Throw New BusinessException($"Intervention {aIntervention.Id} does not exist.")
            lStored.Status = aStatus
            Save(lStored)
        End Sub
        Public Sub ValidateIntervention(aIntervention As InterventionDTO)
            SetStatus(aIntervention, "Validated")
        End Sub
        Public Sub InvalidateIntervention(aIntervention As InterventionDTO)
            SetStatus(aIntervention, "Invalidated")
        End Sub
        Public Function GetCustomFunctionUnits(aFunctionName As String) As CustomFunctionUnitsDTO
            Return If(Uow.Table(Of CustomFunctionUnitsDTO)().Find(aFunctionName), New CustomFunctionUnitsDTO With {.Id = aFunctionName})
        End Function
    End Class
End Namespace
