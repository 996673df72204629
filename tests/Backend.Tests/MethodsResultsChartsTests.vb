Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

' B3: methods, results and charts through the running app.
<Collection("Backend")>
Public Class MethodsResultsChartsTests
    ''' <summary>
    ''' Holds the fixture that xUnit passes in for the "Backend" collection. Every test in the
    ''' collection shares this one running app, so data written in one test can be seen by the
    ''' others. That includes created cells, edited descriptions and cancelled analyses.
    ''' </summary>
    Private ReadOnly Host As BackendHost
    Public Sub New(aHost As BackendHost)
        Host = aHost
    End Sub

    <Fact>
    Public Sub FormatsValuesWithTheSystemFormats()
        ' The format "0.000" rounds to three decimals, so 3.14159 becomes 3.142. The result text
        ' comes back in StringValue.
        Assert.Equal("3.142", Host.Json("FormatValue/FormatValue", New With {.DecimalValue = 3.14159D, .Format = "0.000"})("StringValue").ToString())
        ' Without a format the system default applies; a text that is no number stays as it is.
        Assert.Equal(2.5D, Host.Json("FormatValue/FormatValue", New With {.StringValue = "2.499"})("DecimalValue").Value(Of Decimal))
        ' A text that cannot be read as a number comes back unchanged in StringValue.
        Assert.Equal("n.d.", Host.Json("FormatValue/FormatValue", New With {.StringValue = "n.d."})("StringValue").ToString())
        ' This default, two decimals, explains the check above: 2.499 rounded to two places is
        ' 2.50, so DecimalValue reads 2.5.
        Assert.Equal("0.00", Host.Json("FormatValue/GetDefaultSystemFormat").ToString())
        ' With count=2 the answer lists two ranges, in this order.
        Assert.Equal({"0.000", "0.0"}, Host.Json("FormatValue/GetVariableFormatRanges?count=2").Select(Function(f) f("Format").ToString()))
        ' An empty count gives three ranges, which is more than count=2 gave. So an empty count
        ' does not act as a limit of zero.
        Assert.Equal(3, Host.Json("FormatValue/GetVariableFormatRanges?count=").Count())
    End Sub

    <Fact>
    Public Sub LooksUpValueLists()
        ' The list named Color has two entries, and they are checked in their order.
        Assert.Equal({"Red", "Blue"}, Host.Json("FormatValue/GetLookUpValues/Color").Select(Function(l) l("Description").ToString()))
        ' With no list name the answer holds five entries.
        Assert.Equal(5, Host.Json("FormatValue/GetLookUpValues").Count())
    End Sub

    <Fact>
    Public Sub BrowsesChartTypes()
        ' The filter text "x-bar" is not spelled like "XBAR", yet it matches it. Only one chart
        ' type matches within take=10.
        Assert.Equal({"XBAR"}, Host.Json("ChartType/GetChartTypes?filter=x-bar&take=10").Select(Function(c) c("ShortDescription").ToString()))
        ' The full list is only checked for containing XBAR, so other chart types may be there
        ' too.
        Assert.Contains(Host.Json("ChartType/GetChartTypesFull"), Function(c) c("ShortDescription").ToString() = "XBAR")
        ' A filter on Attributes runs on the attribute query.
        Assert.Equal({"XBAR"}, Host.Json("ChartType/GetHeaders?$filter=Attributes/any(a:a/Value eq 'ISO 7870')").Select(Function(c) c("ShortDescription").ToString()))
        ' An OData $filter on a plain property of the header also narrows the list to XBAR.
        Assert.Equal({"XBAR"}, Host.Json("ChartType/GetHeaders?$filter=VisualStyle eq 'Line'").Select(Function(c) c("ShortDescription").ToString()))
        ' Chart type 2, version 1, is read here. CreatesVersionsAndSavesChartTypes later checks
        ' that this description outlives the edit of version 2.
        Assert.Equal("Histogram", Host.Json("ChartType/GetFull?id=2&version=1")("Description").ToString())
    End Sub

    <Fact>
    Public Sub CreatesVersionsAndSavesChartTypes()
        ' A new, unsaved chart type starts at version 1 and inactive.
        Dim lEmpty = Host.Json("ChartType/GetEmpty")
        Assert.Equal(1, lEmpty("Version").Value(Of Integer))
        Assert.False(lEmpty("Active").Value(Of Boolean))
        ' Two new chart types are saved side by side.
        Dim lSecond = Host.Json("ChartType/GetEmpty")
        ' The two new chart types get different short descriptions, so they can be told apart
        ' after saving.
        lEmpty("ShortDescription") = "P" : lSecond("ShortDescription") = "C"
        ' Each chart type goes in its own one-element change set, with the same object as Entity
        ' and OriginalEntity. The first row of the answer carries the id the app assigned. ToArray
        ' runs both submits once, in order, and allows indexing into the ids.
        Dim lIds = {lEmpty, lSecond}.Select(Function(t) Host.Json("ChartType/Submit", {New With {.Id = 0, .Entity = t, .OriginalEntity = t}})(0)("Entity")("Id").Value(Of Decimal)).ToArray()
        ' The first new id reads back with version 1 and its own short description.
        Assert.Equal("P", Host.Json($"ChartType/GetFull?id={lIds(0)}&version=1")("ShortDescription").ToString())
        ' A new version of chart type 2 copies version 1's description, gets the next version
        ' number (2) and starts inactive.
        Dim lNew = Host.Json("ChartType/CreateNewVersion?id=2&version=1")
        Assert.Equal({"2", "False", "Histogram"}, {lNew("Version").ToString(), lNew("Active").ToString(), lNew("Description").ToString()})
        ' After CreateNewVersion, the version that can be edited is the new one.
        Assert.Equal(2, Host.Json("ChartType/GetEditableVersion?id=2")("Version").Value(Of Integer))
        ' The deep clone is edited, so lNew stays unchanged and goes along as OriginalEntity.
        Dim lEdited = CType(lNew.DeepClone(), JObject)
        lEdited("Description") = "Histogram of results"
        Host.Json("ChartType/Submit", {New With {.Id = 0, .Entity = lEdited, .OriginalEntity = lNew}})
        ' The edit lands on version 2 only; the next line shows version 1 keeps its old
        ' description.
        Assert.Equal("Histogram of results", Host.Json("ChartType/GetFull?id=2&version=2")("Description").ToString())
        Assert.Equal("Histogram", Host.Json("ChartType/GetFull?id=2&version=1")("Description").ToString())
    End Sub

    <Fact>
    Public Sub LooksUpDataPointUnitsAndChartTypeStyles()
        ' The units come back as a plain array of strings, not as objects.
        Assert.Equal({"Sample", "Day"}, Host.Json("ChartType/GetDataPointUnits").ToObject(Of String()))
        ' Styles are asked for one visual style of chart type 1, version 1, and come back in
        ' order.
        Assert.Equal({"Mean", "Limit"}, Host.Json("ChartType/GetChartTypeStyles?visualStyle=Line&id=1&version=1").Select(Function(s) s("Description").ToString()))
    End Sub

    <Fact>
    Public Sub ViewsAndEditsCharts()
        ' The path here is Chart/…, while saving goes to Charts/Submit.
        Dim lChart = Host.Json("Chart/GetFull/1")
        ' The first data point of chart 1 holds 7.1.
        Assert.Equal(7.1D, lChart("DataPoints")(0)("Value").Value(Of Decimal))
        Dim lEdited = CType(lChart.DeepClone(), JObject)
        lEdited("Description") = "pH of tap water"
        ' After saving, the answer row's OriginalEntity is null.
        Assert.Null(Host.Json("Charts/Submit", {New With {.Id = 0, .Entity = lEdited, .OriginalEntity = lChart}})(0)("OriginalEntity").Value(Of String))
        ' Reading chart 1 again shows that the new description was stored.
        Assert.Equal("pH of tap water", Host.Json("Chart/GetFull/1")("Description").ToString())
        ' A missing change set is answered with an empty one.
        Assert.Empty(Host.Json("Charts/Submit", JValue.CreateNull()))
    End Sub

    <Fact>
    Public Sub LicensedActionsOfTheGroupAreRefused()
        ' Each of these three chart actions must be turned down by the licence check.
        For Each lPath In {"Charts/Get?expression=", "Chart/CanMergeCharts?aChartShortDescriptions=PH-XBAR", "Chart/GetChartsForParameterWithActiveDatapoints?aSample=1&aParameterGroup=&aParameterGroupNode=&aParameter=&aParameterNode="}
            Host.LicenceRefuses(lPath)
        Next
        ' The training-mode audit action takes the OvenDrying ids in its query plus an empty
        ' object as its body. It is turned down as well.
        Host.LicenceRefuses("Method/LogAuditForTrainigMode?" & OvenDrying, New Object)
    End Sub

    Private Const OvenDrying As String = "aSampleId=3&aParameterGroup=21&aParameterGroupNode=1&aParameter=31&aParameterNode=1&aMethodID=41&aMethodNode=1"

    <Fact>
    Public Sub ListsAParametersMethodsAndTheirReanalyses()
        ' Parameter 31 of sample 3 has methods on nodes 1 and 2, in that order.
        Assert.Equal({"1", "2"}, Host.Json("Method/GetParameterMethods/3?parameterGroupId=21&parameterGroupNode=1&parameterId=31&parameterNode=1").Select(Function(m) m("MethodNode").ToString()))
        ' The reanalyses of method 41 node 1 are analyses 2 and 3.
        Assert.Equal({"2", "3"}, Host.Json("Method/GetMethodReAnalysis?aSampleId=3&aParameterGroupId=21&aParameterGroupNode=1&aParameterId=31&aParameterNode=1&aMethodId=41&aMethodNode=1").Select(Function(m) m("Id").ToString()))
        ' The second analysis is cancelled.
        Assert.True(Host.Json("Method/ReanalysisAllowed", New With {.Id = 2}).Value(Of Boolean))
        ' Only analysis 3 is refused; analysis 2 above is allowed.
        Assert.False(Host.Json("Method/ReanalysisAllowed", New With {.Id = 3}).Value(Of Boolean))
    End Sub

    <Fact>
    Public Sub CreatesAndReadsMethodCellsAndTheirValueLists()
        ' The order matters: the cells must not exist yet, CreateMethodCells makes them, and the
        ' check then turns true. A second run against the same data would fail the first check.
        Assert.False(Host.Json("Method/CheckIfMethodCellsAreCreated", New With {.Id = 2}).Value(Of Boolean))
        ' Creating the cells answers them in this order, four in all.
        Assert.Equal({"Weight before", "Weight after", "Appearance", "Loss %"}, Host.Json("Method/CreateMethodCells", New With {.Id = 2}).Select(Function(c) c("Description").ToString()))
        Assert.True(Host.Json("Method/CheckIfMethodCellsAreCreated", New With {.Id = 2}).Value(Of Boolean))
        ' The same ids as OvenDrying, spelled with other query names, give the four cells just
        ' created.
        Assert.Equal(4, Host.Json("Method/GetMethodCells?sampleId=3&parameterGroupId=21&parameterGroupNode=1&parameterId=31&parameterNode=1&methodId=41&methodNode=1").Count())
        Assert.Equal("Appearance", Host.Json("Method/GetMethodCell?aCellId=3&" & OvenDrying)("Description").ToString())
        Assert.Equal({"OK", "BURNT"}, Host.Json("Method/GetValueListForMethodCell?aMethodId=41&aCellId=3&aCellVersion=")("Values").Select(Function(v) v("Value").ToString()))
    End Sub

    <Fact>
    Public Sub ListsAndSavesWorklistMethods()
        ' Count gives the total of matching rows before paging. So with take=1 it is still 2,
        ' while the single row is the one with the highest MethodNode, id 3.
        Dim lPage = Host.Json("Methods/Get?filter[0].Field=Sample&filter[0].Value=3&$orderby=MethodNode desc&take=1&expression=")
        ' Both values are compared as text.
        Assert.Equal({"2", "3"}, {lPage("Count").ToString(), lPage("Value")(0)("Id").ToString()})
        ' A scanned element with id 2, together with the expression "oven", must leave exactly one
        ' row. Single throws otherwise.
        Dim lRow = CType(Host.Json("Methods/Get?filter[0].Field=Sample&filter[0].Value=3&take=10&scannedElements[0].Id=2&expression=oven")("Value").Single(), JObject)
        Dim lEdited = CType(lRow.DeepClone(), JObject)
        lEdited("Comment") = "Dried for 4 h"
        ' The flag is set together with the comment, so the grid row is saved.
        lEdited("ShouldSaveChanges") = True
        Host.Json("Methods/Submit", {New With {.Id = 0, .Entity = lEdited, .OriginalEntity = lRow}})
        ' A filter on the new comment finds only row 2, which shows the comment was stored.
        Assert.Equal({"2"}, Host.Json("Methods/Get?filter[0].Field=Comment&filter[0].Value=Dried for 4 h&take=10&expression=")("Value").Select(Function(m) m("Id").ToString()))
    End Sub

    <Fact>
    Public Sub ChecksAndFormatsValuesAgainstMeasurementRanges()
        ' The cell's own format "0.000" does not decide the text here. 1.23456 times dilution 2 is
        ' 2.46912, and the range's format shows it as 2.47.
        Dim lCell = New With {.MethodId = 41, .MethodVersion = 1, .CellId = 1, .Description = "Weight before", .Format = "0.000"}
        ' Within a range its format applies to the diluted value; beyond all ranges the nearest limit is shown.
        Assert.Equal("2.47", Host.Json("MeasurementRanges/HandleMeasurementRanges?value=1.23456&dilutionValue=2", lCell)("StringValue").ToString())
        ' A whole sheet of values is checked against the ranges of one cell in a single call.
        Dim lSheet = Host.Json("MeasurementRanges/HandleSpreadSheetMeasurementRanges", New With {.MethodCell = lCell, .Values = {1D, 0.2D, 9D}})
        ' 1 lies inside a range and shows as 1.00. 0.2 lies below every range and shows the low
        ' limit as <0.50. 9 lies above every range and shows the high limit as >5.00.
        Assert.Equal({"1.00", "<0.50", ">5.00"}, lSheet("Results").Select(Function(r) r("StringValue").ToString()))
        ' A range that refuses values beyond it fails the action.
        Dim lAnswer = Host.Send("MeasurementRanges/HandleMeasurementRanges?value=9&dilutionValue=", New With {.MethodId = 41, .CellId = 2, .Description = "Weight after"})
        ' Host.Send is used instead of Host.Json so the failing status and body can be read. The
        ' refusal comes back as status 500.
        Assert.Equal(HttpStatusCode.InternalServerError, lAnswer.Status)
        ' The error text names the cell by its description.
        Assert.Contains("outside the measurement range of Weight after", lAnswer.Body)
    End Sub

    <Fact>
    Public Sub ShowsTheMeasurementRangeSetup()
        ' The ranges of method 41, version 1, list cell 2 before cell 1.
        Assert.Equal({"2", "1"}, Host.Json("MeasurementRanges/GetForMethodDefinition?id=41&version=1").Select(Function(r) r("CellId").ToString()))
        ' The first range of equipment 7 has a high limit of 200, compared as text.
        Assert.Equal("200", Host.Json("MeasurementRanges/GetForEquipment?id=7&version=1")(0)("HighLimit").ToString())
        Assert.Equal({"Water", "Fat"}, Host.Json("MeasurementRanges/GetComponents").Select(Function(c) c("Description").ToString()))
        Dim lTypes = Host.Json("MeasurementRanges/GetMeasurementRangeLimitsAndValidationTypes")
        ' The two limit names come first, then the two validation types, because the arrays are
        ' joined in that order.
        Assert.Equal({"LowLimit", "HighLimit", "Warning", "Reject"}, lTypes("Limits").Concat(lTypes("ValidationTypes")).Select(Function(t) t.ToString()))
    End Sub

    <Fact>
    Public Sub ValidatesAndRecalculatesMethodCellsThroughCustomFunctions()
        ' Cells 1 and 2 hold the weights, cell 3 holds WET, and cell 4 (Loss %) is empty for the
        ' functions to fill.
        Dim lCells = {New With {.CellId = 1, .Description = "Weight before", .Value = "2.000", .Format = "0.000"}, New With {.CellId = 2, .Description = "Weight after", .Value = "1.800", .Format = "0.000"},
                      New With {.CellId = 3, .Description = "Appearance", .Value = "WET", .Format = ""}, New With {.CellId = 4, .Description = "Loss %", .Value = "", .Format = "0.00"}}
        Dim lMethod = New With {.MethodId = 41, .MethodCells = lCells}
        ' Only cell 3 is validated, and LossOnDrying is named as the target function.
        Dim lValidation = Host.Json("CustomFunction/ValidateMethodCell?aMethodCellId=3&aTargetCf=LossOnDrying", lMethod)
        Assert.Equal({"WET is not in the value list of Appearance."}, lValidation("Messages").ToObject(Of String()))
        ' LossOnDrying is the only calculation function that posts back.
        Assert.Equal({"LossOnDrying"}, Host.Json("CustomFunction/GetCalculationPostBackFunctions").ToObject(Of String()))
        ' The change of cell 2 triggers LossOnDrying. The loss is (2.000 − 1.800) / 2.000 × 100 =
        ' 10, which cell 4's format "0.00" shows as 10.00.
        Dim lPostBack = Host.Json("CustomFunction/CalculationFunctionPostBack?cellId=2&t=Calculation&vcf=LossOnDrying", lMethod)
        ' MethodCells(3) is zero-based, so it is the fourth cell, Loss %.
        Assert.Equal("10.00", lPostBack("Result")("MethodCells")(3)("Value").ToString())
        ' Average is taken over source cells 1 and 2 and written into target cell 4.
        Dim lAverage = Host.Json("CustomFunction/ExecuteSimpleCalculation", New With {.Method = lMethod, .TargetCellId = 4, .SourceCellIds = {1, 2}, .Operation = "Average"})
        ' (2.000 + 1.800) / 2 = 1.9, which cell 4's format shows as 1.90.
        Assert.Equal("1.90", lAverage("Result")("MethodCells")(3)("Value").ToString())
    End Sub

    <Fact>
    Public Sub RunsANamedGenericFunctionOverContexts()
        ' CancelSampleMethod cancels the method of each context; with aSkipSave nothing is kept.
        Assert.Equal("4", Host.Json("CustomFunction/Execute?FunctionName=CancelSampleMethod&aSkipSave=true", {"4"})("Results")(0)("Id").ToString())
        ' Analysis 4 still allows reanalysis, which shows the skip-save run changed nothing.
        Assert.True(Host.Json("Method/ReanalysisAllowed", New With {.Id = 4}).Value(Of Boolean))
        ' Contexts 4 and 99 run in one call. Context 4 lands in Results and context 99 in Errors,
        ' so one bad context does not stop the others.
        Dim lRun = Host.Json("CustomFunction/Execute?FunctionName=CancelSampleMethod", {"4", "99"})
        Assert.Equal({1, 1}, {lRun("Results").Count(), lRun("Errors").Count()})
        ' Without aSkipSave the cancellation of analysis 4 is kept.
        Assert.False(Host.Json("Method/ReanalysisAllowed", New With {.Id = 4}).Value(Of Boolean))
        ' An empty context array is answered with a plain text instead of a Results and Errors
        ' object.
        Assert.Equal("FunctionContext is empty", Host.Json("CustomFunction/Execute?FunctionName=CancelSampleMethod", New String() {}).ToString())
    End Sub
End Class
