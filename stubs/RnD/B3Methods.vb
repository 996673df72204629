' Stand-in for the LIMS business layer's sample methods and method cells: the worklist, reanalyses, cells created from the method definition's cell definitions, their value lists, and training-mode audit entries.
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Model
    Partial Public Class MethodFullDTO
        Public Property MethodVersion As Decimal?
        Public Property MethodCells As List(Of MethodCellHeaderDTO)
    End Class

    Public Class WorklistMethodDTO : Inherits MethodFullDTO
        Public Property ShouldSaveChanges As Boolean
        Public Property TransactionId As Decimal?
    End Class

    Partial Public Class MethodCellHeaderDTO
        Public Property Sample As Decimal?
        Public Property ParameterGroup As Decimal?
        Public Property ParameterGroupNode As Decimal?
        Public Property Parameter As Decimal?
        Public Property ParameterNode As Decimal?
        Public Property MethodId As Decimal?
        Public Property MethodVersion As Decimal?
        Public Property MethodNode As Decimal?
        Public Property CellId As Decimal?
        Public Property CellVersion As Decimal?
        Public Property Description As String
        Public Property Format As String
        Public Property Value As String
    End Class

    Public Class ValueListBaseDTO : Inherits BaseDTO
        Public Property Value As String
        Public Property Description As String
    End Class

    Public Class ValueList(Of T)
        Public Property Values As List(Of T)
    End Class
End Namespace

Namespace RnD.Common.Entities
    Public Class JsonObject(Of T)
        Public Sub New(aValue As T)
            Value = aValue
        End Sub
        Public Property Value As T
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property SampleMethodCells As SampleMethodCells
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property SampleMethodCells As SampleMethodCells Implements Interfaces.Factory.IBusinessObjectFactory.SampleMethodCells
            Get
                Return New SampleMethodCells(Me)
            End Get
        End Property
    End Class

    Partial Public Class MethodCellDefinition
        Public Property Id As Decimal?
        Public Property MethodId As Decimal?
        Public Property CellId As Decimal?
        Public Property CellVersion As Decimal?
        Public Property Description As String
        Public Property Format As String
        Public Property ValueList As New List(Of ValueListBaseDTO)
    End Class

    Public Class AuditEntry
        Public Property Id As Decimal?
        Public Property Action As String
        Public Property ObjectKey As String
        Public Property User As String
        Public Property [Date] As Date
    End Class

    Partial Public Class SampleParameterMethods
        Public Const CancelledMethodStatus As Decimal = 9D

        Public Shared Function Clone(Of T)(aItem As Object) As T
            Dim lItem = Newtonsoft.Json.Linq.JObject.FromObject(aItem)
            lItem.Remove("TypeName")
            Return lItem.ToObject(Of T)()
        End Function

        Private Function OfParameter(aSample As Decimal?, aGroup As Decimal?, aGroupNode As Decimal?, aParameter As Decimal?, aNode As Decimal?) As IEnumerable(Of MethodFullDTO)
            Return All().Where(Function(m) m.Sample = aSample AndAlso m.ParameterGroup = aGroup AndAlso m.ParameterGroupNode = aGroupNode AndAlso m.Parameter = aParameter AndAlso m.ParameterNode = aNode).OrderBy(Function(m) m.MethodNode)
        End Function

        Public Function GetAll(aSample As Decimal?, aGroup As Decimal?, aGroupNode As Decimal?, aParameter As Decimal?, aNode As Decimal?, aWithCells As Boolean, aFilter As List(Of String)) As List(Of MethodFullDTO)
            Dim lMethods = OfParameter(aSample, aGroup, aGroupNode, aParameter, aNode).Where(Function(m) aFilter Is Nothing OrElse aFilter.Contains(m.ShortDescription)).Select(Function(m) Clone(Of MethodFullDTO)(m)).ToList()
            If aWithCells Then lMethods.ForEach(Sub(m) m.MethodCells = Uow.SampleMethodCells.GetAll(m.Sample, m.ParameterGroup, m.ParameterGroupNode, m.Parameter, m.ParameterNode, m.MethodId, m.MethodNode))
            Return lMethods
        End Function

        Public Function GetMethodReAnalysis(aSample As Decimal, aGroup As Decimal, aGroupNode As Decimal, aParameter As Decimal, aNode As Decimal, aMethod As Decimal, aMethodNode As Decimal) As List(Of MethodHeaderDTO)
            Return OfParameter(aSample, aGroup, aGroupNode, aParameter, aNode).Where(Function(m) m.MethodId = aMethod).Select(Function(m) Clone(Of MethodHeaderDTO)(m)).ToList()
        End Function

        Public Function ReanalysisAllowed(aMethod As MethodHeaderDTO) As Boolean
            Dim lStored = Find(aMethod.Id)
            Return lStored IsNot Nothing AndAlso lStored.Status <> CancelledMethodStatus
        End Function

        Public Sub LogAuditForTrainigMode(aSample As Decimal, aGroup As Decimal, aGroupNode As Decimal, aParameter As Decimal, aNode As Decimal, aMethod As Decimal, aMethodNode As Decimal)
            Uow.Table(Of AuditEntry)().Save(New AuditEntry With {.Action = "TrainingModeAccess", .ObjectKey = String.Join("/", aSample, aGroup, aGroupNode, aParameter, aNode, aMethod, aMethodNode), .User = Uow.User.DatabaseUser, .Date = Date.Now})
        End Sub

        Public Function GetSampleMethodsHeaders(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aSkip As Integer, aTake As Integer, aScanned As List(Of MethodHeaderDTO), aInnerColumns As List(Of String), aExpression As String) As ODataWrapper(Of MethodFullDTO)
            Dim lRows = GetHeaders(aFilters, aOrderBy, 0, 0).Value.Where(Function(m) (aScanned Is Nothing OrElse aScanned.Count = 0 OrElse aScanned.Any(Function(s) Equals(s.Id, m.Id))) AndAlso
                (String.IsNullOrEmpty(aExpression) OrElse If(m.ShortDescription, "").IndexOf(aExpression, StringComparison.OrdinalIgnoreCase) >= 0)).ToList()
            Return New ODataWrapper(Of MethodFullDTO) With {.Count = lRows.Count, .Value = lRows.Skip(aSkip).Take(If(aTake > 0, aTake, Integer.MaxValue)).ToList()}
        End Function

        Public Sub Update(aMethods As List(Of MethodFullDTO), aOriginals As List(Of MethodFullDTO))
            ' The cells are stored on their own.
            aMethods.ForEach(Sub(m) Save(Clone(Of MethodFullDTO)(m)).MethodCells = Nothing)
        End Sub
    End Class

    Partial Public Class SampleMethodCells
        Inherits Table(Of MethodCellHeaderDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub

        Public Function GetAll(aSample As Decimal?, aGroup As Decimal?, aGroupNode As Decimal?, aParameter As Decimal?, aNode As Decimal?, aMethod As Decimal?, aMethodNode As Decimal?) As List(Of MethodCellHeaderDTO)
            Return All().Where(Function(c) c.Sample = aSample AndAlso c.ParameterGroup = aGroup AndAlso c.ParameterGroupNode = aGroupNode AndAlso c.Parameter = aParameter AndAlso c.ParameterNode = aNode AndAlso c.MethodId = aMethod AndAlso c.MethodNode = aMethodNode).OrderBy(Function(c) c.CellId).ToList()
        End Function

        Public Function GetMethodCell(aSample As Decimal, aGroup As Decimal, aGroupNode As Decimal, aParameter As Decimal, aNode As Decimal, aMethod As Decimal, aMethodNode As Decimal, aCell As Decimal) As MethodCellHeaderDTO
            Return GetAll(aSample, aGroup, aGroupNode, aParameter, aNode, aMethod, aMethodNode).FirstOrDefault(Function(c) c.CellId = aCell)
        End Function

        Private Function CellsOf(aMethod As MethodHeaderDTO) As List(Of MethodCellHeaderDTO)
            Dim lMethod = Uow.SampleParameterMethods.Find(aMethod.Id)
            If lMethod Is Nothing Then Throw New BusinessException($"Method {aMethod.Id} does not exist.")
            Return GetAll(lMethod.Sample, lMethod.ParameterGroup, lMethod.ParameterGroupNode, lMethod.Parameter, lMethod.ParameterNode, lMethod.MethodId, lMethod.MethodNode)
        End Function

        Public Function CheckIfMethodCellsAreCreated(aMethod As MethodHeaderDTO) As Boolean
            Return CellsOf(aMethod).Count > 0
        End Function

        Public Function CreateMethodCells(aMethod As MethodHeaderDTO) As List(Of MethodCellHeaderDTO)
            Dim lCells = CellsOf(aMethod)
            Dim lMethod = Uow.SampleParameterMethods.Find(aMethod.Id)
            For Each lDefinition In Uow.Table(Of MethodCellDefinition)().All().Where(Function(d) d.MethodId = lMethod.MethodId AndAlso Not lCells.Any(Function(c) c.CellId = d.CellId))
                Dim lCell = SampleParameterMethods.Clone(Of MethodCellHeaderDTO)(lMethod)
                lCell.Id = Nothing : lCell.CellId = lDefinition.CellId : lCell.CellVersion = lDefinition.CellVersion : lCell.Description = lDefinition.Description : lCell.Format = lDefinition.Format
                lCells.Add(Save(lCell))
            Next
            Return lCells.OrderBy(Function(c) c.CellId).ToList()
        End Function

        Public Function GetValueListForMethodCell(aMethod As Decimal?, aCell As Decimal?, aCellVersion As Decimal?) As ValueList(Of ValueListBaseDTO)
            Dim lDefinition = Uow.Table(Of MethodCellDefinition)().All().FirstOrDefault(Function(d) d.MethodId = aMethod AndAlso d.CellId = aCell AndAlso (Not aCellVersion.HasValue OrElse d.CellVersion = aCellVersion))
            Return New ValueList(Of ValueListBaseDTO) With {.Values = If(lDefinition?.ValueList, New List(Of ValueListBaseDTO))}
        End Function
    End Class
End Namespace
