Imports Newtonsoft.Json.Linq
Imports Xunit

' B16: the row counts of the paged list grids through the running app.
<Collection("Backend")>
Public Class CountTests
    ''' <summary>
    ''' Passed in by xUnit through the Backend collection, so these tests share one started backend
    ''' with the other classes in it.
    ''' </summary>
    Private ReadOnly Host As BackendHost
    Public Sub New(aHost As BackendHost)
        Host = aHost
    End Sub

    ' The count for the filter (body) and query against the rows the grid's Get gives for the same filter and query.
    Private Sub SameAsGrid(aCount As String, aGrid As String, aField As String, aOperator As String, aValue As Object, aQuery As String)
        ' Counts the Value array of the grid's first page; with $top=100 the comparison holds only
        ' while the filter and query keep at most 100 rows.
        Dim lRows = Host.Json($"{aGrid}/Get?filter[0].Field={aField}&filter[0].Operator={aOperator}&filter[0].Value={aValue}&{aQuery}&$top=100")("Value").Count()
        ' Zero on both sides would agree without testing anything, so the grid must return rows;
        ' the grid name becomes the failure message.
        Assert.True(lRows > 0, aGrid)
        ' The count gets the same filter as a one-element body array and the same query; prefixing
        ' both sides with the count name shows which endpoint disagreed, e.g. "SamplesCount 4"
        ' against "SamplesCount 3".
        Assert.Equal($"{aCount} {lRows}", $"{aCount} {Host.Json($"Count/{aCount}?{aQuery}", {New With {.Field = aField, .Operator = aOperator, .Value = aValue}})}")
    End Sub

    <Fact>
    Public Sub CountsTheRowsOfEachGrid()
        SameAsGrid("SamplesCount", "Samples", "Description", "contains", "milk", "scannedElements=1&scannedElements=3&expression=batch")
        SameAsGrid("RequestsCount", "Requests", "RequestTemplate", "", 60, "workspaceId=3&expression=milk")
        SameAsGrid("MethodsCount", "Methods", "Sample", "", 3, "scannedElements[0].Id=2&expression=oven")
        SameAsGrid("SchedulerTemplatesCount", "SchedulerTemplates", "Active", "", True, "expression=stability")
        SameAsGrid("RequestTemplatesCount", "RequestTemplates", "Active", "", True, "expression=stab")
        SameAsGrid("SampleTypesCount", "SampleTypes", "Active", "", True, "expression=milk")
        SameAsGrid("WorksheetTypesCount", "WorksheetTypes", "", "", "", "expression=series")
        SameAsGrid("WorksheetsCount", "Worksheets", "WorksheetType", "", 1, "expression=ph")
        SameAsGrid("PlatesCount", "Plates", "Request", "", 100, "expression=six")
        SameAsGrid("SchedulersCount", "Schedulers", "SchedulerGroup", "", 2, "expression=calendar")
        SameAsGrid("WorkflowCount", "Workflows", "Id", "", 1, "expression=batch")
        SameAsGrid("MaterialsCount", "Materials", "Status", "", "Active", "expression=a")
        SameAsGrid("PricesCount", "Prices", "ObjectType", "", "RndvMaterial", "expression=sugar")
    End Sub

    <Fact>
    Public Sub AnEmptyFilterCountsEveryRowTheExpressionKeeps()
        ' An empty body array and an empty expression give the unfiltered total that the other two
        ' checks are measured against.
        Dim lAll = Host.Json("Count/SampleTypesCount?expression=", New Object() {}).Value(Of Integer)
        Assert.Equal(Host.Json("SampleTypes/Get?filter[0].Field=&expression=&$top=100")("Value").Count(), lAll)
        ' The check is strictly less, so the seeded sample types must include at least one that
        ' the milk expression drops.
        Assert.True(Host.Json("Count/SampleTypesCount?expression=milk", New Object() {}).Value(Of Integer) < lAll)
    End Sub
End Class
