' Stand-in for the LIMS business layer's task definitions with their keys and the select dialogs of tasks.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.BusinessLayer.Interfaces.Model.Interfaces
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Model.Interfaces
    Public Interface IHasInfoCards
        Property InfoCards As List(Of InfoCardFullDTO)
    End Interface
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class TaskDefinitionHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Version As Decimal?
        Public Property ShortDescription As String
        Public Property TaskType As String
    End Class

    Public Class TaskDefinitionFullDTO : Inherits TaskDefinitionHeaderDTO
        Public Property TaskKeys As New List(Of TaskKeyDTO)
    End Class

    Partial Public Class TaskKeyDTO : Inherits BaseDTO
        Public Property Sequence As Decimal?
        Public Property Description As String
        Public Property ColumnType As String
        Public Property ColumnId As String
        Public Property Value As String
    End Class

    Public Class InfoCardHolderDTO : Inherits BaseDTO
        Implements IHasInfoCards
        Public Property InfoCards As List(Of InfoCardFullDTO) Implements IHasInfoCards.InfoCards
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.ExtensionMethods
    Public Module ExtensionMethods
        ' An interface is read as the first class of the business layer that implements it.
        Public Function Deserialize(Of T)(aText As String) As T
            Dim lType = If(GetType(T).IsInterface, GetType(ExtensionMethods).Assembly.GetTypes().First(Function(c) c.IsClass AndAlso GetType(T).IsAssignableFrom(c)), GetType(T))
            Return DirectCast(JsonConvert.DeserializeObject(aText, lType), T)
        End Function
    End Module
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property TaskDefinition As TaskDefinitionService
        ReadOnly Property TaskSelectDialog As TaskSelectDialogService
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property TaskDefinition As TaskDefinitionService Implements Interfaces.Factory.IBusinessObjectFactory.TaskDefinition
            Get
                Return New TaskDefinitionService(Me)
            End Get
        End Property
        Public ReadOnly Property TaskSelectDialog As TaskSelectDialogService Implements Interfaces.Factory.IBusinessObjectFactory.TaskSelectDialog
            Get
                Return New TaskSelectDialogService(Me)
            End Get
        End Property
    End Class

    Partial Public Class TaskDefinitionService
        Inherits Table(Of TaskDefinitionFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetFull(aId As Decimal, aVersion As Decimal) As TaskDefinitionFullDTO
            Dim lTask = Find(aId, aVersion)
            If lTask Is Nothing Then Throw New BusinessException($"Task {aId} version {aVersion} does not exist.")
            Return JsonConvert.DeserializeObject(Of TaskDefinitionFullDTO)(JsonConvert.SerializeObject(lTask))
        End Function
    End Class

    Public Class TaskSelectDialogService
        Private ReadOnly Uow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            Uow = aUow
        End Sub
        ' The task's keys as JSON, each valued from the substitution values (a JSON object by key description) where these name it.
        Public Function GetSelectDialogResult(aTaskId As Decimal, aVersion As Decimal, aSubstitutionValues As String) As String
            Dim lTask = Uow.TaskDefinition.GetFull(aTaskId, aVersion)
            Dim lValues = If(String.IsNullOrEmpty(aSubstitutionValues), New JObject, JObject.Parse(aSubstitutionValues))
            For Each lKey In lTask.TaskKeys.Where(Function(k) lValues(k.Description) IsNot Nothing)
                lKey.Value = lValues(lKey.Description).ToString()
            Next
            Return JsonConvert.SerializeObject(lTask.TaskKeys)
        End Function
        ' The task of the dialog, its keys on info fields valued from the opening info field's card.
        Public Function OnOpenDialog(aTaskId As Decimal, aInfoFieldId As Decimal, aInfoFieldNodeNumber As Decimal, aInfoCardId As Decimal, aInfoCardNodeNumber As Decimal, aRoot As IHasInfoCards) As TaskDefinitionFullDTO
            Dim lTask = Uow.TaskDefinition.All().Where(Function(t) t.Id = aTaskId).OrderByDescending(Function(t) t.Version).FirstOrDefault()
            If lTask Is Nothing Then Throw New BusinessException($"Task {aTaskId} does not exist.")
            lTask = Uow.TaskDefinition.GetFull(aTaskId, lTask.Version.Value)
            Dim lCard = If(aRoot?.InfoCards, New List(Of InfoCardFullDTO)).FirstOrDefault(Function(c) Equals(c.Id, CType(aInfoCardId, Decimal?)) AndAlso Equals(If(c.InfoCardNodeNumber, aInfoCardNodeNumber), aInfoCardNodeNumber))
            If lCard Is Nothing OrElse Not lCard.InfoFields.Any(Function(f) Equals(f.Id, CType(aInfoFieldId, Decimal?))) Then Throw New BusinessException($"Info field {aInfoFieldId} is not on info card {aInfoCardId}.")
            For Each lKey In lTask.TaskKeys.Where(Function(k) k.ColumnType = "InfoField")
                lKey.Value = lCard.InfoFields.FirstOrDefault(Function(f) f.Id.ToString() = lKey.ColumnId)?.InfoFieldValue
            Next
            Return lTask
        End Function
    End Class
End Namespace
