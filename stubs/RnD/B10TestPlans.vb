' Stand-in for the LIMS business layer's test plans: the parameter profiles, parameter definitions and method definitions assigned to an object (by type and arguments).
Imports System.Web.Http.OData.Query
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Enums
Imports RnD.Common.Interfaces

Namespace RnD.Common.Interfaces
    Public Interface ITestPlanItem
        Property Id As Decimal?
        Property Version As Decimal?
        Property ItemType As String
        Property ShortDescription As String
    End Interface
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class TestPlanItemDTO : Inherits BaseDTO : Implements ITestPlanItem
        Public Property Id As Decimal? Implements ITestPlanItem.Id
        Public Property Version As Decimal? Implements ITestPlanItem.Version
        Public Property ItemType As String Implements ITestPlanItem.ItemType
        Public Property ShortDescription As String Implements ITestPlanItem.ShortDescription
        Public Property ParentId As Decimal?
        Public Property Assigned As Boolean
    End Class

    Public Class TestPlanAssignmentDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property ObjectType As ObjectType
        Public Property Args As String
        Public Property Item As TestPlanItemDTO
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property TestPlan As TestPlanService
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property TestPlan As TestPlanService Implements Interfaces.Factory.IBusinessObjectFactory.TestPlan
            Get
                Return New TestPlanService(Me)
            End Get
        End Property
    End Class

    Public Class TestPlanService
        Inherits Table(Of TestPlanAssignmentDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Private Function Plan(aType As ObjectType, aArgs As String) As List(Of TestPlanAssignmentDTO)
            Return All().Where(Function(a) a.ObjectType = aType AndAlso a.Args = aArgs).ToList()
        End Function
        Private Function Item(aType As ObjectType, aArgs As String, aItemType As String, aId As Decimal?, aVersion As Decimal?, aText As String, aParent As Decimal?) As ITestPlanItem
            Return New TestPlanItemDTO With {.Id = aId, .Version = aVersion, .ItemType = aItemType, .ShortDescription = aText, .ParentId = aParent, .Assigned = Plan(aType, aArgs).Any(Function(a) a.Item.ItemType = aItemType AndAlso Equals(a.Item.Id, aId) AndAlso Equals(a.Item.ParentId, aParent))}
        End Function
        Public Function GetFull(aType As ObjectType, aArgs As String, aFilter As ODataQueryOptions(Of ITestPlanItem)) As List(Of ITestPlanItem)
            Dim lItems = Plan(aType, aArgs).Select(Function(a) CType(a.Item, ITestPlanItem)).AsQueryable()
            Return If(aFilter Is Nothing, lItems, CType(aFilter.ApplyTo(lItems), IQueryable(Of ITestPlanItem))).ToList()
        End Function
        Public Function GetAssignableParameterProfiles(aType As ObjectType, aArgs As String) As List(Of ITestPlanItem)
            Return Uow.ParameterProfile.GetHeaders().ToList().Where(Function(p) p.IsActive).GroupBy(Function(p) p.Id).Select(Function(g) g.OrderBy(Function(p) p.Version).Last()).Select(Function(p) Item(aType, aArgs, "ParameterProfile", p.Id, p.Version, p.ShortDescription, Nothing)).ToList()
        End Function
        Public Function GetChildParameterDefinitions(aParent As TestPlanItemDTO, aType As ObjectType, aArgs As String) As List(Of ITestPlanItem)
            Dim lProfile = Uow.ParameterProfile.Find(aParent.Id, aParent.Version)
            Return lProfile.ParameterDefinitions.Select(Function(d) Uow.ParameterDefinition.GetFull(d.ParameterDefinition, Nothing)).Select(Function(d) Item(aType, aArgs, "ParameterDefinition", d.Id, d.Version, d.ShortDescription, aParent.Id)).ToList()
        End Function
        Public Function GetChildMethodDefinitions(aParent As TestPlanItemDTO, aType As ObjectType, aArgs As String) As List(Of ITestPlanItem)
            Return Uow.SampleTypeMethodDefinitions.GetAll(aParent.Id, aParent.Version).Select(Function(m) Item(aType, aArgs, "MethodDefinition", m.Id, m.Version, m.ShortDescription, aParent.Id)).ToList()
        End Function
        Public Sub AssignTestPlan(aType As ObjectType, aArgs As String, aItems As List(Of ITestPlanItem))
            Plan(aType, aArgs).ForEach(AddressOf Delete)
            For Each lItem As TestPlanItemDTO In aItems
                lItem.Assigned = True
                Save(New TestPlanAssignmentDTO With {.ObjectType = aType, .Args = aArgs, .Item = lItem})
            Next
        End Sub
    End Class
End Namespace
