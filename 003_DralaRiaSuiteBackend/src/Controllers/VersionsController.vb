' Exposes one POST action that takes an object type from the URI and a string key map from the
' body, and returns the Decimal versions computed by the unit of work's version helper.
Imports DralaRiaSuiteBackend
Imports RnD.Common.Enums
Imports System.Net.Http
Imports System.Web.Http
Imports RnDSuiteBackend.Filters
Imports RnD.BusinessLayer.Interfaces.Model


Namespace Global.RnDSuiteBackend.Controllers

  Public Class VersionsController
    Inherits BaseController

    <HttpPost()> _
    Public Function GetVersions( <FromUri()> ByVal objType As ObjectType, <FromBody()> ByVal keyList As Dictionary(Of String, String)) As Decimal()
      Return CreateUnitOfWork().VersionHelper.GetVersions(objType, keyList)
    End Function
  End Class

End Namespace
