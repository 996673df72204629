' Serves enquiry headers. Get opens a unit of work with no event manager, passes the client's
' filters with the inherited OrderBy, Skip, Take and IncludeCount values to the enquiry header
' query, and returns the wrapped result.
Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.OData
Imports System.Web.Http.OData.Query
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.BusinessLayer.Interfaces.SCC.Model
Imports RnD.Common.Enums
Imports RnDSuiteBackend.Controllers
Imports RnDSuiteBackend.Extensions

Namespace Global.RnDSuiteBackend.ODataControllers
    Public Class EnquirysController
        Inherits BaseController

        Public Function [Get](<FromUri> ByVal filter As TaskFilterDTO()) As ODataWrapper(Of EnquiryHeaderDTO)
            Try
                Using factory = CreateUnitOfWork(EventManagerType.None)
                    Return factory.SCC.Enquiry.GetHeaders(filter.ToList, OrderBy, Skip, Take, IncludeCount)
                End Using
            Catch ex As Exception
                Log.[Error](String.Format("Get failed in SpecificationsController!"), ex)
                ' The Using block has already disposed the unit of work by this point, and the
                ' client gets a 500 whose body is the exception message.
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try
        End Function


    End Class
End Namespace
