Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

' B14: layouts, tasks, select dialogs, multi-column lists and contexts through the running app.
<Collection("Backend")>
Public Class LayoutTaskTests
    ''' <summary>
    ''' Every request in this class goes through this host. Json reads the reply as JSON, and Send
    ''' returns the raw Status and Body.
    ''' </summary>
    Private ReadOnly Host As BackendHost
    Public Sub New(aHost As BackendHost)
        Host = aHost
    End Sub

    ''' <summary>
    ''' Reads the JSON array at aPath and turns the aKey value of each element into text, in server
    ''' order. aBody is passed straight to Host.Json and is Nothing when omitted.
    ''' </summary>
    Private Function Texts(aPath As String, aKey As String, Optional aBody As Object = Nothing) As List(Of String)
        Return Host.Json(aPath, aBody).Select(Function(s) s(aKey).ToString()).ToList()
    End Function

    <Fact>
    Public Sub BrowsesContextsAndTheirKeys()
        Assert.Equal({"Request", "Sample"}, Texts("Context/GetContextList", "Description"))
        ' With aIsNullable=true, an empty entry comes before the contexts.
        Assert.Equal({"", "Request", "Sample"}, Texts("Context/GetContextList?aIsNullable=true", "Description"))
        Assert.Equal({"Sample type", "Plant"}, Texts("Context/GetContextDetails?aContextId=1400", "Description"))
    End Sub

    <Fact>
    Public Sub ValidatesQueryText()
        ' The query text travels in the URL, so it is escaped. A SELECT passes, while the DELETE
        ' below is refused with 500 and that message.
        Assert.Equal(HttpStatusCode.OK, Host.Send("Context/ValidateQuery?aQuery=" & Uri.EscapeDataString("SELECT id FROM sample")).Status)
        Dim lRefused = Host.Send("Context/ValidateQuery?aQuery=" & Uri.EscapeDataString("DELETE FROM sample"))
        Assert.Equal(HttpStatusCode.InternalServerError, lRefused.Status)
        Assert.Contains("not a valid SELECT statement", lRefused.Body)
    End Sub

    <Fact>
    Public Sub RunsTheSelectDialogOfATask()
        ' The substitution values are a JSON object sent as an escaped query parameter. The reply
        ' is parsed again as a JArray so that each key's Value can be read.
        Dim lKeys = JArray.Parse(Host.Json("SelectDialog/GetSelectDialogData?aTaskId=1400&aVersion=1&aSubstitutionValues=" & Uri.EscapeDataString("{""Context"":""1400""}")).ToString())
        Assert.Equal({"1400", "red"}, lKeys.Select(Function(k) k("Value").ToString()))
        ' A minimal root object: info card 7, which holds field 1401 set to "blue".
        Dim lRoot = New With {.InfoCards = {New With {.Id = 7, .InfoFields = {New With {.Id = 1401, .InfoFieldValue = "blue"}}}}}
        ' Opening the dialog from field 1401 on card 7 copies that field's value into the task's
        ' second key.
        Dim lTask = Host.Json("SelectDialog/OnOpenDialog?aTaskId=1400&aInfoFieldId=1401&aInfoFieldNodeNumber=1&aInfoCardId=7&aInfoCardNodeNumber=1", lRoot)
        Assert.Equal("blue", lTask("TaskKeys")(1)("Value").ToString())
        ' The same root has no card 8, so pointing the dialog at card 8 is refused with this text.
        Assert.Contains("is not on info card 8", Host.Send("SelectDialog/OnOpenDialog?aTaskId=1400&aInfoFieldId=1401&aInfoFieldNodeNumber=1&aInfoCardId=8&aInfoCardNodeNumber=1", lRoot).Body)
    End Sub

    <Fact>
    Public Sub FillsMultiColumnDropDowns()
        ' columnType and columnID select the DTO and its columns. The filter "req" leaves only
        ' Request, so Total is 1.
        Dim lList = Host.Json("MultiColumn/GetFilteredMultiColumnValueList", New With {.columnType = "ContextDTO", .columnID = "Id,Description", .Filter = "req"})
        Assert.Equal(1, lList("Total").Value(Of Integer))
        Assert.Equal("Request", lList("Values")(0)("Description").ToString())
        ' Total counts both existing values for key sequence 1 of task 1400, while Take=1 returns
        ' only one of them.
        Dim lExisting = Host.Json("MultiColumn/GetFilteredMultiColumnExistingValueList", New With {.TaskId = 1400, .TaskVersion = 1, .Sequence = 1, .Take = 1})
        Assert.Equal(2, lExisting("Total").Value(Of Integer))
        Assert.Single(lExisting("Values"))
        ' "Id, Description", with a space after the comma, must still yield the two names Id and
        ' Description.
        Assert.Equal({"Id", "Description"}, Host.Json("MultiColumn/GetFilteredMultiColumnMetadata", New With {.columnType = "ContextDTO", .columnID = "Id, Description"})("Columns").Select(Function(c) c.ToString()))
        Assert.Equal(2, Host.Json("MultiColumn/GetFilteredMultiColumnExistingMetadata", New With {.columnType = "ContextDTO", .columnID = "Id"})("Total").Value(Of Integer))
    End Sub

    ''' <summary>
    ''' Same shape as the Submit change set in the other test classes: a one-element array with Id
    ''' 0, operation code 2, the entity and its original.
    ''' </summary>
    Private Shared Function Change(aEntity As Object, aOriginal As Object) As Object
        Return {New With {.Id = 0, .Operation = 2, .Entity = aEntity, .OriginalEntity = aOriginal}}
    End Function

    <Fact>
    Public Sub BrowsesAndEditsLayouts()
        Dim lEmpty = Host.Json("LayoutDefinition/GetEmpty")
        Assert.Equal(1D, lEmpty("Version").Value(Of Decimal))
        Assert.Contains("Request overview", Texts("LayoutDefinition/GetHeaders", "ShortDescription"))
        Assert.Equal({"Id"}, Host.Json("LayoutDefinition/GetFull/1404?version=1")("Details").Select(Function(d) d("Field").ToString()))
        ' Version 2 must be created before GetEditableVersion can return it.
        Assert.Equal(2D, Host.Json("LayoutDefinition/CreateNewVersion/1404?version=1")("Version").Value(Of Decimal))
        Dim lEditable = Host.Json("LayoutDefinition/GetEditableVersion/1404")
        Assert.Equal(2D, lEditable("Version").Value(Of Decimal))
        lEditable("ShortDescription") = "Request list"
        ' The same token serves as both entity and original. The edit must then show through
        ' LayoutType/GetFull at version 2, so both controllers read the same layout.
        Assert.Equal("Request list", Host.Json("LayoutDefinition/Submit", Change(lEditable, lEditable))(0)("Entity")("ShortDescription").ToString())
        Assert.Equal("Request list", Host.Json("LayoutType/GetFull/1404?version=2")("ShortDescription").ToString())
        ' The token is changed in place again, and an empty short description must be refused with
        ' 400.
        lEditable("ShortDescription") = ""
        Dim lRefused = Host.Send("LayoutDefinition/Submit", Change(lEditable, lEditable))
        Assert.Equal(HttpStatusCode.BadRequest, lRefused.Status)
        Assert.Contains("short description", lRefused.Body)
    End Sub

    <Fact>
    Public Sub ReadsLayoutTypeMetadata()
        Assert.Contains("BomItem", Texts("LayoutDefinition/GetLayoutTypes", "Description"))
        Assert.Equal({"Sample", "Method", "SpecSet", "DynamicAttribute"}, Host.Json("LayoutDefinition/GetLayoutTypeConfiguration?type=Sample")("ColumnKinds").Select(Function(k) k.ToString()))
        ' The BOM header layout width is returned as a bare number.
        Assert.Equal(120D, Host.Json("LayoutDefinition/GetBomHeaderLayoutWidth?aLayoutTypeId=1403&aLayoutTypeVersion=1").Value(Of Decimal))
        Assert.Equal({"Description"}, Texts("LayoutDefinition/GetSamplePropertiesForLayoutType?type=Sample", "Name"))
        ' Attributes, location types, method cells and action-bar buttons of the store are columns of sample layouts; plants, material properties and attributes of material layouts.
        Dim lNames = Function(aKind As String, aType As String) Texts($"LayoutDefinition/Get{aKind}ForLayoutType?type={aType}", "Name")
        Assert.Equal({"Days since sampling"}, lNames("DynamicAttributes", "Sample"))
        Assert.Equal({"Weight before", "Weight after", "Appearance", "Loss %"}, lNames("MethodCells", "Sample"))
        Assert.Equal({"CancelMethods"}, lNames("Buttons", "Sample"))
        Assert.Contains("Colour", lNames("Attributes", "Sample"))
        Assert.Contains("Storage room", lNames("Locations", "Sample"))
        Assert.Equal({"P03", "P01"}, lNames("Plants", "Material"))
        Assert.Contains("MaterialValue", lNames("MaterialProperties", "Material"))
        Assert.Contains("Colour", lNames("MaterialAttributes", "Material"))
        ' Both lists must be empty: material layouts offer no attributes through this endpoint,
        ' and sample layouts offer no plants.
        Assert.Empty(lNames("Attributes", "Material").Concat(lNames("Plants", "Sample")))
        Assert.Equal({"Lab"}, Texts("LayoutDefinition/GetSpecSetsForLayoutType?layoutType=Sample&specSetType=Specification", "Name"))
        Assert.Equal({"Colour"}, Texts("LayoutDefinition/GetInfoFieldsForLayoutType?type=Sample", "Description"))
        Assert.Equal({"Compact", "Wide"}, Host.Json("LayoutDefinition/GetLayoutPreferenceConfiguration?type=Task")("Preferences").Select(Function(p) p.ToString()))
    End Sub

    <Fact>
    Public Sub LoadsTheColumnLayoutOfAScreenOrTask()
        ' A screen layout is found by its short description (the space escaped as %20) together
        ' with its type.
        Assert.Equal({"Id", "Description"}, Texts("LayoutType/GetLayoutType?ID=Sample%20overview&type=Sample", "Field"))
        Assert.Equal({"Context", "Colour"}, Texts("LayoutType/GetLayoutDetails/1401?version=2", "Field"))
        ' A task layout can be found either by short description plus preference or by task id
        ' with an empty preference, and both ways give the Context column.
        Assert.Equal({"Context"}, Texts("LayoutType/GetLayoutForTaskType?type=Sample&shortDescription=Samples%20by%20context&preference=Compact", "Field"))
        Assert.Equal({"Context"}, Texts("LayoutType/GetLayoutForTaskType?type=Sample&taskId=1400&preference=", "Field"))
        ' An unknown short description is named in the error.
        Assert.Contains("There is no active Task layout Nothing", Host.Send("LayoutType/GetLayoutForTaskType?type=Sample&shortDescription=Nothing&preference=").Body)
    End Sub

    <Fact>
    Public Sub ListsAndPicksLayouts()
        Assert.Equal({"1401"}, Texts("LayoutType/GetLayoutsByType?aLayoutType=Task&aActive=false", "Id"))
        Assert.Equal({"Plate wells"}, Texts("LayoutType/GetPlateTypeLayoutsByPref?aPref=96", "ShortDescription"))
        ' layoutTypes is repeated to pass two types. The Id 1401 is expected twice, so the result
        ' is not made distinct by Id.
        Assert.Equal({"1401", "1401"}, Texts("LayoutType/GetLayouts?filter=context&layoutTypes=Task&layoutTypes=Sample&$top=5", "Id"))
        Assert.Equal({"Sample overview"}, Texts("LayoutType/GetActiveLayouts?filter=&layoutTypes=Sample&layoutTypes=Task&$top=1", "ShortDescription"))
        Assert.Contains("Plate wells", Texts("LayoutType/GetHeaders", "ShortDescription"))
        Assert.Equal("Sample overview", Host.Json("LayoutType/GetFull/1400?version=1")("ShortDescription").ToString())
        ' The BOM header is passed as escaped JSON holding the specification and its version.
        Assert.Equal({"Bom item columns"}, Texts("LayoutType/GetLayoutsOfBomHeaderItems?aBomHeader=" & Uri.EscapeDataString("{""Specification"":1400,""SpecificationVersion"":1}"), "ShortDescription"))
    End Sub

    <Fact>
    Public Sub OpensATask()
        Assert.Equal({"Samples by context"}, Texts("TaskDefinition/GetTaskIdsOfType/Sample", "ShortDescription"))
        Assert.Contains("No access right on Plate tasks", Host.Send("TaskDefinition/GetTaskIdsOfType/Plate").Body)
        ' Adding the InSwac header must not lift the refusal for Plate tasks.
        Assert.Contains("No access right on Plate tasks", Host.Send("TaskDefinition/GetTaskIdsOfType/Plate", aHeader:="InSwac:true").Body)
        Assert.Equal("Context", Host.Json("TaskDefinition/GetTaskDefinition/1400?type=Sample")("TaskKeys")(0)("Description").ToString())
        Assert.Equal("Description", Host.Json("TaskDefinition/GetTaskKeyConfiguration?type=Sample&sqlvalue=")("Columns")(0)("ColumnId").ToString())
        Assert.Contains("Get task preference configuration failed.", Host.Send("TaskDefinition/GetTaskPreferenceConfiguration?type=Plate").Body)
        ' Value is JSON null for Request task 1402. Using a Request task keeps this check apart
        ' from the Sample preference that KeepsPersonalTasksAndTaskPreferences saves.
        Assert.Equal(JTokenType.Null, Host.Json("TaskDefinition/GetUserTaskPreferenceConfiguration?type=Request&taskId=1402&preferenceName=Columns")("Value").Type)
    End Sub

    <Fact>
    Public Sub FillsValueListsAndDefaultsOfTaskKeys()
        ' Total counts both distinct values for key sequence 1, while TakeElements=1 returns only
        ' one.
        Dim lKey = Host.Json("TaskDefinition/GetValuesForKey/Sample?taskID=1400&taskVersion=1&columnType=ContextDTO&columnID=Description&Sequence=1&valueListType=Distinct&SkipElements=0&TakeElements=1")
        Assert.Equal(2, lKey("Total").Value(Of Integer))
        Assert.Single(lKey("Values"))
        Assert.Equal({"Request"}, Host.Json("TaskDefinition/GetValuesForColumn?columnType=ContextDTO&columnID=Description&filter=req&$top=5")("Values").Select(Function(v) v.ToString()))
        Assert.Equal(2, Host.Json("TaskDefinition/GetAllValuesForColumn?columnType=ContextDTO&columnID=Description")("Values").Count())
        ' The SQL text is escaped into the URL; its values are then filtered by "sam" and limited
        ' by $top.
        Assert.Equal({"Sample"}, Host.Json("TaskDefinition/GetValuesForSqlQuery?sqlQuery=" & Uri.EscapeDataString("SELECT Description FROM ContextDTO") & "&filter=sam&$top=5")("Values").Select(Function(v) v.ToString()))
        ' The Today function returns the current date as yyyy-MM-dd text, compared here with the
        ' local date of the test machine.
        Assert.Equal(Date.Today.ToString("yyyy-MM-dd"), Host.Json("TaskDefinition/ExecuteDefaultValueFunction?aFunctionName=Today").ToString())
    End Sub

    <Fact>
    Public Sub ConfiguresTaskDefinitions()
        Assert.Equal({"Nightly requests"}, Texts("TaskDefinition/GetHeaders?$filter=TaskType eq 'Request'", "ShortDescription"))
        Assert.Equal({"1402"}, Texts("TaskDefinition/GetSchedulerEventTaskHeaders", "Id"))
        Assert.Equal({"Sample", "Request"}, Texts("TaskDefinition/GetTaskTypes", "TaskType"))
        Assert.Equal(1D, Host.Json("TaskDefinition/GetEmpty")("Version").Value(Of Decimal))
        Assert.Equal("Nightly requests", Host.Json("TaskDefinition/GetTaskDefinition/1402?version=1")("ShortDescription").ToString())
        Assert.Equal(2D, Host.Json("TaskDefinition/CreateNewVersion/1402?version=1")("Version").Value(Of Decimal))
        Dim lEditable = Host.Json("TaskDefinition/GetEditableVersion/1402")
        ' The task keys are replaced by one key from GetEmptyTaskKey, wrapped in a JArray so the
        ' property still holds an array.
        lEditable("TaskKeys") = New JArray(Host.Json("TaskDefinition/GetEmptyTaskKey"))
        lEditable("TaskKeys")(0)("ColumnId") = "Description"
        Dim lSaved = Host.Json("TaskDefinition/Submit", Change(lEditable, lEditable))(0)("Entity")
        ' The ColumnId set on the key is not kept: the saved entity returns it as null.
        Assert.Equal(JTokenType.Null, lSaved("TaskKeys")(0)("ColumnId").Type)
        lEditable("ShortDescription") = ""
        ' The same editable token with an empty short description must be refused with 400.
        Assert.Equal(HttpStatusCode.BadRequest, Host.Send("TaskDefinition/Submit", Change(lEditable, lEditable)).Status)
        Assert.Contains("Today", Texts("TaskDefinition/GetDefaultValueFunctions", "Name"))
        ' Keys filter on the active attribute definitions (once each), info fields and location types.
        Assert.Equal({"Colour"}, Texts("TaskDefinition/GetAttributeHeadersForTaskKeys", "ShortDescription").Where(Function(a) a <> "Texture"))
        Assert.Contains("Batch size", Texts("TaskDefinition/GetInfoFieldHeadersForTaskKeys", "ShortDescription"))
        Assert.Contains("Storage room", Texts("TaskDefinition/GetLocationTypesForTaskKeys", "Description"))
    End Sub

    <Fact>
    Public Sub KeepsPersonalTasksAndTaskPreferences()
        Host.Json("TaskDefinition/SaveUserTaskPreference", New With {.TaskType = "Sample", .TaskId = 1400, .PreferenceName = "Columns", .Value = "Context"})
        ' The saved preference must be read back for the same task type, task and preference name.
        Assert.Equal("Context", Host.Json("TaskDefinition/GetUserTaskPreferenceConfiguration?type=Sample&taskId=1400&preferenceName=Columns")("Value").ToString())
        Assert.Equal({"Columns"}, Host.Json("TaskDefinition/GetTaskPreferenceConfiguration?type=Sample")("Preferences").Select(Function(p) p.ToString()))
        ' A personal task is built from one key supplied by GetEmptyTaskKeyForPersonalTask. The
        ' reply is the bare new Id, which is used for the shortcut check and the delete below.
        Dim lId = Host.Json("TaskDefinition/SaveAsPersonalTask", New With {.ShortDescription = "My samples", .TaskType = "Sample", .TaskKeys = {Host.Json("TaskDefinition/GetEmptyTaskKeyForPersonalTask")}}).Value(Of Decimal)
        Assert.True(Host.Json("TaskDefinition/TaskHasShortcuts?aTaskId=1400").Value(Of Boolean))
        Assert.False(Host.Json("TaskDefinition/TaskHasShortcuts?aTaskId=" & lId).Value(Of Boolean))
        Assert.Contains("Today", Texts("TaskDefinition/GetDefaultValueFunctionsForPersonalTask", "Name"))
        ' The delete takes the id both in the query and in the body. Task 1400 is not personal, so
        ' deleting it is refused.
        Assert.Equal(HttpStatusCode.OK, Host.Send("TaskDefinition/DeletePersonalTask?aTaskId=" & lId, New With {.Id = lId}).Status)
        Assert.Contains("is not a personal task", Host.Send("TaskDefinition/DeletePersonalTask?aTaskId=1400", New With {.Id = 1400}).Body)
    End Sub
End Class
