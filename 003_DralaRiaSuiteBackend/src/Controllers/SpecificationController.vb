' Exposes Web API actions over Interspec specifications, and each action hands its work to the
' Interspec repositories of a unit of work obtained from CreateUnitOfWork. Read actions return the
' repository's DTOs or queryables as they come back. POST actions that bind the body as Object
' turn it back into JSON text with ToString and deserialize it with JsonConvert into a typed
' parameter DTO before calling the repository. Write actions call the repository and then
' SaveChanges. Create, copy, new-version and frame-change actions save, evaluate info field
' calculations, save again and, where a DTO is returned, stamp the session's TransactionId on it.
' Submit handles a change set one entry at a time and sends back only the properties the backend
' changed.
Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports RnD
Imports RnD.BusinessLayer.EF.Helpers
Imports RnD.BusinessLayer.Interfaces.Interspec.Model
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.BusinessLayer.Interfaces.Search.Model
Imports RnD.Common
Imports RnD.Common.Interfaces
Imports Newtonsoft.Json
Imports RnD.Common.ValidationResult
Imports RnD.BusinessLayer.Interfaces.Interspec.Compare.Model
Imports RnDSuiteBackend.Filters
Imports System.Web.Http.OData.Query
Imports RnDSuiteBackend.Models
Imports RnD.BusinessLayer.Interfaces.FWB.Model
Imports Microsoft.Web.Http.Data
Imports RnD.BusinessLayer.Interfaces.Interspec.BillOfMaterial
Imports RnD.BusinessLayer.Interfaces.Interspec.Declaration

Namespace Global.RnDSuiteBackend.Controllers
        ''' <summary>
        ''' Controller for specification reading, creation, update, assignment, comparison and
        ''' deletion; CreateUnitOfWork and Request come through BaseController, and every action
        ''' except GetSpecificationTypesForConfig carries AuthorizeByUserLicense with APPLIC.READ.
        ''' </summary>
        Public Class SpecificationController
                Inherits BaseController

#Region "public Read API"

#Region "GetSpecification"
        ''' <summary>
        ''' Returns the full specification for one ID and version; the Using block disposes the unit
        ''' of work once GetFull has returned, and failures are labelled "GetFullSpecification"
        ''' rather than with the method's own name.
        ''' </summary>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <ActionExceptionMessage("GetFullSpecification")>
        Public Function GetSpecification(aSpecId As Decimal, aVersion As Decimal) As SpecificationFullDTO
            Using lUnitOfWork = CreateUnitOfWork
                Return lUnitOfWork.Interspec.Specification.GetFull(aSpecId, aVersion)
            End Using
        End Function
#End Region

        ''' <summary>
        ''' Returns every specification header the repository yields; there are no parameters, so
        ''' any filtering or paging happens in GetSpecifications itself.
        ''' </summary>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        Public Function GetSpecifications() As IEnumerable(Of SpecificationHeaderDTO)
            Using lUnitOfWork = CreateUnitOfWork()
                Return lUnitOfWork.Interspec.Specification.GetSpecifications()
            End Using
        End Function

        ''' <summary>
        ''' Passes the OData query options through unchanged; the repository applies filter, order
        ''' and paging and builds the ODataResult, so this action adds no query logic of its own.
        ''' </summary>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        Public Function GetSpecificationsWithVersionFiltered(oqp As ODataQueryOptions(Of SpecificationDescribedKeysDTO)) As ODataResult(Of SpecificationDescribedKeysDTO)
            Using lUnitOfWork = CreateUnitOfWork()
                Return lUnitOfWork.Interspec.Specification.GetSpecificationsWithVersionFiltered(oqp)
            End Using
        End Function

        ''' <summary>
        ''' Same shape as GetSpecificationsWithVersionFiltered, differing only in the repository
        ''' method called, so the two can return different row sets for identical query options.
        ''' </summary>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        Public Function GetSpecificationsFiltered(oqp As ODataQueryOptions(Of SpecificationDescribedKeysDTO)) As ODataResult(Of SpecificationDescribedKeysDTO)
            Using lUnitOfWork = CreateUnitOfWork()
                Return lUnitOfWork.Interspec.Specification.GetSpecificationsFiltered(oqp)
            End Using
        End Function


#Region "GetSpecification"
        ''' <summary>
        ''' Returns only the header of one specification version through GetHeader, a lighter read
        ''' than GetSpecification's GetFull.
        ''' </summary>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <ActionExceptionMessage("GetSpecificationHeader")>
        Public Function GetSpecificationHeader(aSpecId As Decimal, aVersion As Decimal) As SpecificationHeaderDTO
            Using lUnitOfWork = CreateUnitOfWork
                Return lUnitOfWork.Interspec.Specification.GetHeader(aSpecId, aVersion)
            End Using
        End Function
#End Region

        ''' <summary>
        ''' Returns the repository's PED value for one specification version as a DateTimeOffset; no
        ''' exception label is attached to this action.
        ''' </summary>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        Function GetSpecificationPED(aSpecId As Decimal, aVersion As Decimal) As System.DateTimeOffset
            Return CreateUnitOfWork().Interspec.Specification.GetSpecificationPED(aSpecId, aVersion)
        End Function

        ''' <summary>
        ''' Lists specification types behind the read licence check; the exception label matches the
        ''' one on GetSpecificationTypesForConfig, so failures of either report the same name.
        ''' </summary>
        <ActionExceptionMessage("GetSpecificationTypes")>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        Public Function GetSpecificationTypes() As List(Of SpecificationTypeDTO)
            Return CreateUnitOfWork().Interspec.Specification.GetSpecificationTypes()
        End Function

        ''' <summary>
        ''' Makes the same repository call as GetSpecificationTypes, but it is the only action in
        ''' this controller without AuthorizeByUserLicense, so no licence check runs before it.
        ''' </summary>
        <ActionExceptionMessage("GetSpecificationTypes")>
        Public Function GetSpecificationTypesForConfig() As List(Of SpecificationTypeDTO)
            Return CreateUnitOfWork().Interspec.Specification.GetSpecificationTypes()
        End Function

#Region "Full BomExplosion"
        ''' <summary>
        ''' Explodes a bill of material from parameters posted as raw JSON; the body is bound as
        ''' Object and parsed in a second step so the shared serializer settings govern the
        ''' conversion.
        ''' </summary>
        <ActionExceptionMessage("BomExplosion")>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <HttpPost>
        Public Function BomExplosion(<FromBody> param As Object) As BillOfMaterialExplosionItemDTO
            ' An absent body leaves param as Nothing, so ToString raises before the repository is
            ' reached; JSON that does not fit BillOfMaterialExplosionParametersDTO fails inside
            ' DeserializeObject under the same settings.
            Dim lSearchParameters = JsonConvert.DeserializeObject(Of BillOfMaterialExplosionParametersDTO)(param.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)
            Return CreateUnitOfWork().Interspec.BillOfMaterialExplosion.Explode(lSearchParameters)
        End Function
#End Region

#Region "Nutritional Calculation"
        ''' <summary>
        ''' Runs a nutritional calculation for one specification version; the posted JSON is parsed
        ''' the same way as in BomExplosion.
        ''' </summary>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <ActionExceptionMessage("NutritionalCalculation")>
        <HttpPost>
        Public Function NutritionalCalculation(<FromBody> param As Object) As NutritionalCalculationResultDTO
            Dim lSearchParameters As NutritionalCalculationParametersDTO = New NutritionalCalculationParametersDTO()
            ' Only SpecId, SpecVersion, PPSGLevel and CalculationDate are read from the parsed
            ' DTO, in that order, as the arguments of CalculateNutritionalValues.
            lSearchParameters = JsonConvert.DeserializeObject(Of NutritionalCalculationParametersDTO)(param.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)
            Return CreateUnitOfWork().Interspec.NutritionalCalculation.CalculateNutritionalValues(lSearchParameters.SpecId, lSearchParameters.SpecVersion, lSearchParameters.PPSGLevel, lSearchParameters.CalculationDate)
        End Function

#End Region

#Region "Component Declaration"
        ''' <summary>
        ''' Builds a component declaration for one specification version from six posted values,
        ''' including the CheckForCrossContaminants flag.
        ''' </summary>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <ActionExceptionMessage("ComponentDeclaration")>
        <HttpPost>
        Public Function ComponentDeclaration(<FromBody> param As Object) As ComponentDeclarationDTO
            Dim lSearchParameters As ComponentDeclarationParametersDTO = New ComponentDeclarationParametersDTO()
            lSearchParameters = JsonConvert.DeserializeObject(Of ComponentDeclarationParametersDTO)(param.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)
            ' Argument order must match GetComponents: spec ID, version, component level, format,
            ' calculation date, then the cross-contaminant flag.
            Return CreateUnitOfWork().Interspec.ComponentDeclaration.GetComponents(lSearchParameters.SpecId,
                                                                                lSearchParameters.SpecVersion,
                                                                                lSearchParameters.ComponentLevel,
                                                                                lSearchParameters.Format,
                                                                                lSearchParameters.CalculationDate,
                                                                                lSearchParameters.CheckForCrossContaminants)
        End Function

        ''' <summary>
        ''' Returns the bill-of-material explosion behind a component declaration; unlike
        ''' ComponentDeclaration it passes five values and no cross-contaminant flag.
        ''' </summary>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <ActionExceptionMessage("GetComponentDeclarationBillOfMaterial")>
        <HttpPost>
        Public Function GetComponentDeclarationBillOfMaterial(<FromBody> param As Object) As ComponentDeclarationBillOfMaterialDTO
            Dim lSearchParameters = JsonConvert.DeserializeObject(Of ComponentDeclarationBillOfMaterialParametersDTO)(param.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)
            Return CreateUnitOfWork().Interspec.ComponentDeclaration.GetComponentDeclarationBillOfMaterialExplosion(lSearchParameters.SpecId,
                                                                                lSearchParameters.SpecVersion,
                                                                                lSearchParameters.ComponentLevel,
                                                                                lSearchParameters.Format,
                                                                                lSearchParameters.CalculationDate)
        End Function

        ''' <summary>
        ''' Builds a component declaration starting from one BOM item; Item is passed first and
        ''' InfoCard last, around the same spec, level, format, date and flag values
        ''' ComponentDeclaration uses.
        ''' </summary>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <ActionExceptionMessage("GetComponentDeclarationFromBillOfMaterial")>
        <HttpPost>
        Public Function GetComponentDeclarationFromBillOfMaterial(<FromBody> param As Object) As ComponentDeclarationDTO
            Dim lSearchParameters = JsonConvert.DeserializeObject(Of ComponentDeclarationFromBillOfMaterialParametersDTO)(param.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)
            Return CreateUnitOfWork().Interspec.ComponentDeclaration.GetComponentDeclarationFromBillOfMaterialExplosion(lSearchParameters.Item,
                                                                                                                    lSearchParameters.SpecId,
                                                                                                                    lSearchParameters.SpecVersion,
                                                                                                                    lSearchParameters.ComponentLevel,
                                                                                                                    lSearchParameters.Format,
                                                                                                                    lSearchParameters.CalculationDate,
                                                                                                                    lSearchParameters.CheckForCrossContaminants,
                                                                                                                    lSearchParameters.InfoCard)
        End Function

        ''' <summary>
        ''' Recalculates a list of components posted as typed JSON, with format taken from the query
        ''' string; failures are labelled "Recalculateto100" instead of the method name.
        ''' </summary>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <ActionExceptionMessage("Recalculateto100")>
        <HttpPost>
        Public Function RecalculateComponents(<FromBody> param As List(Of ComponentFullDTO), <FromUri>format As String) As List(Of ComponentFullDTO)
            Return CreateUnitOfWork().Interspec.ComponentDeclaration.RecalculateComponents(param, format)
        End Function

#End Region

#Region "Specs compare values"

        ''' <summary>
        ''' Reads parameter values for the posted MaterialList and ItemList; the result is the
        ''' repository's queryable, returned without being listed here.
        ''' </summary>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <ActionExceptionMessage("GetMaterialValues")>
        <HttpPost>
        Public Function GetMaterialValues(<FromBody> param As Object) As IQueryable(Of ParameterPPSGSpecificationDTO)
            Dim lSearchParameters As SpecItemsValueDTO = New SpecItemsValueDTO()
            lSearchParameters = JsonConvert.DeserializeObject(Of SpecItemsValueDTO)(param.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)

            Return CreateUnitOfWork().Interspec.Specification.GetParameterValuesFromSpec(lSearchParameters.MaterialList, lSearchParameters.ItemList)
        End Function

        ''' <summary>
        ''' Same input as GetMaterialValues, but reads attribute values and passes True as the third
        ''' argument of GetAttributeValuesFromSpecs; the result is an untyped queryable.
        ''' </summary>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <ActionExceptionMessage("GetMaterialAttributeValues")>
        <HttpPost>
        Public Function GetMaterialAttributeValues(<FromBody> param As Object) As IQueryable(Of Object)
            Dim lSearchParameters As SpecItemsValueDTO = New SpecItemsValueDTO()
            lSearchParameters = JsonConvert.DeserializeObject(Of SpecItemsValueDTO)(param.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)

            Return CreateUnitOfWork().Interspec.Specification.GetAttributeValuesFromSpecs(lSearchParameters.MaterialList, lSearchParameters.ItemList, True)
        End Function

#End Region

#End Region

#Region "public create/change API"

#Region "Create/Save new Specification API"
        ''' <summary>
        ''' Creates a specification from the posted creation object in a ReadWrite unit of work
        ''' whose event manager is Manual, saving once.
        ''' </summary>
        <HttpPost>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <ActionExceptionMessage("CreateSpecification")>
        Public Function CreateSpecification(<FromBody> ByVal aFrameObject As CreateSpecificationDTO) As SpecificationFullDTO
            Using lUnitOfWork = CreateUnitOfWork(Common.Enums.DatabaseAccessMode.ReadWrite, Nothing, RnD.Common.Enums.EventManagerType.Manual)
                Dim lCreatedSpecification As SpecificationFullDTO = lUnitOfWork.Interspec.Specification.Create(aFrameObject)

                lUnitOfWork.SaveChanges()
                ' The TransactionId is read after SaveChanges, so the returned DTO carries the
                ' session's transaction id at the point the new specification was saved.
                lCreatedSpecification.TransactionId = lUnitOfWork.FactorySession.TransactionId
                Return lCreatedSpecification
            End Using
        End Function

        ''' <summary>
        ''' Creates a new version of an existing specification in a ReadWrite unit of work; unlike
        ''' CreateSpecification no event manager type is passed.
        ''' </summary>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <ActionExceptionMessage("CreateNewVersion")>
        Public Function CreateNewVersion(aSpecificationId As Decimal, aSpecificationVersion As Decimal) As SpecificationFullDTO
            Using lUnitOfWork = CreateUnitOfWork(Common.Enums.DatabaseAccessMode.ReadWrite)
                Dim lCreatedSpecification As SpecificationFullDTO = lUnitOfWork.Interspec.Specification.CreateNewVersion(aSpecificationId, aSpecificationVersion)

                ' The new version is saved before EvaluateInfoFieldCalculations runs against its
                ' ID and Version, and the second SaveChanges stores whatever that evaluation
                ' changed.
                lUnitOfWork.SaveChanges()

                lUnitOfWork.Interspec.Specification.EvaluateInfoFieldCalculations(lCreatedSpecification.ID, lCreatedSpecification.Version)

                lUnitOfWork.SaveChanges()

                ' UNIQUE_ID is fetched from the repository after both saves and written onto the
                ' DTO before it is returned.
                lCreatedSpecification.UNIQUE_ID = lUnitOfWork.Interspec.Specification.GetUniqueId(lCreatedSpecification.ID, lCreatedSpecification.Version)
                lCreatedSpecification.TransactionId = lUnitOfWork.FactorySession.TransactionId
                Return lCreatedSpecification
            End Using
        End Function

        ''' <summary>
        ''' Copies one specification version using the posted creation object; the first save passes
        ''' last:=False, unlike CreateNewVersion, which calls plain SaveChanges twice.
        ''' </summary>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <ActionExceptionMessage("CopySpecification")>
        Public Function Copy(aSpecificationId As Decimal, aSpecificationVersion As Decimal, <FromBody> aCreationObject As CreateSpecificationDTO) As SpecificationFullDTO
            Using lUnitOfWork = CreateUnitOfWork(Common.Enums.DatabaseAccessMode.ReadWrite)
                Dim lCopiedSpecification = lUnitOfWork.Interspec.Specification.Copy(aSpecificationId, aSpecificationVersion, aCreationObject)
                lUnitOfWork.SaveChanges(last:=False)
                ' Calculations are evaluated for the copy's own Id and Version, not for the source
                ' specification given in the URI.
                lUnitOfWork.Interspec.Specification.EvaluateInfoFieldCalculations(lCopiedSpecification.Id, lCopiedSpecification.Version)
                lUnitOfWork.SaveChanges()
                lCopiedSpecification.TransactionId = lUnitOfWork.FactorySession.TransactionId
                Return lCopiedSpecification
            End Using
        End Function

        ''' <summary>
        ''' Asks the repository whether a new version may be created, given only the specification
        ''' ID and no version.
        ''' </summary>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <HttpGet>
        Public Function IsCreateNewVersionAllowed(ByVal id As Decimal) As Boolean
            Return CreateUnitOfWork().Interspec.Specification.IsCreateNewVersionAllowed(id)
        End Function

#End Region

#End Region

#Region "Business Objecs Read API"

#Region "Source Specification Data API"
        ''' <summary>
        ''' Returns the source specification data for one specification version straight from the
        ''' repository.
        ''' </summary>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        Public Function GetSourceSpecificationData(aSpecificationId As Decimal, aSpecificationVersion As Decimal) As SourceSpecificationDTO
            Return CreateUnitOfWork().Interspec.Specification.GetSourceSpecificationData(aSpecificationId, aSpecificationVersion)
        End Function
#End Region

#Region "Empty BOM Header API"
        ''' <summary>
        ''' Returns an empty BOM header for the given spec, info card, info field and plant keys;
        ''' the seven values are passed in the order the method declares them.
        ''' </summary>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <ActionExceptionMessage("GetEmptyBOMHeader")>
        Public Function GetEmptyBomHeader(id As Decimal, version As Decimal, aInfoCardId As Decimal, aInfoCardNode As Decimal, aInfoField As Decimal, aInfoFieldNode As Decimal, plantId As Decimal) As BillOfMaterialHeaderDTO
            Return CreateUnitOfWork().Interspec.BillOfMaterial.GetEmptyHeader(id, version, aInfoCardId, aInfoCardNode, aInfoField, aInfoFieldNode, plantId)
        End Function
#End Region

#Region "GetEmptyBomItems"
        ''' <summary>
        ''' Both arguments are bound from the URI as Object and parsed with JsonConvert's default
        ''' settings, not the shared serializer settings used by the POST actions.
        ''' </summary>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <ActionExceptionMessage("GetFullBOM")>
        Public Function GetEmptyBomItems(<FromUri>aBomHeader As Object, <FromUri>aSpecList As Object) As List(Of EmptyBomItemResultDTO)
            ' A missing spec list returns Nothing before the header is parsed; a missing header
            ' with a present spec list raises on its ToString instead.
            If aSpecList Is Nothing Then
                Return Nothing
            End If

            Dim lHeader = JsonConvert.DeserializeObject(Of BillOfMaterialHeaderKeyDTO)(aBomHeader.ToString())
            Dim lSpecList = JsonConvert.DeserializeObject(Of List(Of SpecificationKeysDTO))(aSpecList.ToString())

            Return CreateUnitOfWork().Interspec.BillOfMaterial.GetEmptyBomItems(lHeader, lSpecList)
        End Function
#End Region

#Region "GetSpecification lazy"
        ''' <summary>
        ''' Returns a specification version through the repository's GetLazy, in contrast to
        ''' GetSpecification's GetFull.
        ''' </summary>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <ActionExceptionMessage("GetSpecificationLazy")>
        Public Function GetSpecificationLazy(id As Decimal, version As Decimal) As SpecificationFullDTO
            Using lUnitOfWork = CreateUnitOfWork
                Return lUnitOfWork.Interspec.Specification.GetLazy(id, version)
            End Using
        End Function
#End Region

#Region "GetSpecificationInfoCards lazy"
        ''' <summary>
        ''' Returns the info cards of one specification version as the queryable produced by the
        ''' repository's GetLazy.
        ''' </summary>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <ActionExceptionMessage("GetSpecificationInfoCardsLazy")>
        Public Function GetSpecificationInfoCardsLazy(id As Decimal, version As Decimal) As IQueryable(Of InfoCardFullDTO)
            Using lUnitOfWork = CreateUnitOfWork
                Return lUnitOfWork.Interspec.SpecificationInfoCards.GetLazy(id, version)
            End Using
        End Function
#End Region

#Region "Get SpecificationInfoFields lazy"
        ''' <summary>
        ''' Returns info fields of one specification version; the repository is called with id,
        ''' version and infoCardNodeNumber.
        ''' </summary>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <ActionExceptionMessage("GetSpecificationInfoFieldsLazy")>
        Public Function GetSpecificationInfoFieldsLazy(id As Decimal, version As Decimal, infoCard As Decimal, infoCardNodeNumber As Decimal) As IQueryable(Of InfoFieldFullDTO)
            Using lUnitOfWork = CreateUnitOfWork
                Return lUnitOfWork.Interspec.SpecificationInfoField.GetLazy(id, version, infoCardNodeNumber)
            End Using
        End Function
#End Region

#Region "GetSpecificationFromBomItem"
        ''' <summary>
        ''' Looks up the header of the specification that a BOM item with the given ID refers to.
        ''' </summary>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <ActionExceptionMessage("GetSpecificationFromBomItem")>
        Public Function GetSpecificationFromBomItem(id As Decimal) As SpecificationHeaderDTO
            Return CreateUnitOfWork().Interspec.Specification.GetSpecFromBomItem(id)
        End Function
#End Region

#Region "GetAssignedSpecifications"
        ''' <summary>
        ''' Despite its name this calls GetAssignedSpecifications and wraps the result with
        ''' AsQueryable; failures are labelled "GetSpecification".
        ''' </summary>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <ActionExceptionMessage("GetSpecification")>
        Public Function GetChildSpecifications(id As Decimal, version As Decimal) As IQueryable(Of AssignedSpecificationDTO)
            Using lUnitOfWork = CreateUnitOfWork()
                Return lUnitOfWork.Interspec.Specification.GetAssignedSpecifications(id, version).AsQueryable()
            End Using
        End Function
#End Region

#Region "Compare API Start"

#Region "GetSpecification with attributes"

        ''' <summary>
        ''' Returns a specification version together with its attributes, the read used at the start
        ''' of the compare group.
        ''' </summary>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <HttpGet>
        <ActionExceptionMessage("GetSpecificationAndAttributes")>
        Public Function GetSpecificationAndAttributes(aSpecificationId As Decimal, aSpecificationVersion As Decimal) As SpecificationFullDTO
            Using lUnitOfWork = CreateUnitOfWork
                Return lUnitOfWork.Interspec.Specification.GetSpecificationAndAttributes(aSpecificationId, aSpecificationVersion)
            End Using
        End Function

#End Region

#Region "Compare Specification Properties"

        ''' <summary>
        ''' Compares the properties of two specification versions and returns the Difference entries
        ''' of the CompareNetObjects library, original pair first and compared pair second.
        ''' </summary>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <HttpGet>
        <ActionExceptionMessage("CompareSpecificationProperties")>
        Public Function CompareSpecificationProperties(aOriginalSpecId As Decimal, aOriginalSpecVersion As Decimal, aComnparedSpecId As Decimal, aComparedSpecVersion As Decimal) As List(Of KellermanSoftware.CompareNetObjects.Difference)
            Using lUnitOfWork = CreateUnitOfWork
                Return lUnitOfWork.Interspec.Specification.CompareSpecificationProperties(aOriginalSpecId, aOriginalSpecVersion, aComnparedSpecId, aComparedSpecVersion)
            End Using
        End Function

#End Region

#Region "Compare Specification InfoFields"

        ''' <summary>
        ''' Compares info fields of two specification versions, each side scoped by its own info
        ''' card node number, so the two cards need not share a node number.
        ''' </summary>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <HttpGet>
        <ActionExceptionMessage("CompareSpecificationInfoFields")>
        Public Function CompareSpecificationInfoFields(aOriginalSpecId As Decimal, aOriginalSpecVersion As Decimal, aComnparedSpecId As Decimal, aComparedSpecVersion As Decimal, aOriginalInfoCardNodeNumber As Decimal, aComparedInfoCardNodeNumber As Decimal) As List(Of SpecificationInfoFieldCompare)
            Using lUnitOfWork = CreateUnitOfWork
                Return lUnitOfWork.Interspec.Specification.CompareSpecificationInfoFields(aOriginalSpecId, aOriginalSpecVersion, aComnparedSpecId, aComparedSpecVersion, aOriginalInfoCardNodeNumber, aComparedInfoCardNodeNumber)
            End Using
        End Function

#End Region

#End Region

#End Region

#Region "public update API"

#Region "submit changeset (update)"

        ''' <summary>
        ''' Saves a change set of specifications; a null body still answers 200 with an empty array,
        ''' so callers always get an array back.
        ''' </summary>
        <HttpPost>
        <ValidationResponseFilter>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <ActionExceptionMessage("SaveSpecification")>
        Public Function Submit(<FromBody> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
            If aChangeSet Is Nothing Then
                Return Request.CreateResponse(HttpStatusCode.OK, New List(Of ChangeSetEntry)().ToArray())
            End If

            ' The entries are listed once so they can be changed in place and sent back in the
            ' same order.
            Dim lChangeSetEntries = aChangeSet.ToList()

            'create the specs based on the changes
            For Each lEntry In lChangeSetEntries
                ' The entity JSON is parsed twice into separate objects: lSpecification keeps the
                ' submitted values, while lSpecAfterUpdate is the one Update changes, so the two
                ' can be compared afterwards.
                Dim lSpecification As SpecificationFullDTO = JsonConvert.DeserializeObject(Of SpecificationFullDTO)(lEntry.Entity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)
                'Used to get updated properties (readonly and with values changed by application logic
                Dim lSpecAfterUpdate As SpecificationFullDTO = JsonConvert.DeserializeObject(Of SpecificationFullDTO)(lEntry.Entity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)

                ' The original entity is parsed with SettingsWithoutValidation, unlike the
                ' submitted entity, which uses the standard settings.
                Dim lOriginalSpecification As SpecificationFullDTO = JsonConvert.DeserializeObject(Of SpecificationFullDTO)(lEntry.OriginalEntity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.SettingsWithoutValidation)

                ' Each entry gets its own unit of work and SaveChanges, so when a later entry
                ' throws, the earlier entries have already been saved.
                Using lUnitOfWork = CreateUnitOfWork()
                    lUnitOfWork.Interspec.Specification.Update(lSpecAfterUpdate, lOriginalSpecification)
                    ' The event manager is switched to Manual after Update and before SaveChanges,
                    ' so the switch is in place when the save runs.
                    lUnitOfWork.EventManagerType = RnD.Common.Enums.EventManagerType.Manual
                    lUnitOfWork.SaveChanges()
                    lSpecAfterUpdate.TransactionId = lUnitOfWork.FactorySession.TransactionId

                    'To be sure, RnD fields must be updated only on backend. If it is to be updated on fontend, simply return updated object the same way it is done in customizationController
                    lEntry.Entity = ResponseHelper.GetUpdatedProperties(lSpecification, lSpecAfterUpdate)
                    ' Clearing OriginalEntity keeps the original snapshot out of the response.
                    lEntry.OriginalEntity = Nothing
                End Using
            Next

            Return Request.CreateResponse(HttpStatusCode.OK, lChangeSetEntries.ToArray())
        End Function

#End Region

#End Region

#Region "Business object lists API"

#Region "GetSpecifications for a list of specs"

        ''' <summary>
        ''' Serves several child-specification list requests in one call; each request is wrapped in
        ''' its own Try, so one failure does not stop the others.
        ''' </summary>
        <HttpPost>
        <ActionExceptionMessage("GetSpecificationLists failed! ")>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        Public Function GetSpecificationLists(<FromBody> aListGets As ChildObjectListGets) As IQueryable(Of ChildObjectResponseDTO(Of SpecificationFullDTO))
            Dim lResult As New List(Of ChildObjectResponseDTO(Of SpecificationFullDTO))
            For Each lList As ChildObjectListsGetDTO In aListGets.Requests
                Try
                    ' Each request gets a fresh unit of work and is looked up by its RequestId and
                    ' LayoutFields.
                    Dim lSpecifications As IQueryable(Of SpecificationFullDTO) = CreateUnitOfWork().Interspec.Specification.GetChildSpecifications(lList.RequestId, lList.LayoutFields)
                    lResult.Add(New ChildObjectResponseDTO(Of SpecificationFullDTO) With {.Id = lList.Id, .Result = lSpecifications, .Success = True})
                Catch ex As Exception
                    ' On failure the entry still appears with its Id, Success False and the
                    ' exception; for three requests where the second throws, three responses come
                    ' back and only the second is marked failed.
                    lResult.Add(New ChildObjectResponseDTO(Of SpecificationFullDTO) With {.Id = lList.Id, .Success = False, .Exception = ex})
                End Try
            Next
            ' Results keep the order of aListGets.Requests.
            Return lResult.AsQueryable()
        End Function
#End Region

#Region "Assign objects to specification"

        ''' <summary>
        ''' Assigns the posted objects to the given specification version, saves once, and answers
        ''' 200 with the repository's response DTO.
        ''' </summary>
        <HttpPost>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <ActionExceptionMessage("Assign Specification to Specification failed! ")>
        Public Function AssignObjectToSpecification(<FromUri>aId As Decimal, <FromUri> aVersion As Decimal, <FromBody> aObjects As List(Of GenericDTOKeys)) As HttpResponseMessage
            Dim lResult As New AssignObjectToSpecificationResponseDTO()
            Using lUnitOfWork = CreateUnitOfWork()
                lResult = lUnitOfWork.Interspec.Specification.AssignObjectToSpecification(aId, aVersion, aObjects)
                lUnitOfWork.SaveChanges()
            End Using

            Return Request.CreateResponse(HttpStatusCode.OK, lResult)
        End Function
#End Region

#Region "Assign phantom objects to specification"

        ''' <summary>
        ''' Same flow as AssignObjectToSpecification, but calls the phantom assignment method of the
        ''' repository.
        ''' </summary>
        <HttpPost>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <ActionExceptionMessage("Assign Phantom Specification to Specification failed! ")>
        Public Function AssignPhantomObjectToSpecification(<FromUri>aId As Decimal, <FromUri> aVersion As Decimal, <FromBody> aObjects As List(Of GenericDTOKeys)) As HttpResponseMessage
            Dim lResult As New AssignObjectToSpecificationResponseDTO()
            Using lUnitOfWork = CreateUnitOfWork()
                lResult = lUnitOfWork.Interspec.Specification.AssignPhantomObjectToSpecification(aId, aVersion, aObjects)
                lUnitOfWork.SaveChanges()
            End Using

            Return Request.CreateResponse(HttpStatusCode.OK, lResult)
        End Function
#End Region

#Region "Remove assigned Specs from Specification"
        ''' <summary>
        ''' Removes one child specification from a parent, with a description taken from the query
        ''' string; its exception label is the same as the assign action's.
        ''' </summary>
        <HttpPost>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <ActionExceptionMessage("Assign Specification to Specification failed! ")>
        Public Function RemoveAssignedSpec(<FromUri>parentId As Decimal, <FromUri> parentVersion As Decimal, <FromUri> childId As Decimal, <FromUri> childVersion As Decimal, <FromUri> aDescription As String) As HttpResponseMessage
            Using lUnitOfWork = CreateUnitOfWork()
                lUnitOfWork.Interspec.Specification.RemoveAssignedSpec(parentId, parentVersion, childId, childVersion, aDescription)
                lUnitOfWork.SaveChanges()
            End Using

            Return Request.CreateResponse(HttpStatusCode.OK, "")
        End Function
#End Region

#Region "Relink frame"
        ''' <summary>
        ''' Relinks a specification to another frame within the given context; the order change,
        ''' save with last:=False, evaluate calculations, final save matches Copy, and no exception
        ''' label is attached.
        ''' </summary>
        <HttpPost>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        Public Function ChangeFrame(aSpecId As Decimal, aSpecVersion As Decimal, aFrameId As Decimal, aFrameVersion As Decimal, aContextId As Decimal) As HttpResponseMessage
            Using lUnitOfWork = CreateUnitOfWork()
                lUnitOfWork.Interspec.Specification.ChangeFrame(aSpecId, aSpecVersion, aFrameId, aFrameVersion, aContextId)
                lUnitOfWork.SaveChanges(last:=False)
                lUnitOfWork.Interspec.Specification.EvaluateInfoFieldCalculations(aSpecId, aSpecVersion)
                lUnitOfWork.SaveChanges()
            End Using

            Return Request.CreateResponse(HttpStatusCode.OK, "")
        End Function

        ''' <summary>
        ''' Refreshes frames for every listed specification through one repository call and commits
        ''' them with a single SaveChanges.
        ''' </summary>
        <HttpPost>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <ActionExceptionMessage("MultipleFrameRefresh")>
        Public Function MultipleFrameRefresh(<FromBody> aSpecifications As List(Of SpecificationKeysDTO)) As HttpResponseMessage
            Using lUnitOfWork = CreateUnitOfWork()
                lUnitOfWork.Interspec.Specification.MultipleFrameRefresh(aSpecifications)
                lUnitOfWork.SaveChanges()
            End Using

            Return Request.CreateResponse(HttpStatusCode.OK, "")
        End Function

        ''' <summary>
        ''' Creates new versions for the listed specifications in one unit of work with one save;
        ''' unlike CreateNewVersion, this action runs no separate info field evaluation step.
        ''' </summary>
        <HttpPost>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <ActionExceptionMessage("MultipleCreateNewVersion")>
        Public Function MultipleCreateNewVersion(<FromBody> aSpecifications As List(Of SpecificationKeysDTO)) As MultipleCreateNewVersionResult
            Dim lResult = New MultipleCreateNewVersionResult()

            Using lUnitOfWork = CreateUnitOfWork()
                lResult = lUnitOfWork.Interspec.Specification.MultipleCreateNewVersion(aSpecifications)
                lUnitOfWork.SaveChanges()
            End Using

            Return lResult
        End Function
#End Region

#Region "Delete specifications"

        ''' <summary>
        ''' Deletes the posted specification keys and returns the repository's per-specification
        ''' results; the body is parsed with JsonConvert's default settings.
        ''' </summary>
        <ActionExceptionMessage("Delete Specification failed! ")>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <HttpPost>
        Public Function DeleteSpecifications(<FromBody> aSpecifications As Object) As List(Of DeleteSpecificationResult)
            ' A null body raises on ToString, so the unit of work is never created in that case.
            Dim lSpecsToDelete = JsonConvert.DeserializeObject(Of List(Of SpecificationKeysDTO))(aSpecifications.ToString())

            Dim lDeleteSpecResult As New List(Of DeleteSpecificationResult)

            Using lUnitOfWork = CreateUnitOfWork
                lDeleteSpecResult = lUnitOfWork.Interspec.Specification.DeleteSpecifications(lSpecsToDelete)
                lUnitOfWork.SaveChanges()
            End Using

            Return lDeleteSpecResult
        End Function

#End Region

#Region "Get Component Headers"

        ''' <summary>
        ''' Returns component headers, passing Filter, Take and Skip from the posted parameters in
        ''' that order; a null params object raises before the repository is called.
        ''' </summary>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.READ)>
        <ActionExceptionMessage("GetComponentHeaders")>
        <HttpPost>
        Public Function GetComponentHeaders(<FromBody> params As GetComponentsHeaderParametersDTO) As ComponentsHeaderDTO
            Using lUnitOfWork = CreateUnitOfWork
                Return lUnitOfWork.Interspec.Specification.GetComponentHeaders(params.Filter, params.Take, params.Skip)
            End Using
        End Function

#End Region

#End Region

    End Class
End Namespace
