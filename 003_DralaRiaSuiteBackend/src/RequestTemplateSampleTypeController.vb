' Two Web API reads that return the sample types linked to a request template, identified by id
' and version: one as full objects and one as headers. Each result is read into a list before
' being wrapped as IQueryable, so the data is fetched inside the action and any later query
' options work on that in-memory list.
Imports DralaRiaSuiteBackend
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Enums
Imports RnDSuiteBackend.Filters
Imports System.Web.Http

Namespace Global.RnDSuiteBackend
Public Class RequestTemplateSampleTypeController
    Inherits RnDSuiteBackend.Controllers.BaseController

    <ActionExceptionMessage("GetFullRequestTemplateSampleTypes")>
    Public Function GetRequestTemplateSampleTypesFull(id As Decimal, version As Decimal) As IQueryable(Of RequestTemplateSampleTypeFullDTO)
        Return CreateUnitOfWork(EventManagerType.SampleEventManager).RequestTemplateSampleTypes.GetFullRelations(id, version).ToList.AsQueryable
    End Function

    <ActionExceptionMessage("GetRequestTemplateSampleTypeHeaders")>
    Public Function GetRequestTemplateSampleTypesHeaders(id As Decimal, version As Decimal) As IQueryable(Of RequestTemplateSampleTypeHeaderDTO)
        Return CreateUnitOfWork(EventManagerType.SampleEventManager).RequestTemplateSampleTypes.GetHeaderRelations(id, version).ToList.AsQueryable
    End Function

End Class
End Namespace
