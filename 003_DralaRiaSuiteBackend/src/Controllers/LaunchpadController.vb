' Exposes Web API actions for launchpads and their widgets. Each action opens a unit of work
' through the base controller's CreateUnitOfWork and calls its Launchpad service. Read actions
' return the service result directly. Write actions follow one order: deserialize or take the
' body, call one Launchpad method inside a Using block, call SaveChanges, then answer 200 with an
' echo of the input. No action catches exceptions itself, and every action except
' SetActiveLaunchpad carries an ActionExceptionMessage attribute naming it.
Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports RnD.BusinessLayer.Interfaces.Model.Launchpad
Imports RnD.Common.Enums
Imports RnD.Common.Serialization
Imports Microsoft.Web.Http.Data
Imports RnD.Common.Exceptions
Imports RnDSuiteBackend.Filters

Namespace Global.RnDSuiteBackend.Controllers
    Public Class LaunchpadController
        Inherits Controllers.BaseController

        <ActionExceptionMessage("GetLaunchpad")>
        Public Function GetLaunchpad() As LaunchpadDTO
            Return CreateUnitOfWork(EventManagerType.Throw).Launchpad.GetLaunchpad()
        End Function

        ''' <summary>
        ''' Unlike the personal and assigned reads, which return Decimal, this one returns Integer.
        ''' </summary>
        <ActionExceptionMessage("GetLaunchpadPref")>
        Public Function GetLaunchpadPref() As Integer
            Return CreateUnitOfWork(EventManagerType.Throw).Launchpad.GetLaunchpadPreference
        End Function

        <ActionExceptionMessage("GetLaunchpadPersonal")>
        Public Function GetLaunchpadPersonal() As Decimal
            Return CreateUnitOfWork(EventManagerType.Throw).Launchpad.GetLaunchpadPersonal
        End Function

        <ActionExceptionMessage("GetLaunchpadAssigned")>
        Public Function GetLaunchpadAssigned() As Decimal
            Return CreateUnitOfWork(EventManagerType.Throw).Launchpad.GetLaunchpadAssigned
        End Function

        <ActionExceptionMessage("GetLaunchpadById")>
        Public Function GetLaunchpadById(id As Decimal) As LaunchpadDTO
            Return CreateUnitOfWork(EventManagerType.Throw).Launchpad.GetLaunchpadById(id)
        End Function

        <ActionExceptionMessage("GetGlobalLaunchpads")>
        Public Function GetGlobalLaunchpads() As IEnumerable(Of LaunchpadDTO)
            Return CreateUnitOfWork(EventManagerType.Throw).Launchpad.GetGlobalLaunchpads
        End Function

        <ActionExceptionMessage("GetSidePanelWidgets")>
        Public Function GetSidePanelWidgets(id As Decimal) As IEnumerable(Of WidgetDTO)
            Return CreateUnitOfWork(EventManagerType.Throw).Launchpad.GetSidePanelWidgets(id)
        End Function

        ''' <summary>
        ''' The ids are bound from the query string as an array, for example ?ids=1&amp;ids=2, and
        ''' the service's dictionary keyed by Decimal is returned as is.
        ''' </summary>
        <ActionExceptionMessage("GetShortcutsAdditionalProperties")>
        Public Function GetShortcutsAdditionalProperties(<FromUri> ids() As Decimal) As Dictionary(Of Decimal, ShortcutPropertiesDTO)
            Return CreateUnitOfWork(EventManagerType.Throw).Launchpad.GetShortcutsAdditionalProperties(ids)
        End Function

        <HttpPost>
        <ValidationResponseFilter>
        <ActionExceptionMessage("SubmitLaunchpad")>
        Function Submit(<FromBody> changeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
            ' The entries are materialized once so the loop and the final ToArray walk the same
            ' list instead of enumerating the body twice.
            changeSet = changeSet.ToList()

            For Each change In changeSet
                Dim entity As LaunchpadDTO = Newtonsoft.Json.JsonConvert.DeserializeObject(Of LaunchpadDTO)(change.Entity.ToString, JsonSerializerSettings.Settings)
                ' The original is read with the settings variant named without validation, so only
                ' the edited entity passes the regular settings.
                Dim originalEntity As LaunchpadDTO = Newtonsoft.Json.JsonConvert.DeserializeObject(Of LaunchpadDTO)(change.OriginalEntity.ToString, JsonSerializerSettings.SettingsWithoutValidation)
                ' The original is passed before the edited entity here. Each entry is saved in its
                ' own unit of work, so earlier entries stay saved if a later one throws. The
                ' entries are returned as received.
                Using service = CreateUnitOfWork(EventManagerType.Throw)
                    service.Launchpad.UpdateLaunchpad(originalEntity, entity)
                    service.SaveChanges()
                End Using
            Next

            Return Request.CreateResponse(HttpStatusCode.OK, changeSet.ToArray())
        End Function

        <HttpPost>
        <ValidationResponseFilter>
        <ActionExceptionMessage("CreateGlobalLaunchpad")>
        Function CreateGlobalLaunchpad(<FromBody> data As LaunchpadDTO) As HttpResponseMessage
            ' A missing body binds to Nothing and is answered with 204 without opening a unit of
            ' work.
            If (data Is Nothing) Then
                Return Request.CreateResponse(HttpStatusCode.NoContent, data)
            End If

            Using service = CreateUnitOfWork(EventManagerType.Throw)
                service.Launchpad.CreateGlobalLaunchpad(data)
                service.SaveChanges()  ' validate on SaveChanges   however #5874 - Specific syntax validation message differences (name in DB as it is not always a single field)
            End Using

            ' The same DTO instance handed to the service is returned, so the client sees it in
            ' whatever state the service left it.
            Return Request.CreateResponse(HttpStatusCode.OK, data)
        End Function

        <HttpPost>
        <ValidationResponseFilter>
        <ActionExceptionMessage("DiscardGlobalLaunchpad")>
        Function DiscardGlobalLaunchpad(<FromUri> id As Decimal) As HttpResponseMessage
            ' Ids of 1000000 and above are refused with 403 before any unit of work is opened, so
            ' 999999 reaches the service while 1000000 does not.
            If id >= 1000000 Then
                Return Request.CreateResponse(HttpStatusCode.Forbidden, "Cannot delete a system lauchpad!")
            End If

            Using service = CreateUnitOfWork(EventManagerType.Throw)
                service.Launchpad.DiscardGlobalLaunchpad(id)
                service.SaveChanges()
            End Using

            Return Request.CreateResponse(HttpStatusCode.OK, id.ToString)
        End Function

        <HttpPost>
        <ValidationResponseFilter>
        <ActionExceptionMessage("CreateCustomLaunchpad")>
        Function CreateCustomLaunchpad(<FromBody> data As LaunchpadDTO) As HttpResponseMessage
            If (data Is Nothing) Then
                Return Request.CreateResponse(HttpStatusCode.NoContent, data)
            End If

            Using service = CreateUnitOfWork(EventManagerType.Throw)
                service.Launchpad.CreateCustomLaunchpad(data)
                service.SaveChanges()
            End Using

            Return Request.CreateResponse(HttpStatusCode.OK, data)
        End Function

        <HttpPost>
        <ValidationResponseFilter>
        <ActionExceptionMessage("DiscardCustomLaunchpad")>
        Function DiscardCustomLaunchpad() As HttpResponseMessage
            Using service = CreateUnitOfWork(EventManagerType.Throw)
                service.Launchpad.DiscardCustomLaunchpad()
                service.SaveChanges()
            End Using

            Return Request.CreateResponse(HttpStatusCode.OK, "")
        End Function

        <HttpPost>
        <ValidationResponseFilter>
        <ActionExceptionMessage("SaveTaskShortcutWidget")>
        Function SaveTaskShortcutWidget(<FromBody> changeSet As Object) As HttpResponseMessage
            ' The body is bound as a plain Object and turned back into JSON text with ToString,
            ' then deserialized with the regular settings. The response echoes that text rather
            ' than the saved DTO.
            Dim task As TaskShortcutWidgetDTO = Newtonsoft.Json.JsonConvert.DeserializeObject(Of TaskShortcutWidgetDTO)(changeSet.ToString, JsonSerializerSettings.Settings)

            Using service = CreateUnitOfWork(EventManagerType.Throw)
                service.Launchpad.SaveTaskShortcutWidget(task)
                service.SaveChanges()
            End Using

            Return Request.CreateResponse(HttpStatusCode.OK, changeSet.ToString)
        End Function

        <HttpPost>
        <ValidationResponseFilter>
        <ActionExceptionMessage("DeleteWidget")>
        Function DeleteWidget(<FromBody> changeSet As Object) As HttpResponseMessage
            ' Uses the same Object-to-JSON round trip as SaveTaskShortcutWidget and likewise
            ' echoes the request body.
            Dim widget As WidgetDTO = Newtonsoft.Json.JsonConvert.DeserializeObject(Of WidgetDTO)(changeSet.ToString, JsonSerializerSettings.Settings)

            Using service = CreateUnitOfWork(EventManagerType.Throw)
                service.Launchpad.DeleteWidget(widget)
                service.SaveChanges()
            End Using

            Return Request.CreateResponse(HttpStatusCode.OK, changeSet.ToString)
        End Function

        <HttpPost>
        <ValidationResponseFilter>
        <ActionExceptionMessage("SetLaunchpadPref")>
        Function SetLaunchpadPref(id As Decimal) As HttpResponseMessage
            Using service = CreateUnitOfWork(EventManagerType.Throw)
                service.Launchpad.SetLaunchpadPref(id)
                service.SaveChanges()
            End Using

            Return Request.CreateResponse(HttpStatusCode.OK, id.ToString)
        End Function

        <HttpPost>
        <ValidationResponseFilter>
        <ActionExceptionMessage("SetLaunchpadUsPref")>
        Function SetLaunchpadUsPref(<FromUri> id As Decimal, <FromBody> users As Decimal()) As HttpResponseMessage
            Using service = CreateUnitOfWork(EventManagerType.Throw)
                service.Launchpad.SetLaunchpadUsPref(id, users)
                service.SaveChanges()
            End Using

            Return Request.CreateResponse(HttpStatusCode.OK, id.ToString)
        End Function

        <HttpPost>
        <ValidationResponseFilter>
        <ActionExceptionMessage("SetAssignedUsLp")>
        Function SetAssignedUsLp(<FromUri> id As Decimal, <FromBody> users As Object) As HttpResponseMessage
            ' The body holds an AssignUnassignLpForUsersDTO rather than a plain id array, and only
            ' the launchpad id is echoed back.
            Dim assignedUsLp As AssignUnassignLpForUsersDTO = Newtonsoft.Json.JsonConvert.DeserializeObject(Of AssignUnassignLpForUsersDTO)(users.ToString, JsonSerializerSettings.Settings)

            Using service = CreateUnitOfWork(EventManagerType.Throw)
                service.Launchpad.SetAssignedUsLp(id, assignedUsLp)
                service.SaveChanges()
            End Using

            Return Request.CreateResponse(HttpStatusCode.OK, id.ToString)
        End Function

        ''' <summary>
        ''' None of the attributes the other write actions use apply here: no HttpPost, no
        ''' validation filter and no ActionExceptionMessage. With no verb attribute and a name that
        ''' does not start with a verb, Web API's convention makes it a POST action.
        ''' </summary>
        Function SetActiveLaunchpad(<FromUri> id As Decimal) As HttpResponseMessage
            Using service = CreateUnitOfWork(EventManagerType.Throw)
                service.Launchpad.SetActiveLaunchpad(id)
                service.SaveChanges()
            End Using

            Return Request.CreateResponse(HttpStatusCode.OK, id.ToString)
        End Function

    End Class
End Namespace
