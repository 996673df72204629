' Stand-in for the LIMS business layer's running workflows (made from workflow templates, completed step by step) with their info cards.
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class WorkflowHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Description As String
        Public Property WorkflowTemplate As Decimal?
        Public Property WorkflowTemplateVersion As Decimal?
        Public Property CurrentStep As Integer
        Public Property Completed As Boolean
        Public Property Status As Decimal?
        Public Property LifeCycle As Decimal?
        Public Property TransactionId As Decimal?
    End Class

    Public Class WorkflowFullDTO : Inherits WorkflowHeaderDTO
        Public Property Steps As New List(Of String)
        Public Property InfoCards As New List(Of InfoCardFullDTO)
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class CreateWorkflowDTO : Inherits BaseDTO
        Public Property WorkflowTemplate As Decimal?
        Public Property WorkflowTemplateVersion As Decimal?
        Public Property Description As String
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property Workflow As WorkflowService
        ReadOnly Property WorkflowInfoCards As WorkflowInfo
        ReadOnly Property WorkflowInfoField As WorkflowInfo
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property Workflow As WorkflowService Implements Interfaces.Factory.IBusinessObjectFactory.Workflow
            Get
                Return New WorkflowService(Me)
            End Get
        End Property
        Public ReadOnly Property WorkflowInfo As WorkflowInfo Implements Interfaces.Factory.IBusinessObjectFactory.WorkflowInfoCards, Interfaces.Factory.IBusinessObjectFactory.WorkflowInfoField
            Get
                Return New WorkflowInfo(Me)
            End Get
        End Property
    End Class

    Public Class WorkflowService
        Inherits Table(Of WorkflowFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetFull(aId As Decimal) As WorkflowFullDTO
            Dim lWorkflow = Samples.Copy(Of WorkflowFullDTO)(Find(aId))
            If lWorkflow Is Nothing Then Throw New BusinessException($"Workflow {aId} does not exist.")
            Return lWorkflow
        End Function
        Public Function GetHeader(aId As Decimal) As WorkflowHeaderDTO
            Return Samples.Copy(Of WorkflowHeaderDTO)(GetFull(aId))
        End Function
        Public Function GetWorkflows() As IEnumerable(Of WorkflowHeaderDTO)
            Return All().Select(Function(w) Samples.Copy(Of WorkflowHeaderDTO)(w)).ToList()
        End Function
        ' The workflow with its info cards but without their fields.
        Public Function GetLazy(aId As Decimal) As WorkflowFullDTO
            Dim lWorkflow = GetFull(aId)
            lWorkflow.InfoCards.ForEach(Sub(c) c.InfoFields = New List(Of InfoFieldFullDTO))
            Return lWorkflow
        End Function
        ' A new workflow with the steps of a workflow template version, stored.
        Public Function Create(aFrame As CreateWorkflowDTO) As WorkflowFullDTO
            Dim lTemplate = Uow.WorkflowTemplate.GetFull(aFrame.WorkflowTemplate, aFrame.WorkflowTemplateVersion)
            Return Save(New WorkflowFullDTO With {.Description = If(aFrame.Description, lTemplate.Description), .WorkflowTemplate = lTemplate.Id, .WorkflowTemplateVersion = lTemplate.Version, .Steps = lTemplate.Steps})
        End Function
        Public Sub Update(aWorkflow As WorkflowFullDTO, aOriginal As WorkflowFullDTO)
            Save(aWorkflow)
        End Sub
        ' Completes the current step; the workflow is completed with its last step.
        Public Sub CompleteStep(aId As Decimal)
            Dim lWorkflow = GetFull(aId)
            If lWorkflow.Completed Then Throw New BusinessException($"Workflow {aId} is already completed.")
            lWorkflow.CurrentStep += 1
            lWorkflow.Completed = lWorkflow.CurrentStep >= lWorkflow.Steps.Count
            Save(lWorkflow)
        End Sub
        Public Overloads Function GetHeaders(aFilters As List(Of TaskFilterDTO), aLayoutFields As List(Of String), aOrderBy As String, aSkip As Integer, aTake As Integer, aIncludeCount As Boolean, aWorkspaceIds As List(Of Decimal), aExpression As String) As ODataWrapper(Of WorkflowFullDTO)
            Return GetHeaders(aFilters, aOrderBy, aSkip, aTake, Nothing, aExpression)
        End Function
    End Class

    Public Class WorkflowInfo
        Inherits Table(Of WorkflowFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetLazy(aId As Decimal) As IQueryable(Of InfoCardFullDTO)
            Return Uow.Workflow.GetLazy(aId).InfoCards.AsQueryable()
        End Function
        Public Function GetLazy(aId As Decimal, aNodeNumber As Decimal, aByNodeNumber As Boolean) As IQueryable(Of InfoFieldFullDTO)
            Return Uow.Workflow.GetFull(aId).InfoCards.Where(Function(c) Equals(c.InfoCardNodeNumber, aNodeNumber)).SelectMany(Function(c) c.InfoFields).AsQueryable()
        End Function
    End Class
End Namespace
