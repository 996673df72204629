Imports DralaRiaSuiteBackend
Imports System.IO
Imports System.Net
Imports System.Net.Http.Headers
Imports System.Web.Http
Imports Microsoft.Web.Http.Data
Imports Newtonsoft.Json

Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.BusinessLayer.EF.Helpers
Imports RnD.Common.Enums
Imports System.Net.Http
Imports RnD.Common
Imports RnD.Common.Exceptions
Imports System.Net.Http.Formatting
Imports RnDSuiteBackend.Filters
Imports System.Configuration
Imports System.Web.Http.OData.Query
Imports RnD.Common.Serialization
Imports RnD.BusinessLayer.Interfaces.Documents
Imports RnD.BusinessLayer.Interfaces
Namespace Global.RnDSuiteBackend.Controllers
  ''' <summary>
  ''' Web API controller for documents. Query endpoints hand their arguments to the unit of work's
  ''' Document repository. Download endpoints build an in-memory response from a stored version and
  ''' record the download before committing. Upload endpoints read multipart bodies, check each
  ''' file's extension and size against a document type, and then either store the bytes through
  ''' CreateNewDocument or write them into the configured documents folder. A private pair of
  ''' LoopNodes overloads builds folder trees, one as FolderJson objects and one as XML.
  ''' </summary>
  Public Class DocumentController
    Inherits BaseController

    ''' <summary>
    ''' Shared by CreateRootNode and the XML overload of LoopNodes, which create every element
    ''' through it. An XmlDocument holds only one document element, so CreateRootNode can append its
    ''' root once per controller instance.
    ''' </summary>
    Private xmlDoc As New Xml.XmlDocument
    ''' <summary>
    ''' Root element created by CreateRootNode; the XML tree is attached below it.
    ''' </summary>
    Private oElmntRoot As Xml.XmlElement

    ''' <summary>
    ''' Filled by CreateFolderRootNode; stays Nothing until that method runs.
    ''' </summary>
    Private mFolderRoot As FolderJson
    ''' <summary>
    ''' Builds the FolderJson tree for a fixed directory by recursing through the FolderJson
    ''' overload of LoopNodes. Only the root gets a Path; nested folders get only a Text name.
    ''' </summary>
    Private Sub CreateFolderRootNode()
      Dim strPath As String = "E:\Selrelia\breezePOC\packages\AutoMapper.2.2.0"
      ' The root is marked hasChildren True before any directory is read. Nested folders get that
      ' flag only when a subdirectory is found.
      mFolderRoot = New FolderJson With {.Path = strPath, .Text = "RootFolder", .hasChildren = True}
      LoopNodes(mFolderRoot, strPath)

    End Sub
    ''' <summary>
    ''' XML counterpart of CreateFolderRootNode. The root element carries the scanned path as its
    ''' label, and the overload that takes an XmlElement fills in the tree.
    ''' </summary>
    Private Sub CreateRootNode()
      Dim strPath As String = "E:\Selrelia\breezePOC\packages\AutoMapper.2.2.0"

      ' The element is created through xmlDoc so it belongs to that document and can be appended
      ' to it.
      oElmntRoot = xmlDoc.CreateElement("myRoot")
      oElmntRoot.SetAttribute("label", strPath)
      oElmntRoot.SetAttribute("description", "This is the root folder")
      xmlDoc.AppendChild(oElmntRoot)


      LoopNodes(oElmntRoot, strPath)


    End Sub

    ''' <summary>
    ''' Depth-first walk of strPath. All subdirectories are visited, and fully built recursively,
    ''' before the files of the current directory are added. ChildFolders and ChildFiles are added
    ''' to without being created here, so a new FolderJson must already hold usable collections.
    ''' Recursion depth equals the directory depth on disk.
    ''' </summary>
    Private Sub LoopNodes(aRoot As FolderJson, strPath As String)

      ' A trailing separator is appended to the path before DirectoryInfo reads it. GetDirectories
      ' and GetFiles list only the immediate entries, and recursion covers the deeper levels.
      Dim oDir As New IO.DirectoryInfo(strPath + "\")

      For Each iDir As IO.DirectoryInfo In oDir.GetDirectories
        ' A nested folder gets only its name. Its full path exists only as the strPath passed to
        ' the recursive call.
        Dim lFolder As New FolderJson
        lFolder.Text = iDir.Name
        aRoot.ChildFolders.Add(lFolder)
        ' hasChildren is set only when a subdirectory exists. A folder that holds only files keeps
        ' whatever default FolderJson gives it.
        aRoot.hasChildren = True
        'Create a recurive call here
        LoopNodes(lFolder, strPath + "\" + iDir.Name + "")

      Next

      ' Files are added after all subfolders are done.
      For Each ifile As IO.FileInfo In oDir.GetFiles
        Dim lFile As New FileJson
        lFile.Text = ifile.Name
        ' Path is the containing directory, not the file's full path. For strPath "X\a" and file
        ' "b.txt", Path is "X\a" and Text is "b.txt".
        lFile.Path = strPath
        aRoot.ChildFiles.Add(lFile)

      Next

    End Sub
    ''' <summary>
    ''' Same walk as the FolderJson overload, but it builds "folder" and "file" elements under
    ''' oElmntParent. Each element is created by the shared xmlDoc, so this must run after xmlDoc
    ''' exists, which is always true for the field initializer.
    ''' </summary>
    Private Sub LoopNodes(oElmntParent As Xml.XmlElement, strPath As String)

      Dim oDir As New IO.DirectoryInfo(strPath + "\")
      Dim oFile As Xml.XmlElement
      Dim oChildDir As Xml.XmlElement

      For Each iDir As IO.DirectoryInfo In oDir.GetDirectories
        oChildDir = xmlDoc.CreateElement("folder")
        oChildDir.SetAttribute("label", iDir.Name)

        oElmntParent.AppendChild(oChildDir)

        ' The child path is the parent path plus a backslash and the subdirectory name, so labels
        ' hold only names while the full path exists only on the file elements.
        LoopNodes(oChildDir, strPath + "\" + iDir.Name + "")

      Next

      For Each ifile As IO.FileInfo In oDir.GetFiles
        oFile = xmlDoc.CreateElement("file")
        oFile.SetAttribute("label", ifile.Name)
        ' filePath holds the containing directory, as in the FolderJson overload, not the full
        ' file name.
        oFile.SetAttribute("filePath", strPath)
        ' ifile.Length is a Long and is stored as its decimal text, for example "2048" for a 2 KB
        ' file.
        oFile.SetAttribute("bytesSize", ifile.Length)
        oElmntParent.AppendChild(oFile)

      Next

    End Sub

    ''' <summary>
    ''' Lists the top-level files of the folder named by the DocumentsFolder app setting. Subfolders
    ''' are not searched, because Directory.GetFiles without a search option reads one level only. A
    ''' missing setting returns Nothing rather than an empty list, while a setting that points to a
    ''' nonexistent directory throws.
    ''' </summary>
    <ActionExceptionMessage("GetFileList")>
    Public Function GetFileList() As List(Of Document)
      Dim strDocFolderPath = ConfigurationManager.AppSettings.Get("DocumentsFolder")
      If strDocFolderPath Is Nothing Then
        Return Nothing
      End If

      If Not IO.Directory.Exists(strDocFolderPath) Then
        Throw New Exception(String.Format("The path '{0}' configured for documents in the web.config file does not exist!", strDocFolderPath))
      End If

      ' Each path becomes a Document with the full path, the bare file name and the file system
      ' creation time. Nothing is read from the database here.
      Return IO.Directory.GetFiles(strDocFolderPath).Select(Function(lFile)
                                                              Return New Document With {.FullPath = lFile,
                                                                      .FileName = IO.Path.GetFileName(lFile),
                            .CreationDate = IO.File.GetCreationTime(lFile)}

                                                            End Function).ToList
    End Function

    ''' <summary>
    ''' Returns the repository's IQueryable without executing it here, so the query runs when the
    ''' response is serialized.
    ''' </summary>
    <ActionExceptionMessage("GetDocumentTypesBasedOnObjectType")>
    Public Function GetDocumentTypesBasedOnObjectType(ByVal objectType As ObjectType) As IQueryable(Of DocumentTypeDTO)
      Dim uow = CreateUnitOfWork()
      Return uow.Document.GetDocumentTypesBasedOnObjectType(objectType)
    End Function


    ''' <summary>
    ''' The id is a document type id; the repository returns the file types allowed for it.
    ''' </summary>
    <ActionExceptionMessage("GetFileTypesBasedOnDocumentType")>
    Public Function GetFileTypesBasedOnDocumentType(ByVal id As Decimal) As IQueryable(Of FileTypeDTO)
      Dim uow = CreateUnitOfWork()
      Return uow.Document.GetFileTypes(id)
    End Function

    ''' <summary>
    ''' filter is converted with ToList directly, so it must not be Nothing.
    ''' </summary>
    <ActionExceptionMessage("GetDocuments")>
    Public Function GetDocuments(<FromUri> ByVal filter() As TaskFilterDTO, <FromUri> ByVal scannedElements() As Decimal, <FromUri> layoutFields As List(Of String), <FromUri> ByVal expression As String) As ODataWrapper(Of DocumentDTO)
      Dim uow = CreateUnitOfWork()
      Dim filters As List(Of TaskFilterDTO) = filter.ToList
      ' OrderBy, Skip, Take and IncludeCount are not parameters of this method; the controller
      ' supplies them to the repository alongside the bound filter arguments.
      Return uow.Document.GetHeaders(filters, layoutFields, OrderBy, Skip, Take, scannedElements, IncludeCount, expression)

    End Function

    ''' <summary>
    ''' Takes the same filter, scanned elements and expression as GetDocuments, but no layout fields
    ''' and no Skip or Take, so the repository counts without paging.
    ''' </summary>
    <ActionExceptionMessage("GetDocuments api has failed! ")>
    Public Function Count(<FromUri> ByVal filter() As TaskFilterDTO, <FromUri> ByVal scannedElements() As Decimal, <FromUri> ByVal expression As String) As Integer
      Dim uow = CreateUnitOfWork()
      Dim filters As List(Of TaskFilterDTO) = filter.ToList
      Return uow.Document.GetCount(filters, OrderBy, scannedElements, expression)
    End Function

    ''' <summary>
    ''' Paged header query. OrderBy, Skip, Take and IncludeCount again come from the controller, not
    ''' from the parameter list.
    ''' </summary>
    <ActionExceptionMessage("GetDocumentHeaders")>
    Public Function GetDocumentHeaders(<FromUri> ByVal filter() As TaskFilterDTO, <FromUri> ByVal expression As String) As ODataWrapper(Of DocumentHeaderDTO)

      Dim uow = CreateUnitOfWork()
      Dim filters As List(Of TaskFilterDTO) = filter.ToList

      Return uow.Document.GetDocumentHeaders(filters, OrderBy, Skip, Take, IncludeCount, expression)

    End Function

    ''' <summary>
    ''' The document type is matched by its description text, not by an id.
    ''' </summary>
    <ActionExceptionMessage("GetHeadersByDocumentType")>
    Public Function GetHeadersByDocumentType(ByVal aDocumentTypeDescription As String) As IQueryable(Of DocumentHeaderDTO)
      Dim uow = CreateUnitOfWork()
      Return uow.Document.GetHeadersByDocumentType(aDocumentTypeDescription)
    End Function

    ''' <summary>
    ''' aFileNames is converted with ToList, so at least an empty array must be bound. The
    ''' repository returns headers for the names it finds.
    ''' </summary>
    <ActionExceptionMessage("GetExistingFile")>
    Public Function GetExistingFiles(<FromUri> ByVal aFileNames As String()) As IQueryable(Of DocumentHeaderDTO)
      Dim uow = CreateUnitOfWork()
      Dim lFileNames As List(Of String) = aFileNames.ToList
      Return uow.Document.GetExistingFiles(lFileNames)
    End Function

    ''' <summary>
    ''' Returns the full DTO for one explicit id and version.
    ''' </summary>
    <ActionExceptionMessage("GetFullDocument")>
    Public Function GetDocument(ByVal id As Decimal, ByVal version As Decimal) As DocumentDTO
      Dim uow = CreateUnitOfWork()
      Return uow.Document.GetFull(id, version)

    End Function
    ''' <summary>
    ''' Streams one stored document's bytes as the response body. A version of -1 selects the
    ''' assigned document through GetAssignedDocument, and any other value loads that exact version.
    ''' Once the content headers are built, the download is recorded against the resolved
    ''' document.Version, never -1, and committed. The body is a MemoryStream over document.Data, so
    ''' it does not depend on the unit of work that Using disposes before the response is sent.
    ''' </summary>
    <ActionExceptionMessage("GetDocumentData")>
    Public Function GetDocumentData(ByVal id As Decimal, ByVal version As Decimal, Optional aDatabase As String = Nothing, Optional aTimeZoneId As String = Nothing, Optional aIncludeFileExtension As Boolean = False, Optional aAttachment As Boolean = True) As HttpResponseMessage

      ' The timezone id is added to the incoming request's headers before the unit of work is
      ' created, so it is already on the request for anything that reads it later in this call.
      Request.Headers.Add(mClientTimezoneIdRequestHeaderIdentifier, aTimeZoneId)

      Dim rsp As New HttpResponseMessage(HttpStatusCode.OK)
      Dim uow = CreateUnitOfWork(aDatabase)

      Using (uow)
        Dim document As DocumentDTO
        If version = -1 Then
          document = uow.Document.GetAssignedDocument(id, version)
        Else
          document = uow.Document.GetFull(id, version)
        End If

        ' Without aIncludeFileExtension, only the text before the first dot is kept.
        ' "report.v2.pdf" becomes "report", not "report.v2".
        Dim lFileName As String = If(aIncludeFileExtension, document.Name, document.Name.Split(".")(0))
        Dim stream As MemoryStream = New MemoryStream(document.Data)

        rsp.Content = New StreamContent(stream)
        ' aAttachment True gives "attachment", which makes browsers download the file; False gives
        ' "inline".
        rsp.Content.Headers.ContentDisposition = New Headers.ContentDispositionHeaderValue(If(aAttachment, "attachment", "inline"))
        rsp.Content.Headers.ContentDisposition.FileName = String.Format("{0}", lFileName)
        rsp.Content.Headers.ContentLength = stream.Length
        ' In Visual Basic, a String compared with Nothing treats Nothing as "". So both a missing
        ' and an empty ToolTip fall back to application/octet-stream, and any other ToolTip text
        ' is used as the media type.
        Dim mediaType As String = If(document.ToolTip <> Nothing, document.ToolTip, "application/octet-stream")
        rsp.Content.Headers.ContentType = New MediaTypeHeaderValue(mediaType)
        ' This runs after the response is fully built, so a failure while building the response is
        ' not recorded as a download. SaveChanges commits the recorded download.
        uow.Document.DownloadDocument(id, document.Version)
        uow.SaveChanges()

      End Using
      Return rsp
    End Function

    ''' <summary>
    ''' Same download flow as GetDocumentData, with two differences. The file name comes from
    ''' Description instead of Name, and the download is recorded against a root object, info card
    ''' and info field node. No timezone header is added here.
    ''' </summary>
    <HttpGet>
    <ActionExceptionMessage("DownloadDocumentFromInfofield")>
    Public Function DownloadDocumentFromInfoField(ByVal id As Decimal, ByVal aDocVersion As Decimal, ByVal aRootType As String, ByVal aRootId As Decimal, ByVal aInfoCard As Decimal, ByVal aInfoCardNodeNumber As Decimal, ByVal aInfoField As Decimal, ByVal aInfoFieldNodeNumber As Decimal, Optional aRootVersion As Decimal = 0, Optional aDatabase As String = Nothing, Optional aIncludeFileExtension As Boolean = False, Optional aAttachment As Boolean = True) As HttpResponseMessage

      Dim rsp As New HttpResponseMessage(HttpStatusCode.OK)
      Dim uow = CreateUnitOfWork(aDatabase)

      Using (uow)
        Dim document As DocumentDTO
        If aDocVersion = -1 Then
          document = uow.Document.GetAssignedDocument(id, aDocVersion)
        Else
          document = uow.Document.GetFull(id, aDocVersion)
        End If

        Dim lFileName As String = If(aIncludeFileExtension, document.Description, document.Description.Split(".")(0))
        Dim stream As MemoryStream = New MemoryStream(document.Data)

        rsp.Content = New StreamContent(stream)
        rsp.Content.Headers.ContentDisposition = New Headers.ContentDispositionHeaderValue(If(aAttachment, "attachment", "inline"))
        rsp.Content.Headers.ContentDisposition.FileName = String.Format("{0}", lFileName)
        rsp.Content.Headers.ContentLength = stream.Length
        Dim mediaType As String = If(document.ToolTip <> Nothing, document.ToolTip, "application/octet-stream")
        rsp.Content.Headers.ContentType = New MediaTypeHeaderValue(mediaType)
        ' aRootVersion is passed before the info card arguments even though it comes later in this
        ' method's parameter list. The order here must match the repository signature, not the
        ' parameter list.
        uow.Document.DownloadDocumentFromInfoField(id,
                                                   document.Version,
                                                   aRootType,
                                                   aRootId,
                                                   aRootVersion,
                                                   aInfoCard,
                                                   aInfoCardNodeNumber,
                                                   aInfoField,
                                                   aInfoFieldNodeNumber)
        uow.SaveChanges()

      End Using
      Return rsp
    End Function
    ''' <summary>
    ''' Download recorded against an info profile and info field definition. Only the recording and
    ''' commit are wrapped, so a KeyNotFoundException there becomes a 400 response carrying the
    ''' exception message. A failure while loading the document is not converted.
    ''' </summary>
    <HttpGet>
    <ActionExceptionMessage("DownloadDocumentFromInfoFieldDefinition")>
    Public Function DownloadDocumentFromInfoFieldDefinition(ByVal id As Decimal, ByVal aDocVersion As Decimal, ByVal aInfoProfileId As Decimal, ByVal aInfoProfileVersion As Decimal, ByVal aInfoFieldDefId As Decimal, ByVal aInfoFieldDefVersion As Decimal, ByVal aSequence As Decimal, Optional aDatabase As String = Nothing, Optional aIncludeFileExtension As Boolean = False, Optional aAttachment As Boolean = True) As HttpResponseMessage

      Dim rsp As New HttpResponseMessage(HttpStatusCode.OK)
      Dim uow = CreateUnitOfWork(aDatabase)

      Using (uow)
        Dim document As DocumentDTO
        If aDocVersion = -1 Then
          document = uow.Document.GetAssignedDocument(id, aDocVersion)
        Else
          document = uow.Document.GetFull(id, aDocVersion)
        End If

        Dim lFileName As String = If(aIncludeFileExtension, document.Description, document.Description.Split(".")(0))
        Dim stream As MemoryStream = New MemoryStream(document.Data)

        rsp.Content = New StreamContent(stream)
        rsp.Content.Headers.ContentDisposition = New Headers.ContentDispositionHeaderValue(If(aAttachment, "attachment", "inline"))
        rsp.Content.Headers.ContentDisposition.FileName = String.Format("{0}", lFileName)
        rsp.Content.Headers.ContentLength = stream.Length
        Dim mediaType As String = If(document.ToolTip <> Nothing, document.ToolTip, "application/octet-stream")
        rsp.Content.Headers.ContentType = New MediaTypeHeaderValue(mediaType)
        Try
          uow.Document.DownloadDocumentFromInfoFieldDef(id,
                                                        document.Version,
                                                        aInfoProfileId,
                                                        aInfoProfileVersion,
                                                        aInfoFieldDefId,
                                                        aInfoFieldDefVersion,
                                                        aSequence)
          uow.SaveChanges()
        Catch ex As KeyNotFoundException
          ' HttpResponseException makes Web API return this response as is, instead of treating
          ' the error as unhandled.
          Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.BadRequest, ex.Message))
        End Try

      End Using
      Return rsp
    End Function
    ''' <summary>
    ''' Download recorded against a measurement cell, identified by a sample, a parameter group
    ''' node, a parameter node, a method node and a cell id. Apart from the recording call, the
    ''' steps match the other download endpoints, including -1 meaning the assigned document.
    ''' </summary>
    <HttpGet>
    <ActionExceptionMessage("DownloadDocumentFromMeCell")>
    Public Function DownloadDocumentFromMeCell(ByVal id As Decimal,
                                               ByVal aDocVersion As Decimal,
                                               ByVal aSampleId As Decimal,
                                               ByVal aParameterGroupId As Decimal,
                                               ByVal aParameterGroupNode As Decimal,
                                               ByVal aParameterId As Decimal,
                                               ByVal aParameterNode As Decimal,
                                               ByVal aMethodId As Decimal,
                                               ByVal aMethodNode As Decimal,
                                               ByVal aCellId As Decimal,
                                               Optional aDatabase As String = Nothing,
                                               Optional aIncludeFileExtension As Boolean = False,
                                               Optional aAttachment As Boolean = True) As HttpResponseMessage

      Dim rsp As New HttpResponseMessage(HttpStatusCode.OK)
      Dim uow = CreateUnitOfWork(aDatabase)

      Using (uow)
        Dim document As DocumentDTO
        If aDocVersion = -1 Then
          document = uow.Document.GetAssignedDocument(id, aDocVersion)
        Else
          document = uow.Document.GetFull(id, aDocVersion)
        End If

        Dim lFileName As String = If(aIncludeFileExtension, document.Description, document.Description.Split(".")(0))
        Dim stream As MemoryStream = New MemoryStream(document.Data)

        rsp.Content = New StreamContent(stream)
        rsp.Content.Headers.ContentDisposition = New Headers.ContentDispositionHeaderValue(If(aAttachment, "attachment", "inline"))
        rsp.Content.Headers.ContentDisposition.FileName = String.Format("{0}", lFileName)
        rsp.Content.Headers.ContentLength = stream.Length
        Dim mediaType As String = If(document.ToolTip <> Nothing, document.ToolTip, "application/octet-stream")
        rsp.Content.Headers.ContentType = New MediaTypeHeaderValue(mediaType)

        uow.Document.DownloadDocumentFromMeCell(id,
                                                document.Version,
                                                aSampleId,
                                                aParameterGroupId,
                                                aParameterGroupNode,
                                                aParameterId,
                                                aParameterNode,
                                                aMethodId,
                                                aMethodNode,
                                                aCellId)
        uow.SaveChanges()

      End Using
      Return rsp
    End Function
    ''' <summary>
    ''' Preview variant that identifies the cell by a method definition id and version instead of
    ''' sample data. As in the info field definition download, a KeyNotFoundException while
    ''' recording becomes a 400 response with the message.
    ''' </summary>
    <HttpGet>
    <ActionExceptionMessage("DownloadDocumentFromMeCellPreview")>
    Public Function DownloadDocumentFromMeCellPreview(ByVal id As Decimal,
                                               ByVal aDocVersion As Decimal,
                                               ByVal aMethodDefId As Decimal,
                                               ByVal aMethodDefVersion As Decimal,
                                               ByVal aCellId As Decimal,
                                               Optional aDatabase As String = Nothing,
                                               Optional aIncludeFileExtension As Boolean = False,
                                               Optional aAttachment As Boolean = True) As HttpResponseMessage

      Dim rsp As New HttpResponseMessage(HttpStatusCode.OK)
      Dim uow = CreateUnitOfWork(aDatabase)

      Using (uow)
        Dim document As DocumentDTO
        If aDocVersion = -1 Then
          document = uow.Document.GetAssignedDocument(id, aDocVersion)
        Else
          document = uow.Document.GetFull(id, aDocVersion)
        End If

        Dim lFileName As String = If(aIncludeFileExtension, document.Description, document.Description.Split(".")(0))
        Dim stream As MemoryStream = New MemoryStream(document.Data)

        rsp.Content = New StreamContent(stream)
        rsp.Content.Headers.ContentDisposition = New Headers.ContentDispositionHeaderValue(If(aAttachment, "attachment", "inline"))
        rsp.Content.Headers.ContentDisposition.FileName = String.Format("{0}", lFileName)
        rsp.Content.Headers.ContentLength = stream.Length
        Dim mediaType As String = If(document.ToolTip <> Nothing, document.ToolTip, "application/octet-stream")
        rsp.Content.Headers.ContentType = New MediaTypeHeaderValue(mediaType)
        Try
          uow.Document.DownloadDocumentFromMeCellPreview(id,
                                                         document.Version,
                                                         aMethodDefId,
                                                         aMethodDefVersion,
                                                         aCellId)
          uow.SaveChanges()
        Catch ex As KeyNotFoundException
          Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.BadRequest, ex.Message))
        End Try

      End Using
      Return rsp
    End Function

    ''' <summary>
    ''' Serves a document from the disk path stored in its header, instead of from stored bytes. The
    ''' hash computed from lHeader.Url by SHA1Crypter must equal the stored DataHash. With
    ''' aWithoutData True the same checks run, but the caller gets a bodiless 200 response, which
    ''' serves as a check that the document can still be opened.
    ''' </summary>
    <ActionExceptionMessage("GetDocumentDataFromFile")>
    Public Function GetDocumentDataFromFile(ByVal id As Decimal, ByVal aVersion As Decimal, Optional aDatabase As String = Nothing,
                                            Optional aWithoutData As Boolean = False, Optional aTimeZoneId As String = Nothing) As HttpResponseMessage

      ' The timezone header is added only when file data will be returned.
      If Not aWithoutData Then 'Add timezone header
        Request.Headers.Add(mClientTimezoneIdRequestHeaderIdentifier, aTimeZoneId)
      End If

      Dim uow = CreateUnitOfWork(aDatabase)
      Using (uow)
        Dim lHeader As DocumentDTO = uow.Document.GetHeader(id, aVersion)

        ' String.Equals with two strings is ordinal and case-sensitive, so the computed and stored
        ' hashes must match exactly, including letter case.
        If Not String.Equals(Utilities.SHA1Crypter.ComputeSHA1Hash(lHeader.Url), lHeader.DataHash) Then
          Throw New BusinessException(String.Format("Unable to open Document. Document '{0}' has been modified since it was last assigned.", lHeader.ShortDescription))
        End If


        ' The file is opened before the response is built, so a missing file fails the request
        ' here. FileShare.Read lets other readers open the file while it is being streamed.
        Dim fileStream As New FileStream(lHeader.Url, FileMode.Open, FileAccess.Read, FileShare.Read)
        Dim rsp As New HttpResponseMessage(HttpStatusCode.OK)
        ' The extension is passed without its dot: "C:\docs\a.pdf" gives "pdf". The repository
        ' resolves the MIME type from that and the header's FileTypeId.
        Dim lMimeType = uow.Document.GetMimeType(lHeader.FileTypeId, Path.GetExtension(fileStream.Name).Replace(".", ""))

        If Not aWithoutData Then
          ' StreamContent takes the open FileStream as the body, and the stream is closed when the
          ' response content is disposed after sending.
          rsp.Content = New StreamContent(fileStream)
          rsp.Content.Headers.ContentLength = fileStream.Length
          rsp.Content.Headers.ContentDisposition = New Headers.ContentDispositionHeaderValue("inline") With {.FileName = IO.Path.GetFileName(fileStream.Name)}
          rsp.Content.Headers.ContentType = New MediaTypeHeaderValue(lMimeType)
        Else
          ' No content takes ownership of the stream in this branch, so it is disposed here to
          ' release the file.
          fileStream.Dispose()
        End If

        ' Returning inside Using disposes the unit of work first. The response body depends only
        ' on the FileStream, not on the unit of work.
        Return rsp
      End Using

    End Function

    ''' <summary>
    ''' The id, version and objectType identify the owning object; the repository's
    ''' GetDocumentsOfInfofield does the lookup.
    ''' </summary>
    <HttpGet>
    Public Function GetDocumentsOf(ByVal id As Decimal, ByVal version As Decimal, ByVal objectType As String) As List(Of DocumentDTO)

      Dim uow = CreateUnitOfWork()
      Return uow.Document.GetDocumentsOfInfofield(id, version, objectType)
    End Function
    ''' <summary>
    ''' Although mapped to GET, this endpoint writes: it creates a new version of the document and
    ''' commits it before returning the new DTO.
    ''' </summary>
    <HttpGet>
    Public Function CreateNewVersion(ByVal id As Decimal, ByVal version As Decimal) As DocumentDTO
      Dim lDocument As DocumentDTO

      Using uow = CreateUnitOfWork()

        lDocument = uow.Document.CreateNewVersion(id, version)
        uow.SaveChanges()

      End Using

      Return lDocument
    End Function


    ''' <summary>
    ''' Returns whatever version the repository treats as editable for the id; no version argument
    ''' is taken.
    ''' </summary>
    <ActionExceptionMessage("GetEditableVersion")>
    Public Function GetEditableVersion(ByVal id As Decimal) As DocumentDTO
      Dim uow = CreateUnitOfWork()
      Return uow.Document.GetEditableVersion(id)

    End Function

    ''' <summary>
    ''' Returns the version numbers the repository holds for the document id.
    ''' </summary>
    Public Function GetDocumentVersions(ByVal id As Decimal) As List(Of Decimal)
      Dim uow = CreateUnitOfWork()
      Return uow.Document.GetDocumentVersions(id)
    End Function
    ''' <summary>
    ''' ids is bound from the query string as a list.
    ''' </summary>
    Public Function GetPhantomDocuments(<FromUri> ids As List(Of Decimal)) As IEnumerable(Of DocumentDTO)
      Dim uow = CreateUnitOfWork()
      Return uow.Document.GetPhantomDocuments(ids)
    End Function

    ''' <summary>
    ''' Same lookup that the download endpoints use when they receive version -1.
    ''' </summary>
    Public Function GetAssignedDocument(id As Decimal, version As Decimal) As DocumentDTO
      Dim uow = CreateUnitOfWork()
      Return uow.Document.GetAssignedDocument(id, version)
    End Function

    ''' <summary>
    ''' Returns only the version number for the id, not a document.
    ''' </summary>
    Public Function GetPhantomDocumentVersion(id As Decimal) As Decimal
      Dim uow = CreateUnitOfWork()
      Return uow.Document.GetPhantomDocumentVersion(id)
    End Function

    ''' <summary>
    ''' Applies each change set entry in its own unit of work and SaveChanges. When a later entry
    ''' fails, earlier entries stay committed. A BusinessException becomes 400 with its message, and
    ''' any other exception becomes 500 carrying the exception object.
    ''' </summary>
    <HttpPost>
    <ActionExceptionMessage("SubmitDocument")>
    Public Function Submit(<FromBody> ByVal aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
      Dim lChangeSetList = aChangeSet.ToList

      For Each lChangeSet In lChangeSetList
        ' Entity is deserialized twice into separate objects. One stays untouched as the baseline,
        ' and the other is passed to UpdateDocument, which may change it.
        Dim lDocumentOriginal As DocumentDTO = JsonConvert.DeserializeObject(Of DocumentDTO)(lChangeSet.Entity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)
        Dim lDocument As DocumentDTO = JsonConvert.DeserializeObject(Of DocumentDTO)(lChangeSet.Entity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)
        ' OriginalEntity carries the client's values from before the edit, so the repository can
        ' compare them with the submitted values.
        Dim lOriginalHeader As DocumentDTO = JsonConvert.DeserializeObject(Of DocumentDTO)(lChangeSet.OriginalEntity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)

        Using uow = CreateUnitOfWork()
          Try
            uow.Document.UpdateDocument(lDocument, lOriginalHeader)
            uow.SaveChanges()
            ' Entity is replaced with the properties that differ between the baseline and the
            ' updated DTO, so the client receives the server-side changes.
            lChangeSet.Entity = ResponseHelper.GetUpdatedProperties(lDocumentOriginal, lDocument)

          Catch ex As BusinessException
            Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.BadRequest, ex.Message))
          Catch ex As Exception
            Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex))
          End Try
        End Using
      Next
      ' The whole list goes back, including each entry's replaced Entity.
      Return ControllerContext.Request.CreateResponse(HttpStatusCode.OK, lChangeSetList.ToArray)
    End Function

    ''' <summary>
    ''' Saves uploaded files into the DocumentsFolder directory on disk instead of the database, and
    ''' returns one Document per file written. A non-file part sets the document type for the file
    ''' parts that follow it. For parts "12" then "a.pdf", a.pdf is checked against type 12. A
    ''' non-multipart request returns an empty list. Any failure is logged and returned as a 500
    ''' with the message, and files already written for earlier parts stay on disk.
    ''' </summary>
    Public Async Function PostFileFromParameter() As Task(Of List(Of Document))

      Dim lDocuments = New List(Of Document)

      Try
        Dim provider = New MultipartMemoryStreamProvider()
        If Request.Content.IsMimeMultipartContent() Then
          Await Request.Content.ReadAsMultipartAsync(provider)
          Dim contents = provider.Contents

          Dim lProperty As String = String.Empty
          For Each content As HttpContent In contents
            ' Every part must have a ContentDisposition header, because its FileName is read
            ' without a null check. A part with no file name is treated as a form value.
            If content.Headers.ContentDisposition.FileName IsNot Nothing Then
              ' Quotes around the file name in the header are removed: "a.pdf" in quotes becomes
              ' a.pdf.
              Dim fileName As String = content.Headers.ContentDisposition.FileName.Replace("""", String.Empty)
              Dim lExtension = Path.GetExtension(fileName).Replace(".", String.Empty)
              Dim lDocumentTypeId As Decimal = 0

              ' If no form part came before this file, or its text is not a number, TryParse
              ' leaves lDocumentTypeId at 0.
              Decimal.TryParse(lProperty, lDocumentTypeId)

              ' Database is not a parameter here, so the database is whatever the controller's
              ' Database member holds.
              Dim uow = CreateUnitOfWorkWithoutHttpContext(Database)
              Dim lFileTypeId As Decimal
              Using uow
                ' A return value of 0 means the extension is not allowed for the document type.
                ' Any other value is the matching file type id, used next for the size check.
                lFileTypeId = uow.Document.VerifyExtension(lDocumentTypeId, lExtension)
                If lFileTypeId = 0 Then
                  Throw New Exception(String.Format("Extension '{0}' is not supported for the selected Document Type!", lExtension))
                End If

                uow.Document.VerifyExtensionSize(content.Headers.ContentLength, lFileTypeId)
              End Using

              Dim lDocumentFolderPath = ConfigurationManager.AppSettings.Get("DocumentsFolder")

              If lDocumentFolderPath Is Nothing OrElse Not Directory.Exists(lDocumentFolderPath) Then
                Throw New Exception(String.Format("The path '{0}' configured for documents in the web.config file does not exist!", lDocumentFolderPath))
              End If

              ' Path.Combine returns fileName unchanged when it is rooted, so the containment
              ' check below also covers absolute names.
              Dim lDocumentFullPath As String = Path.Combine(lDocumentFolderPath, fileName)

              ' The folder is normalized to end in exactly one separator. "D:\Docs" and "D:\Docs\"
              ' both become "D:\Docs\", so "D:\Docs2\x" does not pass as being inside "D:\Docs".
              Dim lFolderFullPath As String = Path.GetFullPath(lDocumentFolderPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
              ' Names that resolve outside the folder, such as "..\x.txt", fail here before
              ' anything is created.
              If Not Path.GetFullPath(lDocumentFullPath).StartsWith(lFolderFullPath, StringComparison.OrdinalIgnoreCase) Then
                Throw New Exception(String.Format("The file name '{0}' is not valid!", fileName))
              End If

              ' Existing files are never overwritten; a duplicate name fails the whole request.
              If File.Exists(lDocumentFullPath) Then
                Throw New Exception(String.Format("The file: '{0}' already exists!", fileName))
              End If

              ' Creating the file before copying means a failure during the copy leaves a partly
              ' written file.
              Dim fileStream = File.Create(lDocumentFullPath)

              Await content.CopyToAsync(fileStream)
              fileStream.Close()
              lDocuments.Add(New Document With {.FileName = fileName, .FullPath = lDocumentFullPath})

            Else
              ' The value is kept only until the next file part reads it, so each file uses the
              ' most recent form value before it.
              lProperty = Await content.ReadAsStringAsync()
            End If
          Next content
        End If
        Return lDocuments
      Catch ex As Exception
        Log.Error("PostFile api has failed!", ex)
        Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
      End Try

    End Function

    ''' <summary>
    ''' Stores every part as a new document of the GeneralDocs type, each in its own unit of work
    ''' and commit. Only the DTO from the last part is returned. Every part must carry a file name
    ''' and a Content-Type, since both are read without checks. A request that is not multipart
    ''' returns an empty DTO without error.
    ''' </summary>
    <ActionExceptionMessage("PostFile")>
    Public Async Function PostFileFromIC() As Task(Of DocumentDTO)

      Dim lNewDocument As New DocumentDTO

      Dim provider = New MultipartMemoryStreamProvider()
      If Request.Content.IsMimeMultipartContent() Then

        Try
          Await Request.Content.ReadAsMultipartAsync(provider)
          Dim contents = provider.Contents

          Dim lFileName As String
          Dim lExtension As String

          For Each content As HttpContent In contents

            ' Quotes around the file name in the header are removed, and the extension is taken
            ' without its dot.
            lFileName = content.Headers.ContentDisposition.FileName.Replace("""", String.Empty)
            lExtension = Path.GetExtension(lFileName).Replace(".", String.Empty)

            Dim stream As Stream = Await content.ReadAsStreamAsync()
            Dim fileLength As Long? = content.Headers.ContentLength
            Dim mimeType As String = content.Headers.ContentType.MediaType

            'Set proper mime type if the mime type is generic and the file has .xlsm extension.
            Dim fileInfo As New FileInfo(lFileName)
            Dim fileExtension As String = fileInfo.Extension
            ' FileInfo.Extension keeps the dot and the original letter case, so only ".xlsm" in
            ' lower case is matched and ".XLSM" keeps the generic type.
            If mimeType = "application/octet-stream" And fileExtension = ".xlsm" Then
              mimeType = "application/vnd.ms-excel.sheet.macroEnabled.12"
            End If
            ' The upper bound is fileLength - 1, so a part with ContentLength 10 gets a buffer
            ' with indexes 0 to 9.
            Dim fileContents(fileLength - 1) As Byte
            Dim bytesRead As Int32 = stream.Read(fileContents, 0, fileLength)

            Dim uow = CreateUnitOfWorkWithoutHttpContext(Database)
            Using uow

              ' The GeneralDocs type is looked up by its enum description, and its id is used only
              ' to validate the extension.
              Dim lDocumentType = uow.Document.GetDocumentTypeByDescription(DocumentType.GeneralDocs.GetDescription())
              If lDocumentType Is Nothing Then
                Throw New Exception("The 'GeneralDocs' Document Type is not defined in the system!")
              End If

              ' A return value of 0 means the extension is not allowed for GeneralDocs.
              Dim lFileTypeId = uow.Document.VerifyExtension(lDocumentType.ID, lExtension)
              If lFileTypeId = 0 Then
                Throw New Exception(String.Format("Extension '{0}' is not supported for the selected Document Type!", lExtension))
              End If

              ' The repository checks the declared ContentLength against the limit of the resolved
              ' file type.
              uow.Document.VerifyExtensionSize(content.Headers.ContentLength, lFileTypeId)

              ' The document type and file type are passed as Nothing, so CreateNewDocument does
              ' not receive the validated ids.
              lNewDocument = uow.Document.CreateNewDocument(lFileName, fileContents, mimeType, Nothing, Nothing)
              uow.SaveChanges()

            End Using

          Next content
          ' Each part has already been committed, and the DTO of the last part is returned.
          Return lNewDocument

        Catch ex As Exception
          ' Every failure, including a failed extension or size check, becomes a 500 response with
          ' the exception message.
          Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
        End Try
      End If

      'If we are here than no file was sent so we simply return the newly created document.
      Return lNewDocument

    End Function


    ''' <summary>
    ''' Like PostFileFromIC, but validates against the SOP document type and skips parts without a
    ''' file name. Each file part is checked for extension and size, stored with the SOP type id and
    ''' the resolved file type id, and committed on its own. Only the last stored header is
    ''' returned.
    ''' </summary>
    <ActionExceptionMessage("PostFile")>
    Public Async Function PostFileFromSOP() As Task(Of DocumentHeaderDTO)

      Dim lNewDocument As New DocumentHeaderDTO
      Dim lAssignType As DocumentAssignType?
      Dim lAssignTypeString As String

      Dim provider = New MultipartMemoryStreamProvider()
      If Request.Content.IsMimeMultipartContent() Then

        Try
          Await Request.Content.ReadAsMultipartAsync(provider)

          Dim contents = provider.Contents
          Dim fileName As String
          Dim lExtension As String

          For Each content As HttpContent In contents
            If content.Headers.ContentDisposition.FileName IsNot Nothing Then

              fileName = content.Headers.ContentDisposition.FileName.Replace("""", String.Empty)
              lExtension = Path.GetExtension(fileName).Replace(".", String.Empty)

              ' The body is read into a buffer sized from the declared ContentLength before any
              ' validation, so the whole part is in memory even if its extension is later
              ' rejected.
              Dim stream As Stream = Await content.ReadAsStreamAsync()
              Dim fileLength As Long? = content.Headers.ContentLength
              Dim mimeType As String = content.Headers.ContentType.MediaType

              Dim fileContents(fileLength - 1) As Byte
              Dim bytesRead As Int32 = stream.Read(fileContents, 0, fileLength)

              Dim uow = CreateUnitOfWorkWithoutHttpContext(Database)
              Dim lDocumentType As DocumentTypeDTO
              Dim lFileTypeId As Decimal
              Using uow
                ' The document type comes from the SOP enum description, so that description must
                ' exist as a document type, or the upload fails with the exception below.
                lDocumentType = uow.Document.GetDocumentTypeByDescription(DocumentType.SOP.GetDescription())
                If lDocumentType Is Nothing Then
                  Throw New Exception("The 'SOP' Document Type is not defined in the system!")
                End If

                lFileTypeId = uow.Document.VerifyExtension(lDocumentType.ID, lExtension)
                If lFileTypeId = 0 Then
                  Throw New Exception(String.Format("Extension '{0}' is not supported for the selected Document Type!", lExtension))
                End If

                uow.Document.VerifyExtensionSize(content.Headers.ContentLength, lFileTypeId)

                ' Unlike the GeneralDocs uploads, the type and file type ids are passed on, so the
                ' new document is typed as SOP.
                lNewDocument = uow.Document.CreateNewDocument(fileName, fileContents, mimeType, lDocumentType.ID, lFileTypeId)
                uow.SaveChanges()

              End Using

            Else

              If content.Headers.ContentDisposition.Name.TrimStart(""""c).TrimEnd(""""c) = "documentAssignType" Then
                lAssignTypeString = Await content.ReadAsStringAsync()

                If lAssignTypeString = DocumentAssignType.Table.GetDescription() Then
                  lAssignType = DocumentAssignType.Table
                End If
              End If

            End If
          Next content
          Return lNewDocument
        Catch ex As Exception
          Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
        End Try

      End If

      Return lNewDocument
    End Function

    ''' <summary>
    ''' Same flow as PostFileFromSOP, but it uses the Competence document type. The missing-type
    ''' message here does not name the type.
    ''' </summary>
    <ActionExceptionMessage("PostFile")>
    Public Async Function PostFileFromCompetence() As Task(Of DocumentHeaderDTO)

      Dim lNewDocument As New DocumentHeaderDTO
      Dim lAssignType As DocumentAssignType?
      Dim lAssignTypeString As String

      Dim provider = New MultipartMemoryStreamProvider()
      If Request.Content.IsMimeMultipartContent() Then

        Try
          Await Request.Content.ReadAsMultipartAsync(provider)

          Dim contents = provider.Contents
          Dim fileName As String
          Dim lExtension As String

          For Each content As HttpContent In contents
            If content.Headers.ContentDisposition.FileName IsNot Nothing Then

              fileName = content.Headers.ContentDisposition.FileName.Replace("""", String.Empty)
              lExtension = Path.GetExtension(fileName).Replace(".", String.Empty)

              Dim stream As Stream = Await content.ReadAsStreamAsync()
              Dim fileLength As Long? = content.Headers.ContentLength
              Dim mimeType As String = content.Headers.ContentType.MediaType

              Dim fileContents(fileLength - 1) As Byte
              Dim bytesRead As Int32 = stream.Read(fileContents, 0, fileLength)

              Dim uow = CreateUnitOfWorkWithoutHttpContext(Database)
              Dim lDocumentType As DocumentTypeDTO
              Dim lFileTypeId As Decimal
              Using uow
                ' The type is looked up by the Competence enum description, and its id is used for
                ' both the extension check and CreateNewDocument.
                lDocumentType = uow.Document.GetDocumentTypeByDescription(DocumentType.Competence.GetDescription())
                If lDocumentType Is Nothing Then
                  Throw New Exception("The Document Type is not defined in the system!")
                End If

                lFileTypeId = uow.Document.VerifyExtension(lDocumentType.ID, lExtension)
                If lFileTypeId = 0 Then
                  Throw New Exception(String.Format("Extension '{0}' is not supported for the selected Document Type!", lExtension))
                End If

                uow.Document.VerifyExtensionSize(content.Headers.ContentLength, lFileTypeId)

                ' Each file part creates and commits its own document; the returned header is the
                ' one from the last file part.
                lNewDocument = uow.Document.CreateNewDocument(fileName, fileContents, mimeType, lDocumentType.ID, lFileTypeId)
                uow.SaveChanges()

              End Using

            Else

              If content.Headers.ContentDisposition.Name.TrimStart(""""c).TrimEnd(""""c) = "documentAssignType" Then
                lAssignTypeString = Await content.ReadAsStringAsync()

                If lAssignTypeString = DocumentAssignType.Table.GetDescription() Then
                  lAssignType = DocumentAssignType.Table
                End If
              End If

            End If
          Next content
          Return lNewDocument
        Catch ex As Exception
          Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
        End Try

      End If

      Return lNewDocument
    End Function

    ''' <summary>
    ''' Stores each part as a GeneralDocs document, like PostFileFromIC, without the .xlsm MIME
    ''' adjustment. The Database parameter is passed to the unit of work, so the caller chooses the
    ''' database. The returned DTO also carries the transaction id of the session that saved it.
    ''' </summary>
    <ActionExceptionMessage("PostFile")>
    Public Async Function PostFile(Optional Database As String = Nothing) As Task(Of DocumentDTO)

      Dim lNewDocument As New DocumentDTO

      Dim provider = New MultipartMemoryStreamProvider()
      If Request.Content.IsMimeMultipartContent() Then

        Try

          Await Request.Content.ReadAsMultipartAsync(provider)

          Dim contents = provider.Contents
          Dim lFileName As String
          Dim lExtension As String

          For Each content As HttpContent In contents
            ' Every part is treated as a file, so a part without a file name fails here and the
            ' request returns a 500.
            lFileName = content.Headers.ContentDisposition.FileName.Replace("""", String.Empty)
            lExtension = Path.GetExtension(lFileName).Replace(".", String.Empty)

            Dim stream As Stream = Await content.ReadAsStreamAsync()
            Dim fileLength As Long? = content.Headers.ContentLength
            Dim fileContents(fileLength - 1) As Byte
            Dim mimeType As String = content.Headers.ContentType.MediaType
            Dim bytesRead As Int32 = stream.Read(fileContents, 0, fileLength)


            Dim uow = CreateUnitOfWorkWithoutHttpContext(Database)

            Using uow

              Dim lDocumentType = uow.Document.GetDocumentTypeByDescription(DocumentType.GeneralDocs.GetDescription())
              If lDocumentType Is Nothing Then
                Throw New Exception("The 'GeneralDocs' Document Type is not defined in the system!")
              End If
              Dim lFileTypeId = uow.Document.VerifyExtension(lDocumentType.ID, lExtension)
              If lFileTypeId = 0 Then
                Throw New Exception(String.Format("Extension '{0}' is not supported for the selected Document Type!", lExtension))
              End If
              uow.Document.VerifyExtensionSize(content.Headers.ContentLength, lFileTypeId)

              lNewDocument = uow.Document.CreateNewDocument(lFileName, fileContents, mimeType, Nothing, Nothing)
              ' The transaction id is read from the unit of work's FactorySession after the save
              ' and before Using disposes it.
              uow.SaveChanges(Nothing, True)
              lNewDocument.TransactionId = uow.FactorySession.TransactionId
            End Using

          Next content

          Return lNewDocument

        Catch ex As Exception
          Log.Error("PostFile api has failed!", ex)
          Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
        End Try

      End If

      ' Reached only for a request that is not multipart; it returns an empty DTO with no
      ' transaction id.
      Return lNewDocument
    End Function

    ''' <summary>
    ''' Replaces the file content of an existing document id and version with each uploaded part, in
    ''' order, committing after each one. The returned DTO is a new, otherwise empty object that
    ''' carries only the transaction id of the last save.
    ''' </summary>
    <ActionExceptionMessage("PostFile")>
    Public Async Function PostFileForUpdate(id As Decimal, version As Decimal, Optional Database As String = Nothing) As Task(Of DocumentDTO)

      Dim lNewDocument As New DocumentDTO

      Dim provider = New MultipartMemoryStreamProvider()
      If Request.Content.IsMimeMultipartContent() Then

        Try

          Await Request.Content.ReadAsMultipartAsync(provider)

          Dim contents = provider.Contents
          Dim lFileName As String
          Dim lExtension As String

          For Each content As HttpContent In contents
            lFileName = content.Headers.ContentDisposition.FileName.Replace("""", String.Empty)
            lExtension = Path.GetExtension(lFileName).Replace(".", String.Empty)

            Dim stream As Stream = Await content.ReadAsStreamAsync()
            Dim fileLength As Long? = content.Headers.ContentLength
            Dim fileContents(fileLength - 1) As Byte
            Dim mimeType As String = content.Headers.ContentType.MediaType
            Dim bytesRead As Int32 = stream.Read(fileContents, 0, fileLength)

            Dim uow = CreateUnitOfWorkWithoutHttpContext(Database)
            Using uow
              Dim lDocumentType = uow.Document.GetDocumentTypeByDescription(DocumentType.GeneralDocs.GetDescription())
              If lDocumentType Is Nothing Then
                Throw New Exception("The 'GeneralDocs' Document Type is not defined in the system!")
              End If

              Dim lFileTypeId = uow.Document.VerifyExtension(lDocumentType.ID, lExtension)
              If lFileTypeId = 0 Then
                Throw New Exception(String.Format("Extension '{0}' is not supported for the selected Document Type!", lExtension))
              End If

              ' The size limit is checked here from the file type itself, instead of through
              ' VerifyExtensionSize as in the other uploads.
              Dim lFileType = uow.Document.GetFileType(lFileTypeId)
              ' MaximumFileSize is multiplied by 1024 before comparison. A limit of 500 allows
              ' 512000 bytes and rejects 512001. If ContentLength is Nothing, the nullable
              ' comparison yields Nothing, which If treats as False, so no size error is raised.
              If content.Headers.ContentLength > lFileType.MaximumFileSize * 1024 Then
                Throw New Exception(String.Format("The size of the file exceeds the maximum allowed size for File type '{0}'", lFileType.Description))
              End If

              ' The stored document's file name, bytes and MIME type are replaced for that exact
              ' version; no new version is created.
              uow.Document.UpdateDocumentFile(id, version, lFileName, fileContents, mimeType)
              uow.SaveChanges(Nothing, True)
              ' Only the transaction id is copied onto the returned DTO; its other fields stay at
              ' their defaults.
              lNewDocument.TransactionId = uow.FactorySession.TransactionId
            End Using

          Next content

          Return lNewDocument

        Catch ex As Exception
          Log.Error("PostFile api has failed!", ex)
          Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
        End Try

      End If

      Return lNewDocument
    End Function

  End Class

End Namespace
