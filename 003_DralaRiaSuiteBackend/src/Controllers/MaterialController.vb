' Exposes material reads, edits and status changes over Web API, and each action delegates to the
' Interspec.Material repository of a new unit of work. Submit refuses an empty change set. For
' every other entry it deserializes the edited and the original MaterialDTO, passes both to
' UpdateMaterial, commits in a per-entry unit of work and returns the entries with their originals
' cleared. MakeActive and MakeHistoric each commit one status change and answer 200 with a small
' message object.
Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports Microsoft.Web.Http.Data
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.BusinessLayer.Interfaces.Interspec.Model
Imports RnD.Common
Imports RnD.Common.Enums
Imports RnD.Common.Exceptions
Imports RnD.Common.Serialization
Imports JsonSerializerSettings = RnD.Common.Serialization.JsonSerializerSettings
Imports RnDSuiteBackend.Filters

Namespace Global.RnDSuiteBackend.Controllers
	Public Class MaterialController

		Inherits BaseController

		<ActionExceptionMessage("GetFullMaterial")>
		Public Function GetFull(materialValue As String) As MaterialDTO
			Return CreateUnitOfWork().Interspec.Material.GetFull(materialValue)
		End Function

		''' <summary>
		''' Uses the same repository method and error key as GetFull, but selects the material by
		''' numeric id rather than by the string value.
		''' </summary>
		<ActionExceptionMessage("GetFullMaterial")>
		Public Function GetMaterial(id As Decimal) As MaterialDTO
			Return CreateUnitOfWork().Interspec.Material.GetFull(id)
		End Function

		<ActionExceptionMessage("CreateMaterial")>
		Public Function GetEmpty() As MaterialDTO
			Return CreateUnitOfWork().Interspec.Material.CreateMaterial("", "")
		End Function

		<HttpPost, ActionExceptionMessage("UpdateMaterial")>
		Public Function Submit(<FromBody()> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
			Dim aMaterial As MaterialDTO
			Dim aMaterialBeforeChange As MaterialDTO

			' The check runs before any unit of work is created, so an empty post fails with the
			' EmptyMaterial business error and nothing is saved.
			If (aChangeSet.ToList.Count = 0) Then
				Throw New BusinessException("EmptyMaterial")
			End If

			For Each aEntry In aChangeSet.ToList()
				aMaterial = JsonConvert.DeserializeObject(Of MaterialDTO)(aEntry.Entity.ToString(), JsonSerializerSettings.Settings)
				aMaterialBeforeChange = JsonConvert.DeserializeObject(Of MaterialDTO)(aEntry.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)
				Using aUnitOfWork As IEventAwareObjectFactory = CreateUnitOfWork()
					aUnitOfWork.Interspec.Material.UpdateMaterial(aMaterial, aMaterialBeforeChange, Nothing)
					aUnitOfWork.SaveChanges()
					aEntry.Entity = aMaterial
					' Clearing OriginalEntity after the save marks the returned entry as no longer
					' holding a pending original.
					aEntry.OriginalEntity = Nothing
				End Using
			Next

			Return Request.CreateResponse(Of ChangeSetEntry())(HttpStatusCode.OK, aChangeSet.ToArray)

		End Function

		<HttpPost, ActionExceptionMessage("MakeMaterialActive")>
		Public Function MakeActive(aMaterialId As Decimal) As HttpResponseMessage
			Using aUnitOfWork As IEventAwareObjectFactory = CreateUnitOfWork()
				aUnitOfWork.Interspec.Material.MakeActive(aMaterialId)
				aUnitOfWork.SaveChanges()
			End Using
			Return Request.CreateResponse(HttpStatusCode.OK, New With {.Message = "OK"})
		End Function

		<HttpPost, ActionExceptionMessage("MakeMaterialHistoric")>
		Public Function MakeHistoric(aMaterialId As Decimal) As HttpResponseMessage
			Using aUnitOfWork As IEventAwareObjectFactory = CreateUnitOfWork()
				aUnitOfWork.Interspec.Material.MakeHistoric(aMaterialId)
				aUnitOfWork.SaveChanges()
			End Using
			Return Request.CreateResponse(HttpStatusCode.OK, New With {.Message = "OK"})
		End Function
	End Class
End Namespace
