' Lists workflows and saves grid edits made to them. Get calls CreateUnitOfWork without an event
' manager argument, unlike the other list controllers, and passes Nothing for one argument of the
' workflow header query. Submit treats each incoming row as a specification grid row and updates
' only its info fields and attributes. It then stamps the row with the session TransactionId and
' saves all entries with one SaveChanges call.
Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Interspec.Model
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Enums
Imports RnDSuiteBackend.Controllers
Imports RnDSuiteBackend.Extensions
Imports RnDSuiteBackend.Filters
Namespace Global.RnDSuiteBackend.ODataControllers
    Public Class WorkflowsController
        Inherits BaseController

        Public Function [Get](<FromUri> ByVal filter As TaskFilterDTO(), <FromUri> ByVal layoutFields As List(Of String), <FromUri> ByVal expression As String) As ODataWrapper(Of WorkflowFullDTO)
            Try
                Using factory = CreateUnitOfWork
                    Return factory.Workflow.GetHeaders(filter.ToList, layoutFields, OrderBy, Skip, Take, IncludeCount, Nothing, expression)
                End Using

            Catch ex As Exception
                Log.[Error](String.Format("Get failed in SpecificationsController!"), ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try
        End Function

        <System.Web.Http.HttpPost>
        <ValidationResponseFilter()>
        Public Function Submit(<FromBody()> ByVal aChangeSet As IEnumerable(Of Microsoft.Web.Http.Data.ChangeSetEntry)) As HttpResponseMessage
            ' A missing body yields 200 with an empty array, as in the other submit actions.
            If aChangeSet Is Nothing Then Return ControllerContext.Request.CreateResponse(HttpStatusCode.OK, New List(Of Microsoft.Web.Http.Data.ChangeSetEntry)().ToArray)
            Dim changeSet = aChangeSet.ToList
            Using factory = CreateUnitOfWork
                Dim transactionId = factory.FactorySession.TransactionId
                For Each changeSetEntry In changeSet
                    ' Translate the entity from the changeset entry to a SpecificationGridRowDTO:
                    Dim aSpecification = JsonConvert.DeserializeObject(Of SpecificationGridRowDTO)(changeSetEntry.Entity.ToString, RnD.Common.Serialization.JsonSerializerSettings.Settings)
                    Dim originalEntity = JsonConvert.DeserializeObject(Of SpecificationGridRowDTO)(changeSetEntry.OriginalEntity.ToString, RnD.Common.Serialization.JsonSerializerSettings.Settings)
                    ' Unlike the specifications submit, no standard properties or plants are
                    ' updated here, and the row is not deserialized a second time for comparison.
                    If aSpecification.ShouldSaveChanges Then
                        factory.Interspec.SpecificationInfoField.UpdateInfoFields(aSpecification.InfoFields, originalEntity.InfoFields)
                        factory.Interspec.SpecificationAttributes.UpdateAttributes(aSpecification, originalEntity)

                        aSpecification.TransactionId = transactionId
                        ' The whole deserialized row, with its new TransactionId, replaces the
                        ' submitted JSON instead of the result of GetUpdatedProperties.
                        changeSetEntry.Entity = aSpecification
                        changeSetEntry.OriginalEntity = Nothing
                    End If
                Next
                ' One SaveChanges covers all entries. Rows with ShouldSaveChanges False go back
                ' unchanged, with OriginalEntity kept.
                factory.SaveChanges(saveUnregistered:=True)
            End Using
            Return ControllerContext.Request.CreateResponse(HttpStatusCode.OK, changeSet.ToArray)
        End Function
    End Class

End Namespace
