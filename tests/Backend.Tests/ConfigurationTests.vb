Imports Newtonsoft.Json.Linq
Imports Xunit

' B1: configuration, time zones, units, licences and the solver through the running app.
<Collection("Backend")>
Public Class ConfigurationTests
    ''' <summary>
    ''' Handed in by xUnit as the "Backend" collection fixture, the same instance the other test
    ''' classes of that collection get.
    ''' </summary>
    Private ReadOnly Host As BackendHost
    Public Sub New(aHost As BackendHost)
        Host = aHost
    End Sub

    <Fact>
    Public Sub ListsTheDatabasesLessTheHiddenOnes()
        ' Compared as an exact ordered array, so an extra database or a change of order fails the
        ' test.
        Assert.Equal({"LIMS", "LIMS_TEST"}, Host.Json("Configuration/GetDatabases").ToObject(Of String()))
    End Sub

    <Fact>
    Public Sub ReportsTheVersions()
        ' Both version strings are compared exactly as the app reports them.
        Assert.Equal("9.1.0.0.3.0", Host.Json("Configuration/GetVersion").ToString())
        Assert.Equal("901.0.300.11", Host.Json("Configuration/GetFileVersion").ToString())
    End Sub

    <Fact>
    Public Sub SavesAndReadsLanguageAndCulturePreferences()
        ' This read has to come before the saves below: it checks the default value, which they
        ' replace.
        Assert.Equal("en-US", Host.Json("Configuration/GetApplicationLanguage").ToString())
        Host.Json("Configuration/SaveApplicationLanguage", "de-DE")
        Host.Json("Configuration/SaveApplicationCulture", "de-AT")
        ' Unlike the two saves above, which send a bare string, the data language goes as an
        ' object with an Id.
        Host.Json("Configuration/SaveDataLanguage", New With {.Id = "de"})
        Assert.Equal("de-DE", Host.Json("Configuration/GetApplicationLanguage").ToString())
        Assert.Equal("de-AT", Host.Json("Configuration/GetApplicationCulture").ToString())
        ' The saved data language is read back as a user preference and gives only the Id "de".
        Assert.Equal("de", Host.Json("Configuration/GetUserPreference/DataLanguage").ToString())
        ' The list of data languages stays en then de after the save.
        Assert.Equal({"en", "de"}, Host.Json("Configuration/GetDataLanguages").Select(Function(l) l("Id").ToString()))
    End Sub

    <Fact>
    Public Sub IdentifiesTheUserAndTheirAccessRights()
        Assert.Equal("lims", Host.Json("Configuration/GetCurrentUser").ToString())
        Assert.Equal("Lab Manager", Host.Json("Configuration/GetCurrentUsername").ToString())
        ' Six functional access rights are expected for the signed-in user.
        Assert.Equal(6, Host.Json("Configuration/GetUserFars").Count())
        ' A single right is looked up by application and feature; for samples the user may create
        ' but not delete.
        Dim lFar = Host.Json("Configuration/GetUserFAR?application=InterLimsClient&feature=Sample")
        Assert.True(lFar("Create").Value(Of Boolean))
        Assert.False(lFar("Delete").Value(Of Boolean))
    End Sub

    <Fact>
    Public Sub ReadsUserPreferencesAndSettings()
        ' The two plain reads give 50, while the read for object SampleGrid of type Sample gives
        ' 25 for the same preference name.
        Assert.Equal("50", Host.Json("Configuration/GetUserPreference/GridPageSize").ToString())
        Assert.Equal("50", Host.Json("Configuration/GetUserPreferenceByPrefName/GridPageSize").ToString())
        Assert.Equal("25", Host.Json("Configuration/GetUserPreferenceByPrefNameAndApplicableObject/GridPageSize?type=Sample&obj=SampleGrid").ToString())
        ' With a task type and a task the preference comes back as a list; only the first entry's
        ' Value is checked.
        Assert.Equal("RC", Host.Json("Configuration/GetUserPreference/scCreatePg?taskType=1&task=42")(0)("Value").ToString())
        ' Spec set levels come as key-value pairs, flattened to "Key:Value" and expected in the
        ' order of keys 1 and 2.
        Assert.Equal({"1:Target", "2:Limit"}, Host.Json("Configuration/GetSpecSetLevels").Select(Function(l) $"{l("Key")}:{l("Value")}"))
    End Sub

    <Fact>
    Public Sub ChoosesATimeZone()
        ' The zone list must offer the IANA id Europe/Berlin.
        Assert.Contains(Host.Json("TimeZone/AvailableTimeZones"), Function(z) z("TimeZoneId").ToString() = "Europe/Berlin")
        Dim lZone = Host.Json("TimeZone/CorrespondentWindowsTimeZone?aIanaId=Europe/Berlin")
        Assert.Equal("W. Europe Standard Time", lZone("Id").ToString())
        ' Summer time of more than one year: the zone keeps its rules.
        Assert.True(lZone("AdjustmentRules").Count(Function(r) r("DaylightDelta").ToString() = "01:00:00") > 1)
    End Sub

    <Fact>
    Public Sub BrowsesAndEditsUnits()
        ' A new empty unit has no Id yet, so reading it as Decimal? gives Nothing.
        Assert.Null(Host.Json("Unit/GetEmpty")("Id").Value(Of Decimal?))
        ' An OriginalEntity with Id 0 and an Entity without Id submit a new unit; the Id the
        ' server gives comes back in the first answer's Entity.
        Dim lSaved = Host.Json("Unit/Submit", {New With {.Entity = New With {.ShortDescription = "mg/kg"}, .OriginalEntity = New With {.Id = 0}}})(0)("Entity")
        Dim lId = lSaved("Id").Value(Of Decimal)
        Assert.Equal("mg/kg", Host.Json($"Unit/GetFull/{lId}")("ShortDescription").ToString())
        ' Single fails if the OData $filter finds more than one unit named mg/kg, as it would if
        ' one existed before this test; the one found must carry the new Id.
        Assert.Equal(lId, Host.Json("Unit/GetHeaders?$filter=ShortDescription eq 'mg/kg'").Single()("Id").Value(Of Decimal))
    End Sub

    <Fact>
    Public Sub ShowsLicencesAndTheOwner()
        ' Exactly one licence is expected.
        Assert.Equal("InterLimsClient", Host.Json("License/GetLicenses").Single()("Description").ToString())
        Dim lOwner = Host.Json("License/GetOwner")
        ' The owner comes as a key-value pair, the user name as Key and a flag as Value.
        Assert.Equal("lims", lOwner("Key").ToString())
        Assert.True(lOwner("Value").Value(Of Boolean))
    End Sub

    <Fact>
    Public Sub TellsWhetherTheSolverIsInstalled()
        ' The solver is expected to be absent where these tests run.
        Assert.False(Host.Json("Solver/IsSolverInstalled").Value(Of Boolean))
    End Sub
End Class
