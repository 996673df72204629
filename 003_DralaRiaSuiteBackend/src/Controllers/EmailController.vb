Imports DralaRiaSuiteBackend
Imports System.Web.Http
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.BusinessLayer.Interfaces.Factory
Imports System.Web.Http.Controllers
Imports System.Net.Http
Imports System.Net

Namespace Global.RnDSuiteBackend.Controllers
Public Class EmailController
    Inherits BaseController

    <Filters.ActionExceptionMessage("SendEmail")>
    <HttpPost()>
    Public Function SendEmail(<FromBody()> emailData As EmailDataDTO) As HttpResponseMessage
        ' The posted EmailDataDTO goes straight to the EmailSender of the object from
        ' CreateUnitOfWork. No SaveChanges call follows, and the bodiless 200 response is reached
        ' only if SendEmail returns without throwing.
        CreateUnitOfWork().EmailSender.SendEmail(emailData)
        Return Request.CreateResponse(HttpStatusCode.OK)
    End Function

End Class
End Namespace
