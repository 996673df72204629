' Serves competence data over Web API: header queries, empty and full DTOs, active-competence
' paging and the training templates linked to a competence. Each action takes a unit of work from
' the base controller and calls the Competence or CompetenceTrainingTemplates repository. Paged
' actions use the base controller's Skip and Take. Submit deserializes each change-set entry,
' updates and saves it in its own unit of work, and returns the entries with the saved entity.
Imports DralaRiaSuiteBackend
Imports RnD.BusinessLayer.Interfaces
Imports Newtonsoft.Json
Imports System.Net
Imports System.Web.Http
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Serialization
Imports JsonSerializerSettings = RnD.Common.Serialization.JsonSerializerSettings
Imports RnDSuiteBackend.Filters
Imports System.Net.Http
Imports RnD.Common.Enums
Imports Microsoft.Web.Http.Data

Namespace Global.RnDSuiteBackend.Controllers
Public Class CompetenceController
    Inherits BaseController

    <ActionExceptionMessage("GetCompetenceHeaders")>
    Public Function GetHeaders(aOqo As System.Web.Http.OData.Query.ODataQueryOptions(Of CompetenceFullDTO)) As IQueryable(Of CompetenceFullDTO)
        ' The OData options go to the repository, and the result is loaded into a list before
        ' being returned as a queryable.
        Return CreateUnitOfWork.Competence.GetHeaders(aOqo).ToList.AsQueryable
    End Function

    <ActionExceptionMessage("GetEmptyCompetence")>
    Public Function GetEmpty() As CompetenceFullDTO
        Return CreateUnitOfWork.Competence.GetEmpty()
    End Function

    <ActionExceptionMessage("GetCompetence")>
    Public Function GetCompetence(ByVal id As Decimal) As CompetenceFullDTO
        Return CreateUnitOfWork.Competence.GetFull(id)
    End Function

    <ActionExceptionMessage("GetMoreCompetences")>
    Public Function GetMoreActiveCompetences(ByVal filter As String) As IQueryable(Of CompetenceHeaderDTO)
        ' Filtered paging is done inside the repository, while GetActiveCompetences below pages in
        ' this action.
        Return CreateUnitOfWork.Competence.GetFilteredHeaders(filter, MyBase.Skip, MyBase.Take).ToList.AsQueryable()
    End Function

    <ActionExceptionMessage("GetActiveCompetences")>
    Public Function GetActiveCompetences() As IQueryable(Of CompetenceHeaderDTO)
        ' Sorting by ShortDescription before Skip and Take keeps the page contents in a fixed
        ' order between calls. For example, Skip 20 and Take 10 returns items 21 to 30 of that
        ' order.
        Return CreateUnitOfWork.Competence.GetActiveCompetences().OrderBy(Function(x) x.ShortDescription).Skip(Skip).Take(Take).ToList().AsQueryable()
    End Function

    <ActionExceptionMessage("GetCompetenceTrainings")>
    Public Function GetCompetenceTrainings(aCompetenceId As Decimal) As List(Of RequestTemplateHeaderDTO)
        Dim lReturnList As List(Of RequestTemplateHeaderDTO)
        ' ToList runs inside the Using block, so the query finishes before the unit of work is
        ' disposed.
        Using lFactory = CreateUnitOfWork()
            lReturnList = lFactory.CompetenceTrainingTemplates.GetHeaders(aCompetenceId).ToList()
        End Using
        Return lReturnList
    End Function

    <ActionExceptionMessage("GetCompetenceTrainingsDetails")>
    Public Function GetCompetenceTrainingsDetails(aCompetenceId As Decimal, aTrainingId As Decimal, aTrainingVersion As Decimal) As List(Of TrainingTemplateDetailsDTO)
        Dim lReturnList As List(Of TrainingTemplateDetailsDTO)
        Using lFactory = CreateUnitOfWork()
            ' Picks one training by id and version within the given competence, while the next
            ' action returns details for all of that competence's trainings.
            lReturnList = lFactory.CompetenceTrainingTemplates.GetNewTrainingDetails(aCompetenceId, aTrainingId, aTrainingVersion).ToList()
        End Using
        Return lReturnList
    End Function

    <ActionExceptionMessage("GetCompetenceAllTrainingsDetails")>
    Public Function GetCompetenceAllTrainingsDetails(aCompetenceId As Decimal) As List(Of TrainingTemplateDetailsDTO)
        Dim lReturnList As List(Of TrainingTemplateDetailsDTO)
        Using lFactory = CreateUnitOfWork()
            lReturnList = lFactory.CompetenceTrainingTemplates.GetAllTrainingsDetails(aCompetenceId).ToList()
        End Using
        Return lReturnList
    End Function

    ''' <summary>
    ''' the submit method to update the competence
    ''' </summary>
    ''' <param name="aChangeSet">the changeset which is going to be persisted to the competence</param>
    ''' <returns>the updated version of the Competence</returns>
    <HttpPost()>
    <ActionExceptionMessage("SubmitCompetence")>
    Public Function Submit(<FromBody()> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
        ' The list is built once so its entries can be changed in place and returned.
        Dim lChangeSetList As List(Of ChangeSetEntry) = aChangeSet.ToList()
        Dim lDeserializedItem As CompetenceFullDTO
        Dim lDeserializedOriginal As CompetenceFullDTO

        For Each lChangeSetItem As ChangeSetEntry In lChangeSetList

            ' deserialize
            lDeserializedItem = JsonConvert.DeserializeObject(Of CompetenceFullDTO)(lChangeSetItem.Entity.ToString(), JsonSerializerSettings.Settings)
            ' The original is read without validation and serves as the baseline for
            ' UpdateCompetence next to the edited entity.
            lDeserializedOriginal = JsonConvert.DeserializeObject(Of CompetenceFullDTO)(lChangeSetItem.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)

            ' A separate unit of work per entry means each entry is saved on its own, and a
            ' failure leaves earlier ones saved.
            Using factory = CreateUnitOfWork()

                'update
                factory.Competence.UpdateCompetence(lDeserializedItem, lDeserializedOriginal)

                'save
                factory.SaveChanges()

                'Return entity for refresh from the backend
                lChangeSetItem.Entity = lDeserializedItem
                ' Only the saved entity is sent back. The original is cleared because the client
                ' refreshes from the entity.
                lChangeSetItem.OriginalEntity = Nothing

            End Using
        Next
        'Return list of operations to inform the client about changes
        Return Request.CreateResponse(HttpStatusCode.OK, lChangeSetList.ToArray())
    End Function

End Class
End Namespace
