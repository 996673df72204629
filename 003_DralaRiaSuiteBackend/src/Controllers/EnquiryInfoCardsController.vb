' Exposes two read endpoints that hand an enquiry ID, plus an info card node number for fields,
' straight to the SCC enquiry service and return its queryable results unchanged.
Imports DralaRiaSuiteBackend
Imports System.Net.Http
Imports System.Web.Http
Imports System.Linq
Imports Microsoft.Web.Http.Data
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnDSuiteBackend.Filters
Imports RnD.BusinessLayer.Interfaces.Factory

Namespace Global.RnDSuiteBackend.Controllers
Public Class EnquiryInfoCardsController
    Inherits BaseController

    <ActionExceptionMessage("GetEnquiryInfoCardsLazy")>
    Public Function GetEnquiryInfoCardsLazy(ByVal aEnquiryId As Decimal) As IQueryable(Of InfoCardFullDTO)
        ' Neither action disposes its unit of work, so a deferred query can still read through it
        ' after the method returns.
        Return CreateUnitOfWork().SCC.Enquiry.GetEnquiryInfoCardsLazy(aEnquiryId)
    End Function

    <ActionExceptionMessage("GetEnquiryInfoFieldsLazy")>
    Public Function GetEnquiryInfoFieldsLazy(ByVal aEnquiryId As Decimal, aInfoCardNodeNumber As Decimal) As IQueryable(Of InfoFieldFullDTO)
        Return CreateUnitOfWork().SCC.Enquiry.GetEnquiryInfoFieldsLazy(aEnquiryId, aInfoCardNodeNumber)
    End Function

End Class
End Namespace
