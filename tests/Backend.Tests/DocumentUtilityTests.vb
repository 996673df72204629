Imports System.IO
Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

' B15: documents, images, utilities, reports, e-mail and history through the running app.
<Collection("Backend")>
Public Class DocumentUtilityTests
    ''' <summary>
    ''' Passed in by xUnit through the Backend collection, so these tests share one started backend
    ''' and its seeded documents.
    ''' </summary>
    Private ReadOnly Host As BackendHost
    Public Sub New(aHost As BackendHost)
        Host = aHost
    End Sub

    <Fact>
    Public Sub ListsAndLooksUpReports()
        Assert.Equal("Sample report", Host.Json("Report/GetReport?id=1")("Description").ToString())
        ' Both seeded reports come back when no type or task is given.
        Assert.Equal(2, Host.Json("Report/GetReports").Count())
        ' Filtering by type Request and task 7 narrows the two reports to one.
        Assert.Equal({"Request report"}, Host.Json("Report/GetReports?type=Request&taskId=7").Select(Function(r) r("Description").ToString()))
    End Sub

    <Fact>
    Public Sub SendsAnEmailToThePickupFolder()
        ' The pickup folder is reached from the test output directory five levels up into the
        ' backend project, so the check depends on the repository layout.
        Dim lFolder = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../003_DralaRiaSuiteBackend/src/App_Data/Mail"))
        ' A fresh subject each run keeps a mail file left over from an earlier run from satisfying
        ' the check.
        Dim lSubject = "Results " & Guid.NewGuid().ToString("N")
        Host.Json("Email/SendEmail", New With {.To = {"lab@example.org"}, .Subject = lSubject, .Body = "Done."})
        ' Each pickup file is read as text and must carry both the Subject and the To header
        ' lines; any file in the folder may match.
        Assert.Contains(Directory.GetFiles(lFolder), Function(f) File.ReadAllText(f).Contains("Subject: " & lSubject) AndAlso File.ReadAllText(f).Contains("To: lab@example.org"))
        ' A mail without recipients must not be answered with 200.
        Assert.NotEqual(HttpStatusCode.OK, Host.Send("Email/SendEmail", New With {.Subject = "Nobody"}).Status)
    End Sub

    <Fact>
    Public Sub ShowsTheChangeHistoryOfAnObject()
        Dim lQuery = "?objectId=5&objectVersion=1&objectType=Document"
        ' Unmerged history for document 5 version 1 holds one entry, Approved.
        Assert.Equal({"Approved"}, Host.Json($"History/GetHistory{lQuery}&isMerged=false&$top=10").Select(Function(h) h("Comment").ToString()))
        ' Merged history has two entries, counted on the next line, and the first one is Renamed.
        Assert.Equal({"Renamed"}, Host.Json($"History/GetHistory{lQuery}&isMerged=true&$top=1").Select(Function(h) h("Comment").ToString()))
        Assert.Equal("2", Host.Json($"History/GetHistoryCount{lQuery}&isMerged=true").ToString())
        ' Adding a context key that matches nothing brings the merged count to 0.
        Assert.Equal("0", Host.Json($"History/GetHistoryCount{lQuery}&isMerged=true&contextKeys=Other").ToString())
        Assert.Equal("SOP weighing", Host.Json("History/GetHistoryDetails", New With {.Id = 902})(0)("NewValue").ToString())
    End Sub

    <Fact>
    Public Sub FetchesImagesByLink()
        ' The links include a duplicate and a malformed one.
        Dim lImages = Host.Json("Image/GetImages", New With {.ImageLinks = {"5#1", "5#1", "bad"}})
        ' The answer is an object keyed by link with a single key, so the duplicate collapses and
        ' "bad" is left out.
        Assert.Equal({"5#1"}, lImages.Children(Of JProperty)().Select(Function(p) p.Name))
        Assert.Equal("SGVsbG8=", lImages("5#1").ToString())
        ' GetImage answers a pair whose Item2 holds the same content as the map entry.
        Assert.Equal("SGVsbG8=", Host.Json("Image/GetImage", New With {.ImageLink = "5#1"})("Item2").ToString())
    End Sub

    <Fact>
    Public Sub SuppliesLookupListsAndPreferences()
        Assert.Equal({"LossOnDrying"}, Host.Json("Utilities/GetCustomFunctions?objecttype=MethodCell").Select(Function(f) f("Id").ToString()))
        ' The blank first value is an empty id placed before the one generic function.
        Assert.Equal({"", "CancelSampleMethod"}, Host.Json("Utilities/GetCustomFunctionsByType?aCustomFunctionType=Generic&aInsertBlankFirstValue=true").Select(Function(f) f("Id").ToString()))
        Assert.Contains("kg", Host.Json("Utilities/GetUnits").ToObject(Of String()))
        ' With a specification and location, the units come under a Units property, kg then h.
        Assert.Equal({"kg", "h"}, Host.Json("Utilities/GetUnits?aSpecificationId=90&aLocationId=30")("Units").ToObject(Of String()))
        Assert.Equal({"h"}, Host.Json("Utilities/GetTimeBasedUnits").ToObject(Of String()))
        Assert.Equal(2, Host.Json("Utilities/GetBomUsages").Count())
        ' The mapping is keyed by the text "0", not by a number.
        Assert.Equal("Sample", Host.Json("Utilities/GetObjectTypesMapping")("0")("Name").ToString())
        Assert.True(Host.Json("Utilities/GetAllowAnyPreference").Value(Of Boolean))
    End Sub

    <Fact>
    Public Sub ValidatesADescriptionAndAQuery()
        Dim lValidated = Host.Json("Utilities/ValidateDescription?objecttype=Sample&shortdescription=C1&description=Cheese")
        ' The description matches an existing sample while the short description does not.
        Assert.True(lValidated("IsSameDescription").Value(Of Boolean))
        Assert.False(lValidated("IsSameShortDescription").Value(Of Boolean))
        Assert.Equal(HttpStatusCode.OK, Host.Send("Utilities/ValidateQuery", "select Id from Sample").Status)
        ' A select passes validation; a delete does not.
        Assert.NotEqual(HttpStatusCode.OK, Host.Send("Utilities/ValidateQuery", "delete from Sample").Status)
    End Sub

    <Fact>
    Public Sub DownloadsTheServerLog()
        ' The empty string body is sent only to make the call; the answer is the log folder, which
        ' must hold backend.log.
        Dim lFolder = Host.Json("Utilities/ExtractLogDirectory", "").ToString()
        Assert.True(File.Exists(Path.Combine(lFolder, "backend.log")), lFolder)
        ' The start date is today in yyyy-MM-dd, and the end date is sent as the literal text
        ' Nothing.
        Dim lZip = Host.Send($"Utilities/DownloadCurrentLog?relativeLog=backend&startSelectedDate={Date.Today:yyyy-MM-dd}&endSelectedDate=Nothing")
        Assert.Equal(HttpStatusCode.OK, lZip.Status)
        ' Zip archives begin with the bytes PK, so the log arrives packed.
        Assert.StartsWith("PK", lZip.Body)
    End Sub

    <Fact>
    Public Sub ExportsASpreadsheetToPdf()
        Dim lPdf = Host.Send("Utilities/ConvertToPDF", New With {.Title = "Grid", .Rows = {({"a", "b"})}}).Body
        ' The body must start with a PDF 1.4 header.
        Assert.StartsWith("%PDF-1.4", lPdf)
        ' Tj is the PDF text-showing operator, so the title has to appear as plain text in the
        ' page content.
        Assert.Contains("(Grid) Tj", lPdf)
    End Sub

    ''' <summary>
    ''' Builds a multipart upload: an optional fileSize part, then the text as a text/plain part
    ''' named file carrying the given file name.
    ''' </summary>
    Private Shared Function Upload(aName As String, aText As String, Optional aField As String = Nothing) As Http.MultipartFormDataContent
        Upload = New Http.MultipartFormDataContent()
        ' The fileSize part is added only when a value is given.
        If aField IsNot Nothing Then Upload.Add(New Http.StringContent(aField), "fileSize")
        Dim lFile As New Http.ByteArrayContent(Text.Encoding.UTF8.GetBytes(aText))
        lFile.Headers.ContentType = New Http.Headers.MediaTypeHeaderValue("text/plain")
        Upload.Add(lFile, "file", aName)
    End Function

    <Fact>
    Public Sub ListsAndUploadsFilesInTheDocumentsFolder()
        Dim lName = $"up-{Guid.NewGuid():N}.txt"
        ' A unique name keeps earlier runs from clashing; the first answer row gives the stored
        ' file name back.
        Assert.Equal(lName, Host.Json("Document/PostFileFromParameter", Upload(lName, "hello", "1"))(0)("FileName").ToString())
        Assert.Contains(Host.Json("Document/GetFileList"), Function(f) f("FileName").ToString() = lName)
        ' Uploading the same name again is refused with an "already exists" message.
        Assert.Contains("already exists", Host.Send("Document/PostFileFromParameter", Upload(lName, "hello", "1")).Body)
    End Sub

    <Fact>
    Public Sub LooksUpDocumentAndFileTypes()
        ' A Sample allows two document types, in this order.
        Assert.Equal({"GeneralDocs", "SOP"}, Host.Json("Document/GetDocumentTypesBasedOnObjectType?objectType=Sample").Select(Function(t) t("Description").ToString()))
        ' Document type 2 accepts one file type, pdf.
        Assert.Equal("pdf", Host.Json("Document/GetFileTypesBasedOnDocumentType/2").Single()("Extension").ToString())
    End Sub

    <Fact>
    Public Sub SearchesListsAndCountsDocuments()
        Dim lFilter = "filter[0].Field=DocumentType&filter[0].Value=1&expression=balance"
        ' $includeCount adds a Count beside the Value page; one document of type 1 matches
        ' balance.
        Dim lPage = Host.Json($"Document/GetDocuments?{lFilter}&$top=5&$includeCount=true")
        Assert.Equal(1, lPage("Count").Value(Of Integer))
        ' The Count endpoint takes the same filter and query with an empty body and must agree
        ' with the page count.
        Assert.Equal("1", Host.Json($"Document/Count?{lFilter}", "").ToString())
        Assert.Equal("Balance manual.txt", Host.Json($"Document/GetDocumentHeaders?{lFilter}&$top=5")("Value")(0)("Description").ToString())
        ' The GeneralDocs headers include document 1510.
        Assert.Contains(Host.Json("Document/GetHeadersByDocumentType?aDocumentTypeDescription=GeneralDocs"), Function(d) d("Id").Value(Of Integer) = 1510)
        ' Asking for two file names gives two rows, one per name asked.
        Assert.Equal(2, Host.Json("Document/GetExistingFiles?aFileNames=manual.txt&aFileNames=none.txt").Count())
        ' Info field 51 version 1 has document 1510 attached.
        Assert.Equal("1510", Host.Json("Document/GetDocumentsOf?id=51&version=1&objectType=InfoField").Single()("Id").ToString())
        ' The phantom of document 1510 is at version 2.
        Assert.Equal("2", Host.Json("Document/GetPhantomDocuments?ids=1510").Single()("Version").ToString())
    End Sub

    <Fact>
    Public Sub ReadsVersionsAndEditsADocument()
        Assert.Equal("Balance manual.txt", Host.Json("Document/GetDocument?id=1510&version=1")("Description").ToString())
        ' Version -1 resolves to 2, the highest of the versions listed two lines further on.
        Assert.Equal("2", Host.Json("Document/GetAssignedDocument?id=1510&version=-1")("Version").ToString())
        Assert.Equal("2", Host.Json("Document/GetEditableVersion/1510")("Version").ToString())
        Assert.Equal({1D, 2D}, Host.Json("Document/GetDocumentVersions/1510").ToObject(Of Decimal()))
        Assert.Equal("2", Host.Json("Document/GetPhantomDocumentVersion/1510").ToString())
        ' Document 5 version 1 yields version 2, which the Submit below then edits.
        Dim lNew = Host.Json("Document/CreateNewVersion?id=5&version=1")
        Assert.Equal("2", lNew("Version").ToString())
        ' OriginalEntity carries only Id and Version, enough to identify the row being changed.
        Host.Json("Document/Submit", {New With {.Entity = New With {.Id = 5, .Version = 2, .Description = "SOP weighing 2"}, .OriginalEntity = New With {.Id = 5, .Version = 2}}})
        Dim lSaved = Host.Json("Document/GetDocument?id=5&version=2")
        Assert.Equal("SOP weighing 2", lSaved("Description").ToString())
        ' The content of version 1 is carried into version 2 even though Submit sent none.
        Assert.Equal("SGVsbG8=", lSaved("Data").ToString())
    End Sub

    <Fact>
    Public Sub DownloadsDocumentContent()
        ' Send answers a status and body pair, so one tuple compare checks both; the third
        ' argument is Client-TimeZone.
        Dim lAnswer = Host.Send("Document/GetDocumentData?id=1510&version=1&aDatabase=LIMS&aTimeZoneId=UTC", Nothing, "Client-TimeZone")
        Assert.Equal((HttpStatusCode.OK, "manual"), lAnswer)
        ' Each route reaches document 1510 through a different owner, and every one must give the
        ' same content.
        For Each lPath In {"DownloadDocumentFromInfoField?id=1510&aDocVersion=1&aRootType=Sample&aRootId=1&aInfoCard=5&aInfoCardNodeNumber=1&aInfoField=51&aInfoFieldNodeNumber=1",
                           "DownloadDocumentFromInfoFieldDefinition?id=1510&aDocVersion=1&aInfoProfileId=1&aInfoProfileVersion=1&aInfoFieldDefId=1&aInfoFieldDefVersion=1&aSequence=1",
                           "DownloadDocumentFromMeCell?id=1510&aDocVersion=1&aSampleId=1&aParameterGroupId=1&aParameterGroupNode=1&aParameterId=1&aParameterNode=1&aMethodId=1&aMethodNode=1&aCellId=1",
                           "DownloadDocumentFromMeCellPreview?id=1510&aDocVersion=1&aMethodDefId=1&aMethodDefVersion=1&aCellId=1"}
            Assert.Equal((HttpStatusCode.OK, "manual"), Host.Send($"Document/{lPath}&aDatabase=LIMS"))
        Next
        Assert.Equal((HttpStatusCode.OK, "manual"), Host.Send("Document/GetDocumentDataFromFile?id=1510&aVersion=1&aDatabase=LIMS&aTimeZoneId=UTC", Nothing, "Client-TimeZone"))
    End Sub

    <Fact>
    Public Sub UploadsDocumentFiles()
        ' PostFile answers the new document with its Name and Id.
        Dim lDocument = Host.Json("Document/PostFile?Database=LIMS", Upload("notes.txt", "notes"))
        Assert.Equal("notes.txt", lDocument("Name").ToString())
        ' The stored content reads back exactly as uploaded.
        Assert.Equal("notes", Host.Send($"Document/GetDocumentData?id={lDocument("Id")}&version=1&aDatabase=LIMS&aIncludeFileExtension=true", Nothing, "Client-TimeZone").Body)
        ' Updating replaces the file on the same id and version 1, and the name follows the new
        ' file.
        Host.Json($"Document/PostFileForUpdate?id={lDocument("Id")}&version=1&Database=LIMS", Upload("notes2.txt", "changed"))
        Assert.Equal("notes2.txt", Host.Json($"Document/GetDocument?id={lDocument("Id")}&version=1")("Name").ToString())
        ' The content type of the upload comes back as the ToolTip.
        Assert.Equal("text/plain", Host.Json("Document/PostFileFromIC", Upload("ic.txt", "ic"))("ToolTip").ToString())
        ' Uploads from a competence are filed as document type 3.
        Assert.Equal("3", Host.Json("Document/PostFileFromCompetence", Upload("c.txt", "c"))("DocumentType").ToString())
        ' The SOP route rejects the txt extension that the other upload routes accept.
        Assert.Contains("Extension 'txt' is not supported", Host.Send("Document/PostFileFromSOP", Upload("sop.txt", "sop")).Body)
        ' A 2000-character file exceeds the maximum size; only the message text is checked, not
        ' the status.
        Assert.Contains("exceeds the maximum", Host.Send("Document/PostFile?Database=LIMS", Upload("big.txt", New String("x"c, 2000))).Body)
    End Sub
End Class
