Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Enums
Imports RnDSuiteBackend.ODataControllers
Imports RnDSuiteBackend.Filters

Namespace Global.RnDSuiteBackend.ODataControllers
    ''' <summary>
    ''' Returns price possibilities for a formulation, but only when the request concerns material
    ''' objects.
    ''' </summary>
    Public Class FormulationPricesController
        Inherits Controllers.BaseController

        ' GET: api/FormulationPrices
        <ActionExceptionMessage("GetFormulationPrices")>
        Public Function [Get](<FromUri> filter As TaskFilterDTO(), <FromUri> scannedElements As Decimal()) As ODataWrapper(Of PriceHeaderDTO)
            Try
                Dim lFilters As List(Of TaskFilterDTO) = filter.ToList
                ' Unless some filter has ColumnID "OBJECT_TYPE" and Value "RndvMaterial" (exact,
                ' case-sensitive), an empty result with Count 0 is returned without opening a unit
                ' of work. Example: a single filter OBJECT_TYPE=RndvSample gives the empty result.
                If Not lFilters.Any(Function(x) Not String.IsNullOrEmpty(x.ColumnID) AndAlso x.ColumnID.Equals("OBJECT_TYPE") AndAlso Not String.IsNullOrEmpty(x.Value) AndAlso x.Value.Equals("RndvMaterial")) Then
                    Return New ODataWrapper(Of PriceHeaderDTO)() With {.Count = 0, .Value = New List(Of PriceHeaderDTO)}
                Else
                    Using lUOW As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.SuiteEventManager)
                        Return lUOW.FWB.FormulationPrices.GetFormulationPricesPossibilities(lFilters, OrderBy, Skip, Take)
                    End Using
                End If
            Catch ex As Exception
                ' Any failure is logged and becomes a 500 whose body is the exception message.
                Log.Error($"Cannot retrieve the list of Prices for the current Formulation!", ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try
        End Function

    End Class
End Namespace
