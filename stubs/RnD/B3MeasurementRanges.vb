' Stand-in for the LIMS business layer's measurement ranges: value ranges per method definition (and cell) or equipment, each with its format; a value beyond them is reported as "<" or ">" the limit, or refused.
Imports RnD.BusinessLayer.Interfaces.MeasurementRanges
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.BusinessLayer.Interfaces.Model.SpreadSheet
Imports RnD.Common.Exceptions
Imports RnD.Common.Model

Namespace RnD.BusinessLayer.Interfaces.MeasurementRanges
    Public Enum MeasurementRangeLimit
        LowLimit
        HighLimit
    End Enum

    Public Enum MeasurementRangeValidationType
        Warning
        Reject
    End Enum

    Public Class MeasurementRangesDTO
        Public Property Id As Decimal?
        Public Property ObjectType As String
        Public Property ObjectId As Decimal?
        Public Property ObjectVersion As Decimal?
        Public Property CellId As Decimal?
        Public Property Component As Decimal?
        Public Property LowLimit As Decimal?
        Public Property HighLimit As Decimal?
        Public Property Format As String
        Public Property ValidationType As MeasurementRangeValidationType
    End Class

    Public Class MeasurementRangesLimitsDTO
        Public Property Limits As List(Of String)
        Public Property ValidationTypes As List(Of String)
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class ComponentDTO
        Public Property Id As Decimal?
        Public Property Description As String
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Model.SpreadSheet
    Public Class SpreadSheetMeasurementRangesDTO
        Public Property MethodCell As MethodCellHeaderDTO
        Public Property DilutionValue As Decimal?
        Public Property Values As List(Of Decimal?)
        Public Property Results As List(Of FormattedValueDTO)
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property MeasurementRanges As MeasurementRangesService
        ReadOnly Property SpreadSheetMeasurementRanges As MeasurementRangesService
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property MeasurementRanges As MeasurementRangesService Implements Interfaces.Factory.IBusinessObjectFactory.MeasurementRanges, Interfaces.Factory.IBusinessObjectFactory.SpreadSheetMeasurementRanges
            Get
                Return New MeasurementRangesService(Me)
            End Get
        End Property
    End Class

    Public Class MeasurementRangesService
        Inherits Table(Of MeasurementRangesDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub

        Private Function RangesOf(aObjectType As String, aId As Decimal?, aVersion As Decimal?) As IEnumerable(Of MeasurementRangesDTO)
            Return All().Where(Function(r) r.ObjectType = aObjectType AndAlso Equals(r.ObjectId, aId) AndAlso (Not aVersion.HasValue OrElse Equals(r.ObjectVersion, aVersion))).OrderBy(Function(r) r.LowLimit)
        End Function

        Public Function GetMethodDefinitionMeasurementRanges(aId As Decimal, aVersion As Decimal) As List(Of MeasurementRangesDTO)
            Return RangesOf("MethodDefinition", aId, aVersion).ToList()
        End Function

        Public Function GetEquipmentMeasurementRanges(aId As Decimal, aVersion As Decimal) As List(Of MeasurementRangesDTO)
            Return RangesOf("Equipment", aId, aVersion).ToList()
        End Function

        Public Function GetComponents() As List(Of ComponentDTO)
            Return Uow.Table(Of ComponentDTO)().All()
        End Function

        Public Function GetMeasurementRangeLimitsAndValidationTypes() As MeasurementRangesLimitsDTO
            Return New MeasurementRangesLimitsDTO With {.Limits = [Enum].GetNames(GetType(MeasurementRangeLimit)).ToList(), .ValidationTypes = [Enum].GetNames(GetType(MeasurementRangeValidationType)).ToList()}
        End Function

        Public Function HandleMeasurementRanges(aValue As Decimal?, aDilution As Decimal?, aCell As MethodCellHeaderDTO) As FormattedValueDTO
            If Not aValue.HasValue Then Return Uow.ValueFormatter.FormatResult(Nothing, Nothing, aCell.Format)
            Dim lValue = aValue.Value * If(aDilution, 1D)
            Dim lRanges = RangesOf("MethodDefinition", aCell.MethodId, aCell.MethodVersion).Where(Function(r) Not r.CellId.HasValue OrElse r.CellId.Value = aCell.CellId.GetValueOrDefault()).ToList()
            Dim lRange = lRanges.FirstOrDefault(Function(r) (Not r.LowLimit.HasValue OrElse lValue >= r.LowLimit.Value) AndAlso (Not r.HighLimit.HasValue OrElse lValue <= r.HighLimit.Value))
            If lRanges.Count = 0 OrElse lRange IsNot Nothing Then Return Uow.ValueFormatter.FormatResult(lValue, Nothing, If(lRange?.Format, aCell.Format))
            Dim lBelow = lRanges.First().LowLimit.HasValue AndAlso lValue < lRanges.First().LowLimit.Value
            lRange = If(lBelow, lRanges.First(), lRanges.Last())
            Dim lLimit = If(lBelow, lRange.LowLimit, lRange.HighLimit)
            If lRange.ValidationType = MeasurementRangeValidationType.Reject Then Throw New BusinessException($"{lValue} is outside the measurement range of {aCell.Description}.")
            Return New FormattedValueDTO With {.DecimalValue = lValue, .StringValue = If(lBelow, "<", ">") & Uow.ValueFormatter.FormatResult(lLimit, Nothing, If(lRange.Format, aCell.Format)).StringValue}
        End Function

        Public Function HandleMeasurementRanges(aData As SpreadSheetMeasurementRangesDTO) As SpreadSheetMeasurementRangesDTO
            aData.Results = aData.Values.Select(Function(v) HandleMeasurementRanges(v, aData.DilutionValue, aData.MethodCell)).ToList()
            Return aData
        End Function
    End Class
End Namespace
