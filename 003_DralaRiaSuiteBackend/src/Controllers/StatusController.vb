' A Web API controller that reads and changes status records. Each action opens a unit of work
' from the base class with no event manager and delegates to it: Status handles single records,
' Statuses handles lists, and StatusModifier handles transitions. Write actions then call
' SaveChanges, which takes an optional comment. Read actions log any failure and turn it into a
' 500 response carrying the exception message. Write actions let exceptions propagate to the
' ActionExceptionMessage filter.
Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web.Http
Imports System.Web.Http.OData.Query
Imports RDnL.Logger
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Enums
Imports KellermanSoftware.CompareNetObjects
Imports Microsoft.Web.Http.Data
Imports System.Web.Http.Results
Imports System.Web.UI.WebControls

Namespace Global.RnDSuiteBackend.Controllers
	Public Class StatusController
		Inherits BaseController

		''' <summary>
		''' Looks up a single status header by its decimal id.
		''' </summary>
		Function GetStatus(id As Decimal) As StatusDTO
			Try
				Dim uow = CreateUnitOfWork(EventManagerType.None)
				Return uow.Status.GetHeader(id)
			Catch ex As Exception
				Log.Error(String.Format("GetStatus for id {0} failed!", id), ex)
				Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
			End Try
		End Function

		Function GetStatuses(aOqo As ODataQueryOptions(Of StatusDTO)) As IQueryable(Of StatusDTO)
			Try
				Dim uow = CreateUnitOfWork(EventManagerType.None)
				' GetAll receives the OData options. ToList runs the query while the unit of work
				' is alive, so callers get an in-memory IQueryable.
				Return uow.Statuses.GetAll(aOqo).ToList().AsQueryable
			Catch ex As Exception
				Log.Error(String.Format("GetStatuses failed!"), ex)
				Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
			End Try
		End Function

		function GetEmpty() as StatusDTO
			Try
				Dim uow = CreateUnitOfWork(EventManagerType.None)
				Return uow.Status.GetEmpty()
			Catch ex As Exception
				Log.Error(String.Format("GetEmpty for status failed!"), ex)
				Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
			End Try
		End Function

		Function GetPossibleStatuses() As IQueryable(Of StatusDTO)
			Try
				Dim uow = CreateUnitOfWork(EventManagerType.None)
				Return uow.Statuses.GetPossibleStatuses()
			Catch ex As Exception
				Log.Error(String.Format("GetPossibleStatuses failed!"), ex)
				Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
			End Try
		End Function

		''' <summary>
		''' The task type string is passed through unchanged, with no check for null or empty.
		''' </summary>
		Function GetPossibleStatusesByTaskType(aTaskType As String) As IQueryable(Of StatusDTO)
			Try
				Dim uow = CreateUnitOfWork(EventManagerType.None)
				Return uow.Statuses.GetPossibleStatusesByTaskType(aTaskType)
			Catch ex As Exception
				Log.Error(String.Format("GetPossibleStatusesByTaskType failed!"), ex)
				Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
			End Try
		End Function

		Function GetStatusesForApproval() As List(Of BaseStatusDTO)
			Try
				Dim uow = CreateUnitOfWork(EventManagerType.None)
				Return uow.Statuses.GetStatusesForApproval()
			Catch ex As Exception
				Log.Error(String.Format("GetApprovalStatuses failed!"), ex)
				Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
			End Try
		End Function

		' POST api/Status/ChangeStatusOfEntities
		<HttpPost>
		<Filters.ActionExceptionMessage("ChangeStatusOfEntities")>
		Public Function ChangeStatusOfEntities(<FromBody()> aData As StatusChangeHelperDTO) As HttpResponseMessage
			' create empty ok (200) response    
			Dim resp As New HttpResponseMessage(HttpStatusCode.OK)
			' The body is an empty JSON array, so clients that parse the response as JSON always
			' get a valid value.
			resp.Content = New StringContent("[]")
			' set mediatype for the content
			resp.Content.Headers.ContentType = New MediaTypeHeaderValue("application/json")

			' The transition and the save share one unit of work and are disposed together when
			' the Using block ends.
			Using uow = CreateUnitOfWork(EventManagerType.None)
				Try
					' Only manual transitions are applied here. SaveChanges then persists them
					' with the request's comment passed as-is.
					uow.StatusModifier.ModifyStatusWithOnlyManualTransitions(aData)
					uow.SaveChanges(aData.Comment, True)
				Catch ex As AggregateException
					Log.Error(String.Format("StatusChange failed!"), ex)
					Throw
				End Try
			End Using

			Return resp
		End Function

		' POST api/Status/ApproveRejectEntities
		<HttpPost>
		<Filters.ActionExceptionMessage("ChangeStatusOfEntities")>
		Public Function ApproveRejectEntities(<FromBody()> aData As StatusChangeHelperDTO) As HttpResponseMessage
			' create empty ok (200) response    
			Dim resp As New HttpResponseMessage(HttpStatusCode.OK)
			resp.Content = New StringContent("[]")
			' set mediatype for the content
			resp.Content.Headers.ContentType = New MediaTypeHeaderValue("application/json")

			Using uow = CreateUnitOfWork(EventManagerType.None)
				Try
					uow.StatusModifier.ModifyStatusWithApproveRejectTransitions(aData)
					' A blank or whitespace comment is passed as Nothing, so "  " is not saved as
					' text. ChangeStatusOfEntities, by contrast, passes its comment unchanged.
					uow.SaveChanges(If(String.IsNullOrWhiteSpace(aData.Comment), Nothing, aData.Comment), True)
				Catch ex As AggregateException
					Log.Error(String.Format("Approve/Reject failed!"), ex)
					Throw
				End Try
			End Using

			Return resp
		End Function

		<HttpPost>
		<Filters.ActionExceptionMessage("Status")>
		Function Save(<FromBody()> aStatus As StatusDTO) As StatusDTO
			Using uow = CreateUnitOfWork(EventManagerType.None)
				' The repository's returned DTO is kept, and the method returns it after
				' SaveChanges commits.
				Dim savedStatus = uow.Status.Save(aStatus)
				uow.SaveChanges(Nothing, True)
				Return savedStatus
			End Using
		End Function

		<HttpPost>
		<Filters.ActionExceptionMessage("Status")>
		Function Delete(<FromBody()> aStatus As StatusDTO) As HttpResponseMessage
			Dim resp As New HttpResponseMessage(HttpStatusCode.OK)
			Using uow = CreateUnitOfWork(EventManagerType.None)
				uow.Status.Delete(aStatus)
				uow.SaveChanges(Nothing, True)
				' Returning inside the Using block still disposes the unit of work after the
				' delete is committed.
				Return resp
			End Using
		End Function

		<HttpPost>
		<Filters.ActionExceptionMessage("Status")>
		Public Function Submit(<FromBody()> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage

			' The change set is copied into a list so the same entry objects can be updated in the
			' loop and then returned.
			Dim lChangesList As List(Of ChangeSetEntry) = aChangeSet.ToList()
			Dim lNewDTO As StatusDTO
			Dim lOldDTO As StatusDTO

			For Each changeEntry As ChangeSetEntry In lChangesList

				lNewDTO = Newtonsoft.Json.JsonConvert.DeserializeObject(Of StatusDTO)(changeEntry.Entity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)
				' The original entity is read with the settings that skip validation, while the
				' new entity on the previous line is read with the normal settings.
				lOldDTO = Newtonsoft.Json.JsonConvert.DeserializeObject(Of StatusDTO)(changeEntry.OriginalEntity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.SettingsWithoutValidation)

				' Each entry gets its own unit of work and SaveChanges. If a later entry fails,
				' the earlier entries stay committed.
				Using uow = CreateUnitOfWork(EventManagerType.None)
					uow.Status.Update(lNewDTO, lOldDTO)
					uow.SaveChanges(Nothing, True)
					' The entry now holds the updated DTO and its original is cleared, so the
					' response carries only the current state.
					changeEntry.Entity = lNewDTO
					changeEntry.OriginalEntity = Nothing
				End Using
			Next

			' The whole change set goes back as an array, in the same order it was received.
			Return ControllerContext.Request.CreateResponse(HttpStatusCode.OK, lChangesList.ToArray())
		End Function

	End Class
End Namespace
