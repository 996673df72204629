' Exposes HTTP actions that list, add, delete and edit info cards and their info fields for
' specifications, samples, requests, worksheets, plates and enquiries. Most actions take an
' object-type string and use a Select Case to route the call to the matching repository on a unit
' of work opened with EventManagerType.None. Write actions make their changes and then call
' SaveChanges once before the unit of work is disposed. An object-type string that matches no case
' raises a BusinessException before anything is saved.
Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.BusinessLayer.Interfaces.InfoCard
Imports RnD.BusinessLayer.Interfaces.Interspec.Model
Imports RnD.BusinessLayer.Interfaces.Interspec.Model.InfoCard
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.BusinessLayer.Interfaces.Model.Interfaces
Imports RnD.Common.Enums
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces
Imports RnD.Common.Serialization
Imports JsonSerializerSettings = RnD.Common.Serialization.JsonSerializerSettings
Imports RnDSuiteBackend.Filters
Imports Microsoft.Web.Http.Data

Namespace Global.RnDSuiteBackend.Controllers
	Public Class InfoCardController
		Inherits BaseController

#Region "Data Manipulation"
	''' <summary>
	''' Returns the query built by SampleInfoCards.GetAll for the sample whose id is given.
	''' </summary>
	<ActionExceptionMessage("GetSampleInfoCards")>
		Public Function GetSampleInfoCards(id As Decimal) As IQueryable(Of InfoCardFullDTO)
			Using uo As IEventAwareObjectFactory = Me.CreateUnitOfWork(EventManagerType.None)
				Return uo.SampleInfoCards.GetAll(id)
			End Using

		End Function
#End Region

#Region "Assign and Remove"
		<HttpGet()>
		<ValidationResponseFilter()>
		<ActionExceptionMessage("GetConfiguredInfoProfiles")>
		Public Function GetConfiguredInfoProfiles(<FromUri> aId As Decimal, <FromUri> aVersion As Decimal, <FromUri> aObjectType As String) As List(Of InfoProfileHeaderDTO)

			' Only Specification is versioned here; every other type is passed a version of 0, so
			' aVersion is ignored for them.
			Select Case aObjectType
				Case "Specification"
					Using uo As IEventAwareObjectFactory = Me.CreateUnitOfWork(EventManagerType.None)
						Return uo.Interspec.Specification.GetConfiguredInfoProfiles(aId, aVersion)
					End Using
				Case "Sample"
					Using uo As IEventAwareObjectFactory = Me.CreateUnitOfWork(EventManagerType.None)
						Return uo.Sample.GetConfiguredInfoProfiles(aId, 0)
					End Using

				Case "Request"
					Using uo As IEventAwareObjectFactory = Me.CreateUnitOfWork(EventManagerType.None)
						Return uo.Request.GetConfiguredInfoProfiles(aId, 0)
					End Using

				Case "Worksheet"
					Using uo As IEventAwareObjectFactory = Me.CreateUnitOfWork(EventManagerType.None)
						Return uo.Worksheet.GetConfiguredInfoProfiles(aId, 0)
					End Using

				Case "Plate"
					Using uo As IEventAwareObjectFactory = Me.CreateUnitOfWork(EventManagerType.None)
						Return uo.Plate.GetConfiguredInfoProfiles(aId, 0)
					End Using

				Case "Enquiry"
					Using uo As IEventAwareObjectFactory = Me.CreateUnitOfWork(EventManagerType.None)
						Return uo.SCC.Enquiry.GetConfiguredInfoProfiles(aId, 0)
					End Using

				' Any other string, including Nothing, ends up here and is reported back as a
				' BusinessException naming the value received.
				Case Else
					Throw New BusinessException($"Unsupported object type: '{aObjectType}'.")
			End Select

		End Function

		<HttpGet()>
		<ValidationResponseFilter()>
		<ActionExceptionMessage("GetConfiguredInfoProfiles")>
		Public Function GetInfoFieldsOfInfoCard(<FromUri> aParentId As Decimal, <FromUri> aParentVersion As Decimal, <FromUri> aInfoCardId As Decimal, <FromUri> aInfoCardNode As Decimal, <FromUri> aObjectType As String) As List(Of InfoFieldDTO)

			' These keys carry an InfoCard suffix, unlike the parent-type keys used by
			' GetConfiguredInfoProfiles and AddInfoCards. Only the specification branch also
			' passes aParentVersion.
			Select Case aObjectType
				Case "SpecificationInfoCard"
					Using uo As IEventAwareObjectFactory = Me.CreateUnitOfWork(EventManagerType.None)
						Return uo.Interspec.SpecificationInfoCards.GetInfoFieldsOfInfoCard(aInfoCardId, aInfoCardNode, aParentId, aParentVersion).ToList
					End Using
				Case "SampleInfoCard"
					Using uo As IEventAwareObjectFactory = Me.CreateUnitOfWork(EventManagerType.None)
						Return uo.SampleInfoCards.GetInfoFieldsOfInfoCard(aInfoCardId, aInfoCardNode, aParentId).ToList
					End Using

				Case "RequestInfoCard"
					Using uo As IEventAwareObjectFactory = Me.CreateUnitOfWork(EventManagerType.None)
						Return uo.RequestInfoCards.GetInfoFieldsOfInfoCard(aInfoCardId, aInfoCardNode, aParentId).ToList
					End Using

				Case "WorksheetInfoCard"
					Using uo As IEventAwareObjectFactory = Me.CreateUnitOfWork(EventManagerType.None)
						Return uo.WorksheetInfoCards.GetInfoFieldsOfInfoCard(aInfoCardId, aInfoCardNode, aParentId).ToList
					End Using

				Case "PlateInfoCard"
					Using uo As IEventAwareObjectFactory = Me.CreateUnitOfWork(EventManagerType.None)
						Return uo.PlateInfoCards.GetInfoFieldsOfInfoCard(aInfoCardId, aInfoCardNode, aParentId).ToList
					End Using

				Case "EnquiryInfoCard"
					Using uo As IEventAwareObjectFactory = Me.CreateUnitOfWork(EventManagerType.None)
						Return uo.SCC.EnquiryInfoCards.GetInfoFieldsOfInfoCard(aInfoCardId, aInfoCardNode, aParentId).ToList
					End Using

				Case Else
					Throw New BusinessException($"Unsupported object type: '{aObjectType}'.")
			End Select

		End Function

		<HttpPost()>
		<ValidationResponseFilter()>
		<ActionExceptionMessage("DeleteInfoCard")>
		Public Function DeleteInfoCard(<FromBody> aInfoCard As Object) As HttpResponseMessage
			' The body arrives as an untyped object, so its text form is parsed into a header DTO,
			' and the ObjectType inside the payload picks the owning repository.
			Dim ic = JsonConvert.DeserializeObject(Of InfoCardHeaderDTO)(aInfoCard.ToString, JsonSerializerSettings.Settings)
			Using uo As IEventAwareObjectFactory = Me.CreateUnitOfWork(EventManagerType.None)
				Select Case ic.ObjectType
					Case "SpecificationInfoCard"
						uo.Interspec.Specification.DeleteInfoCard(ic)
					Case "SampleInfoCard"
						uo.Sample.DeleteInfoCard(ic)
					Case "RequestInfoCard"
						uo.Request.DeleteInfoCard(ic)
					Case "WorksheetInfoCard"
						uo.Worksheet.DeleteInfoCard(ic)
					Case "PlateInfoCard"
						uo.Plate.DeleteInfoCard(ic)
					Case "EnquiryInfoCard"
						uo.SCC.Enquiry.DeleteInfoCard(ic)
					' An unknown type throws while inside the Using block, so SaveChanges is never
					' reached and nothing is persisted.
					Case Else
						Throw New BusinessException($"Unsupported object type: '{ic.ObjectType}'.")
				End Select
				' Sets None again just before the save, so the save runs with no event manager
				' even if the branch call changed the setting.
				uo.EventManagerType = EventManagerType.None
				uo.SaveChanges(Nothing, True)
			End Using

			Return Request.CreateResponse(HttpStatusCode.OK)
		End Function

		<HttpPost()>
		<ValidationResponseFilter()>
		<ActionExceptionMessage("AddInfoCards")>
		Public Function AddInfoCards(<FromUri> aId As Decimal, <FromUri> aVersion As Decimal, <FromUri> aObjectType As String, <FromBody> aInfoProfiles As List(Of GenericDTOKeys)) As HttpResponseMessage
			' Starts as Nothing, but every supported branch assigns it and the only other branch
			' throws, so the response never returns an unassigned result.
			Dim result As AssignInfoCardResponseDTO = Nothing
			Using uo As IEventAwareObjectFactory = Me.CreateUnitOfWork(EventManagerType.None)
				Select Case aObjectType
					Case "Specification"
						result = uo.Interspec.Specification.AddInfoCards(aInfoProfiles, aId, aVersion)
					Case "Sample"
						' Non-specification parents are not versioned, so the version argument is
						' fixed at 0.
						result = uo.Sample.AddInfoCards(aInfoProfiles, aId, 0)
					Case "Request"
						result = uo.Request.AddInfoCards(aInfoProfiles, aId, 0)
					Case "Worksheet"
						result = uo.Worksheet.AddInfoCards(aInfoProfiles, aId, 0)
					Case "Plate"
						result = uo.Plate.AddInfoCards(aInfoProfiles, aId, 0)
					Case "Enquiry"
						result = uo.SCC.Enquiry.AddInfoCards(aInfoProfiles, aId, 0)
					Case Else
						Throw New BusinessException($"Unsupported object type: '{aObjectType}'.")
				End Select
				uo.EventManagerType = EventManagerType.None
				uo.SaveChanges(Nothing, True)
			End Using

			Return Request.CreateResponse(HttpStatusCode.OK, result)
		End Function
#End Region

		<HttpPost()>
		<ValidationResponseFilter()>
		<ActionExceptionMessage("SubmitInfoCard")>
		Public Function Submit(<FromBody> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
			Dim changeSet As List(Of ChangeSetEntry)
			Dim sampleDto As InfoCardFullDTO
			Dim originalDTO As InfoCardFullDTO
			Dim sampleList As List(Of InfoCardFullDTO)
			Dim originals As List(Of InfoCardFullDTO)
			Dim index As Integer

			' A null body returns an empty array with status 200 without opening a unit of work.
			If aChangeSet Is Nothing Then
				Return Request.CreateResponse(Of ChangeSetEntry())(HttpStatusCode.OK, New List(Of ChangeSetEntry)().ToArray)
			End If

			changeSet = aChangeSet.ToList()
			sampleList = New List(Of InfoCardFullDTO)
			originals = New List(Of InfoCardFullDTO)
			' sampleList and originals are filled in step, so position i in both lists belongs to
			' change-set entry i.
			For Each entry In changeSet
				sampleDto = JsonConvert.DeserializeObject(Of InfoCardFullDTO)(entry.Entity.ToString(), JsonSerializerSettings.Settings)
				' The original snapshot is parsed with the settings that skip validation, while
				' the edited entity is parsed with the validating settings.
				originalDTO = JsonConvert.DeserializeObject(Of InfoCardFullDTO)(entry.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)

				sampleList.Add(sampleDto)
				originals.Add(originalDTO)
			Next

			' Only runs when there is at least one entry; an empty change set skips the database
			' and echoes back an empty array.
			If sampleList.Count > 0 Then
				Using uo As IEventAwareObjectFactory = Me.CreateUnitOfWork(EventManagerType.None)
					' The first card's ParentID is used for the whole batch, so all entries are
					' handled as cards of one parent. The comment check runs before the update is
					' applied.
					uo.SampleInfoCards.CheckCommentRequired(sampleList, sampleList.First.ParentID)
					' Always goes through the sample info-card repository with a new empty
					' SampleFullDTO, whatever card type the entries describe.
					uo.SampleInfoCards.UpdateInfoCards(sampleList, originals, sampleList.First.ParentID, New SampleFullDTO())
					uo.EventManagerType = EventManagerType.None
					uo.SaveChanges(Nothing, True)
				End Using
			End If

			' Writes the DTOs back in the order they were read; with three entries, index runs 0,
			' 1, 2 and each entry gets the DTO parsed from it.
			index = 0
			For Each entry In changeSet
				entry.Entity = sampleList.ElementAt(index)
				index += 1
			Next

			Return Request.CreateResponse(Of ChangeSetEntry())(HttpStatusCode.OK, changeSet.ToArray)
		End Function

		<HttpPost()>
		<ValidationResponseFilter()>
		<ActionExceptionMessage("SaveInfoFieldsOfInfoCard")>
		Public Function SaveInfoFieldsOfInfoCard(<FromBody> aInfoFields As Object, <FromUri> aParentId As Decimal, <FromUri> aParentVersion As Decimal, <FromUri> aInfoCardId As Decimal, <FromUri> aInfoCardNode As Decimal, <FromUri> aObjectType As String) As HttpResponseMessage

			Dim result As List(Of InfoFieldDTO) = Nothing
			' The field list arrives as an untyped object and is parsed from its JSON text before
			' routing.
			Dim ifResult = JsonConvert.DeserializeObject(Of List(Of InfoFieldDTO))(aInfoFields.ToString, JsonSerializerSettings.Settings)
			Using uo As IEventAwareObjectFactory = Me.CreateUnitOfWork(EventManagerType.None)
				Select Case aObjectType
					Case "SpecificationInfoCard"
						result = uo.Interspec.SpecificationInfoCards.UpdateInfoFields(ifResult, aInfoCardId, aInfoCardNode, aParentId, aParentVersion)
					Case "SampleInfoCard"
						result = uo.SampleInfoCards.UpdateInfoFields(ifResult, aInfoCardId, aInfoCardNode, aParentId)
					Case "RequestInfoCard"
						result = uo.RequestInfoCards.UpdateInfoFields(ifResult, aInfoCardId, aInfoCardNode, aParentId)
					Case "WorksheetInfoCard"
						result = uo.WorksheetInfoCards.UpdateInfoFields(ifResult, aInfoCardId, aInfoCardNode, aParentId)
					Case "PlateInfoCard"
						result = uo.PlateInfoCards.UpdateInfoFields(ifResult, aInfoCardId, aInfoCardNode, aParentId)
					Case "EnquiryInfoCard"
						result = uo.SCC.EnquiryInfoCards.UpdateInfoFields(ifResult, aInfoCardId, aInfoCardNode, aParentId)
					Case Else
						Throw New BusinessException($"Unsupported object type: '{aObjectType}'.")
				End Select
				uo.EventManagerType = EventManagerType.None
				uo.SaveChanges(Nothing, True)
			End Using

			' Returns the list the repository gave back, so the caller sees the fields as they
			' stand after the update.
			Return Request.CreateResponse(HttpStatusCode.OK, result)
		End Function
	End Class
End Namespace
