' Handles contacts over Web API: listing headers, creating an empty contact, loading a full
' contact or a contact image, saving client changes, and turning uploaded files into contact
' images. Reads open a unit of work per call inside a Using block. Submit deserializes each
' change-set entry and saves it in its own unit of work. The upload reads a multipart body into
' memory and builds images through a unit of work created without the HTTP context.
Imports DralaRiaSuiteBackend
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Threading.Tasks
Imports System.Web.Http
Imports Microsoft.Web.Http.Data
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Serialization
Imports RnD.Common
Imports RnD.Common.Enums
Imports RnDSuiteBackend.Filters
Imports RnD.BusinessLayer.Interfaces.Factory
Imports System.Net.Http.Formatting


Namespace Global.RnDSuiteBackend.Controllers
    Public Class ContactController
        Inherits BaseController

        <ActionExceptionMessage("GetContacts")>
        Public Function GetHeaders() As IQueryable(Of ContactHeaderDTO)
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                Return uow.Contact.GetHeaders()
            End Using
        End Function

        <ActionExceptionMessage("GetEmpty")>
        Public Function GetEmpty() As ContactFullDTO
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                Return uow.Contact.CreateNewContact()
            End Using
        End Function

        <ActionExceptionMessage("GetFull")>
        Public Function GetFull(ByVal Id As Decimal) As ContactFullDTO
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                Return uow.Contact.GetFull(Id)
            End Using
        End Function

        <ActionExceptionMessage("GetFullDocument")>
        Function GetDocument(id As Decimal) As ContactImageDTO
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                Return uow.ContactImage.GetImageFull(id)
            End Using
        End Function

        <HttpPost>
        <ActionExceptionMessage("SubmitContact")>
        Public Function Submit(<FromBody()> ByVal aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage

            Dim clientContact As ContactFullDTO
            Dim originalContact As ContactFullDTO

            ' Each entry carries the client's current entity and its original as JSON. The current
            ' one is read with JsonSerializerSettings.Settings and the original with
            ' SettingsWithoutValidation, and both are handed to SubmitContact.
            For Each entry As ChangeSetEntry In aChangeSet.ToList()
                clientContact = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ContactFullDTO)(entry.Entity.ToString(), JsonSerializerSettings.Settings)
                originalContact = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ContactFullDTO)(entry.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)

                ' A fresh unit of work is opened and saved for each entry, in list order. An
                ' exception on one entry ends the loop, so later entries are skipped and no OK
                ' response is sent, after earlier entries have already gone through SaveChanges.
                Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                    uow.Contact.SubmitContact(clientContact, originalContact)
                    uow.SaveChanges(Nothing, True)
                End Using

            Next
            Return Request.CreateResponse(HttpStatusCode.OK)
        End Function

        'Information on how to put a file in the context of an object. For putting the file as a document, use ContactImageController.
        <ActionExceptionMessage("PostFile")>
        Async Function PostFileFromCO() As Task(Of ContactImageDTO)
            Dim lContactImage As New ContactImageDTO

            'Check whether the request contains multipart/form-data.
            If Not Request.Content.IsMimeMultipartContent() Then
                ' A request that is not multipart gets Nothing back rather than an error status.
                Return Nothing
            End If

            Try
                'Read the form data.
                Dim provider As MultipartMemoryStreamProvider = Await Request.Content.ReadAsMultipartAsync(New MultipartMemoryStreamProvider())

                ' Each part's file name is taken from its Content-Disposition header with
                ' quotation marks stripped, and the whole body of the part is read into memory.
                For Each file In provider.Contents
                    'Getting the file attributes.
                    Dim fileName As String = file.Headers.ContentDisposition.FileName.Replace("""", String.Empty)
                    Dim contentType = file.Headers.ContentType.MediaType
                    'Getting the stream bytes.
                    Dim buffer As Byte() = Await file.ReadAsByteArrayAsync()

                    ' Each part becomes an image through its own unit of work using the Database
                    ' property. Because lContactImage is overwritten each time, only the image
                    ' from the last part is returned when there are several.
                    Using uow = CreateUnitOfWorkWithoutHttpContext(Database, EventManagerType.None)
                        lContactImage = uow.ContactImage.CreateNewContactImage(fileName, buffer, contentType)
                    End Using

                Next
            Catch ex As Exception
                ' Any failure, including a part without a Content-Disposition header, is replaced
                ' by a 500 response with a fixed message, so the original exception text does not
                ' reach the client.
                Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.InternalServerError) With {
                            .Content = New StringContent("An error occurred!")
                        })
            End Try

            Return lContactImage
        End Function

    End Class
End Namespace
