' Stand-in for the LIMS business layer's Interspec bills of material: explosion, empty headers and items, nutritional calculation and component declaration.
Imports RnD.BusinessLayer.Interfaces.Interspec.BillOfMaterial
Imports RnD.BusinessLayer.Interfaces.Interspec.Declaration
Imports RnD.BusinessLayer.Interfaces.Interspec.Model
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Interspec.Model
    Partial Public Class ComponentFullDTO : Inherits ComponentHeaderDTO
        Public Property Value As Decimal?
        Public Property IsCrossContaminant As Boolean
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Model
    Partial Public Class BillOfMaterialFullDTO
        Public Property Quantity As Decimal?
        Public Property Items As New List(Of BillOfMaterialItemFullDTO)
    End Class

    Partial Public Class BillOfMaterialItemFullDTO
        Public Property Specification As Decimal?
        Public Property SpecificationVersion As Decimal?
        Public Property Quantity As Decimal?
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Interspec.BillOfMaterial
    Public Class BillOfMaterialExplosionParametersDTO
        Public Property SpecId As Decimal?
        Public Property SpecVersion As Decimal?
        Public Property Quantity As Decimal?
        Public Property Level As Integer?
    End Class

    Public Class BillOfMaterialExplosionItemDTO : Inherits BaseDTO
        Public Property Specification As Decimal?
        Public Property SpecificationVersion As Decimal?
        Public Property Description As String
        Public Property Quantity As Decimal
        Public Property Items As New List(Of BillOfMaterialExplosionItemDTO)
    End Class

    Public Class BillOfMaterialHeaderDTO : Inherits BaseDTO
        Public Property Specification As Decimal?
        Public Property SpecificationVersion As Decimal?
        Public Property InfoCard As Decimal?
        Public Property InfoCardNodeNumber As Decimal?
        Public Property InfoField As Decimal?
        Public Property InfoFieldNodeNumber As Decimal?
        Public Property Plant As Decimal?
    End Class

    Public Class BillOfMaterialHeaderKeyDTO
        Public Property Specification As Decimal?
        Public Property SpecificationVersion As Decimal?
    End Class

    Public Class EmptyBomItemResultDTO : Inherits BaseDTO
        Public Property BomSpecification As Decimal?
        Public Property BomSpecificationVersion As Decimal?
        Public Property Specification As Decimal?
        Public Property SpecificationVersion As Decimal?
        Public Property Description As String
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Interspec.Declaration
    Public Class NutritionalCalculationParametersDTO
        Public Property SpecId As Decimal?
        Public Property SpecVersion As Decimal?
        Public Property PPSGLevel As Integer?
        Public Property CalculationDate As Date?
    End Class

    Public Class NutritionalCalculationResultDTO : Inherits BaseDTO
        Public Property SpecId As Decimal?
        Public Property SpecVersion As Decimal?
        Public Property Values As List(Of ComponentFullDTO)
    End Class

    Public Class ComponentDeclarationBillOfMaterialParametersDTO
        Public Property SpecId As Decimal?
        Public Property SpecVersion As Decimal?
        Public Property ComponentLevel As Integer?
        Public Property Format As String
        Public Property CalculationDate As Date?
    End Class

    Public Class ComponentDeclarationParametersDTO : Inherits ComponentDeclarationBillOfMaterialParametersDTO
        Public Property CheckForCrossContaminants As Boolean
    End Class

    Public Class ComponentDeclarationFromBillOfMaterialParametersDTO : Inherits ComponentDeclarationParametersDTO
        Public Property Item As BillOfMaterialExplosionItemDTO
        Public Property InfoCard As Decimal?
    End Class

    Public Class ComponentDeclarationDTO : Inherits BaseDTO
        Public Property SpecId As Decimal?
        Public Property SpecVersion As Decimal?
        Public Property InfoCard As Decimal?
        Public Property Components As List(Of ComponentFullDTO)
    End Class

    Public Class ComponentDeclarationBillOfMaterialDTO : Inherits BaseDTO
        Public Property Explosion As BillOfMaterialExplosionItemDTO
        Public Property Components As List(Of ComponentFullDTO)
    End Class

    Public Class GetComponentsHeaderParametersDTO
        Public Property Filter As String
        Public Property Take As Integer
        Public Property Skip As Integer
    End Class

    Public Class ComponentsHeaderDTO
        Public Property Count As Integer
        Public Property Components As List(Of ComponentFullDTO)
    End Class
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class InterspecServices
        Public ReadOnly Property BillOfMaterial As BillOfMaterialService
            Get
                Return New BillOfMaterialService(mUow)
            End Get
        End Property
        Public ReadOnly Property BillOfMaterialExplosion As BillOfMaterialService
            Get
                Return New BillOfMaterialService(mUow)
            End Get
        End Property
        Public ReadOnly Property NutritionalCalculation As BillOfMaterialService
            Get
                Return New BillOfMaterialService(mUow)
            End Get
        End Property
    End Class

    Partial Public Class ComponentDeclarationService
        Public Function GetComponents(aId As Decimal?, aVersion As Decimal?, aLevel As Integer?, aFormat As String, aDate As Date?, aCheckForCrossContaminants As Boolean) As ComponentDeclarationDTO
            Return New BillOfMaterialService(mUow).GetComponents(aId, aVersion, aLevel, aFormat, aDate, aCheckForCrossContaminants)
        End Function
        Public Function GetComponentDeclarationBillOfMaterialExplosion(aId As Decimal?, aVersion As Decimal?, aLevel As Integer?, aFormat As String, aDate As Date?) As ComponentDeclarationBillOfMaterialDTO
            Return New BillOfMaterialService(mUow).GetComponentDeclarationBillOfMaterialExplosion(aId, aVersion, aLevel, aFormat, aDate)
        End Function
        Public Function GetComponentDeclarationFromBillOfMaterialExplosion(aItem As BillOfMaterialExplosionItemDTO, aId As Decimal?, aVersion As Decimal?, aLevel As Integer?, aFormat As String, aDate As Date?, aCheckForCrossContaminants As Boolean, aInfoCard As Decimal?) As ComponentDeclarationDTO
            Return New BillOfMaterialService(mUow).GetComponentDeclarationFromBillOfMaterialExplosion(aItem, aId, aVersion, aLevel, aFormat, aDate, aCheckForCrossContaminants, aInfoCard)
        End Function
        Public Function RecalculateComponents(aComponents As List(Of ComponentFullDTO), aFormat As String) As List(Of ComponentFullDTO)
            Return New BillOfMaterialService(mUow).RecalculateComponents(aComponents, aFormat)
        End Function
    End Class

    ' A bill of material lists the quantities of component specifications in its Quantity of the specification; a specification's own components are per 100.
    Public Class BillOfMaterialService
        Inherits Table(Of BillOfMaterialFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub

        Private Function Node(aId As Decimal?, aVersion As Decimal?, aQuantity As Decimal, aLevels As Integer?) As BillOfMaterialExplosionItemDTO
            Dim lNode As New BillOfMaterialExplosionItemDTO With {.Specification = aId, .SpecificationVersion = aVersion, .Description = Uow.Interspec.Specification.Read(aId, aVersion).Description, .Quantity = aQuantity}
            Dim lBom = All().FirstOrDefault(Function(b) Equals(b.Specification, aId) AndAlso Equals(b.SpecificationVersion, aVersion))
            If lBom Is Nothing OrElse aLevels = 0 Then Return lNode
            lNode.Items = lBom.Items.Select(Function(i) Node(i.Specification, i.SpecificationVersion, CDec(i.Quantity) * aQuantity / CDec(If(lBom.Quantity, 100D)), aLevels - 1)).ToList()
            Return lNode
        End Function

        Public Function Explode(aParameters As BillOfMaterialExplosionParametersDTO) As BillOfMaterialExplosionItemDTO
            Return Node(aParameters.SpecId, aParameters.SpecVersion, If(aParameters.Quantity, 100D), aParameters.Level)
        End Function

        ' The components of an explosion: leaves add their own components in proportion to their quantity.
        Private Function Contributions(aNode As BillOfMaterialExplosionItemDTO) As IEnumerable(Of ComponentFullDTO)
            If aNode.Items.Any() Then Return aNode.Items.SelectMany(AddressOf Contributions)
            Return Uow.Interspec.Specification.Read(aNode.Specification, aNode.SpecificationVersion).Components.Select(Function(c) New ComponentFullDTO With {.Id = c.Id, .Version = c.Version, .Description = c.Description, .IsCrossContaminant = c.IsCrossContaminant, .Value = c.Value * aNode.Quantity / 100D})
        End Function

        Private Shared Function Decimals(aFormat As String) As Integer
            Return If(String.IsNullOrEmpty(aFormat) OrElse Not aFormat.Contains("."), 0, aFormat.Length - aFormat.IndexOf("."c) - 1)
        End Function

        Private Function Declaration(aRoot As BillOfMaterialExplosionItemDTO, aFormat As String, aWithCrossContaminants As Boolean) As List(Of ComponentFullDTO)
            Dim lDecimals = Decimals(aFormat)
            Return Contributions(aRoot).Where(Function(c) aWithCrossContaminants OrElse Not c.IsCrossContaminant).GroupBy(Function(c) c.Id).Select(Function(g) New ComponentFullDTO With {.Id = g.Key, .Version = g.First().Version, .Description = g.First().Description, .IsCrossContaminant = g.All(Function(c) c.IsCrossContaminant),
                .Value = If(String.IsNullOrEmpty(aFormat), g.Sum(Function(c) c.Value), Math.Round(CDec(g.Sum(Function(c) c.Value)), lDecimals))}).ToList()
        End Function

        Public Function CalculateNutritionalValues(aId As Decimal?, aVersion As Decimal?, aLevel As Integer?, aDate As Date?) As NutritionalCalculationResultDTO
            Return New NutritionalCalculationResultDTO With {.SpecId = aId, .SpecVersion = aVersion, .Values = Declaration(Node(aId, aVersion, 100D, aLevel), Nothing, True)}
        End Function

        Public Function GetComponents(aId As Decimal?, aVersion As Decimal?, aLevel As Integer?, aFormat As String, aDate As Date?, aCheckForCrossContaminants As Boolean) As ComponentDeclarationDTO
            Return New ComponentDeclarationDTO With {.SpecId = aId, .SpecVersion = aVersion, .Components = Declaration(Node(aId, aVersion, 100D, aLevel), aFormat, aCheckForCrossContaminants)}
        End Function

        Public Function GetComponentDeclarationBillOfMaterialExplosion(aId As Decimal?, aVersion As Decimal?, aLevel As Integer?, aFormat As String, aDate As Date?) As ComponentDeclarationBillOfMaterialDTO
            Dim lRoot = Node(aId, aVersion, 100D, aLevel)
            Return New ComponentDeclarationBillOfMaterialDTO With {.Explosion = lRoot, .Components = Declaration(lRoot, aFormat, True)}
        End Function

        Public Function GetComponentDeclarationFromBillOfMaterialExplosion(aItem As BillOfMaterialExplosionItemDTO, aId As Decimal?, aVersion As Decimal?, aLevel As Integer?, aFormat As String, aDate As Date?, aCheckForCrossContaminants As Boolean, aInfoCard As Decimal?) As ComponentDeclarationDTO
            If aItem Is Nothing Then Throw New BusinessException("No bill of material explosion to declare.")
            Return New ComponentDeclarationDTO With {.SpecId = aId, .SpecVersion = aVersion, .InfoCard = aInfoCard, .Components = Declaration(aItem, aFormat, aCheckForCrossContaminants)}
        End Function

        ' The values are scaled to add up to 100 and rounded as the format says.
        Public Function RecalculateComponents(aComponents As List(Of ComponentFullDTO), aFormat As String) As List(Of ComponentFullDTO)
            Dim lTotal = aComponents.Sum(Function(c) If(c.Value, 0D))
            If lTotal = 0 Then Return aComponents
            Dim lDecimals = Decimals(aFormat)
            aComponents.ForEach(Sub(c) c.Value = If(String.IsNullOrEmpty(aFormat), If(c.Value, 0D) * 100D / lTotal, Math.Round(If(c.Value, 0D) * 100D / lTotal, lDecimals)))
            Return aComponents
        End Function

        Public Function GetEmptyHeader(aId As Decimal?, aVersion As Decimal?, aInfoCard As Decimal?, aInfoCardNode As Decimal?, aInfoField As Decimal?, aInfoFieldNode As Decimal?, aPlant As Decimal?) As BillOfMaterialHeaderDTO
            Return New BillOfMaterialHeaderDTO With {.Specification = aId, .SpecificationVersion = aVersion, .InfoCard = aInfoCard, .InfoCardNodeNumber = aInfoCardNode, .InfoField = aInfoField, .InfoFieldNodeNumber = aInfoFieldNode, .Plant = aPlant}
        End Function

        Public Function GetEmptyBomItems(aHeader As BillOfMaterialHeaderKeyDTO, aSpecifications As List(Of SpecificationKeysDTO)) As List(Of EmptyBomItemResultDTO)
            Return aSpecifications.Select(Function(k) New EmptyBomItemResultDTO With {.BomSpecification = aHeader?.Specification, .BomSpecificationVersion = aHeader?.SpecificationVersion, .Specification = k.Id, .SpecificationVersion = k.Version,
                .Description = Uow.Interspec.Specification.Read(k.Id, k.Version).Description}).ToList()
        End Function
    End Class
End Namespace
