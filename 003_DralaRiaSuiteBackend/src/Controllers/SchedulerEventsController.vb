' Serves a scheduler's calendar events: listing by date range, loading, copying occurrences,
' creating blank events, moving dates, deleting and saving change sets. Dates arrive as strings
' and are parsed with DateTimeOffset.Parse before the SchedulerEvent members of a unit of work are
' called. A malformed or missing date string therefore fails the request before any data work.
' Writes call SaveChanges on the unit of work that made the change. Where a header is returned, it
' is read back from that same unit of work after the save.
Imports DralaRiaSuiteBackend
Imports System.Web.Http
Imports System.Net.Http
Imports System.Net
Imports RnD.BusinessLayer.EF.Scheduler
Imports RnD.BusinessLayer.Interfaces.Model
Imports Microsoft.Web.Http.Data
Imports RnD.Common
Imports RnD.Common.Enums
Imports Newtonsoft.Json

Namespace Global.RnDSuiteBackend.Controllers
    Public Class SchedulerEventsController
        Inherits BaseController

        <HttpGet>
        Public Function GetSchedulerEvents(SchedulerId As Decimal, StartDate As String, EndDate As String, <FromUri> Filter As List(Of TaskFilterDTO)) As IQueryable(Of SchedulerEventHeaderDTO)
            ' DateTimeOffset.Parse keeps any offset given in the string. It throws on a Nothing or
            ' unparsable value.
            Dim startDateTime = DateTimeOffset.Parse(StartDate)
            Dim endDateTime = DateTimeOffset.Parse(EndDate)
            ' Filter.ToList copies the bound list. A Nothing filter makes ToList throw.
            Return CreateUnitOfWork(EventManagerType.Default).SchedulerEvent.GetSchedulerEvents(SchedulerId, startDateTime, endDateTime, Filter.ToList).AsQueryable
        End Function


        ''' <summary>
        ''' Bound to GET although it deletes. It returns True whenever DeleteEvent and SaveChanges
        ''' finish without throwing.
        ''' </summary>
        <HttpGet>
        Public Function DeleteEvent(ID As Decimal) As Boolean

            Using uow = CreateUnitOfWork(EventManagerType.Default)
                uow.SchedulerEvent.DeleteEvent(ID)
                uow.SaveChanges(Nothing, True)
            End Using

            Return True
        End Function

        <HttpGet>
        Public Function UpdateEventDates(ID As Decimal, StartDate As String, EndDate As String, RecurrenceException As String) As SchedulerEventHeaderDTO
            Dim startDateTime = DateTimeOffset.Parse(StartDate)
            Dim endDateTime = DateTimeOffset.Parse(EndDate)

            ' The recurrence exception goes through SchedulerEventUtils.ParseDateTime instead of
            ' DateTimeOffset.Parse, unlike the start and end dates.
            Dim recurrenceExceptionDateTime = SchedulerEventUtils.ParseDateTime(RecurrenceException)


            Dim result As SchedulerEventHeaderDTO = Nothing
            Using uow = CreateUnitOfWork(EventManagerType.Default)
                uow.SchedulerEvent.UpdateEventDates(ID, startDateTime, endDateTime, recurrenceExceptionDateTime)
                uow.SaveChanges(Nothing, True)
                ' The header is read after SaveChanges, so it reflects the stored dates rather
                ' than the request values.
                result = uow.SchedulerEvent.GetSchedulerEventHeader(ID)
            End Using
            Return result
        End Function

        <HttpGet>
        Public Function GetSchedulerEventLazy(id As Decimal) As SchedulerEventFullDTO
            Return CreateUnitOfWork(EventManagerType.Default).SchedulerEvent.GetEventLazy(id)
        End Function

        <HttpGet>
        Public Function CreateExceptionOfRecurrence(RecurrenceId As Decimal, StartDate As String, EndDate As String) As SchedulerEventHeaderDTO
            Dim startDateTime = DateTimeOffset.Parse(StartDate)
            Dim endDateTime = DateTimeOffset.Parse(EndDate)

            Dim replacingEvent As SchedulerEventFullDTO = Nothing
            ' The first unit of work only builds a copy of the recurring event for the given range
            ' and is closed before anything is written.
            Using uow = CreateUnitOfWork(EventManagerType.Default)
                replacingEvent = uow.SchedulerEvent.GetCopyOfEvent(RecurrenceId, startDateTime, endDateTime)
            End Using

            Using uow = CreateUnitOfWork(EventManagerType.Default)
                ' A fresh unit of work saves the copy. The same DTO is passed as both current and
                ' original, and the flag is True where Submit passes False.
                uow.SchedulerEvent.UpdateEvent(replacingEvent, replacingEvent, True)
                uow.SaveChanges(Nothing, True)
                ' ID.Value throws unless the save has given the copy an ID. The saved header is
                ' read back and returned.
                Return uow.SchedulerEvent.GetSchedulerEventHeader(replacingEvent.ID.Value)
            End Using

        End Function

        <HttpGet>
        Public Function GetCopiedOccurence(eventToCopy As Decimal, StartDate As String, EndDate As String) As SchedulerEventFullDTO
            Dim startDateTime = DateTimeOffset.Parse(StartDate)
            Dim endDateTime = DateTimeOffset.Parse(EndDate)
            ' This builds the same copy as CreateExceptionOfRecurrence but returns it without
            ' saving.
            Return CreateUnitOfWork(EventManagerType.Default).SchedulerEvent.GetCopyOfEvent(eventToCopy, startDateTime, endDateTime)
        End Function

        <HttpGet>
        Public Function GetEmptySchedulerEvent(schedulerId As Decimal, id As Decimal, startDate As String, endDate As String) As SchedulerEventFullDTO
            Dim startDateTime = DateTimeOffset.Parse(startDate)
            Dim endDateTime = DateTimeOffset.Parse(endDate)
            ' GetEmptyEvent receives id before schedulerId, the reverse of this action's parameter
            ' order.
            Return CreateUnitOfWork(EventManagerType.Default).SchedulerEvent.GetEmptyEvent(id, schedulerId, startDateTime, endDateTime)
        End Function

        <HttpPost>
        <Filters.ActionExceptionMessage("SubmitEvent")>
        Public Function Submit(<FromBody()> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
            Dim lEntries = aChangeSet.ToList()
            For Each lEntry As ChangeSetEntry In lEntries

                ' The edited event and the original are read with two different serializer
                ' settings objects.
                Dim lEvent = JsonConvert.DeserializeObject(Of SchedulerEventFullDTO)(lEntry.Entity.ToString(), Serialization.JsonSerializerSettings.Settings)
                Dim lOriginal = JsonConvert.DeserializeObject(Of SchedulerEventFullDTO)(lEntry.OriginalEntity.ToString(), Serialization.JsonSerializerSettings.SettingsWithoutValidation)

                ' Each entry is updated and saved in its own unit of work, so entries are not
                ' saved in one SaveChanges call.
                Using uow = CreateUnitOfWork(EventManagerType.Default)
                    uow.SchedulerEvent.UpdateEvent(lEvent, lOriginal, False)
                    uow.SaveChanges(Nothing, True)
                    lEntry.Entity = lEvent
                    ' OriginalEntity is cleared so each response entry carries only the saved
                    ' event.
                    lEntry.OriginalEntity = Nothing
                End Using

            Next
            Return ControllerContext.Request.CreateResponse(HttpStatusCode.OK, lEntries.ToArray())

        End Function

    End Class
End Namespace
