' Serves condition sets over Web API through the ConditionSet repository: headers, one full set by
' id, an empty template, and a Submit that saves changes. Submit deserializes each change-set
' entry's current and original JSON, updates and saves it in its own unit of work, and returns
' every entry with its saved entity.
Imports DralaRiaSuiteBackend
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.BusinessLayer.Interfaces
Imports System.Web.Http
Imports Newtonsoft.Json
Imports System.Net
Imports RnD.Common.Serialization
Imports JsonSerializerSettings = RnD.Common.Serialization.JsonSerializerSettings
Imports RnDSuiteBackend.Filters
Imports System.Net.Http
Imports Microsoft.Web.Http.Data
Imports RnD.Common.Enums

Namespace Global.RnDSuiteBackend.Controllers
Public Class ConditionSetController
    Inherits BaseController

    <ActionExceptionMessage("GetConditionSetHeaders")>
    Public Function GetHeaders() As IQueryable(Of ConditionSetHeaderDTO)
        ' Returned without ToList, so the Web API pipeline enumerates the query after this method
        ' returns.
        Return CreateUnitOfWork.ConditionSet.GetHeaders
    End Function

    <ActionExceptionMessage("GetFullConditionSet")>
    Public Function GetFull(ByVal id As Decimal) As ConditionSetFullDTO
        Return CreateUnitOfWork.ConditionSet.GetFull(id)
    End Function

    <ActionExceptionMessage("GetEmptyConditionSet")>
    Public Function GetEmpty() As ConditionSetFullDTO
        Return CreateUnitOfWork.ConditionSet.GetEmpty
    End Function

    ''' <summary>
    ''' the submit method to update the ConditionSet
    ''' </summary>
    ''' <param name="aChangeSet">the changeset which is going to be persisted to the ConditionSet</param>
    ''' <returns>the updated version of the ConditionSet</returns>
    <HttpPost()>
    <ActionExceptionMessage("SubmitConditionSet")>
    Public Function Submit(<FromBody()> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
        Dim lChangeSetList As List(Of ChangeSetEntry) = aChangeSet.ToList()
        Dim lDeserializedItem As ConditionSetFullDTO
        Dim lDeserializedOriginal As ConditionSetFullDTO

        For Each lChangeSetItem As ChangeSetEntry In lChangeSetList

            ' deserialize
            lDeserializedItem = JsonConvert.DeserializeObject(Of ConditionSetFullDTO)(lChangeSetItem.Entity.ToString(), JsonSerializerSettings.Settings)
            ' The original is deserialized without validation and used only as the comparison
            ' baseline for Update.
            lDeserializedOriginal = JsonConvert.DeserializeObject(Of ConditionSetFullDTO)(lChangeSetItem.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)

            ' One unit of work and one SaveChanges per entry, so each entry is saved on its own.
            Using factory = CreateUnitOfWork()

                'update
                factory.ConditionSet.Update(lDeserializedItem, lDeserializedOriginal)

                'save
                factory.SaveChanges()

                'Return entity for refresh from the backend
                lChangeSetItem.Entity = lDeserializedItem
                ' The client receives the saved entity and no original for each entry.
                lChangeSetItem.OriginalEntity = Nothing

            End Using
        Next

        'Return list of operations to inform the client about changes
        Return Request.CreateResponse(HttpStatusCode.OK, lChangeSetList.ToArray())
    End Function

End Class
End Namespace
