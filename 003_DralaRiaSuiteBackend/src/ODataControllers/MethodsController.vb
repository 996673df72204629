' Serves sample parameter methods to a grid client. Get returns one page of method headers, and
' Submit saves the edits the client sends back as a change set. Each call opens its own unit of
' work, and any failure in Get reaches the client as an HTTP 500 carrying the exception message.
Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports RnD.BusinessLayer.Interfaces.Model
Imports Microsoft.Web.Http.Data
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.Common.Serialization
Imports JsonSerializerSettings = RnD.Common.Serialization.JsonSerializerSettings
Imports RnDSuiteBackend.Filters
Imports RnDSuiteBackend.Controllers

Namespace Global.RnDSuiteBackend.ODataControllers
Public Class MethodsController
    Inherits BaseController

    Public Function [Get](<FromUriAttribute()> filter As TaskFilterDTO(), <FromUriAttribute()> scannedElements As List(Of MethodHeaderDTO), <FromUriAttribute()> expression As String, <FromUriAttribute()> Optional innerColumns As List(Of String) = Nothing) As ODataWrapper(Of MethodFullDTO)
        Try
            ' The filter array is turned into a list before it is passed on, so a missing filter
            ' makes ToList throw here, and the catch below turns that into a 500.
            Return CreateUnitOfWork.SampleParameterMethods.GetSampleMethodsHeaders(filter.ToList, OrderBy, Skip, Take, scannedElements, innerColumns, expression)
        Catch ex As Exception
            Log.Error($"Get failed in MethodsController!", ex)

            Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
        End Try
    End Function

    <HttpPost>
    <ValidationResponseFilter>
    <ActionExceptionMessage("Methods save changes failed! ")>
    Public Function Submit(<FromBody> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
        ' A missing body gets a 200 with an empty array, and no unit of work is opened.
        If aChangeSet Is Nothing Then
            Return ControllerContext.Request.CreateResponse(Net.HttpStatusCode.OK, New List(Of ChangeSetEntry)().ToArray)
        End If

        Dim changeSets = aChangeSet.ToList
        Dim sampleParameterMethodModified As WorklistMethodDTO, sampleParameterMethodOriginal As WorklistMethodDTO
        Dim sampleParameterMethodListModified = New List(Of MethodFullDTO)()
        Dim sampleParameterMethodListOriginal = New List(Of MethodFullDTO)()

        ' Every entry shares this unit of work and its transaction id, and nothing is written
        ' until the single SaveChanges call after the loop.
        Using uow = CreateUnitOfWork()
            Dim transactionId = uow.FactorySession.TransactionId
            changeSets.ForEach(
                Sub(changeSet As ChangeSetEntry)

                    sampleParameterMethodModified = JsonConvert.DeserializeObject(Of WorklistMethodDTO)(changeSet.Entity.ToString, JsonSerializerSettings.Settings)

                    If sampleParameterMethodModified.ShouldSaveChanges Then

                        sampleParameterMethodModified.TransactionId = transactionId
                        sampleParameterMethodOriginal = JsonConvert.DeserializeObject(Of WorklistMethodDTO)(changeSet.OriginalEntity.ToString, JsonSerializerSettings.Settings)

                        ' The modified and original copies are added at the same position in the
                        ' two lists, so Update can pair them by index. For example, three entries
                        ' with two of them flagged give two-item lists, while the reply still
                        ' holds all three entries.
                        sampleParameterMethodListModified.Add(sampleParameterMethodModified)
                        sampleParameterMethodListOriginal.Add(sampleParameterMethodOriginal)

                        ' Flagged entries go back as the typed DTO carrying the transaction id,
                        ' with no original values. Entries that are not flagged keep the raw
                        ' entity and the original values they arrived with.
                        changeSet.Entity = sampleParameterMethodModified
                        changeSet.OriginalEntity = Nothing
                    End If

                End Sub)
            uow.SampleParameterMethods.Update(sampleParameterMethodListModified, sampleParameterMethodListOriginal)
            uow.SaveChanges()
        End Using

        Return ControllerContext.Request.CreateResponse(Net.HttpStatusCode.OK, changeSets.ToArray)
    End Function
End Class
End Namespace
