' Serves comment lookups and stores comments through the unit of work's Comment repository. The
' read actions return headers or history, or whether a reanalysis needs a comment. The two write
' actions open the unit of work in a Using block and call SaveChanges with a message string.
Imports DralaRiaSuiteBackend
Imports System.Linq
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.BusinessLayer.Interfaces
Imports RnD.Common.Enums
Imports RnD.Common.Serialization
Imports RnDSuiteBackend.Filters

Namespace Global.RnDSuiteBackend.Controllers
Public Class CommentController
    Inherits BaseController

    <ActionExceptionMessage("GetAllCommentsHeaders")>
    Public Function GetAllComments(commentGroup As ObjectType) As IQueryable(Of CommentDTO)
        ' Sorted by comment text and loaded into memory before being returned as a queryable.
        Return CreateUnitOfWork.Comment.GetHeader(commentGroup).OrderBy(Function(x) x.Comment).ToList().AsQueryable()
    End Function

    <HttpPost()>
    <ActionExceptionMessage("GetAllCommentsHeaders")>
    Public Function GetAll(<FromBody()> aDTO As Object) As IQueryable(Of HistoryDTO)
        ' The body is bound as Object and turned into text with ToString, so the repository parses
        ' the raw payload itself.
        Return CreateUnitOfWork.Comment.GetHeaders(aDTO.ToString).ToList().AsQueryable()
    End Function

    <ActionExceptionMessage("GetCommentRequiredForReanalysis")>
    Public Function GetCommentRequiredForReanalysis(ssfrom As Decimal?, lc As Decimal?) As Boolean
        Return CreateUnitOfWork.Comment.IsCommentRequiredForReanalysis(ssfrom, lc)
    End Function

    <ActionExceptionMessage("CommentAddParameterGroup")>
    Public Function Add(<FromBody()> ByVal aDTOwithComment As SingleCommentDTO) As HttpResponseMessage
        ' Opens the unit of work explicitly in read-write mode, while the other actions use the
        ' default.
        Using factory = CreateUnitOfWork(DatabaseAccessMode.ReadWrite)

            ' TryCast gives Nothing when the DTO lacks IDTOWithLifecycle, and that Nothing is
            ' passed straight to Add.
            factory.Comment.Add(TryCast(aDTOwithComment.DTO, Model.Interfaces.IDTOWithLifecycle), aDTOwithComment.Comment)
            Dim transactionId As Integer = factory.FactorySession.TransactionId

            factory.SaveChanges("Assign ParameterGroups!")
        End Using

        Return Request.CreateResponse(HttpStatusCode.OK)
    End Function

    <ActionExceptionMessage("AddComment")>
    Public Function AddComment(<FromBody()> ByVal data As MultipleCommentDTO) As HttpResponseMessage
        Using factory = CreateUnitOfWork()
            factory.Comment.AddHistoryComment(data.DTO, data.Comment)

            ' The user's comment text is also used as the SaveChanges message.
            factory.SaveChanges(data.Comment)
        End Using

        Return Request.CreateResponse(HttpStatusCode.OK)
    End Function
End Class
End Namespace
