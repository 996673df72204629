' Serves equipment interventions over HTTP. One action reads every intervention header through a
' business-object factory. A POST action turns a loosely typed JSON body into an InterventionDTO,
' starts the intervention and saves it inside a disposable event-aware unit of work. The two
' actions share no state; each creates its own unit of work with EventManagerType.None.
Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports Microsoft.Web.Http.Data
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.Common.Enums
Imports RnD.Common.Serialization
Imports RnDSuiteBackend.Filters
Imports RnD.BusinessLayer.Interfaces

Namespace Global.RnDSuiteBackend.Controllers

    Public Class InterventionController
        Inherits BaseController

        Public Function GetHeaders() As IQueryable(Of InterventionDTO)

            Dim data As IEnumerable(Of InterventionDTO)

            Dim boe As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
            data = boe.EquipmentInterventions.GetAllHeaders()

            ' If the business layer hands back a plain enumerable, AsQueryable wraps it in memory,
            ' so query options applied later run over the loaded headers.
            Return data.AsQueryable()

        End Function
        <HttpPost>
        <ActionExceptionMessage("StartIntervention")>
        Public Function StartIntervention(<FromBody()> aIntervention As Object) As HttpResponseMessage

            ' The body is bound as Object, so it is written back to JSON text with ToString and
            ' deserialized with default Json.NET settings. Malformed JSON throws here, before any
            ' unit of work exists.
            Dim data = JsonConvert.DeserializeObject(Of InterventionDTO)(aIntervention.ToString())

            Using eventAwareBoe As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                eventAwareBoe.EquipmentInterventions.StartIntervention(data, True)
                ' The save must follow StartIntervention inside the Using block; leaving the block
                ' disposes the unit of work whether or not the save succeeded.
                eventAwareBoe.SaveChanges(Nothing, True)
            End Using

            Return Request.CreateResponse(HttpStatusCode.OK, "OK")
        End Function

    End Class

End Namespace
