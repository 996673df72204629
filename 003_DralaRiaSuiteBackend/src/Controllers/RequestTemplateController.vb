' Serves request templates over Web API: full records, header lists, linked attributes, sample
' types and info profiles, new versions, empty templates, and saved edits. Each action creates its
' own unit of work with EventManagerType.None and passes the work to a repository on it. Read
' actions call ToList before returning, so the query runs inside the action. Write actions call
' SaveChanges(Nothing, True) after the repository call. Submit turns JSON change-set entries into
' DTOs, saves each one, and sends the entries back.
Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.OData.Query
Imports Microsoft.Web.Http.Data
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Enums
Imports RnD.Common.Serialization
Imports JsonSerializerSettings = RnD.Common.Serialization.JsonSerializerSettings
Imports RnDSuiteBackend.Filters

Namespace Global.RnDSuiteBackend.Controllers

    Partial Public Class RequestTemplateController
        Inherits BaseController

#Region "Get"

		<ActionExceptionMessage("GetFullRequestTemplate")> _
		Public Function GetFull(ByVal id As Decimal, ByVal version As Decimal) As RequestTemplateFullDTO
			Return CreateUnitOfWork(EventManagerType.None).RequestTemplate.GetFull(id, version)
		End Function

		<ActionExceptionMessage("GetFullRequestTemplates")> _
		Public Function GetRequestTemplatesFull() As IQueryable(Of RequestTemplateFullDTO)
			' ToList runs the query here, and AsQueryable wraps the in-memory list so the declared
			' IQueryable return type still fits.
			Return CreateUnitOfWork(EventManagerType.None).RequestTemplates.GetRequestTemplatesFull.ToList.AsQueryable()
		End Function

		<HttpGet> _
		<ActionExceptionMessage("CreateNewVersion")> _
		Public Function CreateNewVersion(ByVal id As Decimal?, ByVal version As Decimal?) As RequestTemplateFullDTO
			' The unit of work is held in a variable because the same instance that built the new
			' version must also save it; the DTO returned was built before the save.
			Dim uow As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
			Dim rq As RequestTemplateFullDTO = uow.RequestTemplate.CreateNewVersion(id, version)
			uow.SaveChanges(Nothing, True)
			Return rq
		End Function

		<ActionExceptionMessage("GetEditableVersion")> _
		Public Function GetEditableVersion(ByVal id As Decimal?) As RequestTemplateFullDTO
			Return CreateUnitOfWork(EventManagerType.None).RequestTemplate.GetEditableVersion(id)
		End Function


		<ActionExceptionMessage("GetRequestTemplatesHeader")> _
		Public Function GetHeaders(ByVal aOqo As ODataQueryOptions(Of RequestTemplateFullDTO)) As List(Of RequestTemplateFullDTO)
			' When AreAttributesNeeded is true, the OData options are applied to the header query
			' that includes attributes, and the result is cast back to IQueryable. Otherwise the
			' options are passed to the repository itself.
			If AreAttributesNeeded() Then
				Return CType(aOqo.ApplyTo(CreateUnitOfWork(EventManagerType.None).RequestTemplates.GetRequestTemplatesHeaderAttribute), IQueryable(Of RequestTemplateFullDTO)).ToList
			Else
				Return CreateUnitOfWork(EventManagerType.None).RequestTemplates.GetRequestTemplatesHeader(aOqo).ToList
			End If
		End Function

		<ActionExceptionMessage("CreateRequestTemplate")> _
		Public Function GetEmpty() As RequestTemplateFullDTO
			Return CreateUnitOfWork(EventManagerType.None).RequestTemplate.CreateRequestTemplate()
		End Function

#Region "Training Request"
		<ActionExceptionMessage("GetTrainingRequestTemplatesHeaders")> _
		Public Function GetActiveTrainingRequestTemplates(ByVal filter As String) As IQueryable(Of RequestTemplateHeaderDTO)
			' Results are sorted by ShortDescription before Skip and Take, so pages follow a fixed
			' order. For example, Skip 20 and Take 10 return the 21st through 30th templates in
			' that order.
			Return CreateUnitOfWork(EventManagerType.None).RequestTemplate.GetActiveTrainingRequestTemplates(filter).
					OrderBy(Function(x) x.ShortDescription).
					Skip(Me.Skip).
					Take(Me.Take).ToList.AsQueryable()
		End Function
#End Region

#Region "Attributes"
		<ActionExceptionMessage("GetRequestTemplatesAttributes")> _
		Public Function GetRequestTemplateAttributes(ByVal id As Decimal, ByVal version As Decimal) As IQueryable(Of AttributeDTO)
			Return CreateUnitOfWork(EventManagerType.None).RequestTemplateAttributes.GetHeaders(id, version).ToList.AsQueryable()
		End Function
#End Region

#Region "SampleTypes"
		<ActionExceptionMessage("GetFullRequestTemplateSampleType")> _
		Public Function GetRequestTemplateSampleTypeFull(ByVal rqid As Decimal, ByVal rqversion As Decimal, ByVal stid As Decimal, ByVal seq As Decimal) As RequestTemplateSampleTypeFullDTO
			Return CreateUnitOfWork(EventManagerType.None).RequestTemplateSampleType.GetFull(rqid, rqversion, stid, seq)
		End Function

		<ActionExceptionMessage("GetRequestTemplateSampleTypeHeaders")> _
		Public Function GetRequestTemplateSampleTypeHeaders(ByVal id As Decimal, ByVal version As Decimal) As IQueryable(Of RequestTemplateSampleTypeHeaderDTO)
			Return CreateUnitOfWork(EventManagerType.None).RequestTemplateSampleTypes.GetHeaderRelations(id, version).ToList.AsQueryable()
		End Function
#End Region

#Region "InfoProfiles"

		<ActionExceptionMessage("GetRequestTemplateInfoProfilesHeader")> _
		Public Function GetRequestTemplateInfoProfilesHeader(ByVal id As Decimal, ByVal version As Decimal) As IQueryable(Of RequestTemplateInfoProfileHeaderDTO)
			Return CreateUnitOfWork(EventManagerType.None).RequestTemplateInfoProfiles.GetHeaderRelations(id, version).ToList.AsQueryable()
		End Function

		<ActionExceptionMessage("GetFullRequestTemplateInfoProfile")> _
		Public Function GetRequestTemplateInfoProfileFull(ByVal rqid As Decimal, ByVal rqversion As Decimal, ByVal ipid As Decimal, ByVal seq As String) As RequestTemplateInfoProfileFullDTO
			' seq arrives as a string and CDec converts it, so "3" becomes 3D; a value that is not
			' numeric makes CDec throw.
			Return CreateUnitOfWork(EventManagerType.None).RequestTemplateInfoProfile.GetFull(rqid, rqversion, ipid, CDec(seq))
		End Function

#End Region

#End Region

#Region "Submit"

		<HttpPost> _
		<ActionExceptionMessage("SubmitRequestTemplate")> _
		Public Function UpdateLastScheduled(<FromBody()> ByVal aRequestTemplate As Object) As HttpResponseMessage
			' The body is taken as Object, turned back into JSON text with ToString, and read with
			' the shared settings. Only ID, Version and LastScheduled are used, and .Value throws
			' if ID or Version is missing.
			Dim rq = JsonConvert.DeserializeObject(Of RequestTemplateHeaderDTO)(aRequestTemplate.ToString(), JsonSerializerSettings.Settings)
			Using uow = CreateUnitOfWork(EventManagerType.None)
				uow.RequestTemplate.UpdateLastScheduled(rq.ID.Value, rq.Version.Value, rq.LastScheduled)
				uow.SaveChanges(Nothing, True)
			End Using
			' The response returns the deserialized DTO as it was received.
			Return Request.CreateResponse(HttpStatusCode.OK, rq)
		End Function

		<HttpPost> _
		<ActionExceptionMessage("SubmitRequestTemplate")> _
		Public Function Submit(<FromBody()> ByVal aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
			' The list holds the same entry objects that are changed in the loop and returned at
			' the end.
			Dim changes As List(Of ChangeSetEntry) = aChangeSet.ToList
			For Each cse In changes
				Dim rn, ro As RequestTemplateFullDTO
				rn = JsonConvert.DeserializeObject(Of RequestTemplateFullDTO)(cse.Entity.ToString, JsonSerializerSettings.Settings)
				' The original entity is read with the settings without validation, while the
				' edited entity at the line above uses the validating settings.
				ro = JsonConvert.DeserializeObject(Of RequestTemplateFullDTO)(cse.OriginalEntity.ToString, JsonSerializerSettings.SettingsWithoutValidation)

				' Each entry gets its own unit of work and is saved before the next entry is
				' deserialized.
				Using uow = CreateUnitOfWork(EventManagerType.None)
					uow.RequestTemplate.UpdateRequestTemplate(rn, ro)
					uow.SaveChanges(Nothing, True)
					' After the save, the entry holds rn as passed to UpdateRequestTemplate, and
					' its original is cleared, so the response carries only the saved state.
					cse.Entity = rn
					cse.OriginalEntity = Nothing
				End Using
			Next

			Return Request.CreateResponse(HttpStatusCode.OK, changes.ToArray)
		End Function

#End Region

	End Class
End Namespace
