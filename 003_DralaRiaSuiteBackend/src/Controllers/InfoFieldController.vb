' Web API endpoints for info field definitions: reading headers and full definitions, creating
' versions, loading value lists, specification grids and layouts, running post-actions and saving
' edits. Every action builds a fresh unit of work with EventManagerType.None and delegates to
' business objects such as InfoFieldDefinition, InfoFieldParameterSpecSet and InfoCards, so no
' state is shared between requests. Writes happen in CreateNewVersion and Submit, which call
' SaveChanges on the unit of work they created. The header query also reads a type filter from the
' raw query string through GetInfoFieldType.
Imports DralaRiaSuiteBackend
Imports System.Web.Http.OData.Query
Imports System.Net.Http
Imports System.Web.Http
Imports RnD.Common
Imports RnD.Common.Enums
Imports RnD.Common.Enums.HttpSessionStateVariable
Imports RnDSuiteBackend.Filters
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.BusinessLayer.Interfaces.Model
Imports Microsoft.Web.Http.Data
Imports Newtonsoft
Imports RnD.Common.Serialization


Namespace Global.RnDSuiteBackend.Controllers
	Public Class InfoFieldController
		Inherits BaseController

		<ActionExceptionMessage("GetInfoFieldHeaders")>
		Public Function GetHeaders(aOqo As ODataQueryOptions(Of InfoFieldFullDTO)) As List(Of InfoFieldFullDTO)

			Dim lHeaders As List(Of InfoFieldFullDTO)
			Dim ifType As Decimal = GetInfoFieldType()
			' With attributes, the OData options are applied here to the queryable the business
			' layer returns, and the result is cast back to the DTO type; otherwise the options
			' are passed to GetAllHeaders to apply itself. Both branches filter by the same type,
			' which is 0 when the query string gives none.
			If AreAttributesNeeded() Then
				lHeaders = CType(aOqo.ApplyTo(CreateUnitOfWork(EventManagerType.None).InfoFields.GetAllHeadersAttributes(ifType)), IQueryable(Of InfoFieldFullDTO)).ToList()
			Else
				lHeaders = CreateUnitOfWork(EventManagerType.None).InfoFields.GetAllHeaders(aOqo, ifType).ToList()
			End If
			Return lHeaders
		End Function

		<ActionExceptionMessage("GetHeaderInfoField")>
		Public Function GetHeader(id As Decimal, version As Decimal) As InfoFieldDTO

			Return CreateUnitOfWork(EventManagerType.None).InfoFieldDefinition.GetHeader(id, version)

		End Function

		<HttpGet>
		<ActionExceptionMessage("CreateNewVersion")>
		Public Function CreateNewVersion(id As Decimal?, version As Decimal?) As InfoFieldFullDTO
			Dim lUoW As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)

			Dim lValue As InfoFieldFullDTO = lUoW.InfoFieldDefinition.CreateNewVersion(id, version)

			' SaveChanges runs before the return, so a failure to save surfaces as an error rather
			' than as a returned DTO.
			lUoW.SaveChanges(Nothing, True)

			Return lValue

		End Function

		<ActionExceptionMessage("GetEditableVersion")>
		Public Function GetEditableVersion(id As Decimal?) As InfoFieldFullDTO

			Return CreateUnitOfWork(EventManagerType.None).InfoFieldDefinition.GetEditableVersion(id)

		End Function

		<ActionExceptionMessage("GetInfoFieldValueList")>
		Public Function GetValueList(id As Decimal, version As Decimal, lookupptr As String) As IEnumerable(Of ValueListBaseDTO)
			Dim type As LookUpPtrIE
			' Matching is exact and case-sensitive; the long and the short name each select the
			' same kind, e.g. "Sql" and "RndtIesql" both give rdtIEsql. Or evaluates both
			' comparisons, and a null lookupptr throws on the first CompareTo.
			If lookupptr.CompareTo("RndtIelist") = 0 Or lookupptr.CompareTo("List") = 0 Then
				type = LookUpPtrIE.rdtIElist
			ElseIf lookupptr.CompareTo("RndtIesql") = 0 Or lookupptr.CompareTo("Sql") = 0 Then
				type = LookUpPtrIE.rdtIEsql
			End If

			Return CreateUnitOfWork(EventManagerType.None).InfoFieldDefinition.GetInfoFieldValueList(id, version, type)

		End Function

		<ActionExceptionMessage("GetFullInfoField")>
		Public Function GetFull(id As Decimal, version As Decimal) As InfoFieldFullDTO

			Return CreateUnitOfWork(EventManagerType.None).InfoFieldDefinition.GetFull(id, version)

		End Function

		<ActionExceptionMessage("GetEmpty")>
		Public Function GetEmpty(Optional type As DisplayType = DisplayType.Header) As InfoFieldFullDTO

			Return CreateUnitOfWork(EventManagerType.None).InfoFieldDefinition.CreateInfoField(type)

		End Function


#Region " Parameter Specification Grid"

		<ActionExceptionMessage("GetAssignableSpecsGrid")>
		Public Function GetAssignableSpecsGrid(id As Decimal, version As Decimal) As PPSGGridFullDTO

			' Passes zero for the second id, version and sequence; GetAssignableSpecsGridSpecial
			' below supplies real values for them.
			Return CreateUnitOfWork(EventManagerType.None).InfoFieldParameterSpecSet.GetAssignableSpecsGrid(id, version, 0D, 0D, 0D)

		End Function

		<ActionExceptionMessage("GetAssignableSpecsGridSpecial")>
		Public Function GetAssignableSpecsGridSpecial(ieId As Decimal, ieVersion As Decimal, ipId As Decimal, ipVersion As Decimal, sequence As Decimal) As PPSGGridFullDTO

			Return CreateUnitOfWork(EventManagerType.None).InfoFieldParameterSpecSet.GetAssignableSpecsGrid(ieId, ieVersion, ipId, ipVersion, sequence)

		End Function

		<ActionExceptionMessage("GetParameterDefinitionsHeaders")>
		Public Function GetParametersForSpecGrid(id As Decimal, version As Decimal) As IQueryable(Of ParameterDefinitionFullDTO)

			Return CreateUnitOfWork(EventManagerType.None).Interspec.InfoFieldParameterSpecSet.GetParametersForSpecsGrid(id, version)

		End Function

		<ActionExceptionMessage("GetParameterDefinitionsHeaders")>
		Public Function GetSpParametersForSpecGridOpSide(icId As Decimal, icNdNr As Decimal, ieId As Decimal, infoFieldNodeNumber As Decimal, entityId As Decimal, entityVersion As Decimal) As IQueryable(Of ParameterPPSGFullDTO)

			Return CreateUnitOfWork(EventManagerType.None).Interspec.InfoFieldParameterSpecSet.GetParametersForSpecsGridOpSide(icId, icNdNr, ieId, infoFieldNodeNumber, entityId, entityVersion)

		End Function

		<ActionExceptionMessage("GetParameterDefinitionsHeaders")>
		Public Function GetRqParametersForSpecGridOpSide(icId As Decimal, icNdNr As Decimal, ieId As Decimal, infoFieldNodeNumber As Decimal, entityId As Decimal) As IQueryable(Of ParameterPPSGFullDTO)

			' Unlike the specification variant above, no entity version is taken, so Nothing is
			' passed in its place.
			Return CreateUnitOfWork(EventManagerType.None).RequestInfoFieldParameterSpecSet.GetParametersForSpecsGridOpSide(icId, icNdNr, ieId, infoFieldNodeNumber, entityId, Nothing)

		End Function

		<ActionExceptionMessage("GetUnits")>
		Public Function GetSpecificationParameterUnits(id As Decimal, version As Decimal, pr As Decimal) As IQueryable(Of String)

			Return CreateUnitOfWork(EventManagerType.None).Interspec.InfoFieldParameterSpecSet.GetSpecificationParameterUnits(id, version, pr)

		End Function

#End Region

#Region "Layouts (needed for documents)"

		<HttpGet>
		Public Function GetBomItemLayoutOfInfofield(id As Decimal, version As Decimal) As List(Of LayoutDetailDTO)
			Return CreateUnitOfWork(EventManagerType.None).Interspec.BillOfMaterial.GetBomItemLayoutDetailsOfDefaultLayout(id, version)
		End Function

		<HttpGet>
		Public Function GetBomHeaderLayoutOfInfofield(id As Decimal, version As Decimal) As List(Of BomHeaderLayoutDetailDTO)
			Return CreateUnitOfWork(EventManagerType.None).Interspec.BillOfMaterial.GetBomHeaderLayoutDetailsOfDefaultLayout(id, version)
		End Function

		<HttpGet>
		Public Function GetLayoutOfInfofieldComponentList(id As Decimal, version As Decimal) As List(Of LayoutDetailDTO)
			Return CreateUnitOfWork(EventManagerType.None).Interspec.InfoFieldComponentList.GetLayoutDetailsOfComponentInfoField(id, version)
		End Function

		<HttpGet>
		Public Function GetEmptyParameterForSpecGrid(id As Decimal, paramId As Decimal) As ParameterPPSGFullDTO
			Return CreateUnitOfWork(EventManagerType.None).Interspec.InfoFieldParameterSpecSet.GetEmptySpecSetFromPpPr(id, paramId)
		End Function

#End Region

		Public Function GetLayoutIdOfInfoFieldDocumentList(id As Decimal, version As Decimal) As Decimal
			Return CreateUnitOfWork(EventManagerType.None).InfoFieldDefinition.GetLayoutId(id, version)
		End Function

		<HttpPost>
		<ActionExceptionMessage("PostActionInfoField")>
		Public Function PostAction(aInfoFieldId As Decimal, aInfoFieldNodeNumber As Decimal, <FromBody()> aParentDTO As Object) As InfoCardFullDTO

			' The body is bound as a plain object and forwarded as its string form, leaving its
			' parsing to FillRelatedInfoFields.
			Return CreateUnitOfWork(EventManagerType.None).InfoCards.FillRelatedInfoFields(aInfoFieldId, aInfoFieldNodeNumber, aParentDTO.ToString)

		End Function


		<HttpPost>
		<ActionExceptionMessage("POST PostAction failed! ")>
		Public Function ExecutePostActionCollection(<FromBody()> aPostActionCollection As InfoFieldPostActionCollectionDTO) As InfoFieldPostActionResults

			' The whole collection goes to the business layer in one call, and its results come
			' back as a single InfoFieldPostActionResults.
			Return CreateUnitOfWork(EventManagerType.None).InfoCards.ExecutePostActionCollection(aPostActionCollection)

		End Function

		<HttpPost>
		<ActionExceptionMessage("SubmitInfoField")>
		Public Function Submit(<FromBody()> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage

			' Materialised once so the same entries can be updated in the loop and then echoed
			' back in the response.
			Dim lChangeList = aChangeSet.ToList()
			Dim lNewValue As InfoFieldFullDTO
			Dim lOriginalValue As InfoFieldFullDTO

			For Each lChangeSetEntry In lChangeList
				' The edited entity is deserialized with the validating settings, while the
				' original uses the settings without validation.
				lNewValue = Newtonsoft.Json.JsonConvert.DeserializeObject(Of InfoFieldFullDTO)(lChangeSetEntry.Entity.ToString(), JsonSerializerSettings.Settings)
				lOriginalValue = Newtonsoft.Json.JsonConvert.DeserializeObject(Of InfoFieldFullDTO)(lChangeSetEntry.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)

				' Each entry gets its own unit of work and is saved before the next one is read,
				' so if a later entry fails, the earlier ones stay saved.
				Using lUoW As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
					lUoW.InfoFieldDefinition.UpdateInfoField(lNewValue, lOriginalValue)

					lUoW.SaveChanges(Nothing, True)

					' The entry now carries the updated value and no original, so the client
					' receives the state after saving.
					lChangeSetEntry.Entity = lNewValue
					lChangeSetEntry.OriginalEntity = Nothing

				End Using
			Next

			Return ControllerContext.Request.CreateResponse(Net.HttpStatusCode.OK, lChangeList.ToArray())
		End Function

		Private Function GetInfoFieldType() As Decimal
			' ToDictionary throws if the query string repeats a parameter name.
			Dim lQueryParams = Request.GetQueryNameValuePairs().ToDictionary(Function(x) x.Key, Function(x) x.Value)

			' For example ?$infoFieldType=3 yields 3D; a missing key yields 0, and a non-numeric
			' value makes CDec throw.
			If lQueryParams.ContainsKey("$infoFieldType") Then
				Return CDec(lQueryParams("$infoFieldType"))
			Else
				Return 0
			End If
		End Function
	End Class

End Namespace
