' Lists active plate types. Get opens a unit of work with no event manager and forwards the
' filters, ordering, paging values and scanned element ids to the active header query, turning any
' failure into a logged HTTP 500.
Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Enums
Imports RnDSuiteBackend.Controllers

Namespace Global.RnDSuiteBackend.ODataControllers
    Public Class PlateTypesController
        Inherits BaseController

        Public Function [Get](<FromUri> ByVal filter As TaskFilterDTO(), <FromUri> ByVal scannedElements As Decimal()) As ODataWrapper(Of PlateTypeHeaderDTO)
            Try
                Using Factory = CreateUnitOfWork(EventManagerType.None)
                    ' If filter is Nothing, ToList throws and the catch below reports it as a 500.
                    Return Factory.PlateTypes.GetActiveHeaders(filter.ToList, OrderBy, Skip, Take, scannedElements)
                End Using
            Catch ex As Exception
                Log.[Error](String.Format("Getting Plate type list failed!"), ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try
        End Function
    End Class
End Namespace
