' Stand-in for the LIMS business layer's charts and chart types: versioned chart types, their styles, and charts of sample parameters with their data points.
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Enums
Imports RnD.Common.Interfaces
Imports System.Web.Http.OData.Query

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class ChartTypeAttributeDTO
        Public Property Description As String
        Public Property Value As String
    End Class

    Public Class ChartTypeFullDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Version As Decimal?
        Public Property ShortDescription As String
        Public Property Description As String
        Public Property Active As Boolean
        Public Property VisualStyle As String
        Public Property Attributes As New List(Of ChartTypeAttributeDTO)
    End Class

    Public Class ChartTypeHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Version As Decimal?
        Public Property ShortDescription As String
        Public Property Description As String
        Public Property Active As Boolean
    End Class

    Public Class StyleDto : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property ChartTypeId As Decimal?
        Public Property ChartTypeVersion As Decimal?
        Public Property VisualStyle As String
        Public Property Description As String
    End Class

    Public Class ChartDataPointDTO
        Public Property Sample As Decimal?
        Public Property ParameterGroup As Decimal?
        Public Property ParameterGroupNode As Decimal?
        Public Property Parameter As Decimal?
        Public Property ParameterNode As Decimal?
        Public Property Value As Decimal?
        Public Property Active As Boolean
    End Class

    Public Class ChartFullDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property ShortDescription As String
        Public Property Description As String
        Public Property ChartTypeId As Decimal?
        Public Property ChartTypeVersion As Decimal?
        Public Property DataPoints As New List(Of ChartDataPointDTO)
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Factory
    Partial Public Interface IBusinessObjectFactory
        ReadOnly Property ChartType As ChartTypeService
        ReadOnly Property ChartTypes As ChartTypeService
        ReadOnly Property Styles As StyleService
        ReadOnly Property Chart As ChartService
        ReadOnly Property Charts As ChartService
    End Interface
End Namespace

Namespace RnD.BusinessLayer
    Partial Public Class ObjectFactory
        Public ReadOnly Property ChartType As ChartTypeService Implements Interfaces.Factory.IBusinessObjectFactory.ChartType, Interfaces.Factory.IBusinessObjectFactory.ChartTypes
            Get
                Return New ChartTypeService(Me)
            End Get
        End Property
        Public ReadOnly Property Styles As StyleService Implements Interfaces.Factory.IBusinessObjectFactory.Styles
            Get
                Return New StyleService(Me)
            End Get
        End Property
        Public ReadOnly Property Chart As ChartService Implements Interfaces.Factory.IBusinessObjectFactory.Chart, Interfaces.Factory.IBusinessObjectFactory.Charts
            Get
                Return New ChartService(Me)
            End Get
        End Property
    End Class

    Public Class StyleService
        Inherits Table(Of StyleDto)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetChartTypeStyles(aVisualStyle As String, aId As Decimal, aVersion As Decimal) As List(Of StyleDto)
            Return All().Where(Function(s) s.VisualStyle = aVisualStyle AndAlso s.ChartTypeId = aId AndAlso s.ChartTypeVersion = aVersion).ToList()
        End Function
    End Class

    Public Class ChartTypeService
        Inherits Table(Of ChartTypeFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetFull(aId As Decimal, aVersion As Decimal) As ChartTypeFullDTO
            Return Find(aId, aVersion)
        End Function
        Public Function CreateNewVersion(aId As Decimal?, aVersion As Decimal?) As ChartTypeFullDTO
            Dim lCopy = JsonConvert.DeserializeObject(Of ChartTypeFullDTO)(JsonConvert.SerializeObject(Find(aId, aVersion)))
            lCopy.Version = All().Where(Function(c) c.Id = aId).Max(Function(c) c.Version) + 1
            lCopy.Active = False
            Return Save(lCopy)
        End Function
        Public Function GetEditableVersion(aId As Decimal?) As ChartTypeFullDTO
            Return All().Where(Function(c) c.Id = aId AndAlso Not c.Active).OrderByDescending(Function(c) c.Version).FirstOrDefault()
        End Function
        Public Function CreateChartType() As ChartTypeFullDTO
            Return New ChartTypeFullDTO With {.Version = 1}
        End Function
        Public Sub UpdateChartType(aChartType As ChartTypeFullDTO, aOriginal As ChartTypeFullDTO)
            Save(aChartType)
        End Sub
        Public Function GetDataPointUnits() As List(Of String)
            Return Uow.ValueFormatter.GetLookUpValues("DataPointUnit").Select(Function(l) l.Value).ToList()
        End Function
        Public Function GetFilteredHeaders(aFilter As String, aSkip As Integer, aTake As Integer) As IQueryable(Of ChartTypeHeaderDTO)
            Return All().Where(Function(c) String.IsNullOrEmpty(aFilter) OrElse (c.ShortDescription & " " & c.Description).IndexOf(aFilter, StringComparison.OrdinalIgnoreCase) >= 0).Skip(aSkip).Take(aTake).
                Select(Function(c) New ChartTypeHeaderDTO With {.Id = c.Id, .Version = c.Version, .ShortDescription = c.ShortDescription, .Description = c.Description, .Active = c.Active}).AsQueryable()
        End Function
        Public Function GetChartTypesFull() As List(Of ChartTypeFullDTO)
            Return All()
        End Function
        Public Function GetHeadersAttributes() As IQueryable(Of ChartTypeFullDTO)
            Return All().AsQueryable()
        End Function
    End Class

    Public Class ChartService
        Inherits Table(Of ChartFullDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub
        Public Function GetFull(aId As Decimal) As ChartFullDTO
            Return Find(aId)
        End Function
        Public Function GetFullChartsForParameterWithActiveDataPoints(aSample As Decimal?, aParameterGroup As Decimal?, aParameterGroupNode As Decimal?, aParameter As Decimal?, aParameterNode As Decimal?) As List(Of ChartFullDTO)
            Dim lIs = Function(aWanted As Decimal?, aValue As Decimal?) Not aWanted.HasValue OrElse aWanted = aValue
            Return All().Where(Function(c) c.DataPoints.Any(Function(p) p.Active AndAlso lIs(aSample, p.Sample) AndAlso lIs(aParameterGroup, p.ParameterGroup) AndAlso lIs(aParameterGroupNode, p.ParameterGroupNode) AndAlso lIs(aParameter, p.Parameter) AndAlso lIs(aParameterNode, p.ParameterNode))).ToList()
        End Function
        Public Function GetChartsForParameterWithActiveDatapoints(aSample As Decimal?, aParameterGroup As Decimal?, aParameterGroupNode As Decimal?, aParameter As Decimal?, aParameterNode As Decimal?) As List(Of String)
            Return GetFullChartsForParameterWithActiveDataPoints(aSample, aParameterGroup, aParameterGroupNode, aParameter, aParameterNode).Select(Function(c) c.ShortDescription).ToList()
        End Function
        Public Function GetChartVisualizationCode(aShortDescriptions As List(Of String)) As String
            Return JsonConvert.SerializeObject(All().Where(Function(c) aShortDescriptions.Contains(c.ShortDescription)).Select(Function(c) New With {.title = c.Description, .style = Uow.ChartType.Find(c.ChartTypeId, c.ChartTypeVersion)?.VisualStyle, .values = c.DataPoints.Where(Function(p) p.Active).Select(Function(p) p.Value)}))
        End Function
        Public Function CanMergeCharts(aShortDescriptions As List(Of String)) As Boolean
            Dim lCharts = All().Where(Function(c) aShortDescriptions.Contains(c.ShortDescription)).ToList()
            Return lCharts.Count > 1 AndAlso lCharts.Select(Function(c) c.ChartTypeId).Distinct().Count() = 1
        End Function
        Public Overloads Function GetHeaders(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aSkip As Integer, aTake As Integer, aScanned As Decimal(), aExpression As String) As ODataWrapper(Of ChartFullDTO)
            Dim lRows = MyBase.GetHeaders(aFilters, aOrderBy, 0, 0).Value.Where(Function(c) (If(aScanned, {}).Length = 0 OrElse aScanned.Contains(CDec(c.Id))) AndAlso
                (String.IsNullOrEmpty(aExpression) OrElse If(c.Description, "").IndexOf(aExpression, StringComparison.OrdinalIgnoreCase) >= 0)).ToList()
            Return New ODataWrapper(Of ChartFullDTO) With {.Count = lRows.Count, .Value = lRows.Skip(aSkip).Take(If(aTake > 0, aTake, Integer.MaxValue)).ToList()}
        End Function
        Public Sub UpdateChart(aChart As ChartFullDTO, aOriginal As ChartFullDTO)
            Save(aChart)
        End Sub
    End Class
End Namespace
