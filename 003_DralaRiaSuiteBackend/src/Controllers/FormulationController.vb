' Exposes formula workbench operations as Web API actions on a partial controller: reading
' formulations, building or loading a base material, inserting intermediate levels, loading prices
' and parameters, running calculations, refreshing specification versions and driving the solver.
' Each action gets a business-object factory from CreateUnitOfWork(EventManagerType.None),
' delegates to the lBo.FWB services (or lBo.Interspec), and returns what they produce. The actions
' that change materials all follow one order: build the rolled-up components reference list from
' the request's material tree, make the change, collect component details, then compute
' base-material calculation results with that reference list. Several actions take the body as
' Object and deserialize it themselves with the shared project JSON settings.
Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Linq
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.BusinessLayer.Interfaces.FWB.Model
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Enums
Imports RnD.Customizations.Interfaces
Imports RnD.Common.Interfaces
Imports RnD.Common.Serialization
Imports RnD.Common.Attributes
Imports Newtonsoft.Json
Imports RnD.Security

Namespace Global.RnDSuiteBackend.Controllers

    Partial Public Class FormulationController
        Inherits BaseController

#Region " Formulation Header "

        ''' <summary>
        ''' Get all material details for given material main details
        ''' </summary>
        ''' <param name="id">Material Main Details ID</param>
        ''' <returns>FormulationMaterialDTO </returns>
        <Filters.ActionExceptionMessage("GetFormulationMaterials")>
        Public Function GetFormulationMaterials(id As Decimal) As FormulationMaterialDTO
            ' The Using block disposes the factory once the return value has been computed, so the
            ' unit of work lives only for this single business call.
            Using lBo As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
                Return lBo.FWB.FormulationMaterials.GetFormulationMaterials(id)
            End Using
        End Function

        ''' <summary>
        ''' Delegates to FormulaWorkbench.GetFull for the given ID. It is the only action here
        ''' marked HttpGet explicitly; the others without a verb attribute rely on Web API's
        ''' name-prefix convention.
        ''' </summary>
        <Filters.ActionExceptionMessage("GetFwbLazy")>
        <HttpGet>
        Public Function GetRequestFwbLazy(ByVal id As Decimal) As FormulaWorkbenchDTO
            Using lBo As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
                Return lBo.FWB.FormulaWorkbench.GetFull(id)
            End Using
        End Function

#Region "Formulation Content- Base material"

        ''' <summary>
        ''' Takes no input and returns the single Decimal that the FormulationMaterials service
        ''' produces. The favorite-ID action below follows the same shape.
        ''' </summary>
        <Filters.ActionExceptionMessage("GetFormulationMaterialUniqueID")>
        Public Function GetFormulationMaterialUniqueID() As Decimal
            Using lBo As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
                Return lBo.FWB.FormulationMaterials.GetFormulationMaterialUniqueID()
            End Using
        End Function

        <Filters.ActionExceptionMessage("GetNewFormulationFavorite")>
        Public Function GetFormulationFavoriteUniqueId() As Decimal
            Using lBo As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
                Return lBo.FWB.FormulationFavorites.GetNewFormulationFavoriteID()
            End Using
        End Function

        ''' <summary>
        ''' Only BuildFormulation carries the user-license authorization attribute in this file. The
        ''' other actions are gated only by whatever BaseController and the global filters enforce.
        ''' </summary>
        <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterSpecApplication)>
        <Filters.ActionExceptionMessage("BuildFormulation")>
        <HttpPost>
        Public Function BuildFormulation(<FromBody> aParameters As BuildFormulationParameters) As FormulaWorkbenchWithResultsDTO
            ' Rejects an absent body with 400 "Missing arguments" before any property is
            ' dereferenced. The same guard appears in the other parameter-object actions.
            If aParameters Is Nothing Then
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.BadRequest, "Missing arguments"))
            End If

            Dim lResult As New FormulaWorkbenchWithResultsDTO
            ' A caller-supplied ExplosionDate is kept. Only a missing one is replaced with the
            ' server's local time, so the explosion always runs against a concrete date.
            If Not aParameters.BomExplosionParameters.ExplosionDate.HasValue Then
                'In case bomExplosionParameters doesn't have explosion date defined
                aParameters.BomExplosionParameters.ExplosionDate = DateTime.Now
            End If

            Dim lRequest = aParameters.Request
            Using lBo As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
                Dim lRolledupComponents As New List(Of RolledupComponentsListHelperDTO)
                ' The reference list is built from the request's material tree before
                ' BuildFormulation runs. It is then handed unchanged to GetCalculationResults, so
                ' the calculation sees the rolled-up references as they were when the request
                ' arrived.
                lRolledupComponents = lBo.FWB.FormulationMaterials.GetRolledupComponentsReferenceList(lRequest.FormulaWorkbench.FormulationMaterial)
                Dim lFWB As New FormulaWorkbenchDTO
                lFWB.FormulationMaterial = lBo.FWB.FormulationMaterials.BuildFormulation(lRequest, aParameters.BomExplosionParameters,
                                                                                         aParameters.ParentMaterial)
                ' Component details are read from the material that was just built, not from the
                ' request. They therefore describe the new formulation.
                lFWB.FormulationComponentDetails = lBo.FWB.FormulationComponents.GetAllComponentDetails(lFWB.FormulationMaterial)
                ' The BOM header is carried over from the incoming request unchanged.
                ' LoadDataForFormulationMaterial sets RequestId here instead.
                lFWB.FormulationBomHeader = lRequest.FormulaWorkbench.FormulationBomHeader
                lResult.FormulaWorkbench = lFWB
                ' Calculations run for the base material, and the ID list holds exactly one entry:
                ' the unique ID of the freshly built material. For example, if the built material
                ' has MaterialUniqueID 42, the list passed is {42}.
                lResult.CalculationResults = lBo.FWB.FormulationMaterials.GetCalculationResults(lRequest.FormulaWorkbench.FormulationMaterial,
                                                                                                CalculationsFor.BaseMaterial,
                                                                                                lRolledupComponents, New List(Of Decimal) From {
                                                                                                        lFWB.FormulationMaterial.MaterialUniqueID
                                                                                                        })
            End Using

            Return lResult
        End Function

        ''' <summary>
        ''' No verb attribute is present and the name starts with no HTTP verb, so Web API's default
        ''' convention routes it as POST. The flow mirrors BuildFormulation, but it loads from a
        ''' supplied material instead of exploding a BOM.
        ''' </summary>
        <Filters.ActionExceptionMessage("LoadDataForFormulationMaterial")>
        Public Function LoadDataForFormulationMaterial(<FromBody> aParameters As LoadDataForMaterialParameters) As FormulaWorkbenchWithResultsDTO
            If aParameters Is Nothing Then
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.BadRequest, "Missing arguments"))
            End If

            Dim lResult As New FormulaWorkbenchWithResultsDTO
            Dim lRequest = aParameters.Request
            Using lBo As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
                Dim lRolledupComponents As New List(Of RolledupComponentsListHelperDTO)
                lRolledupComponents = lBo.FWB.FormulationMaterials.GetRolledupComponentsReferenceList(lRequest.FormulaWorkbench.FormulationMaterial)
                Dim lFWB As New FormulaWorkbenchDTO
                lFWB.FormulationMaterial = lBo.FWB.FormulationMaterials.LoadDataForFormulationMaterial(lRequest, aParameters.Material,
                                                                                             aParameters.ParentMaterial)
                lFWB.FormulationComponentDetails = lBo.FWB.FormulationComponents.GetAllComponentDetails(lFWB.FormulationMaterial)
                ' ID is read with .Value, so the request must carry an ID. An empty nullable
                ' throws InvalidOperationException at this point, inside the Using.
                lFWB.RequestId = lRequest.ID.Value
                lResult.FormulaWorkbench = lFWB
                lResult.CalculationResults = lBo.FWB.FormulationMaterials.GetCalculationResults(lRequest.FormulaWorkbench.FormulationMaterial,
                                                                                                CalculationsFor.BaseMaterial,
                                                                                                lRolledupComponents, New List(Of Decimal) From {
                                                                                                        lFWB.FormulationMaterial.MaterialUniqueID
                                                                                                        })
            End Using

            Return lResult
        End Function

        ''' <summary>
        ''' Returns an intermediate-level DTO instead of a full workbench. The inserted material,
        ''' the component details of the whole request tree and the base-material calculation
        ''' results are all computed inside one unit of work.
        ''' </summary>
        <Filters.ActionExceptionMessage("AddIntermediateLevelFromExplosion")>
        Public Function AddIntermediateLevelFromExplosion(<FromBody> aParameters As AddIntermediateLevelFromExplosionParameters) As FormulaWorkbenchIntermediateDTO
            If aParameters Is Nothing Then
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.BadRequest, "Missing arguments"))
            End If

            Dim lRequest = aParameters.Request
            ' Unlike BuildFormulation, this always overwrites ExplosionDate with the current local
            ' time. Any date sent by the client is discarded.
            aParameters.BomExplosionParameters.ExplosionDate = DateTime.Now
            Using lBo As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
                Dim lRolledupComponents As New List(Of RolledupComponentsListHelperDTO)
                lRolledupComponents = lBo.FWB.FormulationMaterials.GetRolledupComponentsReferenceList(lRequest.FormulaWorkbench.FormulationMaterial)
                ' The object initializer evaluates its members in order.
                ' AddIntermediateLevelFromExplosion therefore runs before GetAllComponentDetails
                ' and GetCalculationResults read the request's material tree. The last argument is
                ' Nothing here rather than a list of material IDs.
                Return New FormulaWorkbenchIntermediateDTO With {.RequestId = lRequest.ID.Value,
                                                                 .Material = lBo.FWB.FormulationMaterials.AddIntermediateLevelFromExplosion(lRequest,
                                                                               aParameters.BomExplosionParameters, aParameters.ParentMaterial,
                                                                               aParameters.SelectedMaterials),
                                                                 .FormulationComponentDetails = lBo.FWB.FormulationComponents.GetAllComponentDetails(
                                                                                                                   lRequest.FormulaWorkbench.FormulationMaterial),
                                                                 .CalculationResults = lBo.FWB.FormulationMaterials.GetCalculationResults(lRequest.FormulaWorkbench.FormulationMaterial,
                                                                                                CalculationsFor.BaseMaterial,
                                                                                                lRolledupComponents, Nothing)}
            End Using
        End Function

        ''' <summary>
        ''' Same shape as AddIntermediateLevelFromExplosion, except that the new level comes from a
        ''' supplied BOM header instead of a BOM explosion. No explosion date is involved.
        ''' </summary>
        <Filters.ActionExceptionMessage("AddIntermediateLevel")>
        Public Function AddIntermediateLevel(<FromBody> aParameters As AddIntermediateLevelParameters) As FormulaWorkbenchIntermediateDTO
            If aParameters Is Nothing Then
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.BadRequest, "Missing arguments"))
            End If

            Dim lRequest = aParameters.Request
            Using lBo As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
                Dim lRolledupComponents As New List(Of RolledupComponentsListHelperDTO)
                lRolledupComponents = lBo.FWB.FormulationMaterials.GetRolledupComponentsReferenceList(lRequest.FormulaWorkbench.FormulationMaterial)
                ' As in the explosion variant, the material is added first, and only then are
                ' component details and calculation results taken from
                ' lRequest.FormulaWorkbench.FormulationMaterial.
                Return New FormulaWorkbenchIntermediateDTO With {.RequestId = lRequest.ID.Value,
                                                                 .Material = lBo.FWB.FormulationMaterials.AddIntermediateLevel(lRequest,
                                                                               aParameters.BomHeader, aParameters.ParentMaterial,
                                                                               aParameters.SelectedMaterials),
                                                                 .FormulationComponentDetails = lBo.FWB.FormulationComponents.GetAllComponentDetails(
                                                                                                                   lRequest.FormulaWorkbench.FormulationMaterial),
                                                                 .CalculationResults = lBo.FWB.FormulationMaterials.GetCalculationResults(lRequest.FormulaWorkbench.FormulationMaterial,
                                                                                                CalculationsFor.BaseMaterial,
                                                                                                lRolledupComponents, Nothing)}
            End Using
        End Function

        ''' <summary>
        ''' Body shape for LoadDataForFormulationMaterial. ParentMaterial is a non-nullable Decimal,
        ''' so a body that omits it binds it as 0.
        ''' </summary>
        Public Class LoadDataForMaterialParameters
            Public Property Request As Model.RequestFullDTO
            Public Property Material As FormulationMaterialDTO
            Public Property ParentMaterial As Decimal
        End Class

        ''' <summary>
        ''' Body for AddIntermediateLevel. SelectedMaterials holds the Decimal IDs handed straight
        ''' to the business call, and BomHeader supplies the level's bill of material.
        ''' </summary>
        Public Class AddIntermediateLevelParameters
            Public Property Request As RequestFullDTO
            Public Property ParentMaterial As Decimal
            Public Property SelectedMaterials As List(Of Decimal)
            Public Property BomHeader As BillOfMaterialHeaderDTO
        End Class

        ''' <summary>
        ''' Body for AddIntermediateLevelFromExplosion. Any ExplosionDate inside
        ''' BomExplosionParameters is replaced by the action before use.
        ''' </summary>
        Public Class AddIntermediateLevelFromExplosionParameters
            Public Property Request As RequestFullDTO
            Public Property BomExplosionParameters As BillOfMaterialExplosionParametersDTO
            Public Property ParentMaterial As Decimal
            Public Property SelectedMaterials As List(Of Decimal)
        End Class

        Public Class SaveToSpecificationParameters
            Public Property Material As FormulationMaterialDTO
        End Class

        ''' <summary>
        ''' Body for BuildFormulation. The explosion parameters may omit ExplosionDate, because the
        ''' action fills it in.
        ''' </summary>
        Public Class BuildFormulationParameters
            Public Property BomExplosionParameters As BillOfMaterialExplosionParametersDTO
            Public Property Request As RequestFullDTO
            Public Property ParentMaterial As Decimal
        End Class

        ''' <summary>
        ''' Deserialized manually by LoadPricesForFormulation from the raw body. It derives from
        ''' BaseDTO, and the price header list is flagged with IgnoreValidation.
        ''' </summary>
        Public Class LoadPricesParameters
            Inherits BaseDTO
            Public Property MaterialList As MaterialWithChildsDTO

            <IgnoreValidation>
            Public Property ItemList As List(Of PriceHeaderDTO)
        End Class

        <Filters.ActionExceptionMessage("LoadPricesForFormulation")>
        Public Function LoadPricesForFormulation(<FromBody> aParameters As Object) As List(Of List(Of FormulationPriceDTO))
            ' The body arrives as an untyped object. Its ToString() text is deserialized again
            ' with the project's standard settings, so LoadPricesParameters is built under those
            ' settings rather than by default model binding.
            Dim lP = JsonConvert.DeserializeObject(Of LoadPricesParameters)(aParameters.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)

            Using lBo As IBusinessObjectFactory = Me.CreateUnitOfWork(EventManagerType.None)
                Return lBo.FWB.FormulationPrices.LoadPricesForSpecs(lP.MaterialList, lP.ItemList)
            End Using
        End Function

        ''' <summary>
        ''' Input for LoadParametersForFormulation. MaterialList is a single formulation material,
        ''' not a list, and ItemList names the parameters to load.
        ''' </summary>
        Public Class LoadParameters
            Inherits BaseDTO
            Public Property MaterialList As FormulationMaterialDTO

            <IgnoreValidation>
            Public Property ItemList As List(Of SelectedParameter)
        End Class

        <Filters.ActionExceptionMessage("LoadParametersForFormulation")>
        Public Function LoadParametersForFormulation(<FromBody> aParameters As Object) As List(Of List(Of FormulationParameterDTO))
            If aParameters Is Nothing Then
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.BadRequest, "Missing arguments"))
            End If

            ' The body is re-read from its string form with the standard settings, as in
            ' LoadPricesForFormulation, but only after the null guard above.
            Dim lP = JsonConvert.DeserializeObject(Of LoadParameters)(aParameters.ToString, RnD.Common.Serialization.JsonSerializerSettings.Settings)

            Using lBo As IBusinessObjectFactory = Me.CreateUnitOfWork(EventManagerType.None)
                ' The steps run in a fixed order. First the specs to read are prepared from the
                ' material tree, then their values are fetched for the requested parameter IDs,
                ' and finally parameters are created and quantities calculated from those values.
                Dim lListSpecValues = lBo.FWB.FormulationParameters.PrepareSpecListForParametersLoad(lP.MaterialList)
                ' The selected parameters' IDs are converted to Decimal for the spec lookup.
                ' ItemList must be present, because the query over it throws on Nothing.
                Dim lParameterIds = (From t In lP.ItemList Select CType(t.ID, Decimal)).ToList
                Dim lSpecParameters = lBo.Interspec.Specification.GetParameterValuesFromSpec(lListSpecValues, lParameterIds).ToList
                Return lBo.FWB.FormulationParameters.CreateParametersAndCalculateParameterQuantities(lP.MaterialList, lP.ItemList, lSpecParameters)
            End Using
        End Function

        ''' <summary>
        ''' Body for TriggerCalculations. Either CalculationsFor or ColumnIdentifier tells the
        ''' service which calculation set to run.
        ''' </summary>
        Public Class TriggerCalculationsParameters
            Inherits BaseDTO
            Public Property Request As RequestFullDTO
            Public Property ColumnIdentifier As String 'Column Identifier from angular frontend
            Public Property IncludeCalculatedParameters As Boolean
            Public Property CalculationsFor As CalculationsFor?
        End Class

        <Filters.ActionExceptionMessage("TriggerCalculations")>
        Public Function TriggerCalculations(<FromBody> aParameters As Object) As FwbCalculationsResultsDTO
            If aParameters Is Nothing Then
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.BadRequest, "Missing arguments"))
            End If

            ' This is the only deserialization in the file that uses SettingsWithoutValidation.
            ' The others use Settings.
            Dim lP = JsonConvert.DeserializeObject(Of TriggerCalculationsParameters)(aParameters.ToString, RnD.Common.Serialization.JsonSerializerSettings.SettingsWithoutValidation)
            Dim lResult = New FwbCalculationsResultsDTO

            Using lBO As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
                'Support both ways to Trigger calculations: CalculationsFor(new parameter) and ColumnIdentifier(old way)
                Dim lCalculationsFor As CalculationsFor
                ' If both are sent, CalculationsFor wins and ColumnIdentifier is ignored.
                ' DecodeColumnIdentifier is consulted only when CalculationsFor is absent.
                If lP.CalculationsFor.HasValue Then
                    lCalculationsFor = lP.CalculationsFor.Value
                Else
                    lCalculationsFor = lBO.FWB.FormulationMaterials.DecodeColumnIdentifier(lP.ColumnIdentifier)
                End If

                ' The whole request is recalculated by the service. The final argument is passed
                ' as Nothing.
                lResult = lBO.FWB.FormulationMaterials.TriggerCalculations(lP.Request,
                                                                           lCalculationsFor,
                                                                           lP.IncludeCalculatedParameters,
                                                                           Nothing)
            End Using

            Return lResult
        End Function

        ''' <summary>
        ''' Enough to identify a specification version for the refresh check.
        ''' RefreshVersionParameters extends it with the request and the material to refresh.
        ''' </summary>
        Public Class RefreshVersionParametersBase
            Inherits BaseDTO
            Public Property Specification As Decimal
            Public Property SpecificationVersion As Decimal
        End Class
        Public Class RefreshVersionParameters
            Inherits RefreshVersionParametersBase
            Public Property RequestDTO As RequestFullDTO
            Public Property MaterialUniqueId As Decimal
        End Class

        <Filters.ActionExceptionMessage("CheckMaterialRefreshState")>
        Public Function CheckMaterialRefreshState(<FromBody> param As Object) As MaterialRefreshPossibility
            ' Deserializes into the base type, since only Specification and SpecificationVersion
            ' are needed to ask whether a refresh is possible.
            Dim lParam = JsonConvert.DeserializeObject(Of RefreshVersionParametersBase)(param.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)

            Using lBo As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
                Return lBo.FWB.FormulationMaterials.CheckMaterialRefreshState(lParam.Specification, lParam.SpecificationVersion)
            End Using
        End Function

        <Filters.ActionExceptionMessage("RefreshVersion")>
        Public Function RefreshVersion(<FromBody> param As Object) As FormulationMaterialWithResultsDTO
            ' Reads the full RefreshVersionParameters, because the refresh needs the request tree
            ' and the target material's unique ID in addition to the specification.
            Dim lParam = JsonConvert.DeserializeObject(Of RefreshVersionParameters)(param.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)

            Dim lResult As New FormulationMaterialWithResultsDTO
            Dim lRequest = lParam.RequestDTO

            Using lBO As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
                Dim lRolledupComponents As New List(Of RolledupComponentsListHelperDTO)
                ' As in the other material-changing actions, the rolled-up reference list is taken
                ' before RefreshVersion runs.
                lRolledupComponents = lBO.FWB.FormulationMaterials.GetRolledupComponentsReferenceList(lRequest.FormulaWorkbench.FormulationMaterial)
                ' The result is a keyed collection of materials. Its keys are reused below as the
                ' IDs whose calculation results are produced.
                lResult.Materials = lBO.FWB.FormulationMaterials.RefreshVersion(lRequest, lParam.MaterialUniqueId, lParam.Specification)

                lResult.ComponentDetails = lBO.FWB.FormulationComponents.GetAllComponentDetails(lRequest.FormulaWorkbench.FormulationMaterial)
                ' Calculation results cover only the refreshed materials. For example, if
                ' RefreshVersion returns entries keyed 7 and 9, the ID list passed is {7, 9}.
                lResult.CalculationResults = lBO.FWB.FormulationMaterials.GetCalculationResults(lRequest.FormulaWorkbench.FormulationMaterial,
                                                                                                CalculationsFor.BaseMaterial,
                                                                                                lRolledupComponents, lResult.Materials.Select(Function(x) x.Key).ToList)
            End Using
            Return lResult
        End Function

        <Filters.ActionExceptionMessage("OptimizeWithSolver")>
        Public Function OptimizeWithSolver(<FromBody> aRequest As Object) As FormulationOptimizationResultDTO
            ' The entire body is taken as a RequestFullDTO. No wrapper parameter class is used for
            ' the solver actions.
            Dim lRequest = JsonConvert.DeserializeObject(Of RequestFullDTO)(aRequest.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)

            Using lBo As IBusinessObjectFactory = Me.CreateUnitOfWork(EventManagerType.None)
                Return lBo.FWB.FormulationSolver.OptimizeWithNonLinearSolver(lRequest)
            End Using
        End Function

        ''' <summary>
        ''' Returns the whole request as produced by the solver service's default-settings loader,
        ''' not just a settings object.
        ''' </summary>
        <Filters.ActionExceptionMessage("LoadDefaultSolverSettings")>
        Public Function LoadDefaultSolverSettings(<FromBody> aRequest As Object) As RequestFullDTO
            Dim lRequest = JsonConvert.DeserializeObject(Of RequestFullDTO)(aRequest.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)

            Using lBo As IBusinessObjectFactory = Me.CreateUnitOfWork(EventManagerType.None)
                Return lBo.FWB.FormulationSolver.LoadDefaulSolverSettings(lRequest)
            End Using
        End Function

        ''' <summary>
        ''' Takes no input and returns the single Decimal that the FormulationMaterials service
        ''' produces for the plant location type.
        ''' </summary>
        Public Function GetPlantLocationTypeID() As Decimal
            Dim oBo As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
            Return oBo.FWB.FormulationMaterials.GetPlantLocationTypeID()
        End Function

#End Region
#End Region
    End Class
End Namespace
