' Measurement-range endpoints that pass their inputs straight to the business layer. Values are
' formatted against a method cell, or in bulk for a spreadsheet. The ranges of a method definition
' or of a piece of equipment are listed by id and version. Components and the range limits with
' their validation types are also available. Every action builds its own unit of work with
' EventManagerType.None. Only the spreadsheet variant uses an event-aware factory inside a Using
' block, and no action here calls SaveChanges.
Imports DralaRiaSuiteBackend
Imports System.Net.Http
Imports System.Web.Http
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.Common.Enums
Imports RnD.Common.Serialization
Imports RnDSuiteBackend.Filters
Imports RnD.Common.Model
Imports RnD.BusinessLayer.Interfaces.MeasurementRanges
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.BusinessLayer.Interfaces.Model.SpreadSheet

Namespace Global.RnDSuiteBackend.Controllers

    Public Class MeasurementRangesController

        Inherits BaseController

        ''' <summary>
        ''' The value and dilution value come from the query string and may be absent, since both
        ''' are nullable; the method cell comes from the body. All three are passed unchanged.
        ''' </summary>
        <HttpPost>
        <ActionExceptionMessage("FormatValue")>
        Public Function HandleMeasurementRanges(<FromUri> value As Decimal?, <FromUri> dilutionValue As Decimal?, <FromBody()> methodcell As MethodCellHeaderDTO) As FormattedValueDTO
            Dim boe As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
            Return boe.MeasurementRanges.HandleMeasurementRanges(value, dilutionValue, methodcell)
        End Function

        ''' <summary>
        ''' It reports failures under the same "FormatValue" key as the single-value action.
        ''' </summary>
        <HttpPost>
        <ActionExceptionMessage("FormatValue")>
        Public Function HandleSpreadSheetMeasurementRanges(<FromBody()> aData As SpreadSheet.SpreadSheetMeasurementRangesDTO) As SpreadSheet.SpreadSheetMeasurementRangesDTO
            Dim result As SpreadSheet.SpreadSheetMeasurementRangesDTO
            ' The event-aware unit of work only computes a result here. SaveChanges is never
            ' called, so nothing staged on it is persisted, and it is disposed before the result
            ' is returned.
            Using eventAwareBoe As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)

                result = eventAwareBoe.SpreadSheetMeasurementRanges.HandleMeasurementRanges(aData)

            End Using

            Return result
        End Function


        <ActionExceptionMessage("GetMethodDefinitionMeasurementRanges")>
        Public Function GetForMethodDefinition(ByVal id As Decimal, ByVal version As Decimal) As List(Of MeasurementRangesDTO)
            Dim boe As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
            Return boe.MeasurementRanges.GetMethodDefinitionMeasurementRanges(id, version)
        End Function

        <ActionExceptionMessage("GetEquipmentMeasurementRanges")>
        Public Function GetForEquipment(ByVal id As Decimal, ByVal version As Decimal) As List(Of MeasurementRangesDTO)
            Dim boe As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
            Return boe.MeasurementRanges.GetEquipmentMeasurementRanges(id, version)
        End Function

        <ActionExceptionMessage("GetComponents")>
        Public Function GetComponents() As List(Of ComponentDTO)
            Dim boe As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
            Return boe.MeasurementRanges.GetComponents()
        End Function

        <ActionExceptionMessage("GetMeasurementRangeLimitsAndValidationTypes")>
        Public Function GetMeasurementRangeLimitsAndValidationTypes() As MeasurementRangesLimitsDTO
            Dim boe As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
            Return boe.MeasurementRanges.GetMeasurementRangeLimitsAndValidationTypes()
        End Function

    End Class
End Namespace
