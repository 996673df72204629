' Reads scheduler data and saves scheduler edits and new schedulers. Submit keeps one unit of work
' for the whole batch and calls SaveChanges once, after every entry is updated. CreateScheduler is
' marked HttpGet and creates and saves a scheduler in a read-write unit of work.
Imports DralaRiaSuiteBackend
Imports System.Collections.Generic
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports Microsoft.Web.Http.Data
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnDSuiteBackend.Filters
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnDSuiteBackend.Controllers
Imports RnD.Common.Serialization
Imports JsonSerializerSettings = RnD.Common.Serialization.JsonSerializerSettings

Namespace Global.RnDSuiteBackend.Controllers
Public Class SchedulerController
    Inherits BaseController

    <ActionExceptionMessage("GetSchedulerLazy")>
    Public Function GetSchedulerLazy(ByVal id As Decimal) As SchedulerFullDTO
        Using lObjectFactory As IBusinessObjectFactory = CreateUnitOfWork()
            Return lObjectFactory.Scheduler.GetSchedulerLazy(id)
        End Using
    End Function

    <HttpGet>
    Public Function GetPossibleEventTemplates(ByVal ID As Decimal) As IEnumerable(Of EventTemplateHeaderDTO)
        ' Returns the event template headers assigned to the scheduler with this ID.
        Return CreateUnitOfWork().Scheduler.GetAssignedEventTemplateHeaders(ID)
    End Function

    <HttpGet>
    Public Function GetSchedulerEventListTaskKeys(ByVal ID As Decimal) As IEnumerable(Of TaskKeyDTO)
        Return CreateUnitOfWork().Scheduler.GetSchedulerEventTaskKeys(ID)
    End Function

    <HttpGet>
    Public Function GetSchedulerGroups() As IEnumerable(Of SchedulerGroupDTO)
        Return CreateUnitOfWork().Scheduler.GetSchedulerGroups()
    End Function

    <HttpPost>
    <ActionExceptionMessage("SubmitScheduler")>
    Public Function Submit(<FromBody> ByVal aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
        Dim lChangeSetList As New List(Of ChangeSetEntry)(aChangeSet)

        ' An empty change set returns 200 with an empty array without opening a unit of work.
        If lChangeSetList.Count = 0 Then
            Return Request.CreateResponse(HttpStatusCode.OK, (New List(Of ChangeSetEntry)()).ToArray())
        End If

        Using lObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork()
            ' All entries are updated in the same unit of work, and nothing is saved until the
            ' loop ends; an exception on any entry skips SaveChanges for the whole batch.
            For Each lChangeSetCandidate In lChangeSetList
                Dim lSchedulerFullInstance = JsonConvert.DeserializeObject(Of SchedulerFullDTO)(lChangeSetCandidate.Entity.ToString(), JsonSerializerSettings.Settings)
                Dim lSchedulerFullOriginalInstance = JsonConvert.DeserializeObject(Of SchedulerFullDTO)(lChangeSetCandidate.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)

                lObjectFactory.Scheduler.UpdateScheduler(lSchedulerFullInstance, lSchedulerFullOriginalInstance)
                ' Entity is replaced with the instance as it stands after UpdateScheduler, while
                ' OriginalEntity is kept, so the response echoes both.
                lChangeSetCandidate.Entity = lSchedulerFullInstance
            Next lChangeSetCandidate

            lObjectFactory.SaveChanges()
        End Using

        Return Request.CreateResponse(HttpStatusCode.OK, lChangeSetList.ToArray())
    End Function

    <HttpGet>
    <ActionExceptionMessage("CreateScheduler")>
    Public Function CreateScheduler(ByVal id As Decimal, version As Decimal) As SchedulerFullDTO
        Using lObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(DatabaseAccessMode.ReadWrite)
            ' The new scheduler is built from the given id and version and saved before the DTO is
            ' returned.
            Dim lNewScheduler = lObjectFactory.Scheduler.Create(id, version)

            lObjectFactory.SaveChanges()

            Return lNewScheduler
        End Using
    End Function


End Class
End Namespace
