' Serves regulation data over HTTP: a header list for OData queries, a single full regulation, a
' new empty regulation, and a change-set submit that saves edits. Each action gets its data from
' the Interspec Regulation repository on a unit of work created with EventManagerType.None.
Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.OData
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.BusinessLayer.Interfaces.Interspec.Model
Imports RnD.Common.Enums
Imports RnD.Common.Serialization
Imports JsonSerializerSettings = RnD.Common.Serialization.JsonSerializerSettings
Imports RnDSuiteBackend.Filters
Imports Microsoft.Web.Http.Data

Namespace Global.RnDSuiteBackend.Controllers
	Public Class RegulationController
		Inherits BaseController

		''' <summary>
		''' MaxNodeCount limits how many nodes an OData query expression may contain before it is
		''' rejected.
		''' </summary>
		<ActionExceptionMessage("GetRegulationHeaders")>
		<EnableQuery(MaxNodeCount:=450)>
		Public Function GetHeaders() As IQueryable(Of RegulationDTO)
			Using uo As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
				' ToList reads all headers while the unit of work is still open; AsQueryable then
				' lets EnableQuery apply the OData options in memory.
				Return uo.Interspec.Regulation.GetHeaders.ToList.AsQueryable
			End Using
		End Function

		<ActionExceptionMessage("GetFullRegulation")>
		Public Function GetFull(id As Decimal) As RegulationDTO
			Return CreateUnitOfWork(EventManagerType.None).Interspec.Regulation.GetFull(id)
		End Function

		<HttpPost()>
		<ActionExceptionMessage("RegulationUpdate")>
		Public Function Submit(<FromBody> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
			Dim updatedRegulationDTO As RegulationDTO
			Dim originalRegulationDTO As RegulationDTO

			' Each entry is saved in its own unit of work, so entries before a failing one stay
			' committed.
			Dim changeSet = aChangeSet.ToList
			For Each ce As ChangeSetEntry In changeSet
				updatedRegulationDTO = JsonConvert.DeserializeObject(Of RegulationDTO)(ce.Entity.ToString(), JsonSerializerSettings.Settings)
				originalRegulationDTO = JsonConvert.DeserializeObject(Of RegulationDTO)(ce.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)

				Using uo As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
					uo.Interspec.Regulation.UpdateRegulation(updatedRegulationDTO, originalRegulationDTO)
					uo.SaveChanges(Nothing, True)
					' The response carries the parsed updated DTO and no original, so the client
					' receives the saved state.
					ce.Entity = updatedRegulationDTO
					ce.OriginalEntity = Nothing
				End Using
			Next

			Return Request.CreateResponse(Of ChangeSetEntry())(HttpStatusCode.OK, changeSet.ToArray)
		End Function

		<ActionExceptionMessage("CreateRegulation")>
		Public Function GetEmpty() As RegulationDTO
			Using uo As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
				Return uo.Interspec.Regulation.CreateRegulation()
			End Using
		End Function

	End Class

End Namespace
