' Stand-in for the LIMS business layer's Interspec materials: materials by id or material value, their status (active, historic) and the material grid.
Imports RnD.BusinessLayer.Interfaces.Interspec.Model
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Interspec.Model
    Public Class MaterialDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property MaterialValue As String
        Public Property Description As String
        Public Property Status As String
        Public Property Workspace As Decimal?
    End Class
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class MaterialService
        Private ReadOnly Property Materials As Table(Of MaterialDTO)
            Get
                Return Uow.Table(Of MaterialDTO)()
            End Get
        End Property

        Public Function GetFull(aMaterialValue As String) As MaterialDTO
            Dim lMaterial = Materials.All().FirstOrDefault(Function(m) m.MaterialValue = aMaterialValue)
            If lMaterial Is Nothing Then Throw New BusinessException($"Material {aMaterialValue} does not exist.")
            Return Samples.Copy(Of MaterialDTO)(lMaterial)
        End Function

        Public Function GetFull(aId As Decimal) As MaterialDTO
            Dim lMaterial = Materials.Find(aId)
            If lMaterial Is Nothing Then Throw New BusinessException($"Material {aId} does not exist.")
            Return Samples.Copy(Of MaterialDTO)(lMaterial)
        End Function

        Public Function CreateMaterial(aMaterialValue As String, aDescription As String) As MaterialDTO
            Return New MaterialDTO With {.MaterialValue = aMaterialValue, .Description = aDescription}
        End Function

        Public Sub UpdateMaterial(aMaterial As MaterialDTO, aOriginal As MaterialDTO, aInfoFields As Object)
            Materials.Save(aMaterial)
        End Sub

        Private Sub SetStatus(aId As Decimal, aStatus As String)
            Dim lMaterial = GetFull(aId)
            lMaterial.Status = aStatus
            Materials.Save(lMaterial)
        End Sub

        Public Sub MakeActive(aId As Decimal)
            SetStatus(aId, "Active")
        End Sub

        Public Sub MakeHistoric(aId As Decimal)
            SetStatus(aId, "Historic")
        End Sub

        Public Function GetHeaders(aFilters As List(Of TaskFilterDTO), aLayoutFields As List(Of String), aOrderBy As String, aSkip As Integer, aTake As Integer, aIncludeCount As Boolean, aWorkspaceIds As List(Of Decimal), aExpression As String) As ODataWrapper(Of MaterialDTO)
            Return Materials.GetHeaders(aFilters, aOrderBy, aSkip, aTake, Nothing, aExpression, Function(m) If(aWorkspaceIds, New List(Of Decimal)).Count = 0 OrElse aWorkspaceIds.Contains(CDec(If(m.Workspace, 0D))))
        End Function
    End Class
End Namespace
