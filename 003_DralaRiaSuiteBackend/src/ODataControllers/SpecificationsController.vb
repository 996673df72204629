' Reads and saves specifications, and both actions are gated by the InterSpec application licence
' attribute. Get forwards filters, layout fields, ordering, paging, the count flag, a list of
' workspace ids and an optional single workspace id to the specification header query. Submit
' applies edited grid rows in one unit of work. For each row marked for saving, it updates
' standard properties, info fields, attributes and material plants, then saves everything with a
' single SaveChanges call.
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
    Public Class SpecificationsController
        Inherits BaseController

        ''' <summary>
        ''' workspaceId is optional and stays Nothing when the query string omits it. It is passed
        ''' alongside workspaceIds, and GetHeaders decides how the two combine.
        ''' </summary>
        <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterSpecApplication)>
        Public Function [Get](<FromUri> ByVal filter As List(Of TaskFilterDTO), <FromUri> ByVal layoutFields As List(Of String), <FromUri> workspaceIds As List(Of Decimal), <FromUri> expression As String, <FromUri> Optional workspaceId As Decimal? = Nothing) As ODataWrapper(Of SpecificationFullDTO)
            Try
                Using factory = CreateUnitOfWork(EventManagerType.None)
                    Return factory.Interspec.Specification.GetHeaders(filter.ToList, layoutFields, OrderBy, Skip, Take, IncludeCount, workspaceIds, expression, workspaceId)
                End Using

            Catch ex As Exception
                Log.[Error](String.Format("Get failed in SpecificationsController!"), ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try
        End Function

        <System.Web.Http.HttpPost>
        <ValidationResponseFilter>
        <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterSpecApplication)>
        <ActionExceptionMessage("Specifications save changes failed!")>
        Public Function Submit(<FromBody()> ByVal aChangeSet As IEnumerable(Of Microsoft.Web.Http.Data.ChangeSetEntry)) As HttpResponseMessage
            ' A missing body yields 200 with an empty array.
            If aChangeSet Is Nothing Then Return ControllerContext.Request.CreateResponse(HttpStatusCode.OK, New List(Of Microsoft.Web.Http.Data.ChangeSetEntry)().ToArray)
            Dim changeSet = aChangeSet.ToList
            Using factory = CreateUnitOfWork()
                ' Every updated row is stamped with this one session TransactionId, so all entries
                ' of a single submit share it.
                Dim transactionId = factory.FactorySession.TransactionId
                For Each changeSetEntry In changeSet
                    ' Two separate deserializations keep initialEntity as received while
                    ' aSpecification is changed by the update calls and by TransactionId;
                    ' GetUpdatedProperties then compares them to build the returned entity.
                    Dim initialEntity = JsonConvert.DeserializeObject(Of SpecificationGridRowDTO)(changeSetEntry.Entity.ToString, RnD.Common.Serialization.JsonSerializerSettings.Settings)
                    Dim aSpecification = JsonConvert.DeserializeObject(Of SpecificationGridRowDTO)(changeSetEntry.Entity.ToString, RnD.Common.Serialization.JsonSerializerSettings.Settings)
                    Dim originalEntity = JsonConvert.DeserializeObject(Of SpecificationGridRowDTO)(changeSetEntry.OriginalEntity.ToString, RnD.Common.Serialization.JsonSerializerSettings.Settings)
                    If aSpecification.ShouldSaveChanges Then
                        factory.Interspec.Specification.UpdateStandardProperties(aSpecification, originalEntity)
                        factory.Interspec.SpecificationInfoField.UpdateInfoFields(aSpecification.InfoFields, originalEntity.InfoFields)
                        factory.Interspec.SpecificationAttributes.UpdateAttributes(aSpecification, originalEntity)
                        ' Plants are updated against the row's MaterialId by comparing the edited
                        ' plant list with the original one.
                        factory.Interspec.Material.UpdateSpecificationPlants(aSpecification.MaterialId, aSpecification.Plants, originalEntity.Plants)
                        aSpecification.TransactionId = transactionId
                        changeSetEntry.Entity = RnD.BusinessLayer.EF.Helpers.ResponseHelper.GetUpdatedProperties(initialEntity, aSpecification)
                        changeSetEntry.OriginalEntity = Nothing
                    End If
                Next
                ' The save runs once after the loop, so an exception in any entry exits before
                ' this call. Rows with ShouldSaveChanges False are returned as sent.
                factory.SaveChanges(saveUnregistered:=True)
            End Using
            Return ControllerContext.Request.CreateResponse(HttpStatusCode.OK, changeSet.ToArray)
        End Function
    End Class

End Namespace
