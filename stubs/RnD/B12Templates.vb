' Stand-in for the LIMS business layer's event templates, scheduler templates and workflow templates.
Imports System.Web.Http.OData.Query
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class EventTemplateHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Version As Decimal?
        Public Property Description As String
    End Class

    Public Class EventTemplateFullDTO : Inherits EventTemplateHeaderDTO
        Public Property Active As Boolean
    End Class

    Public Class SchedulerTemplateFullDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Version As Decimal?
        Public Property Description As String
        Public Property Active As Boolean
        Public Property EventTemplates As New List(Of Decimal)
    End Class

    Public Class WorkflowTemplateHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Version As Decimal?
        Public Property Description As String
        Public Property Active As Boolean
    End Class

    Public Class WorkflowTemplateFullDTO : Inherits WorkflowTemplateHeaderDTO
        Public Property Steps As New List(Of String)
        Public Property Attributes As New List(Of AttributeDTO)
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property EventTemplate As EventTemplateService
        ReadOnly Property EventTemplates As EventTemplateService
        ReadOnly Property SchedulerTemplate As SchedulerTemplateService
        ReadOnly Property SchedulerTemplates As SchedulerTemplateService
        ReadOnly Property WorkflowTemplate As WorkflowTemplateService
        ReadOnly Property WorkflowTemplates As WorkflowTemplateService
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property EventTemplate As EventTemplateService Implements Interfaces.Factory.IBusinessObjectFactory.EventTemplate, Interfaces.Factory.IBusinessObjectFactory.EventTemplates
            Get
                Return New EventTemplateService(Me)
            End Get
        End Property
        Public ReadOnly Property SchedulerTemplate As SchedulerTemplateService Implements Interfaces.Factory.IBusinessObjectFactory.SchedulerTemplate, Interfaces.Factory.IBusinessObjectFactory.SchedulerTemplates
            Get
                Return New SchedulerTemplateService(Me)
            End Get
        End Property
        Public ReadOnly Property WorkflowTemplate As WorkflowTemplateService Implements Interfaces.Factory.IBusinessObjectFactory.WorkflowTemplate, Interfaces.Factory.IBusinessObjectFactory.WorkflowTemplates
            Get
                Return New WorkflowTemplateService(Me)
            End Get
        End Property
    End Class

    Public Class EventTemplateService
        Inherits VersionedTable(Of EventTemplateFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function CreateEventTemplate() As EventTemplateFullDTO
            Return New EventTemplateFullDTO With {.Version = 1D, .Active = True}
        End Function
        Public Sub UpdateEventTemplate(aTemplate As EventTemplateFullDTO, aOriginal As EventTemplateFullDTO)
            Save(aTemplate)
        End Sub
    End Class

    Public Class SchedulerTemplateService
        Inherits VersionedTable(Of SchedulerTemplateFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetSchedulerTemplatesHeader(aOqo As ODataQueryOptions(Of SchedulerTemplateFullDTO)) As IQueryable(Of SchedulerTemplateFullDTO)
            Return GetHeaders(aOqo)
        End Function
        Public Overloads Function GetHeaders(aFilters As List(Of TaskFilterDTO), aLayoutFields As List(Of String), aOrderBy As String, aSkip As Integer, aTake As Integer, aScanned As Decimal(), aExpression As String) As ODataWrapper(Of SchedulerTemplateFullDTO)
            Return GetHeaders(aFilters, aOrderBy, aSkip, aTake, aScanned, aExpression)
        End Function
        Public Function CreateSchedulerTemplate() As SchedulerTemplateFullDTO
            Return New SchedulerTemplateFullDTO With {.Version = 1D, .Active = True}
        End Function
        Public Sub UpdateSchedulerTemplate(aTemplate As SchedulerTemplateFullDTO, aOriginal As SchedulerTemplateFullDTO)
            Save(aTemplate)
        End Sub
    End Class

    Public Class WorkflowTemplateService
        Inherits VersionedTable(Of WorkflowTemplateFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetActiveHeaders(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aSkip As Integer, aTake As Integer, aScanned As Decimal()) As ODataWrapper(Of WorkflowTemplateHeaderDTO)
            Return AsHeaders(Of WorkflowTemplateHeaderDTO)(GetHeaders(aFilters, aOrderBy, aSkip, aTake, aScanned, Nothing, Function(t) t.Active))
        End Function
        Public Function GetHeadersWithAttributes() As IQueryable(Of WorkflowTemplateFullDTO)
            Return All().AsQueryable()
        End Function
        Public Function CreateWorkflowTemplate() As WorkflowTemplateFullDTO
            Return New WorkflowTemplateFullDTO With {.Version = 1D, .Active = True}
        End Function
        ' A new version starts inactive.
        Public Shadows Function CreateNewVersion(aId As Decimal?, aVersion As Decimal?) As WorkflowTemplateFullDTO
            CreateNewVersion = MyBase.CreateNewVersion(aId, aVersion)
            CreateNewVersion.Active = False
        End Function
        Public Sub UpdateWorkflowTemplate(aTemplate As WorkflowTemplateFullDTO, aOriginal As WorkflowTemplateFullDTO)
            Save(aTemplate)
        End Sub
    End Class
End Namespace
