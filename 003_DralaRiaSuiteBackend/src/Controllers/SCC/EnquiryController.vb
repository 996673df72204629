' Reads, creates and updates SCC enquiries by forwarding to the SCC enquiry service. Create opens
' a read-write unit of work and saves before returning the created DTO. Submit deserializes each
' change-set entry into edited and original DTOs and saves them in a separate unit of work per
' entry.
Imports DralaRiaSuiteBackend
Imports System.Collections.Generic
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports Microsoft.Web.Http.Data
Imports Newtonsoft.Json

Imports RnD.BusinessLayer.Interfaces.SCC.Model


Imports RnDSuiteBackend.Filters
Imports RnD.BusinessLayer.Interfaces.Model

Imports RnD.Business.InvalidOperationExceptions
Imports RnD.Common.Enums
Imports RnD.Common.Serialization
Imports JsonSerializerSettings = RnD.Common.Serialization.JsonSerializerSettings
Imports RnDSuiteBackend.Controllers
Imports RnD.BusinessLayer.Interfaces.Factory

Namespace Global.RnDSuiteBackend.Controllers.SCC
Public Class EnquiryController
    Inherits BaseController

#Region "Initialize Data"

    <ActionExceptionMessage("GetFullEnquiry")>
    Public Function GetEnquiry(aEnquiryId As Decimal) As EnquiryFullDTO
        ' GetEnquiry asks for the full enquiry and GetEnquiryLazy for the lazy form; both leave
        ' their unit of work undisposed.
        Return CreateUnitOfWork().SCC.Enquiry.GetFull(aEnquiryId)
    End Function

    <ActionExceptionMessage("GetFullEnquiry")>
    Public Function GetEnquiryLazy(ByVal id As Decimal) As EnquiryFullDTO
        Return CreateUnitOfWork().SCC.Enquiry.GetLazy(id)
    End Function

    <ActionExceptionMessage("CreateEnquiry")>
    Public Function CreateEnquiry(<FromBody> aEnquiryObject As CreateEnquiryDTO) As EnquiryFullDTO
        ' Only this action asks for DatabaseAccessMode.ReadWrite explicitly; Submit uses the
        ' default mode of CreateUnitOfWork.
        Using lObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(DatabaseAccessMode.ReadWrite)
            Dim lEnquiry = lObjectFactory.SCC.Enquiry.Create(aEnquiryObject)
            lObjectFactory.SaveChanges()
            Return lEnquiry
        End Using
    End Function

    Public Function Submit(<FromBody> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
        Dim lChangeSetList As New List(Of ChangeSetEntry)(aChangeSet)
        Dim lEnquiryInstance As EnquiryFullDTO
        Dim lEnquiryOriginalInstance As EnquiryFullDTO

        ' Each entry is saved on its own, so an exception on a later entry leaves the earlier
        ' entries saved.
        For Each lChangeSetCandidate In lChangeSetList
            lEnquiryInstance = JsonConvert.DeserializeObject(Of EnquiryFullDTO)(lChangeSetCandidate.Entity.ToString(), JsonSerializerSettings.Settings)
            lEnquiryOriginalInstance = JsonConvert.DeserializeObject(Of EnquiryFullDTO)(lChangeSetCandidate.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)

            Using lObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork()

                lObjectFactory.SCC.Enquiry.Update(lEnquiryInstance, lEnquiryOriginalInstance)
                lObjectFactory.SaveChanges()
            End Using
        Next lChangeSetCandidate

        ' Entries are returned as they arrived, with Entity and OriginalEntity left unchanged.
        Return Request.CreateResponse(HttpStatusCode.OK, lChangeSetList.ToArray())
    End Function

#End Region

End Class
End Namespace
