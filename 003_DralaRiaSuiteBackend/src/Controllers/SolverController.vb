' Exposes a single GET action that reports, as a Boolean, whether the unit of work says a solver
' is installed.
Imports DralaRiaSuiteBackend
Imports System.Web.Http
Imports RnDSuiteBackend.Filters
Imports RnD.BusinessLayer.Interfaces.Factory

Namespace Global.RnDSuiteBackend.Controllers
Public Class SolverController
    Inherits BaseController

    <ActionExceptionMessage("IsSolverInstalled")>
    <HttpGet>
    Function IsSolverInstalled() As Boolean
        Return CreateUnitOfWork().IsSolverInstalled
    End Function

End Class
End Namespace
