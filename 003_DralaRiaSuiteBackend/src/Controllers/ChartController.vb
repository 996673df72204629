' Exposes chart lookups over Web API: every action opens a unit of work with
' EventManagerType.None, hands its arguments straight to that unit's Chart object and returns the
' result unchanged. Apart from GetFull, each action also carries a license check for read access.
Imports DralaRiaSuiteBackend
Imports System.Web.Http
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Enums
Imports RnDSuiteBackend.Filters

Namespace Global.RnDSuiteBackend.Controllers
    Public Class ChartController
        Inherits BaseController

        ''' <summary>
        ''' Loads one chart in full detail by its numeric id; unlike the other actions of this
        ''' controller, it has no license attribute.
        ''' </summary>
        <ActionExceptionMessage("GetFullChart")>
        Function GetFull(ByVal id As Decimal) As ChartFullDTO
            Return CreateUnitOfWork(EventManagerType.None).Chart.GetFull(id)
        End Function

        ''' <summary>
        ''' All five filters are nullable and are passed through as given, so the Chart object
        ''' decides which of them narrows the search.
        ''' </summary>
        <ActionExceptionMessage("GetChartsForParameterWithActiveDatapoints")>
        <AuthorizeByUserLicense(RnD.Common.Enums.FunctionalAccessRights.APPLIC.read)>
        Function GetChartsForParameterWithActiveDatapoints(aSample As Decimal?, aParameterGroup As Decimal?, aParameterGroupNode As Decimal?, aParameter As Decimal?, aParameterNode As Decimal?) As IEnumerable(Of String)
            Return CreateUnitOfWork(EventManagerType.None).Chart.GetChartsForParameterWithActiveDatapoints(aSample, aParameterGroup, aParameterGroupNode, aParameter, aParameterNode)
        End Function

        <ActionExceptionMessage("GetFullChartsForParameterWithActiveDatapoints")>
        <AuthorizeByUserLicense(RnD.Common.Enums.FunctionalAccessRights.APPLIC.read)>
        Function GetFullChartsForParameterWithActiveDataPoints(aSample As Decimal?, aParameterGroup As Decimal?, aParameterGroupNode As Decimal?, aParameter As Decimal?, aParameterNode As Decimal?) As IEnumerable(Of ChartFullDTO)
            Return CreateUnitOfWork(EventManagerType.None).Chart.GetFullChartsForParameterWithActiveDataPoints(aSample, aParameterGroup, aParameterGroupNode, aParameter, aParameterNode)
        End Function
        <ActionExceptionMessage("GetChartVisualizationCode")>
        <AuthorizeByUserLicense(RnD.Common.Enums.FunctionalAccessRights.APPLIC.read)>
        Function GetChartVisualizationCode(<FromUri> Byval aChartShortDescriptions As List(Of String)) As String
            Return CreateUnitOfWork(EventManagerType.None).Chart.GetChartVisualizationCode(aChartShortDescriptions)
        End Function

        ''' <summary>
        ''' The list of chart descriptions is bound from the query string, and HttpGet marks this
        ''' action for GET requests even though its name does not start with Get.
        ''' </summary>
        <HttpGet>
        <ActionExceptionMessage("CanMergeCharts")>
        <AuthorizeByUserLicense(RnD.Common.Enums.FunctionalAccessRights.APPLIC.read)>
        Function CanMergeCharts(<FromUri> Byval aChartShortDescriptions As List(Of String)) As Boolean
            Return CreateUnitOfWork(EventManagerType.None).Chart.CanMergeCharts(aChartShortDescriptions)
        End Function

    End Class
End Namespace
