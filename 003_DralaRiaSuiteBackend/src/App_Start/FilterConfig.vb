Imports System.Web.Mvc

Namespace Global.RnDSuiteBackend
    Public Class FilterConfig
        Public Shared Sub RegisterGlobalFilters(ByVal filters As GlobalFilterCollection)
            ' Covers MVC actions only, not Web API controllers; unhandled exceptions render the
            ' Error view when custom errors are on.
            filters.Add(New HandleErrorAttribute())
        End Sub
    End Class
End Namespace
