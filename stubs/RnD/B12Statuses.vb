' Stand-in for the LIMS business layer's statuses, life-cycle status transitions and the status modifier that moves objects along them.
Imports System.Web.Http.OData.Query
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class StatusDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Description As String
        Public Property Approval As Boolean
    End Class

    Public Class StatusTransitionDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property LifeCycle As Decimal?
        Public Property LifeCycleVersion As Decimal?
        Public Property StatusFrom As Decimal?
        Public Property StatusTo As Decimal?
        Public Property StatusToName As String
        Public Property Manual As Boolean
        Public Property ApproveReject As Boolean
        Public Property Condition As String
        Public Property AuthorizationFunction As String
    End Class

    ' A condition or authorization function that a status transition can name.
    Public Class StatusTransitionFunctionDTO
        Public Property Id As String
        Public Property Kind As String
    End Class

    Public Class StatusInfoDTO : Inherits BaseDTO
        Public Property ObjectType As String
        Public Property Id As Decimal?
        Public Property LifeCycleID As Decimal?
        Public Property LifeCycleVersion As Decimal?
        Public Property StatusFrom As Decimal?
    End Class

    Public Class StatusChangeHelperDTO : Inherits BaseDTO
        Public Property Items As New List(Of StatusInfoDTO)
        Public Property StatusTo As Decimal?
        Public Property Comment As String
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property Status As StatusService
        ReadOnly Property Statuses As StatusService
        ReadOnly Property StatusTransition As StatusTransitionService
        ReadOnly Property StatusTransitions As StatusTransitionService
        ReadOnly Property StatusModifier As StatusModifier
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property Status As StatusService Implements Interfaces.Factory.IBusinessObjectFactory.Status, Interfaces.Factory.IBusinessObjectFactory.Statuses
            Get
                Return New StatusService(Me)
            End Get
        End Property
        Public ReadOnly Property StatusTransition As StatusTransitionService Implements Interfaces.Factory.IBusinessObjectFactory.StatusTransition, Interfaces.Factory.IBusinessObjectFactory.StatusTransitions
            Get
                Return New StatusTransitionService(Me)
            End Get
        End Property
        Public ReadOnly Property StatusModifier As StatusModifier Implements Interfaces.Factory.IBusinessObjectFactory.StatusModifier
            Get
                Return New StatusModifier(Me)
            End Get
        End Property
    End Class

    Public Class StatusService
        Inherits Table(Of StatusDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Overloads Function GetHeaders() As IQueryable(Of StatusDTO)
            Return All().AsQueryable()
        End Function
        Public Function GetAll(aOqo As ODataQueryOptions(Of StatusDTO)) As IQueryable(Of StatusDTO)
            Return CType(aOqo.ApplyTo(GetHeaders()), IQueryable(Of StatusDTO))
        End Function
        Public Function GetHeader(aId As Decimal) As StatusDTO
            Dim lStatus = Find(aId)
            If lStatus Is Nothing Then Throw New BusinessException($"Status {aId} does not exist.")
            Return lStatus
        End Function
        Public Function GetEmpty() As StatusDTO
            Return New StatusDTO
        End Function
        Public Sub Update(aStatus As StatusDTO, aOriginal As StatusDTO)
            Save(aStatus)
        End Sub
        ' The statuses that some life cycle (of the task type) uses.
        Public Function GetPossibleStatusesByTaskType(aTaskType As String) As IQueryable(Of StatusDTO)
            Dim lUsed = Uow.LifeCycle.All().Where(Function(l) aTaskType Is Nothing OrElse l.LifeCycleType = aTaskType).SelectMany(Function(l) l.Statuses).ToList()
            Return All().Where(Function(s) s.Id.HasValue AndAlso lUsed.Contains(s.Id.Value)).AsQueryable()
        End Function
        Public Function GetPossibleStatuses() As IQueryable(Of StatusDTO)
            Return GetPossibleStatusesByTaskType(Nothing)
        End Function
        Public Function GetStatusesForApproval() As List(Of BaseStatusDTO)
            Return All().Where(Function(s) s.Approval).Select(Function(s) New BaseStatusDTO With {.Id = s.Id, .Description = s.Description}).ToList()
        End Function
    End Class

    Public Class StatusTransitionService
        Inherits Table(Of StatusTransitionDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Overloads Function GetHeaders() As IQueryable(Of StatusTransitionDTO)
            Return All().AsQueryable()
        End Function
        ' The transitions of a version of a life cycle.
        Public Overloads Function GetHeaders(aLifeCycle As Decimal?, aVersion As Decimal?) As IQueryable(Of StatusTransitionDTO)
            Return All().Where(Function(t) Equals(t.LifeCycle, aLifeCycle) AndAlso Equals(t.LifeCycleVersion, aVersion)).AsQueryable()
        End Function
        ' The transitions (by target status) that every item can take from its status.
        Private Function Common(aHelper As StatusChangeHelperDTO, aKind As Func(Of StatusTransitionDTO, Boolean)) As List(Of StatusTransitionDTO)
            Dim lPerItem = aHelper.Items.Select(Function(i) GetHeaders(i.LifeCycleID, i.LifeCycleVersion).Where(Function(t) Equals(t.StatusFrom, i.StatusFrom) AndAlso aKind(t)).ToList()).ToList()
            If lPerItem.Count = 0 Then Return New List(Of StatusTransitionDTO)
            Return lPerItem(0).Where(Function(t) lPerItem.All(Function(l) l.Any(Function(o) Equals(o.StatusTo, t.StatusTo)))).ToList()
        End Function
        Public Overloads Function GetHeaders(aHelper As StatusChangeHelperDTO) As IQueryable(Of StatusTransitionDTO)
            Return Common(aHelper, Function(t) t.Manual).AsQueryable()
        End Function
        Public Function GetApproveRejectTransitions(aHelper As StatusChangeHelperDTO) As IQueryable(Of StatusTransitionDTO)
            Return Common(aHelper, Function(t) t.ApproveReject).AsQueryable()
        End Function
        Public Function GetAllStatusTransitionConditions() As IEnumerable(Of String)
            Return Uow.Table(Of StatusTransitionFunctionDTO)().All().Where(Function(f) f.Kind = "Condition").Select(Function(f) f.Id)
        End Function
        Public Function GetAuthorizationFunctions() As IEnumerable(Of String)
            Return Uow.Table(Of StatusTransitionFunctionDTO)().All().Where(Function(f) f.Kind = "Authorization").Select(Function(f) f.Id)
        End Function
    End Class

    Public Class StatusModifier
        Inherits Table(Of StatusTransitionDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        ' Moves each item (an object of type <ObjectType>FullDTO) to the target status when a transition of the kind allows it.
        Private Sub Modify(aData As StatusChangeHelperDTO, aAllowed As List(Of StatusTransitionDTO))
            If Not aAllowed.Any(Function(t) Equals(t.StatusTo, aData.StatusTo)) Then Throw New BusinessException($"No allowed status transition to status {aData.StatusTo}.")
            For Each lItem In aData.Items
                Dim lType = GetType(ObjectFactory).Assembly.GetTypes().Single(Function(t) t.Name = lItem.ObjectType & "FullDTO")
                Dim lTable As Object = Activator.CreateInstance(GetType(Table(Of )).MakeGenericType(lType), Uow)
                Dim lStored = lTable.Find(New Object() {lItem.Id})
                If lStored Is Nothing Then Throw New BusinessException($"{lItem.ObjectType} {lItem.Id} does not exist.")
                Dim lObject As Object = JsonConvert.DeserializeObject(JsonConvert.SerializeObject(lStored), lType)
                lObject.Status = aData.StatusTo
                lTable.Save(lObject)
            Next
        End Sub
        Public Sub ModifyStatusWithOnlyManualTransitions(aData As StatusChangeHelperDTO)
            Modify(aData, Uow.StatusTransition.GetHeaders(aData).ToList())
        End Sub
        Public Sub ModifyStatusWithApproveRejectTransitions(aData As StatusChangeHelperDTO)
            Modify(aData, Uow.StatusTransition.GetApproveRejectTransitions(aData).ToList())
        End Sub
    End Class
End Namespace
