' Exposes HTTP POST endpoints that each return an integer count of one kind of record, such as
' methods, samples, specifications or prices. Every action follows the same path. Filter criteria
' arrive as a TaskFilterDTO array in the request body. Scanned identifiers, an expression string
' and sometimes a workspace id come from the URI. The array becomes a list that is never Nothing,
' a fresh unit of work is created with EventManagerType.Nothing, and one repository's GetCount or
' GetApprovalCount receives that list along with OrderBy, which is not declared in this class. Any
' exception is logged and returned to the caller as a 500 response carrying the exception message.
Imports DralaRiaSuiteBackend
Imports System.Linq
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Enums

Namespace Global.RnDSuiteBackend.Controllers
    Partial Public Class CountController
        Inherits BaseController
        ''' <summary>
        ''' Count rows for the specified params(Method table).
        ''' </summary>
        ''' <param name="filter">Instance of the specified TaskFilterDTO properties used to filter the result.</param>
        ''' <param name="scannedElements">List of MethodHeaderDTO elements.</param>
        ''' <param name="expression">standard OData parameter (string).</param>
        ''' <returns>Number of matching Methods.</returns>
        <HttpPost()>
        Public Function MethodsCount(<FromBody()> filter() As TaskFilterDTO,
                                     <FromUri()> scannedElements As List(Of MethodHeaderDTO),
                                     <FromUri> expression As String) As Integer
            ' The Try covers both building the unit of work and the repository call, so a failure
            ' in either is logged and reported the same way.
            Try
                ' Starting from an empty list means GetCount always receives a non-null
                ' collection; when the body binds to Nothing, filters.Count is 0.
                Dim filters = New List(Of TaskFilterDTO)
                If filter IsNot Nothing Then
                    ' ToList copies the posted array into a new List in the same order, so a
                    ' three-element body yields a three-element list.
                    filters = filter.ToList
                End If
                ' Here scannedElements is a list of MethodHeaderDTO objects bound from the URI
                ' rather than a Decimal array as in the other actions. It is forwarded unchanged
                ' with OrderBy to the SampleParameterMethods repository, and its integer result
                ' becomes the response body.
                Return CreateUnitOfWork(EventManagerType.Nothing).SampleParameterMethods.GetCount(filters, OrderBy, scannedElements, expression)
            Catch ex As Exception
                ' Logging the exception object before converting it keeps the full exception,
                ' stack trace included, on the server, while the client only gets the message
                ' text.
                Log.[Error]($"Get failed in MethodsController!", ex)
                ' HttpResponseException makes Web API answer with status 500 and ex.Message as
                ' content. An HttpResponseException raised inside the Try would also land here and
                ' be re-sent as a 500.
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try

        End Function
        ''' <summary>
        ''' Count rows for the specified params(Equipment table).
        ''' </summary>
        ''' <param name="filter">Instance of the specified TaskFilterDTO properties used to filter the result.</param>
        ''' <param name="expression">standard OData parameter (string).</param>
        <HttpPost()>
        Public Function EquipmentsCount(<FromBody()> filter() As TaskFilterDTO,
                                        <FromUri> expression As String) As Integer
            ' Same conversion and error handling as MethodsCount, but equipment counting takes no
            ' scanned identifiers.
            Try
                Dim filters = New List(Of TaskFilterDTO)
                If filter IsNot Nothing Then
                    filters = filter.ToList
                End If
                ' Equipments.GetCount is called with three arguments, so only the filter list,
                ' OrderBy and the expression reach the repository.
                Return CreateUnitOfWork(EventManagerType.Nothing).Equipments.GetCount(filters, OrderBy, expression)
            Catch ex As Exception
                Log.[Error]($"Cannot retrieve the list of Equipments!", ex)
                ' The client receives either the full count or this 500 error, never a partial
                ' result.
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try

        End Function
        ''' <summary>
        ''' Counts charts; scannedElements is a Decimal array bound from the URI and forwarded
        ''' without checks.
        ''' </summary>
        <HttpPost()>
        Public Function ChartsCount(<FromBody()> filter() As TaskFilterDTO,
                                    <FromUri()> scannedElements() As Decimal,
                                    <FromUri> expression As String) As Integer
            Try
                Dim filters = New List(Of TaskFilterDTO)
                If filter IsNot Nothing Then
                    filters = filter.ToList
                End If
                ' The chart repository gets the four arguments in the same order as the other
                ' scanned-id counts: filters, OrderBy, ids, expression.
                Return CreateUnitOfWork(EventManagerType.Nothing).Charts.GetCount(filters, OrderBy, scannedElements, expression)
            Catch ex As Exception
                Log.[Error]($"Cannot retrieve the list of Charts!", ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try

        End Function
        ''' <summary>
        ''' workspaceId is optional; when the URI omits it, the default Nothing is forwarded, so the
        ''' repository sees an empty Decimal? rather than 0.
        ''' </summary>
        <HttpPost()>
        Public Function RequestsCount(<FromBody> filter() As TaskFilterDTO,
                                      <FromUri()> scannedElements() As Decimal,
                                      <FromUri> expression As String,
                                      <FromUri()> Optional workspaceId As Decimal? = Nothing) As Integer
            Try
                Dim filters = New List(Of TaskFilterDTO)
                If filter IsNot Nothing Then
                    filters = filter.ToList
                End If
                ' workspaceId travels as a fifth argument. Only requests, samples and the two
                ' specification counts forward a workspace id.
                Return CreateUnitOfWork(EventManagerType.Nothing).Requests.GetCount(filters, OrderBy, scannedElements, expression, workspaceId)
            Catch ex As Exception
                Log.[Error]($"GetRequests has failed!", ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try

        End Function

        ''' <summary>
        ''' Counts schedulers with the common shape of body filters plus URI ids and expression.
        ''' </summary>
        <HttpPost()>
        Public Function SchedulersCount(<FromBody> filter() As TaskFilterDTO,
                                        <FromUri()> scannedElements() As Decimal,
                                        <FromUri> expression As String) As Integer
            Try
                Dim filters = New List(Of TaskFilterDTO)
                If filter IsNot Nothing Then
                    filters = filter.ToList
                End If
                ' The Schedulers repository returns the number directly; nothing is added or
                ' adjusted here before it is returned.
                Return CreateUnitOfWork(EventManagerType.Nothing).Schedulers.GetCount(filters, OrderBy, scannedElements, expression)
            Catch ex As Exception
                Log.[Error]($"GetScheduler has failed!", ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try

        End Function
        ''' <summary>
        ''' Has the same parameters as SchedulersCount but is served by a separate repository.
        ''' </summary>
        <HttpPost()>
        Public Function SchedulerTemplatesCount(<FromBody> filter() As TaskFilterDTO,
                                                <FromUri()> scannedElements() As Decimal,
                                                <FromUri> expression As String) As Integer
            Try
                Dim filters = New List(Of TaskFilterDTO)
                If filter IsNot Nothing Then
                    filters = filter.ToList
                End If
                ' The count comes from the SchedulerTemplates repository, so templates and
                ' schedulers are counted independently even for identical filters.
                Return CreateUnitOfWork(EventManagerType.Nothing).SchedulerTemplates.GetCount(filters, OrderBy, scannedElements, expression)
            Catch ex As Exception
                Log.[Error]($"GetScheduler has failed!", ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try

        End Function
        ''' <summary>
        ''' Counts samples and, like RequestsCount, accepts an optional workspace id from the URI.
        ''' </summary>
        <HttpPost()>
        Public Function SamplesCount(<FromBody()> filter() As TaskFilterDTO,
                                  <FromUri()> scannedElements() As Decimal,
                                  <FromUri> expression As String,
                                  <FromUri()> Optional workspaceId As Decimal? = Nothing) As Integer
            Try
                Dim filters = New List(Of TaskFilterDTO)
                ' A body of null leaves filter as Nothing; the empty list from the line above is
                ' then passed on.
                If filter IsNot Nothing Then
                    filters = filter.ToList
                End If
                ' Samples.GetCount takes the five-argument form, with workspaceId last, mirroring
                ' the Requests call.
                Return CreateUnitOfWork(EventManagerType.Nothing).Samples.GetCount(filters, OrderBy, scannedElements, expression, workspaceId)
            Catch ex As Exception
                Log.[Error]($"Count failed in SampleController!", ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try
        End Function
        ''' <summary>
        ''' Count rows for the specified params(Worksheet table).
        ''' </summary>
        ''' <param name="filter">Instance of the specified TaskFilterDTO properties used to filter the result.</param>
        ''' <param name="scannedElements">standard OData parameter array(decimal).</param>
        ''' <param name="expression">standard OData parameter (string).</param>
        <HttpPost()>
        Public Function WorksheetsCount(<FromBody()> filter() As TaskFilterDTO,
                                       <FromUri()> scannedElements() As Decimal,
                                       <FromUri> expression As String) As Integer
            ' The filter array is copied into a list before the call, following the same pattern
            ' as every other action.
            Try
                Dim filters = New List(Of TaskFilterDTO)
                If filter IsNot Nothing Then
                    filters = filter.ToList
                End If
                ' Worksheets are counted with filters, OrderBy, ids and expression; no workspace
                ' id applies to this entity here.
                Return CreateUnitOfWork(EventManagerType.Nothing).Worksheets.GetCount(filters, OrderBy, scannedElements, expression)
            Catch ex As Exception
                Log.[Error]($"Cannot retrieve the list of Worksheets!", ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try

        End Function
        ''' <summary>
        ''' Counts plates using the shared four-argument shape.
        ''' </summary>
        <HttpPost()>
        Public Function PlatesCount(<FromBody()> filter() As TaskFilterDTO,
                                       <FromUri()> scannedElements() As Decimal,
                                       <FromUri> expression As String) As Integer
            Try
                Dim filters = New List(Of TaskFilterDTO)
                If filter IsNot Nothing Then
                    filters = filter.ToList
                End If
                ' Each call builds its own unit of work, so no repository state is shared between
                ' two concurrent count requests handled by this class.
                Return CreateUnitOfWork(EventManagerType.Nothing).Plates.GetCount(filters, OrderBy, scannedElements, expression)
            Catch ex As Exception
                Log.[Error]($"Cannot retrieve the list of Plates!", ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try

        End Function
        ''' <summary>
        ''' Count rows for the specified params(Workflow table).
        ''' </summary>
        ''' <param name="filter">Instance of the specified TaskFilterDTO properties used to filter the result.</param>
        ''' <param name="scannedElements">standard OData parameter array(decimal).</param>
        ''' <param name="expression">standard OData parameter (string).</param>
        <HttpPost()>
        Public Function WorkflowCount(<FromBody()> filter() As TaskFilterDTO,
                                     <FromUri()> scannedElements() As Decimal,
                                     <FromUri> expression As String) As Integer
            ' The Try starts before the list is built, so even an unexpected conversion error
            ' returns a 500.
            Try
                Dim filters = New List(Of TaskFilterDTO)
                If filter IsNot Nothing Then
                    filters = filter.ToList
                End If
                ' The Workflow repository gets the same four arguments as Worksheets and Plates.
                Return CreateUnitOfWork(EventManagerType.Nothing).Workflow.GetCount(filters, OrderBy, scannedElements, expression)
            Catch ex As Exception
                Log.[Error]($"Cannot retrieve the list of Work flows!", ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try

        End Function
        ''' <summary>
        ''' Count rows for the specified params(Specification table).
        ''' </summary>
        ''' <param name="filter">Instance of the specified TaskFilterDTO properties used to filter the result.</param>
        ''' <param name="scannedElements">standard OData parameter array(decimal).</param>
        ''' <param name="expression">standard OData parameter (string).</param>
        <HttpPost()>
        Public Function SpecificationCount(<FromBody()> filter() As TaskFilterDTO,
                                    <FromUri()> scannedElements() As Decimal,
                                    <FromUri> expression As String,
                                    <FromUri()> Optional workspaceId As Decimal? = Nothing) As Integer
            ' The workspace id is optional here as well and defaults to Nothing.
            Try
                Dim filters = New List(Of TaskFilterDTO)
                If filter IsNot Nothing Then
                    filters = filter.ToList
                End If
                ' Specifications are reached through the nested Interspec member of the unit of
                ' work instead of a top-level repository.
                Return CreateUnitOfWork(EventManagerType.Nothing).Interspec.Specification.GetCount(filters, OrderBy, scannedElements, expression, workspaceId)
            Catch ex As Exception
                Log.[Error]($"Cannot retrieve the list of Specifications!", ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try

        End Function
        ''' <summary>
        ''' Counts materials; unlike SpecificationCount, there is no workspace id parameter.
        ''' </summary>
        <HttpPost()>
        Public Function MaterialsCount(<FromBody()> filter() As TaskFilterDTO,
                                    <FromUri()> scannedElements() As Decimal,
                                    <FromUri> expression As String) As Integer
            Try
                Dim filters = New List(Of TaskFilterDTO)
                If filter IsNot Nothing Then
                    filters = filter.ToList
                End If
                ' Material also sits under Interspec but uses the four-argument GetCount without
                ' workspaceId.
                Return CreateUnitOfWork(EventManagerType.Nothing).Interspec.Material.GetCount(filters, OrderBy, scannedElements, expression)
            Catch ex As Exception
                Log.[Error]($"Cannot retrieve the list of Materials!", ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try

        End Function

        ''' <summary>
        ''' Takes exactly the same parameters as SpecificationCount.
        ''' </summary>
        <HttpPost>
        Public Function ApproveSpecificationCount(<FromBody> filter() As TaskFilterDTO,
                                                  <FromUri()> scannedElements() As Decimal,
                                                  <FromUri> expression As String,
                                                  <FromUri()> Optional workspaceId As Decimal? = Nothing) As Integer
            Try
                Dim filters = New List(Of TaskFilterDTO)
                If filter IsNot Nothing Then
                    filters = filter.ToList
                End If
                ' Calls GetApprovalCount instead of GetCount on the same Specification repository
                ' with identical arguments. The two endpoints therefore differ only in which
                ' repository method produces the number.
                Return CreateUnitOfWork(EventManagerType.Nothing).Interspec.Specification.GetApprovalCount(filters, OrderBy, scannedElements, expression, workspaceId)
            Catch ex As Exception
                Log.[Error]($"Cannot retrieve the list of Specifications!", ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try
        End Function
        ''' <summary>
        ''' Count rows for the specified params(Document table).
        ''' </summary>
        ''' <param name="filter">Instance of the specified TaskFilterDTO properties used to filter the result.</param>
        ''' <param name="scannedElements">standard OData parameter array(decimal).</param>
        ''' <param name="expression">standard OData parameter (string).</param>
        <HttpPost()>
        Public Function DocumentsCount(<FromBody()> filter() As TaskFilterDTO,
                                              <FromUri()> scannedElements() As Decimal,
                                              <FromUri> expression As String) As Integer
            ' Same pattern: default empty list, copy of the body array, then the repository count.
            Try
                Dim filters = New List(Of TaskFilterDTO)
                If filter IsNot Nothing Then
                    filters = filter.ToList
                End If
                ' Documents are counted through the Document repository with ids and expression
                ' from the URI.
                Return CreateUnitOfWork(EventManagerType.Nothing).Document.GetCount(filters, OrderBy, scannedElements, expression)
            Catch ex As Exception
                Log.[Error]($"Cannot retrieve the list of Documents!", ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try

        End Function
        ''' <summary>
        ''' Count rows for the specified params(Sample Types table).
        ''' </summary>
        ''' <param name="filter">Instance of the specified TaskFilterDTO properties used to filter the result.</param>
        ''' <param name="expression">standard OData parameter (string).</param>
        <HttpPost()>
        Public Function SampleTypesCount(<FromBody()> filter() As TaskFilterDTO,
                                         <FromUri> expression As String) As Integer
            ' This action has no scannedElements parameter, so clients send only the body filters
            ' and the expression.
            Try
                Dim filters = New List(Of TaskFilterDTO)
                If filter IsNot Nothing Then
                    filters = filter.ToList
                End If
                ' Nothing fills the third position, where other actions pass scannedElements, so
                ' the four-argument GetCount is still used without any ids.
                Return CreateUnitOfWork(EventManagerType.Nothing).SampleTypes.GetCount(filters, OrderBy, Nothing, expression)
            Catch ex As Exception
                Log.[Error]($"Cannot retrieve the list of Sample Types!", ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try

        End Function
        ''' <summary>
        ''' Count rows for the specified params(Request Templates table).
        ''' </summary>
        ''' <param name="filter">Instance of the specified TaskFilterDTO properties used to filter the result.</param>
        ''' <param name="expression">standard OData parameter (string).</param>
        <HttpPost()>
        Public Function RequestTemplatesCount(<FromBody()> filter() As TaskFilterDTO,
                                         <FromUri> expression As String) As Integer
            ' Same conversion as above: a missing body yields an empty filter list, a two-element
            ' array a two-element list.
            Try
                Dim filters = New List(Of TaskFilterDTO)
                If filter IsNot Nothing Then
                    filters = filter.ToList
                End If
                ' Request templates take no scanned ids, so Nothing is passed in that position, as
                ' for sample types.
                Return CreateUnitOfWork(EventManagerType.Nothing).RequestTemplates.GetCount(filters, OrderBy, Nothing, expression)
            Catch ex As Exception
                Log.[Error]($"Cannot retrieve the list of Request templates!", ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try

        End Function
        ''' <summary>
        ''' Count rows for the specified params(WorksheetType table).
        ''' </summary>
        ''' <param name="filter">Instance of the specified TaskFilterDTO properties used to filter the result.</param>
        ''' <param name="expression">standard OData parameter (string).</param>
        <HttpPost()>
        Public Function WorksheetTypesCount(<FromBody()> filter() As TaskFilterDTO,
                                         <FromUri> expression As String) As Integer
            ' The Try spans the whole body, including CreateUnitOfWork.
            Try
                Dim filters = New List(Of TaskFilterDTO)
                If filter IsNot Nothing Then
                    filters = filter.ToList
                End If
                ' As with sample and request templates, Nothing takes the place of scanned ids in
                ' the GetCount call.
                Return CreateUnitOfWork(EventManagerType.Nothing).WorksheetTypes.GetCount(filters, OrderBy, Nothing, expression)
            Catch ex As Exception
                Log.[Error]($"Cannot retrieve the list of Worksheets Types!", ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try

        End Function
        ''' <summary>
        ''' Counts prices from body filters and a URI expression only.
        ''' </summary>
        <HttpPost()>
        Public Function PricesCount(<FromBody()> filter() As TaskFilterDTO,
                                    <FromUri> expression As String) As Integer
            Try
                Dim filters = New List(Of TaskFilterDTO)
                If filter IsNot Nothing Then
                    filters = filter.ToList
                End If
                ' Like Equipments, Prices.GetCount takes three arguments, so no Nothing
                ' placeholder is needed.
                Return CreateUnitOfWork(EventManagerType.Nothing).Prices.GetCount(filters, OrderBy, expression)
            Catch ex As Exception
                Log.[Error]($"Cannot retrieve the list of Prices!", ex)
                ' Errors end the same way as in every other action: logged, then sent back as a
                ' 500 with the exception message.
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try

        End Function
    End Class
End Namespace
