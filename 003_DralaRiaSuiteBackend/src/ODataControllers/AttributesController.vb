Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Enums

Namespace Global.RnDSuiteBackend.ODataControllers
    ''' <summary>
    ''' Returns attribute headers filtered by the URI filters and paged through the base
    ''' controller's ordering, skip, take and count values.
    ''' </summary>
    Public Class AttributesController
        Inherits Controllers.BaseController

        ' GET: api/Attributes
        Public Function [Get](<FromUri> filter As TaskFilterDTO()) As ODataWrapper(Of AttributeDTO)
            ' A null filter makes ToList throw, which is caught below like any other failure.
            Try
                Using lUOW As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.SuiteEventManager)
                    Return lUOW.Attributes.GetHeaders(filter.ToList, OrderBy, Skip, Take,, IncludeCount)
                End Using
            Catch ex As Exception
                ' Any failure becomes a 500 whose body is the exception message.
                Log.Error($"Get failed in AttributesController!", ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try
        End Function
    End Class
End Namespace
