' Stand-in for the LIMS business layer's formula workbench: the formulation tree of a request (materials with quantities), its building, calculations, parameters, prices, version refresh and solver.
Imports RnD.BusinessLayer.Interfaces.FWB.Model
Imports RnD.BusinessLayer.Interfaces.Interspec.BillOfMaterial
Imports RnD.BusinessLayer.Interfaces.Interspec.Model
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces

Namespace RnD.Common.Attributes
    <AttributeUsage(AttributeTargets.Property)>
    Public Class IgnoreValidationAttribute
        Inherits Attribute
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Model
    Partial Public Class RequestFullDTO
        Public Property FormulaWorkbench As FormulaWorkbenchDTO
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Interspec.BillOfMaterial
    Partial Public Class BillOfMaterialExplosionParametersDTO
        Public Property ExplosionDate As Date?
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.FWB.Model
    Public Enum CalculationsFor
        BaseMaterial
        Parameters
    End Enum

    Partial Public Class FormulationMaterialDTO
        Public Property Specification As Decimal?
        Public Property SpecificationVersion As Decimal?
    End Class

    Partial Public Class FormulationParameterDTO
        Public Property Material As Decimal?
    End Class

    Partial Public Class FormulationPriceDTO
        Public Property Material As Decimal?
        Public Property PriceType As Decimal?
        Public Property Value As Decimal?
    End Class

    Partial Public Class FormulationComponentDTO
        Public Property Material As Decimal?
        Public Property Description As String
        Public Property Quantity As Decimal?
        Public Property Share As Decimal?
    End Class

    Partial Public Class FormulaWorkbenchDTO
        Public Property FormulationComponentDetails As List(Of FormulationComponentDTO)
        Public Property FormulationBomHeader As BillOfMaterialHeaderDTO
        Public Property SolverTarget As Decimal?
    End Class

    Public Class MaterialWithChildsDTO : Inherits FormulationMaterialDTO
    End Class

    Public Class SelectedParameter : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Description As String
    End Class

    Public Class RolledupComponentsListHelperDTO
        Public Property Material As Decimal
        Public Property Quantity As Decimal?
    End Class

    Public Class FwbCalculationsResultsDTO : Inherits BaseDTO
        Public Property CalculationsFor As CalculationsFor
        Public Property Total As Decimal?
        Public Property Changes As New List(Of RolledupComponentsListHelperDTO)
        Public Property Parameters As New List(Of FormulationParameterDTO)
    End Class

    Public Class FormulaWorkbenchWithResultsDTO : Inherits BaseDTO
        Public Property FormulaWorkbench As FormulaWorkbenchDTO
        Public Property CalculationResults As FwbCalculationsResultsDTO
    End Class

    Public Class FormulaWorkbenchIntermediateDTO : Inherits BaseDTO
        Public Property RequestId As Decimal
        Public Property Material As FormulationMaterialDTO
        Public Property FormulationComponentDetails As List(Of FormulationComponentDTO)
        Public Property CalculationResults As FwbCalculationsResultsDTO
    End Class

    Public Class FormulationMaterialWithResultsDTO : Inherits BaseDTO
        Public Property Materials As Dictionary(Of Decimal, FormulationMaterialDTO)
        Public Property ComponentDetails As List(Of FormulationComponentDTO)
        Public Property CalculationResults As FwbCalculationsResultsDTO
    End Class

    Public Class MaterialRefreshPossibility
        Public Property CanRefresh As Boolean
        Public Property NewestVersion As Decimal?
    End Class

    Public Class FormulationOptimizationResultDTO : Inherits BaseDTO
        Public Property FormulationMaterial As FormulationMaterialDTO
        Public Property Factor As Decimal
    End Class
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class FwbServices
        Public ReadOnly Property FormulationMaterials As FormulationMaterials
            Get
                Return New FormulationMaterials(mUow)
            End Get
        End Property
        Public ReadOnly Property FormulationComponents As FormulationMaterials
            Get
                Return New FormulationMaterials(mUow)
            End Get
        End Property
        Public ReadOnly Property FormulationParameters As FormulationMaterials
            Get
                Return New FormulationMaterials(mUow)
            End Get
        End Property
        Public ReadOnly Property FormulationSolver As FormulationMaterials
            Get
                Return New FormulationMaterials(mUow)
            End Get
        End Property
        Public ReadOnly Property FormulationFavorites As FormulationFavorites
            Get
                Return New FormulationFavorites(mUow)
            End Get
        End Property
    End Class

    Public Class FormulationFavorites
        Inherits Table(Of FormulationFavoriteDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetNewFormulationFavoriteID() As Decimal
            Return Uow.NextUniqueId("FormulationFavorite", Uow.Store.NextId(Of FormulationFavoriteDTO)())
        End Function
    End Class

    Partial Public Class SpecificationService
        Public Function GetParameterValuesFromSpec(aMaterials As List(Of SpecificationKeysDTO), aItems As List(Of Decimal)) As IQueryable(Of ParameterPPSGSpecificationDTO)
            Return GetParameterValuesFromSpec(aMaterials, aItems.Select(Function(i) DataStore.KeyText(i)).ToList())
        End Function
    End Class

    Partial Public Class FormulationPrices
        ' Per price type, the price of each material of the tree: a material's own price, a parent's the quantity-weighted mean of its children's.
        Public Function LoadPricesForSpecs(aMaterials As MaterialWithChildsDTO, aItems As List(Of PriceHeaderDTO)) As List(Of List(Of FormulationPriceDTO))
            Dim lMaterialIds = Uow.Table(Of MaterialDTO)().All().ToDictionary(Function(m) m.MaterialValue, Function(m) m.Id)
            Return aItems.GroupBy(Function(p) p.PriceType).Select(Function(g)
                                                                      Dim lValues As New Dictionary(Of Decimal, Decimal?)
                                                                      FormulationMaterials.Rollup(aMaterials, Function(m) g.FirstOrDefault(Function(p) lMaterialIds.ContainsKey(If(m.MaterialValue, "")) AndAlso Equals(p.ObjectId, lMaterialIds(m.MaterialValue)))?.Value, lValues)
                                                                      Return lValues.Select(Function(v) New FormulationPriceDTO With {.Material = v.Key, .PriceType = g.Key, .Value = v.Value}).ToList()
                                                                  End Function).ToList()
        End Function
    End Class

    Public Class FormulationMaterials
        Inherits Table(Of FormulationMaterialDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub

        Public Shared Function Flatten(aMaterial As FormulationMaterialDTO) As IEnumerable(Of FormulationMaterialDTO)
            Return {aMaterial}.Concat(FormulationCompare.Components(aMaterial))
        End Function

        ' A material's value: a leaf's own, a parent's the quantity-weighted mean of its children's; every material's value goes into aValues.
        Public Shared Function Rollup(aMaterial As FormulationMaterialDTO, aLeaf As Func(Of FormulationMaterialDTO, Decimal?), aValues As Dictionary(Of Decimal, Decimal?)) As Decimal?
            Dim lValue As Decimal? = aLeaf(aMaterial)
            If aMaterial.Materials.Any() Then
                Dim lParts = aMaterial.Materials.Select(Function(c) New With {.Quantity = If(c.Quantity, 0D), .Value = Rollup(c, aLeaf, aValues)}).ToList()
                Dim lQuantity = lParts.Sum(Function(p) p.Quantity)
                lValue = If(lQuantity = 0D OrElse lParts.All(Function(p) p.Value Is Nothing), Nothing, CType(lParts.Sum(Function(p) p.Quantity * If(p.Value, 0D)) / lQuantity, Decimal?))
            End If
            aValues(aMaterial.MaterialUniqueID) = lValue
            Return lValue
        End Function

        ' A parent's quantity is the sum of its children's.
        Private Shared Function RollupQuantities(aMaterial As FormulationMaterialDTO) As Decimal
            If aMaterial.Materials.Any() Then aMaterial.Quantity = aMaterial.Materials.Sum(Function(c) RollupQuantities(c))
            Return If(aMaterial.Quantity, 0D)
        End Function

        Private Shared Function Node(aRoot As FormulationMaterialDTO, aUniqueId As Decimal) As FormulationMaterialDTO
            If aUniqueId = 0D Then Return aRoot
            Dim lNode = Flatten(aRoot).FirstOrDefault(Function(m) m.MaterialUniqueID = aUniqueId)
            If lNode Is Nothing Then Throw New BusinessException($"Material {aUniqueId} is not in the formulation.")
            Return lNode
        End Function

        ' A copy of the tree with new unique ids, its quantities scaled by aFactor.
        Private Function Renumbered(aMaterial As FormulationMaterialDTO, aFactor As Decimal, aLevel As Decimal) As FormulationMaterialDTO
            Dim lCopy = Samples.Copy(Of FormulationMaterialDTO)(aMaterial)
            lCopy.Id = Nothing : lCopy.MaterialUniqueID = GetFormulationMaterialUniqueID() : lCopy.Quantity *= aFactor : lCopy.Level = aLevel
            lCopy.Materials = aMaterial.Materials.Select(Function(c) Renumbered(c, aFactor, aLevel + 1D)).ToList()
            Return lCopy
        End Function

        ' The stored recipe of a specification version (the newest version when none is given).
        Private Function Recipe(aSpecification As Decimal?, aVersion As Decimal?) As FormulationMaterialDTO
            Dim lRecipe = All().SelectMany(AddressOf Flatten).Where(Function(m) Equals(m.Specification, aSpecification) AndAlso (aVersion Is Nothing OrElse Equals(m.SpecificationVersion, aVersion))).OrderByDescending(Function(m) m.SpecificationVersion).FirstOrDefault()
            If lRecipe Is Nothing Then Throw New BusinessException($"Specification {aSpecification} version {aVersion} has no bill of material.")
            Return lRecipe
        End Function

        Private Function Exploded(aParameters As BillOfMaterialExplosionParametersDTO, aLevel As Decimal) As FormulationMaterialDTO
            Dim lRecipe = Recipe(aParameters.SpecId, aParameters.SpecVersion)
            Return Renumbered(lRecipe, If(aParameters.Quantity.HasValue AndAlso If(lRecipe.Quantity, 0D) <> 0D, aParameters.Quantity.Value / lRecipe.Quantity.Value, 1D), aLevel)
        End Function

        Public Function GetFormulationMaterials(aId As Decimal) As FormulationMaterialDTO
            Return Uow.FWB.FormulationCompare.GetFormulation(aId)
        End Function

        Public Function GetFormulationMaterialUniqueID() As Decimal
            Return Uow.NextUniqueId("FormulationMaterial", Uow.Table(Of FormulationMaterialDTO)().All().Concat(Uow.FWB.FormulaWorkbench.All().Select(Function(w) w.FormulationMaterial)).SelectMany(AddressOf Flatten).Select(Function(m) m.MaterialUniqueID).DefaultIfEmpty(0D).Max() + 1D)
        End Function

        Public Function GetPlantLocationTypeID() As Decimal
            Return CDec(Uow.Table(Of SystemSetting)().Find("PlantLocationType").Value)
        End Function

        Public Function GetRolledupComponentsReferenceList(aMaterial As FormulationMaterialDTO) As List(Of RolledupComponentsListHelperDTO)
            Return Flatten(aMaterial).Select(Function(m) New RolledupComponentsListHelperDTO With {.Material = m.MaterialUniqueID, .Quantity = m.Quantity}).ToList()
        End Function

        ' Quantities rolled up; the changes are the materials whose quantity differs from the reference list, and the materials asked for.
        Public Function GetCalculationResults(aMaterial As FormulationMaterialDTO, aFor As CalculationsFor, aReference As List(Of RolledupComponentsListHelperDTO), aMaterials As List(Of Decimal)) As FwbCalculationsResultsDTO
            RollupQuantities(aMaterial)
            Dim lChanged = Flatten(aMaterial).Where(Function(m) (aMaterials IsNot Nothing AndAlso aMaterials.Contains(m.MaterialUniqueID)) OrElse Not aReference.Any(Function(r) r.Material = m.MaterialUniqueID AndAlso Equals(r.Quantity, m.Quantity)))
            Return New FwbCalculationsResultsDTO With {.CalculationsFor = aFor, .Total = aMaterial.Quantity, .Changes = lChanged.Select(Function(m) New RolledupComponentsListHelperDTO With {.Material = m.MaterialUniqueID, .Quantity = m.Quantity}).ToList()}
        End Function

        Public Function DecodeColumnIdentifier(aColumn As String) As CalculationsFor
            Return [Enum].Parse(GetType(CalculationsFor), aColumn.Split("_"c)(0), True)
        End Function

        ' With parameters: each parameter of the materials rolled up to the formulation.
        Public Function TriggerCalculations(aRequest As RequestFullDTO, aFor As CalculationsFor, aIncludeCalculatedParameters As Boolean, aOptions As Object) As FwbCalculationsResultsDTO
            Dim lRoot = aRequest.FormulaWorkbench.FormulationMaterial
            Dim lResult = GetCalculationResults(lRoot, aFor, GetRolledupComponentsReferenceList(lRoot), Nothing)
            If aFor = CalculationsFor.Parameters OrElse aIncludeCalculatedParameters Then
                For Each lParameter In Flatten(lRoot).Where(Function(m) Not m.Materials.Any()).SelectMany(Function(m) m.Parameters).GroupBy(Function(p) p.Id)
                    lResult.Parameters.Add(New FormulationParameterDTO With {.Id = lParameter.Key, .Description = lParameter.First().Description, .Material = lRoot.MaterialUniqueID,
                                           .Value = Rollup(lRoot, Function(m) m.Parameters.FirstOrDefault(Function(p) Equals(p.Id, lParameter.Key))?.Value, New Dictionary(Of Decimal, Decimal?))})
                Next
            End If
            Return lResult
        End Function

        ' The exploded specification joins the parent material; the whole formulation comes back.
        Public Function BuildFormulation(aRequest As RequestFullDTO, aExplosion As BillOfMaterialExplosionParametersDTO, aParent As Decimal) As FormulationMaterialDTO
            Dim lRoot = aRequest.FormulaWorkbench.FormulationMaterial
            Dim lParent = Node(lRoot, aParent)
            lParent.Materials.Add(Exploded(aExplosion, lParent.Level + 1D))
            Return lRoot
        End Function

        ' The material, with its data from the Interspec material of the same value, joins the parent material (replacing the one of the same unique id).
        Public Function LoadDataForFormulationMaterial(aRequest As RequestFullDTO, aMaterial As FormulationMaterialDTO, aParent As Decimal) As FormulationMaterialDTO
            Dim lRoot = aRequest.FormulaWorkbench.FormulationMaterial
            Dim lParent = Node(lRoot, aParent)
            aMaterial.Description = Uow.Interspec.Material.GetFull(aMaterial.MaterialValue).Description
            If aMaterial.MaterialUniqueID = 0D Then aMaterial.MaterialUniqueID = GetFormulationMaterialUniqueID()
            aMaterial.Level = lParent.Level + 1D
            lParent.Materials.RemoveAll(Function(m) m.MaterialUniqueID = aMaterial.MaterialUniqueID)
            lParent.Materials.Add(aMaterial)
            Return lRoot
        End Function

        ' A new level under the parent takes the selected materials beneath it.
        Private Function Intermediate(aRequest As RequestFullDTO, aLevel As FormulationMaterialDTO, aParent As Decimal, aSelected As List(Of Decimal)) As FormulationMaterialDTO
            Dim lParent = Node(aRequest.FormulaWorkbench.FormulationMaterial, aParent)
            Dim lMoved = lParent.Materials.Where(Function(m) aSelected.Contains(m.MaterialUniqueID)).ToList()
            lParent.Materials.RemoveAll(Function(m) lMoved.Contains(m))
            aLevel.Materials = lMoved
            Dim lLevel = Samples.Copy(Of FormulationMaterialDTO)(aLevel)
            RollupQuantities(lLevel)
            lParent.Materials.Add(lLevel)
            Return lLevel
        End Function

        Public Function AddIntermediateLevelFromExplosion(aRequest As RequestFullDTO, aExplosion As BillOfMaterialExplosionParametersDTO, aParent As Decimal, aSelected As List(Of Decimal)) As FormulationMaterialDTO
            Dim lLevel = Exploded(aExplosion, Node(aRequest.FormulaWorkbench.FormulationMaterial, aParent).Level + 1D)
            Return Intermediate(aRequest, New FormulationMaterialDTO With {.MaterialUniqueID = lLevel.MaterialUniqueID, .MaterialValue = lLevel.MaterialValue, .Description = lLevel.Description, .Specification = lLevel.Specification, .SpecificationVersion = lLevel.SpecificationVersion, .Level = lLevel.Level}, aParent, aSelected)
        End Function

        Public Function AddIntermediateLevel(aRequest As RequestFullDTO, aBomHeader As BillOfMaterialHeaderDTO, aParent As Decimal, aSelected As List(Of Decimal)) As FormulationMaterialDTO
            Return Intermediate(aRequest, New FormulationMaterialDTO With {.MaterialUniqueID = GetFormulationMaterialUniqueID(), .Specification = aBomHeader.Specification, .SpecificationVersion = aBomHeader.SpecificationVersion,
                .Description = Recipe(aBomHeader.Specification, aBomHeader.SpecificationVersion).Description, .Level = Node(aRequest.FormulaWorkbench.FormulationMaterial, aParent).Level + 1D}, aParent, aSelected)
        End Function

        Public Function GetAllComponentDetails(aMaterial As FormulationMaterialDTO) As List(Of FormulationComponentDTO)
            Return Flatten(aMaterial).Skip(1).Select(Function(m) New FormulationComponentDTO With {.Material = m.MaterialUniqueID, .Description = m.Description, .Quantity = m.Quantity,
                .Share = If(If(aMaterial.Quantity, 0D) = 0D, Nothing, CType(100D * If(m.Quantity, 0D) / aMaterial.Quantity.Value, Decimal?))}).ToList()
        End Function

        Public Function CheckMaterialRefreshState(aSpecification As Decimal, aVersion As Decimal) As MaterialRefreshPossibility
            Dim lNewest = Recipe(aSpecification, Nothing).SpecificationVersion
            Return New MaterialRefreshPossibility With {.NewestVersion = lNewest, .CanRefresh = lNewest > aVersion}
        End Function

        ' The material takes the newest version of its specification, with that version's components.
        Public Function RefreshVersion(aRequest As RequestFullDTO, aMaterial As Decimal, aSpecification As Decimal) As Dictionary(Of Decimal, FormulationMaterialDTO)
            Dim lMaterial = Node(aRequest.FormulaWorkbench.FormulationMaterial, aMaterial)
            Dim lRecipe = Recipe(aSpecification, Nothing)
            Dim lNew = Renumbered(lRecipe, If(If(lRecipe.Quantity, 0D) = 0D, 1D, If(lMaterial.Quantity, 0D) / lRecipe.Quantity.Value), lMaterial.Level)
            lMaterial.Specification = aSpecification : lMaterial.SpecificationVersion = lRecipe.SpecificationVersion : lMaterial.Materials = lNew.Materials
            Return Flatten(lMaterial).ToDictionary(Function(m) m.MaterialUniqueID)
        End Function

        Public Function PrepareSpecListForParametersLoad(aMaterial As FormulationMaterialDTO) As List(Of SpecificationKeysDTO)
            Return Flatten(aMaterial).Where(Function(m) m.Specification IsNot Nothing).Select(Function(m) New SpecificationKeysDTO With {.Id = m.Specification, .Version = m.SpecificationVersion}).ToList()
        End Function

        ' Per selected parameter, its value for each material: the specification's value, rolled up by quantity.
        Public Function CreateParametersAndCalculateParameterQuantities(aMaterial As FormulationMaterialDTO, aItems As List(Of SelectedParameter), aValues As List(Of ParameterPPSGSpecificationDTO)) As List(Of List(Of FormulationParameterDTO))
            Return aItems.Select(Function(i)
                                     Dim lValues As New Dictionary(Of Decimal, Decimal?)
                                     Rollup(aMaterial, Function(m) aValues.Where(Function(v) Equals(v.Specification, m.Specification) AndAlso Equals(v.SpecificationVersion, m.SpecificationVersion) AndAlso v.Item = DataStore.KeyText(i.Id)).
                                        Select(Function(v) CType(Decimal.Parse(v.Value, Globalization.CultureInfo.InvariantCulture), Decimal?)).FirstOrDefault(), lValues)
                                     Return lValues.Select(Function(v) New FormulationParameterDTO With {.Id = i.Id, .Description = i.Description, .Material = v.Key, .Value = v.Value}).ToList()
                                 End Function).ToList()
        End Function

        Public Function LoadDefaulSolverSettings(aRequest As RequestFullDTO) As RequestFullDTO
            Dim lSetting = Uow.Table(Of SystemSetting)().Find("SolverDefaultTarget")?.Value
            aRequest.FormulaWorkbench.SolverTarget = If(lSetting Is Nothing, aRequest.FormulaWorkbench.FormulationMaterial.Quantity, Decimal.Parse(lSetting, Globalization.CultureInfo.InvariantCulture))
            Return aRequest
        End Function

        ' The quantities are scaled so that the formulation meets the solver target.
        Public Function OptimizeWithNonLinearSolver(aRequest As RequestFullDTO) As FormulationOptimizationResultDTO
            Dim lRoot = aRequest.FormulaWorkbench.FormulationMaterial
            Dim lTotal = RollupQuantities(lRoot)
            If lTotal = 0D OrElse aRequest.FormulaWorkbench.SolverTarget Is Nothing Then Throw New BusinessException("The solver needs a target and a formulation with a quantity.")
            Dim lFactor = aRequest.FormulaWorkbench.SolverTarget.Value / lTotal
            Flatten(lRoot).ToList().ForEach(Sub(m) m.Quantity *= lFactor)
            Return New FormulationOptimizationResultDTO With {.FormulationMaterial = lRoot, .Factor = lFactor}
        End Function
    End Class
End Namespace
