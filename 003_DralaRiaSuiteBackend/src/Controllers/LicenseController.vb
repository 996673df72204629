' Read-only license endpoints. Each action opens an unevented unit of work and returns either the
' license list or the owner key/Boolean pair straight from the business layer's License object.
Imports DralaRiaSuiteBackend
Imports System.Net.Http
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.Common.Enums
Imports RnD.Common.Serialization
Imports RnDSuiteBackend.Filters
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Utilities

Namespace Global.RnDSuiteBackend.Controllers

    Public Class LicenseController
        Inherits BaseController

        <ActionExceptionMessage("GetLicenses")>
        Public Function GetLicenses() As IEnumerable(Of LicenseDTO)
            Dim boe As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
            ' Assigning to the function name sets the return value, which is returned when
            ' execution reaches End Function.
            GetLicenses = boe.License.GetLicenses()
        End Function

        Public Function GetOwner() As CustomKeyValuePair(Of String, Boolean)
            Dim boe As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
            GetOwner = boe.License.GetOwner()
        End Function

    End Class

End Namespace
