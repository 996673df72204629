Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

' B13: users, user profiles, access rights, workspaces and launchpads through the running app.
<Collection("Backend")>
Public Class UserAccessTests
    Private ReadOnly Host As BackendHost
    Public Sub New(aHost As BackendHost)
        Host = aHost
    End Sub

    ''' <summary>
    ''' Returns the ids as strings, unlike the Decimal helper in the sample tests, so the checks
    ''' here compare string arrays.
    ''' </summary>
    Private Shared Function Ids(aRows As JToken) As String()
        Return aRows.Select(Function(r) r("Id").ToString()).ToArray()
    End Function

    <Fact>
    Public Sub BrowsesAndEditsUserProfiles()
        ' GetHeaders accepts both an OData $filter and the action's own filter, skip and take.
        Assert.Equal({"2"}, Ids(Host.Json("UserProfile/GetHeaders?$filter=Description eq 'Lab manager'")))
        Assert.Equal({"1"}, Ids(Host.Json("UserProfile/GetHeaders?filter=analyst&skip=0&take=5")))
        Assert.Equal("Lab analyst", Host.Json("UserProfile/GetFull?id=1&version=1")("Description").ToString())
        Dim lEmpty = Host.Json("UserProfile/GetEmpty")
        lEmpty("Description") = "Auditor"
        ' The same fresh object serves as entity and original. The answer's Entity carries the new
        ' Id, which is read back at version 1.
        Dim lSaved = Host.Json("UserProfile/Submit", {New With {.Entity = lEmpty, .OriginalEntity = lEmpty}})(0)
        Assert.Equal("Auditor", Host.Json($"UserProfile/GetFull?id={lSaved("Entity")("Id")}&version=1")("Description").ToString())
    End Sub

    <Fact>
    Public Sub BrowsesAndEditsUsers()
        Dim lUsers = Host.Json("User/GetUsers")
        Assert.Equal("Ann Smith", lUsers.Children().First(Function(u) u("Name").ToString() = "ASMITH")("ContactName").ToString())
        ' The headers list the same users in the same order as the full list.
        Assert.Equal(Ids(lUsers), Ids(Host.Json("User/GetHeaders")))
        Assert.Equal({"1"}, Ids(Host.Json("User/GetUserProfiles?aUserId=1")))
        Assert.Equal({"1"}, Ids(Host.Json("User/GetUsersByUserProfile?aUserProfile=1&aUserProfileVersion=1")))
        Assert.Contains("Lab manager", Host.Json("User/GetUserProfilesAndUsers")("UserProfiles").Select(Function(p) p("Description").ToString()))
        Dim lEmpty = Host.Json("User/GetEmpty")
        lEmpty("Name") = "BJONES"
        ' The new user is given profile 2, version 1.
        lEmpty("UserProfiles") = JArray.Parse("[{""UserProfile"": 2, ""UserProfileVersion"": 1}]")
        ' Submit answers 200 without a body.
        Assert.Equal(HttpStatusCode.OK, Host.Send("User/Submit", {New With {.Entity = lEmpty, .OriginalEntity = lEmpty}}).Status)
        ' Single requires profile 2 to have exactly this one user after the submit.
        Dim lId = Host.Json("User/GetUsersByUserProfile?aUserProfile=2&aUserProfileVersion=1").Single()("Id")
        Assert.Equal("BJONES", Host.Json($"User/GetFull?Id={lId}")("Name").ToString())
    End Sub

    <Fact>
    Public Sub LooksUpWindowsAccounts()
        ' Each domain is a plain string token.
        Assert.Equal({"LAB", "OFFICE"}, Host.Json("User/GetAllDomainsFromCurrentForest").Select(Function(d) d.ToString()))
        ' Paging comes from the action's own skip and take.
        Assert.Equal({"bjones"}, Host.Json("User/GetAllUsersFromDomain?domain=LAB&filter=b&skip=1&take=5").Select(Function(a) a("AccountName").ToString()))
        ' The domain is given in lower case, while the domain list shows it in upper case.
        Assert.Equal("Carl Diaz", Host.Json("User/GetActiveDirectoryUserDetails?aDomainName=office&aAccountName=cdiaz")("Name").ToString())
        Assert.Equal({"labadmin"}, Host.Json("User/GetAllUsersFromLocalMachine").Select(Function(a) a("AccountName").ToString()))
    End Sub

    <Fact>
    Public Sub BrowsesAndEditsWorkspaces()
        Assert.Equal({"3", "6"}, Ids(Host.Json("Workspace/GetHeaders")))
        ' GetHeaders leaves out the inactive workspace 7, and GetAllHeaders includes it.
        Assert.Equal({"3", "6", "7"}, Ids(Host.Json("Workspace/GetAllHeaders")))
        Assert.Equal({"6"}, Ids(Host.Json("Workspace/GetHeadersContentSearch?aDescription=quality")))
        ' Users is an array of names, and OTHER is the first.
        Assert.Equal("OTHER", Host.Json("Workspace/GetFull?id=6")("Users")(0).ToString())
        Dim lEmpty = Host.Json("Workspace/GetEmpty")
        lEmpty("Description") = "Pilot plant"
        ' The new workspace id comes from the Entity of the first answer row.
        Dim lId = Host.Json("Workspace/Submit", {New With {.Entity = lEmpty, .OriginalEntity = lEmpty}})(0)("Entity")("Id")
        Assert.Equal("Pilot plant", Host.Json($"Workspace/GetFull?id={lId}")("Description").ToString())
        Host.Json($"Workspace/DeactivateWorkspace?aWorkspace={lId}")
        ' A deactivated workspace drops out of GetHeaders, and reactivating it sets Active again.
        Assert.DoesNotContain(lId.ToString(), Ids(Host.Json("Workspace/GetHeaders")))
        Host.Json($"Workspace/ReactivateWorkspace?aWorkspace={lId}")
        Assert.True(Host.Json($"Workspace/GetFull?id={lId}")("Active").Value(Of Boolean))
    End Sub

    <Fact>
    Public Sub MovesObjectsBetweenWorkspaces()
        ' Workspace 6 lists only another user; the inactive 7 is left out.
        Dim lOpen = Ids(Host.Json("Workspace/GetWorkspacesDropdownData"))
        Assert.Contains("3", lOpen)
        Assert.DoesNotContain("6", lOpen)
        Assert.DoesNotContain("7", lOpen)
        ' Unknown objects are reported after the others are saved.
        Assert.Equal(HttpStatusCode.InternalServerError, Host.Send("Workspace/AssignToWorkspace?aWorkspaceId=6", {"Sample:901", "Sample:999999"}).Status)
        Assert.Equal("6", Host.Json("Sample/GetSample?id=901")("Workspace").ToString())
        Host.Json("Workspace/RemoveFromWorkspace?aWorkspaceId=6", {"Sample:901"})
        ' Removing the sample from the workspace leaves its Workspace null.
        Assert.Equal(JTokenType.Null, Host.Json("Sample/GetSample?id=901")("Workspace").Type)
        Host.Json("Workspace/AssignToWorkspace?aWorkspaceId=7", {"Sample:901"})
        ' The sample first lands in the inactive workspace 7. After TransferEntities with an empty
        ' list for workspace 7, it reports no workspace.
        Host.Json("Workspace/TransferEntities?aWorkspace=7", New String() {})
        Assert.Equal(JTokenType.Null, Host.Json("Sample/GetSample?id=901")("Workspace").Type)
    End Sub

    <Fact>
    Public Sub ShowsAccessRightsOfObjects()
        ' Each right is rendered as profile id followed by right letter. For example, profile 1
        ' with W gives "1W".
        Dim lRights = Function(aPath As String) Host.Json("AccessRight/" & aPath).Select(Function(r) r("UserProfile").ToString() & r("AccessRight").ToString()).ToArray()
        Assert.Equal({"1W", "2R"}, lRights("GetSampleAccessRights?aSampleId=1"))
        Assert.Equal({"1R"}, lRights("GetParameterAccessRights?aSampleId=1&aParameterGroup=2&aParameterGroupNode=1&aParameter=3&aParameterNode=1"))
        Assert.Equal({"2R"}, lRights("GetMethodAccessRights?aSampleId=1&aParameterGroup=2&aParameterGroupNode=1&aParameter=3&aParameterNode=1&aMethod=4&aMethodNode=1"))
        Assert.Equal({"2W"}, lRights("GetInfoCardAccessRights?aParentId=1&aInfoCardId=5&aInfoCardNodeNumber=1&aParentType=SC"))
        Assert.Equal({"1W"}, lRights("GetSpecificationAccessRights?aId=40&aVersion=2"))
        Assert.Equal({"1R"}, lRights("GetParameterProfileAccessRights?aParameterProfileId=7&aVersion=1&aContext=2&aContextKey1=A&aContextKey2=&aContextKey3=&aContextKey4=&aContextKey5="))
        For Each lPath In {"GetPlateAccessRights?aPlateId=1", "GetWorkflowAccessRights?aWorkflowId=1", "GetRequestAccessRights?aRequestId=100", "GetSchedulerAccessRights?aSchedulerId=1",
                           "GetParameterGroupAccessRights?aSampleId=1&aParameterGroup=20&aParameterGroupNode=1", "GetSpecificationInfoCardAccessRights?aParentId=500&aParentVersion=1&aInfoCardId=60&aInfoCardNodeNumber=1",
                           "GetInfoCardAccessRights?aParentId=100&aInfoCardId=5&aInfoCardNodeNumber=1&aParentType=RQ", "GetInfoCardAccessRights?aParentId=1&aInfoCardId=5&aInfoCardNodeNumber=1&aParentType=WS",
                           "GetInfoCardAccessRights?aParentId=7200&aInfoCardId=601&aInfoCardNodeNumber=1&aParentType=PL", "GetInfoCardAccessRights?aParentId=1&aInfoCardId=5&aInfoCardNodeNumber=1&aParentType=WF",
                           "GetSampleTypeAccessRights?aSampleTypeId=10&aVersion=1", "GetSchedulerTemplateAccessRights?aSchedulerTemplateId=2&aVersion=1", "GetWorksheetTypeAccessRights?aWorksheetTypeId=1&aVersion=1",
                           "GetPlateTypeAccessRights?aPlateTypeId=1&aVersion=1", "GetWorkflowTemplateAccessRights?aWorkflowTemplateId=1&aVersion=1", "GetRequestTemplateAccessRights?aRequestTemplateId=60&aVersion=1",
                           "GetDocumentAccessRights?aDocumentId=1510&aDocumentVersion=2"}
            ' Every one of these objects is readable by profile 2 only.
            Assert.Equal({"2R"}, lRights(lPath))
        Next
        ' Version 1 of document 1510 has no rights, while version 2 has profile 2 read.
        Assert.Empty(lRights("GetDocumentAccessRights?aDocumentId=1510&aDocumentVersion=1"))
        ' An info card parent type other than SC, RQ, WS, PL or WF gives a null body.
        Assert.Equal(JTokenType.Null, Host.Json("AccessRight/GetInfoCardAccessRights?aParentId=1&aInfoCardId=5&aInfoCardNodeNumber=1&aParentType=XX").Type)
    End Sub

    <Fact>
    Public Sub OpensAndCustomisesOwnLaunchpad()
        ' The preference is reset to 0 first, so the test starts from the assigned launchpad
        ' whatever earlier tests left behind.
        Host.Json("Launchpad/SetLaunchpadPref?id=0", "")
        Assert.Equal(1, Host.Json("Launchpad/GetLaunchpadAssigned").Value(Of Decimal))
        Assert.Equal({"11", "12"}, Ids(Host.Json("Launchpad/GetLaunchpad")("Widgets")))
        Assert.Equal({"11"}, Ids(Host.Json("Launchpad/GetSidePanelWidgets?id=1")))
        ' The answer is keyed by widget id as text, so "12" picks the second shortcut.
        Assert.Equal("MySamples", Host.Json("Launchpad/GetShortcutsAdditionalProperties?ids=11&ids=12")("12")("Task").ToString())
        Host.Json("Launchpad/SetActiveLaunchpad?id=2", "")
        Assert.Equal("Quality", Host.Json("Launchpad/GetLaunchpad")("Description").ToString())
        Host.Json("Launchpad/SaveTaskShortcutWidget", New With {.Launchpad = 2, .Title = "My requests", .Task = "MyRequests", .TaskType = "Request"})
        ' Single requires the shortcut just saved to be launchpad 2's only widget.
        Dim lWidget = Host.Json("Launchpad/GetLaunchpadById?id=2")("Widgets").Single()
        ' The widget read back is posted whole to delete it.
        Host.Json("Launchpad/DeleteWidget", lWidget)
        Dim lQuality = Host.Json("Launchpad/GetLaunchpadById?id=2")
        Assert.Empty(lQuality("Widgets"))
        lQuality("Description") = "Quality control"
        ' The same object serves as entity and original.
        Host.Json("Launchpad/Submit", {New With {.Entity = lQuality, .OriginalEntity = lQuality}})
        Assert.Equal("Quality control", Host.Json("Launchpad/GetLaunchpadById?id=2")("Description").ToString())
        ' The personal launchpad opens once the preference asks for it.
        Host.Json("Launchpad/CreateCustomLaunchpad", New With {.Description = "Mine", .Widgets = {New With {.Title = "Notes", .SidePanel = True}}})
        Dim lPersonal = Host.Json("Launchpad/GetLaunchpadPersonal").Value(Of Decimal)
        Assert.Equal({"Notes"}, Host.Json($"Launchpad/GetSidePanelWidgets?id={lPersonal}").Select(Function(w) w("Title").ToString()))
        ' With the preference still 0, the active launchpad stays Quality control even though a
        ' personal one exists.
        Assert.Equal("Quality control", Host.Json("Launchpad/GetLaunchpad")("Description").ToString())
        Host.Json("Launchpad/SetLaunchpadPref?id=1", "")
        Assert.Equal(1, Host.Json("Launchpad/GetLaunchpadPref").Value(Of Integer))
        ' Preference 1 switches GetLaunchpad to the personal launchpad.
        Assert.Equal("Mine", Host.Json("Launchpad/GetLaunchpad")("Description").ToString())
        Host.Json("Launchpad/DiscardCustomLaunchpad", "")
        ' After the discard, the personal id reads 0.
        Assert.Equal(0, Host.Json("Launchpad/GetLaunchpadPersonal").Value(Of Decimal))
        ' The preference is restored to 0 so later tests see the default.
        Host.Json("Launchpad/SetLaunchpadPref?id=0", "")
    End Sub

    <Fact>
    Public Sub ManagesGlobalLaunchpads()
        ' The new global launchpad's Id comes back in the answer.
        Dim lId = Host.Json("Launchpad/CreateGlobalLaunchpad", New With {.Description = "Pilot plant", .Widgets = {New With {.Title = "Samples"}}})("Id").Value(Of Decimal)
        Assert.Contains(lId.ToString(), Ids(Host.Json("Launchpad/GetGlobalLaunchpads")))
        ' A new widget placed before the existing one.
        Dim lPilot = Host.Json($"Launchpad/GetLaunchpadById?id={lId}")
        ' AddFirst inserts a widget with only a Title before the existing one. After submit the
        ' launchpad holds two widgets.
        CType(lPilot("Widgets"), JArray).AddFirst(New JObject From {{"Title", "Notes"}})
        Host.Json("Launchpad/Submit", {New With {.Entity = lPilot, .OriginalEntity = lPilot}})
        Assert.Equal(2, Host.Json($"Launchpad/GetLaunchpadById?id={lId}")("Widgets").Count())
        ' Assigned lists user ids. After this call the current user's assigned launchpad is the
        ' new one.
        Host.Json($"Launchpad/SetAssignedUsLp?id={lId}", New With {.Assigned = {1, 2}})
        Assert.Equal(lId, Host.Json("Launchpad/GetLaunchpadAssigned").Value(Of Decimal))
        ' The body lists the users whose preference is set, and the query gives the value. The
        ' next call sets it back to 0.
        Host.Json("Launchpad/SetLaunchpadUsPref?id=1", {2})
        Assert.Equal(1, Host.Json("Launchpad/GetLaunchpadPref").Value(Of Integer))
        Host.Json("Launchpad/SetLaunchpadUsPref?id=0", {2})
        ' User 1 left with no launchpad, user 3 who has none.
        Host.Json($"Launchpad/SetAssignedUsLp?id={lId}", New With {.Unassigned = {1, 3}})
        ' Discarding a launchpad unassigns it.
        Host.Json($"Launchpad/DiscardGlobalLaunchpad?id={lId}", "")
        Assert.DoesNotContain(lId.ToString(), Ids(Host.Json("Launchpad/GetGlobalLaunchpads")))
        ' Discarding left the current user with no assigned launchpad, so it reads 0.
        Assert.Equal(0, Host.Json("Launchpad/GetLaunchpadAssigned").Value(Of Decimal))
        ' User 2 is handed launchpad 1 again, which is the assignment the own-launchpad test
        ' expects.
        Host.Json("Launchpad/SetAssignedUsLp?id=1", New With {.Assigned = {2}})
        ' System launchpads (ids from 1000000) cannot be discarded.
        Assert.Equal(HttpStatusCode.Forbidden, Host.Send("Launchpad/DiscardGlobalLaunchpad?id=1000000", "").Status)
    End Sub
End Class
