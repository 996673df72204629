Imports DralaRiaSuiteBackend
Imports System.Web.Http
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.BusinessLayer.Interfaces.Factory
Imports System.Web.Http.OData
Imports System.Net.Http
Imports RnD.Common.Serialization

Namespace Global.RnDSuiteBackend.Controllers
Public Class StudyController
    Inherits BaseController

    <HttpGet()>
    <Filters.ActionExceptionMessage("CreateStudy")>
    Public Function CreateStudy(id As Decimal, version As Decimal, taskType As String, task As String, <FromUri()> filter As TaskFilterDTO()) As StudyFullDTO
        ' The factory is requested with DatabaseAccessMode.Read, and End Using disposes it even
        ' though the return happens inside the block.
        Using anEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(Common.Enums.DatabaseAccessMode.Read)
            ' The filter array bound from the query string is turned into a list before Create;
            ' id, version, taskType and task pass through unchanged.
            Dim result As StudyFullDTO = anEventAwareObjectFactory.Study.Create(id, version, taskType, task, filter.ToList)
            Dim retVal As Decimal = anEventAwareObjectFactory.FactorySession.TransactionId
            anEventAwareObjectFactory.SaveChanges()
            ' TransactionId is read from FactorySession after SaveChanges, so the client receives
            ' the value as it stands once saving has run.
            result.TransactionId = anEventAwareObjectFactory.FactorySession.TransactionId
            Return result
        End Using

    End Function

End Class
End Namespace
