' Returns equipment rows for the open wizard as an OData wrapper, filtered by the query-string
' filters, scanned element ids and expression. Ordering and paging come from the base controller.
' Failures are logged and returned as HTTP 500 with the exception message.
Imports DralaRiaSuiteBackend
Imports System.Collections.Generic
Imports System.Net.Http
Imports System.Web.Http
Imports Microsoft.Web.Http.Data
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces
Imports RnD.Common
Imports RnD.Common.Serialization
Imports RnD.BusinessLayer.Interfaces.Master
Imports Enums = RnD.Common.Enums
Imports RnDSuiteBackend.Filters

Namespace Global.RnDSuiteBackend.ODataControllers
Public Class EquipmentsController
  Inherits RnDSuiteBackend.Controllers.BaseController

  <AuthorizeByUserLicense(Enums.FunctionalAccessRights.APPLIC.InterLimsClient)>
  Public Function [Get](<FromUri()> filter As Model.TaskFilterDTO(), <FromUri()> scannedElements As Decimal(), <FromUri()> expression As String) As Model.ODataWrapper(Of Model.EquipmentFullDTO)
    Try
      ' The filter array is turned into a list and passed with OrderBy, Skip and Take from
      ' BaseController to GetHeadersForOpenWizard.
      Return CreateUnitOfWork(Enums.EventManagerType.None).Equipments.GetHeadersForOpenWizard(filter.ToList, OrderBy, Skip, Take, scannedElements, expression)
    Catch ex As Exception
      Log.Error("Cannot retrieve the list of Equipments!", ex)
      Throw New HttpResponseException(Me.Request.CreateResponse(Net.HttpStatusCode.InternalServerError, ex.Message))
    End Try
  End Function
End Class
End Namespace
