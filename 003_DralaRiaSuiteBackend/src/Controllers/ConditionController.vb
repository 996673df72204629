' Exposes one read action that returns all conditions from the Condition repository, loaded into a
' list before being returned as a queryable.
Imports DralaRiaSuiteBackend
Imports System.Linq
Imports System.Web
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.BusinessLayer.Interfaces
Imports RnDSuiteBackend.Filters

Namespace Global.RnDSuiteBackend.Controllers
Public Class ConditionController
    Inherits BaseController

    <ActionExceptionMessage("GetConditions")>
    Public Function GetConditions() As IQueryable(Of ConditionDTO)
        Return CreateUnitOfWork.Condition.GetConditions().ToList().AsQueryable()
    End Function

End Class
End Namespace
