' Serves frame data to the client over Web API. Each read action creates a unit of work and
' returns the result of the matching call on its Interspec.Frame repository, while Submit writes
' client edits back. Submit turns every change-set entry into a current and an original
' FrameFullDTO, lets UpdateFrame compare them, commits, and returns the entries with the original
' removed. Each entry is committed in its own unit of work, so if a later entry throws, the
' entries already saved stay saved.
Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.OData
Imports Microsoft.Web.Http.Data
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.BusinessLayer.Interfaces.Interspec.Model
Imports RnD.Common.Enums
Imports RnD.Common.Exceptions
Imports RnD.Common.Serialization
Imports JsonSerializerSettings = RnD.Common.Serialization.JsonSerializerSettings
Imports RnDSuiteBackend.Filters

Namespace Global.RnDSuiteBackend.Controllers

	Public Class FrameController
		Inherits BaseController

		''' <summary>
		''' Loads the frame list into he browse module
		''' </summary>
		<ActionExceptionMessage("GetFrameHeader")>
		<EnableQuery(MaxNodeCount:=450)>
		Public Function GetHeaders() As IQueryable(Of FrameFullDTO)
			' AreAttributesNeeded, from the base controller, picks between the header query that
			' includes attributes and the plain one. Either result is returned as IQueryable so
			' the EnableQuery filter can apply the client's OData options, and it rejects queries
			' beyond 450 nodes.
			If AreAttributesNeeded() Then
				Return CreateUnitOfWork().Interspec.Frame.GetFrameHeaderAttribute.AsQueryable()
			Else
				Return CreateUnitOfWork().Interspec.Frame.GetFrameHeader.AsQueryable()
			End If

		End Function

		<ActionExceptionMessage("GetFullFrame")>
		Public Function GetFull(id As Decimal, version As Decimal, context As Decimal) As FrameFullDTO
			Return CreateUnitOfWork().Interspec.Frame.GetFull(id, version, context)
		End Function

		''' <summary>
		''' Here we apply the change on the server
		''' </summary>
		<HttpPost, ActionExceptionMessage("FrameUpdate")>
		Public Function Submit(<FromBody()> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
			Dim aFrameFullDTO As FrameFullDTO
			Dim aFrameFullDTOOriginal As FrameFullDTO
			For Each aEntry In aChangeSet.ToList()
				aFrameFullDTO = JsonConvert.DeserializeObject(Of FrameFullDTO)(aEntry.Entity.ToString(), JsonSerializerSettings.Settings)
				' The original snapshot is read with a different serializer settings object than
				' the edited entity, and both are parsed from the entry's JSON text.
				aFrameFullDTOOriginal = JsonConvert.DeserializeObject(Of FrameFullDTO)(aEntry.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)
				Using aUnitOfWork As IEventAwareObjectFactory = CreateUnitOfWork()
					aUnitOfWork.Interspec.Frame.UpdateFrame(aFrameFullDTO, aFrameFullDTOOriginal)
					aUnitOfWork.SaveChanges()

					'After submit remove oreginal value from change set
					aEntry.Entity = aFrameFullDTO
					' Replacing Entity with the deserialized DTO and clearing OriginalEntity makes
					' the response carry the server's view of each entry with no pending original.
					aEntry.OriginalEntity = Nothing
				End Using
			Next
			Return Request.CreateResponse(Of ChangeSetEntry())(HttpStatusCode.OK, aChangeSet.ToArray)
		End Function

		<ActionExceptionMessage("CreateFrame")>
		Public Function GetEmpty() As FrameFullDTO
			Return CreateUnitOfWork().Interspec.Frame.CreateFrame
		End Function

		<ActionExceptionMessage("GetFrameHeaderForFrame")>
		Public Function GetFrameInfo(frameValue As String) As FrameHeaderDTO
			Return CreateUnitOfWork().Interspec.Frame.GetFrameInfo(frameValue)
		End Function

		Public Function GetFrameContexts(frameValue As String) As FrameSelectionDTO
			Return CreateUnitOfWork().Interspec.Frame.GetFrameContexts(frameValue)
		End Function

		''' <summary>
		''' Creates new FrameFull version. Increments both Frame.version and Frame.FrameFull.version by 1
		''' </summary>
		<HttpGet, ActionExceptionMessage("CreateNewVersion")>
		Public Function CreateNewVersion(id As Decimal?, version As Decimal?, context As Decimal) As FrameFullDTO

			Dim aUnitOfWork As IEventAwareObjectFactory = CreateUnitOfWork()
			Dim aFrameFullDTO = CreateUnitOfWork().Interspec.Frame.CreateNewVersion(id, version, context)
			aUnitOfWork.SaveChanges()

			Return aFrameFullDTO
		End Function

		<ActionExceptionMessage("GetEditableVersion")>
		Public Function GetEditableVersion(id As Decimal?, context As Decimal) As FrameFullDTO
			Dim aUnitOfWork As IEventAwareObjectFactory = CreateUnitOfWork()
			Return CreateUnitOfWork().Interspec.Frame.GetEditableVersion(id, context)
		End Function

	End Class

End Namespace
