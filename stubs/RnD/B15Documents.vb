' Stand-in for the LIMS business layer's documents: document and file types, stored documents with versions and phantom (not yet submitted) versions, links to objects, uploads and recorded downloads.
Imports System.IO
Imports System.Security.Cryptography
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Enums
Imports RnD.Common.Exceptions
Imports RnD.Common.Interfaces

Namespace RnD.BusinessLayer.Interfaces.Documents
    Public Enum DocumentType
        GeneralDocs
        SOP
        Competence
    End Enum

    Public Enum DocumentAssignType
        Table
        Field
    End Enum
End Namespace

Namespace RnD.Common.Utilities
    Public Class SHA1Crypter
        ' The SHA-1 hash of the file at the path, as hex.
        Public Shared Function ComputeSHA1Hash(aPath As String) As String
            Using lSha = SHA1.Create()
                Return BitConverter.ToString(lSha.ComputeHash(File.ReadAllBytes(aPath))).Replace("-", "")
            End Using
        End Function
    End Class
End Namespace

Namespace RnDSuiteBackend.Controllers
    Public Class FileJson
        Public Property Text As String
        Public Property Path As String
    End Class
End Namespace

Namespace RnD.BusinessLayer.Interfaces.Model
    Public Class DocumentHeaderDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Version As Decimal?
        Public Property Description As String
        Public Property ShortDescription As String
        Public Property Name As String
        Public Property DocumentType As Decimal?
        Public Property FileTypeId As Decimal?
        Public Property ToolTip As String
        Public Property Url As String
        Public Property DataHash As String
        Public Property Phantom As Boolean
    End Class

    Partial Public Class DocumentDTO : Inherits DocumentHeaderDTO
        Public Property TransactionId As Decimal?
    End Class

    Public Class DocumentTypeDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Description As String
        Public Property ObjectType As ObjectType?
    End Class

    Public Class FileTypeDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property DocumentType As Decimal?
        Public Property Description As String
        Public Property Extension As String
        Public Property MimeType As String
        Public Property MaximumFileSize As Decimal
    End Class

    Public Class DocumentLinkDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property ObjectType As String
        Public Property ObjectId As Decimal?
        Public Property ObjectVersion As Decimal?
        Public Property Document As Decimal?
        Public Property DocumentVersion As Decimal?
    End Class

    Public Class DocumentDownloadDTO : Inherits BaseDTO
        Public Property Id As Decimal?
        Public Property Document As Decimal?
        Public Property DocumentVersion As Decimal?
        Public Property Source As String
        Public Property Keys As String
        Public Property User As String
    End Class
End Namespace

Namespace RnD.BusinessLayer
    Public Class DocumentService
        Inherits VersionedTable(Of DocumentDTO)
        Public Sub New(aUow As ObjectFactory)
            MyBase.New(aUow)
        End Sub

        Public Function GetDocumentTypesBasedOnObjectType(aObjectType As ObjectType) As IQueryable(Of DocumentTypeDTO)
            Return Uow.Table(Of DocumentTypeDTO)().All().Where(Function(t) t.ObjectType Is Nothing OrElse t.ObjectType = aObjectType).AsQueryable()
        End Function
        Public Function GetDocumentTypeByDescription(aDescription As String) As DocumentTypeDTO
            Return Uow.Table(Of DocumentTypeDTO)().All().FirstOrDefault(Function(t) t.Description = aDescription)
        End Function
        Public Function GetFileTypes(aDocumentType As Decimal) As IQueryable(Of FileTypeDTO)
            Return Uow.Table(Of FileTypeDTO)().All().Where(Function(f) Equals(f.DocumentType, CType(aDocumentType, Decimal?))).AsQueryable()
        End Function
        Public Function GetFileType(aId As Decimal) As FileTypeDTO
            Return Uow.Table(Of FileTypeDTO)().Find(aId)
        End Function
        ' The id of the document type's file type for the extension, 0 when it has none.
        Public Function VerifyExtension(aDocumentType As Decimal, aExtension As String) As Decimal
            Return If(GetFileTypes(aDocumentType).FirstOrDefault(Function(f) f.Extension.Equals(aExtension, StringComparison.OrdinalIgnoreCase))?.Id, 0D)
        End Function
        Public Sub VerifyExtensionSize(aLength As Long?, aFileType As Decimal)
            Dim lType = GetFileType(aFileType)
            If lType IsNot Nothing AndAlso aLength > lType.MaximumFileSize * 1024 Then Throw New BusinessException($"The size of the file exceeds the maximum allowed size for File type '{lType.Description}'")
        End Sub
        Public Function GetMimeType(aFileType As Decimal?, aExtension As String) As String
            Return If(Uow.Table(Of FileTypeDTO)().Find(aFileType)?.MimeType, "application/octet-stream")
        End Function

        ' Submitted (not phantom) versions that pass the filters, the scanned ids and the expression (a text in the description).
        Private Function Rows(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aScanned As Decimal(), aExpression As String) As List(Of DocumentDTO)
            Return GetHeaders(aFilters, aOrderBy, 0, 0).Value.Where(Function(d) Not d.Phantom AndAlso (aScanned Is Nothing OrElse aScanned.Length = 0 OrElse aScanned.Contains(If(d.Id, 0D))) AndAlso (String.IsNullOrEmpty(aExpression) OrElse If(d.Description, "").IndexOf(aExpression, StringComparison.OrdinalIgnoreCase) >= 0)).ToList()
        End Function
        Public Overloads Function GetHeaders(aFilters As List(Of TaskFilterDTO), aLayoutFields As List(Of String), aOrderBy As String, aSkip As Integer, aTake As Integer, aScanned As Decimal(), aIncludeCount As Boolean, aExpression As String) As ODataWrapper(Of DocumentDTO)
            Dim lRows = Rows(aFilters, aOrderBy, aScanned, aExpression)
            Return New ODataWrapper(Of DocumentDTO) With {.Count = If(aIncludeCount, lRows.Count, 0), .Value = lRows.Skip(aSkip).Take(If(aTake > 0, aTake, Integer.MaxValue)).ToList()}
        End Function
        Public Function GetCount(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aScanned As Decimal(), aExpression As String) As Integer
            Return Rows(aFilters, aOrderBy, aScanned, aExpression).Count
        End Function
        Public Function GetDocumentHeaders(aFilters As List(Of TaskFilterDTO), aOrderBy As String, aSkip As Integer, aTake As Integer, aIncludeCount As Boolean, aExpression As String) As ODataWrapper(Of DocumentHeaderDTO)
            Dim lPage = GetHeaders(aFilters, Nothing, aOrderBy, aSkip, aTake, Nothing, aIncludeCount, aExpression)
            Return New ODataWrapper(Of DocumentHeaderDTO) With {.Count = lPage.Count, .Value = lPage.Value.Select(Function(d) Samples.Copy(Of DocumentHeaderDTO)(d)).ToList()}
        End Function
        Public Function GetHeadersByDocumentType(aDescription As String) As IQueryable(Of DocumentHeaderDTO)
            Dim lType = GetDocumentTypeByDescription(aDescription)?.Id
            Return All().Where(Function(d) lType IsNot Nothing AndAlso Equals(d.DocumentType, lType)).Select(Function(d) Samples.Copy(Of DocumentHeaderDTO)(d)).ToList().AsQueryable()
        End Function
        Public Function GetExistingFiles(aNames As List(Of String)) As IQueryable(Of DocumentHeaderDTO)
            Return All().Where(Function(d) aNames.Contains(d.Name, StringComparer.OrdinalIgnoreCase)).Select(Function(d) Samples.Copy(Of DocumentHeaderDTO)(d)).ToList().AsQueryable()
        End Function
        Public Function GetHeader(aId As Decimal, aVersion As Decimal) As DocumentDTO
            Return GetFull(aId, aVersion)
        End Function
        ' Version -1 stands for the latest version.
        Public Function GetAssignedDocument(aId As Decimal, aVersion As Decimal) As DocumentDTO
            Return GetFull(aId, If(aVersion = -1, Nothing, CType(aVersion, Decimal?)))
        End Function
        Public Function GetDocumentVersions(aId As Decimal) As List(Of Decimal)
            Return All().Where(Function(d) Equals(d.Id, CType(aId, Decimal?))).Select(Function(d) If(d.Version, 0D)).OrderBy(Function(v) v).ToList()
        End Function
        Public Function GetPhantomDocuments(aIds As List(Of Decimal)) As IEnumerable(Of DocumentDTO)
            Return All().Where(Function(d) d.Phantom AndAlso If(aIds, New List(Of Decimal)).Contains(If(d.Id, 0D)))
        End Function
        Public Function GetPhantomDocumentVersion(aId As Decimal) As Decimal
            Return All().Where(Function(d) d.Phantom AndAlso Equals(d.Id, CType(aId, Decimal?))).Select(Function(d) If(d.Version, 0D)).DefaultIfEmpty(0D).Max()
        End Function
        Public Function GetDocumentsOfInfofield(aId As Decimal, aVersion As Decimal, aObjectType As String) As List(Of DocumentDTO)
            Return Uow.Table(Of DocumentLinkDTO)().All().Where(Function(l) l.ObjectType = aObjectType AndAlso Equals(l.ObjectId, CType(aId, Decimal?)) AndAlso Equals(l.ObjectVersion, CType(aVersion, Decimal?))).Select(Function(l) GetFull(l.Document, l.DocumentVersion)).ToList()
        End Function

        Public Function CreateNewDocument(aName As String, aData As Byte(), aMimeType As String, aDocumentType As Decimal?, aFileType As Decimal?) As DocumentDTO
            Return Save(New DocumentDTO With {.Version = 1, .Name = aName, .Description = aName, .ShortDescription = aName, .Data = aData, .ToolTip = aMimeType, .DocumentType = aDocumentType, .FileTypeId = aFileType})
        End Function
        Public Sub UpdateDocumentFile(aId As Decimal, aVersion As Decimal, aName As String, aData As Byte(), aMimeType As String)
            Dim lDocument = GetFull(aId, aVersion)
            lDocument.Name = aName : lDocument.Data = aData : lDocument.ToolTip = aMimeType
            Save(lDocument)
        End Sub
        Public Sub UpdateDocument(aDocument As DocumentDTO, aOriginal As DocumentDTO)
            Dim lStored = GetFull(aDocument.Id, aDocument.Version)
            If aDocument.Data Is Nothing Then aDocument.Data = lStored.Data
            aDocument.Phantom = False
            Save(aDocument)
        End Sub
        ' A new version is a phantom until it is submitted.
        Public Overloads Function CreateNewVersion(aId As Decimal, aVersion As Decimal) As DocumentDTO
            Dim lDocument = MyBase.CreateNewVersion(aId, aVersion)
            lDocument.Phantom = True
            Return lDocument
        End Function

        Private Sub Record(aId As Decimal, aVersion As Decimal?, aSource As String, ParamArray aKeys As Object())
            If Find(aId, aVersion) Is Nothing Then Throw New KeyNotFoundException($"Document {aId} version {aVersion} does not exist.")
            Uow.Table(Of DocumentDownloadDTO)().Save(New DocumentDownloadDTO With {.Document = aId, .DocumentVersion = aVersion, .Source = aSource, .Keys = String.Join(",", aKeys.Select(AddressOf DataStore.KeyText)), .User = Uow.User.DatabaseUser})
        End Sub
        Public Sub DownloadDocument(aId As Decimal, aVersion As Decimal?)
            Record(aId, aVersion, "Document")
        End Sub
        Public Sub DownloadDocumentFromInfoField(aId As Decimal, aVersion As Decimal?, aRootType As String, aRootId As Decimal, aRootVersion As Decimal, aInfoCard As Decimal, aInfoCardNode As Decimal, aInfoField As Decimal, aInfoFieldNode As Decimal)
            Record(aId, aVersion, "InfoField", aRootType, aRootId, aRootVersion, aInfoCard, aInfoCardNode, aInfoField, aInfoFieldNode)
        End Sub
        Public Sub DownloadDocumentFromInfoFieldDef(aId As Decimal, aVersion As Decimal?, aInfoProfile As Decimal, aInfoProfileVersion As Decimal, aDefinition As Decimal, aDefinitionVersion As Decimal, aSequence As Decimal)
            Record(aId, aVersion, "InfoFieldDefinition", aInfoProfile, aInfoProfileVersion, aDefinition, aDefinitionVersion, aSequence)
        End Sub
        Public Sub DownloadDocumentFromMeCell(aId As Decimal, aVersion As Decimal?, aSample As Decimal, aParameterGroup As Decimal, aParameterGroupNode As Decimal, aParameter As Decimal, aParameterNode As Decimal, aMethod As Decimal, aMethodNode As Decimal, aCell As Decimal)
            Record(aId, aVersion, "MethodCell", aSample, aParameterGroup, aParameterGroupNode, aParameter, aParameterNode, aMethod, aMethodNode, aCell)
        End Sub
        Public Sub DownloadDocumentFromMeCellPreview(aId As Decimal, aVersion As Decimal?, aMethodDefinition As Decimal, aMethodDefinitionVersion As Decimal, aCell As Decimal)
            Record(aId, aVersion, "MethodCellPreview", aMethodDefinition, aMethodDefinitionVersion, aCell)
        End Sub
    End Class
End Namespace
