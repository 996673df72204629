Imports DralaRiaSuiteBackend
Imports System.Collections.Generic
Imports System.Web.Http
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.BusinessLayer.Interfaces.Model
Imports System.Web.Http.Controllers

Namespace Global.RnDSuiteBackend.Controllers
Public Class ReportController
    Inherits BaseController

    <Filters.ActionExceptionMessage("GetReport")>
    Public Function GetReport(<FromUriAttribute> id As Decimal) As ReportHeaderDTO
        ' The id is bound from the query string and selects one report header.
        Return CreateUnitOfWork().Report.GetHeader(id)
    End Function

    <Filters.ActionExceptionMessage("GetReports")>
    Public Function GetReports() As IEnumerable(Of ReportHeaderDTO)
        ' ToList runs the query here, so the caller receives a loaded list.
        Return CreateUnitOfWork.Reports.GetHeaders.ToList
    End Function

    ''' <summary>
    ''' Web API picks this overload when type and taskId are present in the URI; both go to
    ''' GetHeaders unchanged, and ToList loads the result before returning.
    ''' </summary>
    <Filters.ActionExceptionMessage("GetReports")>
    Public Function GetReports(<FromUriAttribute> type As String, <FromUriAttribute> taskId As Decimal) As IEnumerable(Of ReportHeaderDTO)
        Return CreateUnitOfWork.Reports.GetHeaders(type, taskId).ToList
    End Function

End Class
End Namespace
