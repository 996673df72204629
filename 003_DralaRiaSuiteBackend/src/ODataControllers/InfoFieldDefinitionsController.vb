' Returns active info field definitions of a given type. The filter and sort field are read
' directly from raw query-string keys instead of model binding. GetFilter builds at most one
' filter from the first filter entry, and SortBy takes the first sort field.
Imports DralaRiaSuiteBackend
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.OData
Imports RnD.BusinessLayer.Interfaces
Imports RnD.Common


Namespace Global.RnDSuiteBackend.ODataControllers
Public Class InfoFieldDefinitionsController
    Inherits RnDSuiteBackend.Controllers.BaseController

    Public Function [Get](aInfoFieldType As Decimal) As Model.ODataWrapper(Of Model.InfoFieldFullDTO)
        Dim filter As List(Of Model.TaskFilterDTO) = GetFilter()

        Try
            ' SortBy is used here instead of the base OrderBy, so only the field name from
            ' sort[0].field reaches the query, with no direction.
            Return CreateUnitOfWork(Enums.EventManagerType.None).InfoFields.GetAllActiveHeaders(filter, SortBy, Skip, Take, aInfoFieldType)
        Catch ex As Exception
            Log.[Error]("Cannot retrieve the list of Info Field definitions!", ex)
            Throw New HttpResponseException(Me.Request.CreateResponse(Net.HttpStatusCode.InternalServerError, ex.Message))
        End Try
    End Function

    Private Function GetFilter() As List(Of Model.TaskFilterDTO)
        Dim filters As New List(Of Model.TaskFilterDTO)

        ' Get all filtering parameters
        Dim dictParams As Dictionary(Of String, String) = Me.Request.GetQueryNameValuePairs().ToDictionary(Function(x) x.Key, Function(x) x.Value)
        ' For
        ' ?filter.logic=and&filter.filters[0].field=F&filter.filters[0].operator=eq&filter.filters[0].value=V,
        ' one filter with those values is built. Any filters[1] entries are ignored, and a missing
        ' filters[0] key throws KeyNotFoundException.
        If (dictParams.ContainsKey("filter.logic")) Then
            Dim taskFilter As New Model.TaskFilterDTO
            taskFilter.Logic = dictParams("filter.logic")
            taskFilter.Field = dictParams("filter.filters[0].field")
            taskFilter.Operator = dictParams("filter.filters[0].operator")
            taskFilter.Value = dictParams("filter.filters[0].value")
            ' The column type and column id are fixed, so every filter built here targets
            ' SHORT_DESC regardless of the field sent.
            taskFilter.ColumnType = "RndvIe"
            taskFilter.ColumnID = "SHORT_DESC"
            filters.Add(taskFilter)
        End If

        Return filters
    End Function

    Private ReadOnly Property SortBy As String
        Get
            ' When the key is absent, FirstOrDefault returns a default pair, so Value is Nothing
            ' and no sort field is passed on.
            Return Me.Request.GetQueryNameValuePairs().FirstOrDefault(Function(x) x.Key = "sort[0].field").Value
        End Get
    End Property

End Class
End Namespace
