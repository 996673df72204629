' Stand-in for the LIMS business layer's info field specification grids, the default layouts of info fields and info field post actions.
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Model
    Partial Public Class InfoFieldFullDTO
        Public Property InfoFieldNodeNumber As Decimal?
        Public Property PostActions As New List(Of InfoFieldPostActionDTO)
    End Class

    ' When the field takes Value, the post action sets info field Target to TargetValue.
    Public Class InfoFieldPostActionDTO
        Public Property Value As String
        Public Property Target As Decimal?
        Public Property TargetValue As String
    End Class

    Public Class InfoFieldPostActionCollectionDTO : Inherits BaseDTO
        Public Property InfoCard As InfoCardFullDTO
        Public Property InfoFields As New List(Of InfoFieldFullDTO)
    End Class

    Public Class InfoFieldPostActionResults : Inherits BaseDTO
        Public Property InfoCard As InfoCardFullDTO
        Public Property ChangedInfoFields As New List(Of Decimal?)
    End Class

    Public Class PPSGGridFullDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property InfoField As Decimal?
        Public Property InfoFieldVersion As Decimal?
        Public Property InfoProfile As Decimal?
        Public Property InfoProfileVersion As Decimal?
        Public Property Sequence As Decimal?
        Public Property Parameters As New List(Of ParameterPPSGFullDTO)
    End Class

    Partial Public Class ParameterDefinitionFullDTO
        Public Property Description As String
    End Class

    Partial Public Class ParameterPPSGFullDTO
        Public Property Side As String
        Public Property InfoCard As Decimal?
        Public Property InfoCardNodeNumber As Decimal?
        Public Property InfoField As Decimal?
        Public Property InfoFieldNodeNumber As Decimal?
        Public Property ParameterProfile As Decimal?
        Public Property Description As String
        Public Property Unit As String
        Public Property Low As Decimal?
        Public Property High As Decimal?
    End Class

    Public Class LayoutDetailDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Layout As Decimal?
        Public Property Field As String
    End Class

    Public Class BomHeaderLayoutDetailDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Layout As Decimal?
        Public Property Field As String
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property InfoFieldParameterSpecSet As InfoFieldParameterSpecSetService
        ReadOnly Property RequestInfoFieldParameterSpecSet As InfoFieldParameterSpecSetService
        ReadOnly Property InfoCards As InfoCardPostActions
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property InfoFieldParameterSpecSet As InfoFieldParameterSpecSetService Implements Interfaces.Factory.IBusinessObjectFactory.InfoFieldParameterSpecSet
            Get
                Return New InfoFieldParameterSpecSetService(Me, "Specification")
            End Get
        End Property
        Public ReadOnly Property RequestInfoFieldParameterSpecSet As InfoFieldParameterSpecSetService Implements Interfaces.Factory.IBusinessObjectFactory.RequestInfoFieldParameterSpecSet
            Get
                Return New InfoFieldParameterSpecSetService(Me, "Request")
            End Get
        End Property
        Public ReadOnly Property InfoCards As InfoCardPostActions Implements Interfaces.Factory.IBusinessObjectFactory.InfoCards
            Get
                Return New InfoCardPostActions(Me)
            End Get
        End Property
    End Class

    ' The specification grid of an info field (per info profile and sequence, else its own), and the grid values filled in on specifications or requests (Side).
    Partial Public Class InfoFieldParameterSpecSetService
        Public Sub New(aUow As ObjectFactory, aSide As String)
            MyBase.New(aUow)
            mSide = aSide
        End Sub

        Public Function GetAssignableSpecsGrid(aId As Decimal?, aVersion As Decimal?, aProfile As Decimal?, aProfileVersion As Decimal?, aSequence As Decimal?) As PPSGGridFullDTO
            Dim lGrids = Uow.Table(Of PPSGGridFullDTO)().All().Where(Function(g) Equals(g.InfoField, aId) AndAlso Equals(g.InfoFieldVersion, aVersion)).ToList()
            Dim lGrid = If(lGrids.FirstOrDefault(Function(g) Equals(If(g.InfoProfile, 0D), aProfile) AndAlso Equals(If(g.InfoProfileVersion, 0D), aProfileVersion) AndAlso Equals(If(g.Sequence, 0D), aSequence)), lGrids.FirstOrDefault(Function(g) g.InfoProfile Is Nothing))
            If lGrid Is Nothing Then Throw New BusinessException($"Info field {aId} version {aVersion} has no specification grid.")
            Return Samples.Copy(Of PPSGGridFullDTO)(lGrid)
        End Function
        Public Function GetParametersForSpecsGrid(aId As Decimal?, aVersion As Decimal?) As IQueryable(Of ParameterDefinitionFullDTO)
            Return GetAssignableSpecsGrid(aId, aVersion, 0D, 0D, 0D).Parameters.Select(Function(p) New ParameterDefinitionFullDTO With {.Id = p.Parameter, .Description = p.Description}).AsQueryable()
        End Function
        Public Function GetParametersForSpecsGridOpSide(aCard As Decimal?, aCardNode As Decimal?, aField As Decimal?, aFieldNode As Decimal?, aEntity As Decimal?, aEntityVersion As Decimal?) As IQueryable(Of ParameterPPSGFullDTO)
            Return All().Where(Function(p) p.Side = mSide AndAlso Equals(p.InfoCard, aCard) AndAlso Equals(p.InfoCardNodeNumber, aCardNode) AndAlso Equals(p.InfoField, aField) AndAlso Equals(p.InfoFieldNodeNumber, aFieldNode) AndAlso
                Equals(p.Entity, aEntity) AndAlso Equals(p.EntityVersion, aEntityVersion)).AsQueryable()
        End Function
        Public Function GetSpecificationParameterUnits(aId As Decimal?, aVersion As Decimal?, aParameter As Decimal?) As IQueryable(Of String)
            Return All().Where(Function(p) p.Side = mSide AndAlso Equals(p.Entity, aId) AndAlso Equals(p.EntityVersion, aVersion) AndAlso Equals(p.Parameter, aParameter) AndAlso p.Unit IsNot Nothing).Select(Function(p) p.Unit).Distinct().AsQueryable()
        End Function
        Public Function GetEmptySpecSetFromPpPr(aProfile As Decimal?, aParameter As Decimal?) As ParameterPPSGFullDTO
            Return New ParameterPPSGFullDTO With {.Side = mSide, .ParameterProfile = aProfile, .Parameter = aParameter}
        End Function
    End Class

    ' The default layout of an info field is the layout its definition names.
    Partial Public Class BillOfMaterialService
        Public Function GetBomItemLayoutDetailsOfDefaultLayout(aId As Decimal?, aVersion As Decimal?) As List(Of LayoutDetailDTO)
            Dim lLayout = Uow.InfoFieldDefinitions.GetLayoutId(aId, aVersion)
            Return Uow.Table(Of LayoutDetailDTO)().All().Where(Function(d) Equals(d.Layout, lLayout)).ToList()
        End Function
        Public Function GetBomHeaderLayoutDetailsOfDefaultLayout(aId As Decimal?, aVersion As Decimal?) As List(Of BomHeaderLayoutDetailDTO)
            Dim lLayout = Uow.InfoFieldDefinitions.GetLayoutId(aId, aVersion)
            Return Uow.Table(Of BomHeaderLayoutDetailDTO)().All().Where(Function(d) Equals(d.Layout, lLayout)).ToList()
        End Function
    End Class

    Partial Public Class ComponentService
        Public Function GetLayoutDetailsOfComponentInfoField(aId As Decimal?, aVersion As Decimal?) As List(Of LayoutDetailDTO)
            Dim lLayout = Uow.InfoFieldDefinitions.GetLayoutId(aId, aVersion)
            Return Uow.Table(Of LayoutDetailDTO)().All().Where(Function(d) Equals(d.Layout, lLayout)).ToList()
        End Function
    End Class

    ' A post action of an info field runs on the card that holds the field: its definition's post actions for the field's value set the related fields.
    Public Class InfoCardPostActions
        Private ReadOnly mUow As ObjectFactory
        Public Sub New(aUow As ObjectFactory)
            mUow = aUow
        End Sub

        Private Function Run(aCard As InfoCardFullDTO, aField As Decimal?, aFieldNode As Decimal?) As List(Of Decimal?)
            Dim lField = aCard.InfoFields.FirstOrDefault(Function(f) Equals(f.Id, aField) AndAlso (f.InfoFieldNodeNumber Is Nothing OrElse Equals(f.InfoFieldNodeNumber, aFieldNode)))
            If lField Is Nothing Then Throw New BusinessException($"Info field {aField} ({aFieldNode}) is not on info card {aCard.Id}.")
            Dim lChanged As New List(Of Decimal?)
            For Each lAction In mUow.InfoFieldDefinitions.GetEditableVersion(aField).PostActions.Where(Function(a) a.Value = lField.InfoFieldValue)
                Dim lTarget = aCard.InfoFields.FirstOrDefault(Function(f) Equals(f.Id, lAction.Target))
                If lTarget Is Nothing Then Continue For
                lTarget.InfoFieldValue = lAction.TargetValue
                lChanged.Add(lTarget.Id)
            Next
            Return lChanged
        End Function

        Public Function FillRelatedInfoFields(aField As Decimal?, aFieldNode As Decimal?, aCard As String) As InfoCardFullDTO
            Dim lCard = JsonConvert.DeserializeObject(Of InfoCardFullDTO)(aCard)
            Run(lCard, aField, aFieldNode)
            Return lCard
        End Function

        Public Function ExecutePostActionCollection(aCollection As InfoFieldPostActionCollectionDTO) As InfoFieldPostActionResults
            Dim lResult As New InfoFieldPostActionResults With {.InfoCard = aCollection.InfoCard}
            For Each lField In aCollection.InfoFields
                lResult.ChangedInfoFields.AddRange(Run(aCollection.InfoCard, lField.Id, lField.InfoFieldNodeNumber))
            Next
            Return lResult
        End Function
    End Class
End Namespace
