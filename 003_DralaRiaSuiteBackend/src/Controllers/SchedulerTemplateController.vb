' Serves versioned scheduler templates: full reads, blank templates, header lists shaped by OData
' options, editable and new versions, and saving change sets. Each action hands its work to the
' SchedulerTemplate or SchedulerTemplates members of a unit of work from CreateUnitOfWork. Only
' CreateNewVersion and Submit call SaveChanges. Submit handles entries one at a time, each in its
' own disposed unit of work.
Imports DralaRiaSuiteBackend
Imports System.Web.Http
Imports System.Web.Http.OData.Query
Imports RnD.BusinessLayer.Interfaces.Model
Imports System.Net.Http
Imports System.Web.Http.Controllers
Imports System.Web.Http.ValueProviders
Imports Microsoft.Web.Http.Data
Imports Newtonsoft.Json
Imports System.Net
Imports RnD.Common
Imports RnD.Common.Enums

Namespace Global.RnDSuiteBackend.Controllers
    Public Class SchedulerTemplateController
        Inherits BaseController

#Region "Queries"
        <Filters.ActionExceptionMessage("GetFullSchedulerTemplate")>
        Public Function GetFull(id As Decimal, version As Decimal) As SchedulerTemplateFullDTO
            Dim uow = CreateUnitOfWork(EventManagerType.Default)
            Return uow.SchedulerTemplate.GetFull(id, version)
        End Function


        <Filters.ActionExceptionMessage("CreateSchedulerTemplate")>
        Public Function GetEmpty() As SchedulerTemplateFullDTO
            Dim uow = CreateUnitOfWork(EventManagerType.Default)
            ' Builds a new template without saving it.
            Return uow.SchedulerTemplate.CreateSchedulerTemplate()
        End Function

        <Filters.ActionExceptionMessage("GetSchedulerTemplatesHeader")>
        Public Function GetHeaders(aOqo As ODataQueryOptions(Of SchedulerTemplateFullDTO)) As List(Of SchedulerTemplateFullDTO)
            ' The OData options are passed whole to the header query. ToList runs that query
            ' before the response is written.
            Return CreateUnitOfWork(EventManagerType.Default).SchedulerTemplates.GetSchedulerTemplatesHeader(aOqo).ToList()
        End Function

        <Filters.ActionExceptionMessage("GetEditableVersion")>
        Public Function GetEditableVersion(id As Decimal?) As SchedulerTemplateFullDTO
            Dim uow = CreateUnitOfWork(EventManagerType.Default)
            Return uow.SchedulerTemplate.GetEditableVersion(id)
        End Function

        ''' <summary>
        ''' Bound to GET even though it writes. The DTO returned is the one CreateNewVersion
        ''' produced and is not read again after SaveChanges.
        ''' </summary>
        <HttpGet>
        <Filters.ActionExceptionMessage("CreateNewVersion")>
        Public Function CreateNewVersion(id As Decimal?, version As Decimal?) As SchedulerTemplateFullDTO
            Dim uow = CreateUnitOfWork(EventManagerType.Default)
            Dim result = uow.SchedulerTemplate.CreateNewVersion(id, version)
            uow.SaveChanges(Nothing, True)
            Return result
        End Function

#End Region

        <HttpPost>
        <Filters.ActionExceptionMessage("SubmitSchedulerTemplate")>
        Public Function Submit(<FromBody()> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
            Dim lEntries = aChangeSet.ToList()
            For Each lEntry As ChangeSetEntry In lEntries

                ' The edited template and the original are read with two different serializer
                ' settings objects.
                Dim lSchedulerTemplate = JsonConvert.DeserializeObject(Of SchedulerTemplateFullDTO)(lEntry.Entity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)
                Dim lOriginal = JsonConvert.DeserializeObject(Of SchedulerTemplateFullDTO)(lEntry.OriginalEntity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.SettingsWithoutValidation)

                ' A separate unit of work and SaveChanges per entry means entries saved before a
                ' failing one have already had SaveChanges called.
                Using uow = CreateUnitOfWork(EventManagerType.Default)
                    uow.SchedulerTemplate.UpdateSchedulerTemplate(lSchedulerTemplate, lOriginal)
                    uow.SaveChanges(Nothing, True)
                    lEntry.Entity = lSchedulerTemplate
                    ' The entity is replaced with the saved DTO and OriginalEntity is cleared, so
                    ' the response returns only the saved state.
                    lEntry.OriginalEntity = Nothing
                End Using

            Next
            Return ControllerContext.Request.CreateResponse(HttpStatusCode.OK, lEntries.ToArray())

        End Function

    End Class
End Namespace
