' Stand-in for the LIMS business layer's workspaces and the objects assigned to them, each named "Kind:Id" (e.g. "Sample:12") after a stand-in DTO KindFullDTO or KindDTO with a Workspace property.
Imports System.Reflection
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class WorkspaceHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Description As String
        Public Property Active As Boolean
    End Class

    Public Class WorkspaceFullDTO : Inherits WorkspaceHeaderDTO
        Public Property Users As New List(Of String)
    End Class

    Public Class WorkspaceDropdownObjectDTO
        Public Property Id As Decimal?
        Public Property Description As String
    End Class

    Public Class AssignObjectsResultDTO
        Public Property Errors As New List(Of String)
        Public ReadOnly Property HasErrors As Boolean
            Get
                Return Errors.Count > 0
            End Get
        End Property
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property Workspaces As WorkspaceService
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property Workspaces As WorkspaceService Implements Interfaces.Factory.IBusinessObjectFactory.Workspaces
            Get
                Return New WorkspaceService(Me)
            End Get
        End Property
    End Class

    Public Class WorkspaceService
        Inherits Table(Of WorkspaceFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub

        Public Overloads Function GetHeaders() As IEnumerable(Of WorkspaceHeaderDTO)
            Return All().Where(Function(w) w.Active)
        End Function
        Public Overloads Function GetHeaders(aDescription As String) As IEnumerable(Of WorkspaceHeaderDTO)
            Return GetHeaders().Where(Function(w) String.IsNullOrEmpty(aDescription) OrElse If(w.Description, "").IndexOf(aDescription, StringComparison.OrdinalIgnoreCase) >= 0)
        End Function
        Public Function GetAllHeaders() As IEnumerable(Of WorkspaceHeaderDTO)
            Return All()
        End Function
        Public Function GetFull(aId As Decimal) As WorkspaceFullDTO
            Return Find(aId)
        End Function
        Public Function GetEmpty() As WorkspaceFullDTO
            Return New WorkspaceFullDTO With {.Active = True}
        End Function
        Public Sub UpdateWorkspaces(aWorkspace As WorkspaceFullDTO, aOriginal As WorkspaceFullDTO)
            Save(aWorkspace)
        End Sub
        Private Sub SetActive(aId As Decimal, aActive As Boolean)
            Dim lWorkspace = Find(aId)
            If lWorkspace Is Nothing Then Throw New BusinessException($"Workspace {aId} does not exist.")
            lWorkspace.Active = aActive
            Save(lWorkspace)
        End Sub
        Public Sub DeactivateWorkspace(aId As Decimal)
            SetActive(aId, False)
        End Sub
        Public Sub ReactivateWorkspace(aId As Decimal)
            SetActive(aId, True)
        End Sub
        Public Function GetAvailableWorkspaceDropdownElements() As List(Of WorkspaceDropdownObjectDTO)
            Return All().Where(Function(w) w.Active AndAlso (w.Users.Count = 0 OrElse w.Users.Contains(Uow.User.DatabaseUser, StringComparer.OrdinalIgnoreCase))).
                Select(Function(w) New WorkspaceDropdownObjectDTO With {.Id = w.Id, .Description = w.Description}).ToList()
        End Function

        Private Shared Function KindType(aKind As String) As Type
            Return {aKind & "FullDTO", aKind & "DTO"}.Select(Function(n) GetType(WorkspaceService).Assembly.GetTypes().FirstOrDefault(Function(t) t.Name.Equals(n, StringComparison.OrdinalIgnoreCase))).
                FirstOrDefault(Function(t) t IsNot Nothing AndAlso t.GetProperty("Workspace")?.PropertyType Is GetType(Decimal?))
        End Function
        Private Function Rows(aType As Type) As IEnumerable(Of Object)
            Dim lTable = GetType(ObjectFactory).GetMethod("Table").MakeGenericMethod(aType).Invoke(Uow, Nothing)
            Return CType(lTable.GetType().GetMethod("All").Invoke(lTable, Nothing), IEnumerable).Cast(Of Object)()
        End Function
        Private Sub Store(aItem As Object)
            Dim lTable = GetType(ObjectFactory).GetMethod("Table").MakeGenericMethod(aItem.GetType()).Invoke(Uow, Nothing)
            lTable.GetType().GetMethod("Save").Invoke(lTable, {aItem})
        End Sub
        Private Sub Move(aObjects As List(Of String), aWorkspace As Decimal?, aResult As AssignObjectsResultDTO)
            For Each lName In If(aObjects, New List(Of String))
                Dim lParts = lName.Split(":"c)
                Dim lType = If(lParts.Length = 2, KindType(lParts(0)), Nothing)
                Dim lRows = If(lType Is Nothing, New List(Of Object), Rows(lType).Where(Function(r) DataStore.KeyText(DataStore.KeyOf(r)(0)) = lParts(1).Trim()).ToList())
                If lRows.Count = 0 Then aResult.Errors.Add($"{lName} does not exist.") : Continue For
                For Each lRow In lRows
                    lType.GetProperty("Workspace").SetValue(lRow, aWorkspace)
                    Store(lRow)
                Next
            Next
        End Sub
        Public Function AssignToWorkspace(aWorkspaceId As Decimal, aObjects As List(Of String)) As AssignObjectsResultDTO
            If Find(aWorkspaceId) Is Nothing Then Throw New BusinessException($"Workspace {aWorkspaceId} does not exist.")
            Dim lResult As New AssignObjectsResultDTO
            Move(aObjects, aWorkspaceId, lResult)
            Return lResult
        End Function
        Public Sub RemoveFromWorkspace(aWorkspaceId As Decimal, aObjects As List(Of String))
            Move(If(aObjects, New List(Of String)).Where(Function(n) InWorkspace(n, aWorkspaceId)).ToList(), Nothing, New AssignObjectsResultDTO)
        End Sub
        Private Function InWorkspace(aName As String, aWorkspaceId As Decimal) As Boolean
            Dim lParts = aName.Split(":"c)
            Dim lType = If(lParts.Length = 2, KindType(lParts(0)), Nothing)
            Return lType IsNot Nothing AndAlso Rows(lType).Any(Function(r) DataStore.KeyText(DataStore.KeyOf(r)(0)) = lParts(1).Trim() AndAlso Equals(lType.GetProperty("Workspace").GetValue(r), CType(aWorkspaceId, Decimal?)))
        End Function
        Public Sub TransferEntities(aWorkspaceId As Decimal)
            For Each lType In GetType(WorkspaceService).Assembly.GetTypes().Where(Function(t) t.Name.EndsWith("DTO") AndAlso Not t.IsAbstract AndAlso t.GetProperty("Workspace")?.PropertyType Is GetType(Decimal?))
                For Each lRow In Rows(lType).Where(Function(r) r.GetType() Is lType AndAlso Equals(lType.GetProperty("Workspace").GetValue(r), CType(aWorkspaceId, Decimal?)))
                    lType.GetProperty("Workspace").SetValue(lRow, Nothing)
                    Store(lRow)
                Next
            Next
        End Sub
    End Class
End Namespace
