' Serves chart rows for a grid and saves edited charts sent as a change set. Get combines the
' query-string filters, scanned element ids and expression with the ordering and paging values of
' the base controller. Submit reads each entry's edited and original chart from JSON, passes both
' to the chart layer and saves them in a separate unit of work for each entry.
Imports DralaRiaSuiteBackend
Imports System.Net.Http
Imports System.Web.Http
Imports RnD.Common
Imports RnD.BusinessLayer.Interfaces
Imports RnDSuiteBackend.Filters
Imports Microsoft.Web.Http.Data
Imports RnD.Common.Serialization

Namespace Global.RnDSuiteBackend.ODataControllers
  Public Class ChartsController
    Inherits RnDSuiteBackend.Controllers.BaseController

    <AuthorizeByUserLicense(Enums.FunctionalAccessRights.APPLIC.InterLimsClient)>
    Public Function [Get](<FromUri()> filter As Model.TaskFilterDTO(), <FromUri()> scannedElements As Decimal(), <FromUri()> expression As String) As Model.ODataWrapper(Of Model.ChartFullDTO)
      Try
        ' OrderBy, Skip and Take come from BaseController, not from parameters of this action.
        Return CreateUnitOfWork(Enums.EventManagerType.None).Charts.GetHeaders(filter.ToList, OrderBy, Skip, Take, scannedElements, expression)
      Catch ex As Exception
        Log.Error("Cannot retrieve the list of Charts!", ex)
        ' Any failure is logged and then returned to the client as HTTP 500 with the exception
        ' message as the body.
        Throw New HttpResponseException(Me.Request.CreateResponse(Net.HttpStatusCode.InternalServerError, ex.Message))
      End Try
    End Function

    <ActionExceptionMessage("Chart save changes failed! ")>
    <ValidationResponseFilter>
    <HttpPost()>
    Public Function Submit(<FromBody()> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
      If aChangeSet Is Nothing Then
        ' A missing body is answered with 200 and an empty array, not with an error.
        Return Me.ControllerContext.Request.CreateResponse(Of ChangeSetEntry())(Net.HttpStatusCode.OK, New List(Of ChangeSetEntry)().ToArray)
      End If

      Dim chartChangeSet As List(Of ChangeSetEntry) = aChangeSet.ToList()
      For Each entry As ChangeSetEntry In chartChangeSet
        Dim chart As Model.ChartFullDTO = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Model.ChartFullDTO)(entry.Entity.ToString, JsonSerializerSettings.Settings)
        Dim original As Model.ChartFullDTO = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Model.ChartFullDTO)(entry.OriginalEntity.ToString, JsonSerializerSettings.SettingsWithoutValidation)

        ' Each entry gets its own unit of work and its own SaveChanges, so entries processed
        ' before a failing one remain saved.
        Using ctx = CreateUnitOfWork(Enums.EventManagerType.None)
          ctx.Chart.UpdateChart(chart, original)

          ctx.EventManagerType = Enums.EventManagerType.None
          ctx.SaveChanges(Nothing, True)

          entry.Entity = chart
          ' The response carries the deserialized chart back as the entity, with the original
          ' snapshot cleared.
          entry.OriginalEntity = Nothing
        End Using
      Next
      Return Me.ControllerContext.Request.CreateResponse(Of ChangeSetEntry())(Net.HttpStatusCode.OK, chartChangeSet.ToArray)
    End Function

  End Class
End Namespace
