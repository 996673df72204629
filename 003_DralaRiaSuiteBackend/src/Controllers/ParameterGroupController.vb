' Lists assignable and current parameters for a sample's parameter group node, and cancels
' parameter groups. Each action works on its own unit of work with event management set to None,
' and all three actions carry the same InterLimsClient license authorization attribute.
Imports DralaRiaSuiteBackend
Imports System.Web.Http
Imports Microsoft.Web.Http
Imports Microsoft.Web.Http.Data
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Serialization
Imports RDnL.Logger
Imports System.Net.Http
Imports System.Web.Http.OData
Imports System.Web.Http.OData.Query


Namespace Global.RnDSuiteBackend.Controllers
Public Class ParameterGroupController
        Inherits BaseController

    <RnDSuiteBackend.Filters.ActionExceptionMessage("GetParameterDefinitionParameterGroup")>
    <AuthorizeByUserLicense(RnD.Common.Enums.FunctionalAccessRights.APPLIC.InterLimsClient)>
    Public Function GetParameterDefinitions(aSampleId As Decimal, aParameterGroup As Decimal, aParameterGroupNode As Decimal) As IEnumerable(Of MixedParameterDTO)

        ' ToList runs the repository query inside the action before exposing it as queryable. No
        ' ordering is applied here, unlike GetParameters.
        Return CreateUnitOfWork(RnD.Common.Enums.EventManagerType.None).SampleTypeParameterDefinitions.GetAssignableParameterDefinitions(aSampleId, aParameterGroup, aParameterGroupNode).ToList().AsQueryable

    End Function

    <RnDSuiteBackend.Filters.ActionExceptionMessage("GetParameters")>
    <AuthorizeByUserLicense(RnD.Common.Enums.FunctionalAccessRights.APPLIC.InterLimsClient)>
    Public Function GetParameters(aSampleId As Decimal, aParameterGroup As Decimal, aParameterGroupNode As Decimal) As IEnumerable(Of MixedParameterDTO)

        Dim lResult As IEnumerable(Of MixedParameterDTO)

        lResult = CreateUnitOfWork(RnD.Common.Enums.EventManagerType.None).SampleParameters.GetMixedParameters(aSampleId, aParameterGroup, aParameterGroupNode)

        ' Sorting by ParameterNode returns parameters in node order, and the sorted rows are
        ' materialized before being wrapped as queryable.
        Return lResult.OrderBy(Function(x) x.ParameterNode).ToList.AsQueryable

    End Function

    ''' <summary>
    ''' Cancels the posted parameter group and saves inside a Using block, so the unit of work is
    ''' disposed even if Cancel or SaveChanges throws.
    ''' </summary>
    <HttpPost>
    <AuthorizeByUserLicense(RnD.Common.Enums.FunctionalAccessRights.APPLIC.InterLimsClient)>
    Public Function Cancel(<FromBody> aParameterGroup As ParameterGroupFullDTO) As ParameterGroupFullDTO

        Dim lResult As ParameterGroupFullDTO
        lResult = Nothing
        Using lUnitOfWork = CreateUnitOfWork(RnD.Common.Enums.EventManagerType.None)

            lUnitOfWork.SampleParameterGroups.Cancel(aParameterGroup)
            lUnitOfWork.SaveChanges()

        End Using
        Return lResult

    End Function

End Class
End Namespace
