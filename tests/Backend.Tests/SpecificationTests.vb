Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

' B5: specifications, their info cards and their sign-off through the running app.
<Collection("Backend")>
Public Class SpecificationTests
    Private ReadOnly Host As BackendHost
    Public Sub New(aHost As BackendHost)
        Host = aHost
    End Sub

    <Fact>
    Public Sub ViewsASpecificationsInfoCardsAndFields()
        ' Full cards include their fields. SelectMany flattens the values across both cards in
        ' card order.
        Dim lCards = Host.Json("SpecificationInfoCards/GetSpecificationInfoCards?aSpecId=500&aVersion=1")
        Assert.Equal({"4 C", "21 days", "cup"}, lCards.SelectMany(Function(c) c("InfoFields")).Select(Function(f) f("InfoFieldValue").ToString()))
        Dim lLazy = Host.Json("SpecificationInfoCards/GetSpecificationInfoCardsLazy?aSpecId=500&aVersion=1")
        ' The lazy read returns one row per card node, 1 and 2, each without fields.
        Assert.Equal({"1", "2"}, lLazy.Select(Function(c) c("InfoCardNodeNumber").ToString()))
        Assert.Empty(lLazy(0)("InfoFields"))
        ' The fields of node 1 alone are ids 601 and 602.
        Assert.Equal({"601", "602"}, Host.Json("SpecificationInfoCards/GetSpecificationInfoFieldsLazy?aSpecId=500&aVersion=1&aInfoCardNodeNumber=1").Select(Function(f) f("Id").ToString()))
        ' An unknown specification fails the action with its message key.
        Assert.Equal(HttpStatusCode.InternalServerError, Host.Send("SpecificationInfoCards/GetSpecificationInfoCards?aSpecId=599&aVersion=1").Status)
    End Sub

    <Fact>
    Public Sub ComparesTheInfoCardsOfTwoSpecifications()
        ' Versions 1 and 2 of specification 500 are compared. Each row is rendered as
        ' "card:IsEqual", where IsEqual prints as True or False.
        Dim lCompare = Host.Json("SpecificationInfoCards/CompareSpecificationInfoCards?aOriginalSpecId=500&aOriginalSpecVersion=1&aComnparedSpecId=500&aComparedSpecVersion=2")
        Assert.Equal({"60:False", "61:True"}, lCompare.Select(Function(c) $"{c("InfoCard")}:{c("IsEqual")}"))
        ' A card only one specification has is not equal.
        Assert.Equal({"60:False", "61:False", "62:False"}, Host.Json("SpecificationInfoCards/CompareSpecificationInfoCards?aOriginalSpecId=500&aOriginalSpecVersion=1&aComnparedSpecId=501&aComparedSpecVersion=1").Select(Function(c) $"{c("InfoCard")}:{c("IsEqual")}"))
    End Sub

    <Fact>
    Public Sub EditsInfoCards()
        ' CType to JObject allows properties to be set. Specification and version are written into
        ' the original before it is cloned, so both copies carry them.
        Dim lCard = CType(Host.Json("SpecificationInfoCards/GetSpecificationInfoCards?aSpecId=501&aVersion=1")(0), JObject)
        lCard("Specification") = 501 : lCard("SpecificationVersion") = 1
        ' DeepClone keeps lCard as the unchanged original, so the edit touches only the copy.
        Dim lEdited = CType(lCard.DeepClone(), JObject)
        lEdited("InfoFields")(0)("InfoFieldValue") = "pink"
        ' The answer rows come back with OriginalEntity null.
        Assert.Null(Host.Json("SpecificationInfoCards/Submit", {New With {.Id = 0, .Entity = lEdited, .OriginalEntity = lCard}})(0)("OriginalEntity").Value(Of String))
        Assert.Equal("pink", Host.Json("SpecificationInfoCards/GetSpecificationInfoFieldsLazy?aSpecId=501&aVersion=1&aInfoCardNodeNumber=1")(0)("InfoFieldValue").ToString())
        ' A null body answers an empty list instead of failing.
        Assert.Empty(Host.Json("SpecificationInfoCards/Submit", JValue.CreateNull()))
    End Sub

    <Fact>
    Public Sub BrowsesSpecificationsAwaitingSignOff()
        ' lims signs off specifications of type 1 and 2 in status 2; 501 is signed off by lims already.
        Dim lPage = Host.Json("SignOffSpecifications/Get?take=10&filter[0].Field=Workspace&filter[0].Value=3&expression=yoghurt&$orderby=Version")
        ' Only specification 500 matches workspace 3 with the expression yoghurt. Count is the
        ' total, and the first row is read from Value.
        Assert.Equal({"1", "500"}, {lPage("Count").ToString(), lPage("Value")(0)("Id").ToString()})
        ' Workspace 4 has nothing awaiting sign-off, so Count is 0.
        Assert.Equal(0, Host.Json("SignOffSpecifications/Get?take=10&filter[0].Field=Workspace&filter[0].Value=4&expression=")("Count").Value(Of Integer))
    End Sub

    <Fact>
    Public Sub EditsSpecificationsAwaitingSignOff()
        ' The Id filter narrows the page to specification 502, and its row becomes the original.
        Dim lRow = CType(Host.Json("SignOffSpecifications/Get?take=10&filter[0].Field=Id&filter[0].Value=502&expression=")("Value")(0), JObject)
        Dim lEdited = CType(lRow.DeepClone(), JObject)
        ' ShouldSaveChanges marks the row to be saved. Plants is replaced by an array of plant
        ' codes.
        lEdited("Description") = "Cheese block 1 kg" : lEdited("ShouldSaveChanges") = True : lEdited("Plants") = New JArray("P1", "P2")
        lEdited("InfoFields") = JArray.FromObject({New With {.Id = 631, .Specification = 502, .SpecificationVersion = 1, .InfoCard = 63, .InfoCardNodeNumber = 1, .InfoFieldValue = "sliced"}})
        Dim lAnswer = Host.Json("SignOffSpecifications/Submit", {New With {.Id = 0, .Entity = lEdited, .OriginalEntity = lRow}, New With {.Id = 1, .Entity = lRow, .OriginalEntity = lRow}})
        ' A saved row carries the transaction id; a row without the flag comes back as sent.
        Assert.Equal({"Float", "Null"}, lAnswer.Select(Function(e) e("Entity")("TransactionId").Type.ToString()))
        Dim lSaved = Host.Json("SignOffSpecifications/Get?take=10&filter[0].Field=Id&filter[0].Value=502&expression=")("Value")(0)
        ' Plants is read back as its array joined with commas.
        Assert.Equal({"Cheese block 1 kg", "P1,P2"}, {lSaved("Description").ToString(), String.Join(",", lSaved("Plants"))})
        Assert.Equal("sliced", Host.Json("SpecificationInfoCards/GetSpecificationInfoFieldsLazy?aSpecId=502&aVersion=1&aInfoCardNodeNumber=1")(0)("InfoFieldValue").ToString())
    End Sub

    <Fact>
    Public Sub ShowsTheApprovalStateOfASpecification()
        ' The configured approvals list one entry per user and step, which is why qa appears
        ' twice.
        Assert.Equal({"lims", "qa", "qa"}, Host.Json("SignOffSpecifications/GetConfigApprovals?specID=500&v=1").Select(Function(a) a("User").ToString()))
        Assert.Equal({"Submitted", "Approved"}, Host.Json("SignOffSpecifications/GetApprovalStatuses?specID=500&v=1").Select(Function(s) s("Description").ToString()))
        Assert.Equal({"qa"}, Host.Json("SignOffSpecifications/GetUsersThatApproved?id=500&v=1").Select(Function(a) a("User").ToString()))
        ' The answer carries two arrays. Joined, they show lims still pending and qa already
        ' approved.
        Dim lPending = Host.Json("SignOffSpecifications/GetPendingApprovals?id=500&v=1")
        Assert.Equal({"lims", "qa"}, {String.Join(",", lPending("PendingUsers")), String.Join(",", lPending("ApprovedUsers"))})
    End Sub

    <Fact>
    Public Sub ListsSpecificationTypesForConfiguration()
        Dim lTypes = Host.Json("Specification/GetSpecificationTypesForConfig").Select(Function(t) t("Description").ToString())
        Assert.Contains("Dairy product", lTypes)
        Assert.Contains("Cheese", lTypes)
    End Sub

    <Fact>
    Public Sub LicensedActionsOfTheGroupAreRefused()
        ' These paths are checked without a body.
        For Each lPath In {"SpecificationInfoCards/GetSpecificationBomInfoFields?aSpecValue=500&aVersion=1", "Specifications/Get?take=10&expression=", "Specification/GetSpecification?aSpecId=500&aVersion=1", "Specification/GetSpecificationTypes",
                           "Specification/GetEmptyBomHeader?id=500&version=1&aInfoCardId=1&aInfoCardNode=1&aInfoField=1&aInfoFieldNode=1&plantId=1",
                           "Specification/GetEmptyBomItems",
                           "Specification/GetSpecificationAndAttributes?aSpecificationId=500&aSpecificationVersion=1",
                           "Specification/CompareSpecificationProperties?aOriginalSpecId=500&aOriginalSpecVersion=1&aComnparedSpecId=501&aComparedSpecVersion=1",
                           "Specification/CompareSpecificationInfoFields?aOriginalSpecId=500&aOriginalSpecVersion=1&aComnparedSpecId=501&aComparedSpecVersion=1&aOriginalInfoCardNodeNumber=1&aComparedInfoCardNodeNumber=1",
                           "Specification/GetChildSpecifications/500?version=1"}
            Host.LicenceRefuses(lPath)
        Next
        For Each lPath In {"Specifications/Submit", "Specification/Submit", "Specification/DeleteSpecifications",
                           "Specification/BomExplosion",
                           "Specification/NutritionalCalculation",
                           "Specification/ComponentDeclaration",
                           "Specification/GetComponentDeclarationBillOfMaterial",
                           "Specification/GetComponentDeclarationFromBillOfMaterial",
                           "Specification/RecalculateComponents?format=",
                           "Specification/GetComponentHeaders",
                           "Specification/GetMaterialValues",
                           "Specification/GetMaterialAttributeValues",
                           "Specification/AssignObjectToSpecification?aId=500&aVersion=1",
                           "Specification/AssignPhantomObjectToSpecification?aId=500&aVersion=1",
                           "Specification/RemoveAssignedSpec?parentId=500&parentVersion=1&childId=501&childVersion=1&aDescription=Milk"}
            ' These paths are sent with an empty array as their body.
            Host.LicenceRefuses(lPath, New Object() {})
        Next
    End Sub
End Class
