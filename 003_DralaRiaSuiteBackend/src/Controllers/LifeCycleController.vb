' Serves life cycle definitions over HTTP: header lists, single headers, full definitions, an
' empty template, life cycle types, and the edit, versioning and save operations. Read actions
' delegate to the LifeCycles or LifeCycle members of a unit of work, and only CreateNewVersion and
' Submit call SaveChanges. Submit takes a change set of JSON entries, deserialises the new and
' original state of each, saves them one at a time and echoes the updated change set back.
' GetHeaders picks between in-memory and repository-side OData query handling depending on the
' inherited AreAttributesNeeded check.
Imports DralaRiaSuiteBackend
Imports Microsoft.Web.Http.Data
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.BusinessLayer.Interfaces.Model
Imports System.Web.Http
Imports RnD.Common.Serialization
Imports JsonSerializerSettings = RnD.Common.Serialization.JsonSerializerSettings
Imports RnDSuiteBackend.Filters
Imports RnD.Common.Enums
Imports System.Web.Http.OData.Query

Namespace Global.RnDSuiteBackend.Controllers

    Public Class LifeCycleController
        Inherits BaseController

        <ActionExceptionMessage("GetLifeCycle")>
        Public Function GetLifeCycles(Optional ByVal type As String = Nothing) As IQueryable(Of LifeCycleDTO)
            Dim bo = CreateUnitOfWork(EventManagerType.None)
            Dim lifeCycles = bo.LifeCycles.GetHeaders(type)
            Return lifeCycles.ToList().AsQueryable()
        End Function

        <ActionExceptionMessage("GetLifeCycle")>
        Public Function GetLifeCycle(id As Decimal, version As Decimal) As LifeCycleDTO
            Using bo = CreateUnitOfWork()
                Return bo.LifeCycle.GetHeader(id, version)
            End Using
        End Function

        Public Function GetFull(id As Decimal, version As Decimal) As LifeCycleFullDTO
            Using bo = CreateUnitOfWork()
                Return bo.LifeCycle.GetFull(id, version)
            End Using
        End Function

        ''' <summary>
        ''' Returns a new life cycle built by CreateLifeCycle; no SaveChanges is called here, so
        ''' this action writes nothing itself.
        ''' </summary>
        Public Function GetEmpty() As LifeCycleFullDTO
            Using bo = CreateUnitOfWork()
                Return bo.LifeCycle.CreateLifeCycle()
            End Using
        End Function

        Public Function GetLifeCycleTypes(aOqo As ODataQueryOptions(Of LifeCycleTypeDTO)) As List(Of LifeCycleTypeDTO)
            Try
                Using bo = CreateUnitOfWork()
                    Dim lifeCycleTypes = bo.LifeCycles.GetLifeCycleTypes(aOqo)
                    Return lifeCycleTypes.ToList()
                End Using

            Catch ex As Exception
                Log.Error("GetLifeCycleTypes has failed!", ex)
                ' Errors are logged and returned as a 500 response carrying the exception message.
                Throw New HttpResponseException(Request.CreateResponse(Net.HttpStatusCode.InternalServerError, ex.Message))
            End Try
        End Function

        Public Function GetHeaders(aOqo As ODataQueryOptions(Of LifeCycleDTO)) As List(Of LifeCycleDTO)
            Dim bo = CreateUnitOfWork(EventManagerType.None)
            Dim lifeCycles As List(Of LifeCycleDTO)
            ' When attributes are needed, all headers are loaded and the OData options are applied
            ' to that sequence; otherwise the options go to GetAll, which receives the query
            ' options itself.
            If AreAttributesNeeded() Then
                Dim lifeCycleHeaders = bo.LifeCycles.GetHeaders()
                ' ApplyTo returns a non-generic IQueryable, so the result is cast back to the DTO
                ' type before being listed.
                lifeCycles = DirectCast(aOqo.ApplyTo(lifeCycleHeaders), IQueryable(Of LifeCycleDTO)).ToList()
            Else
                lifeCycles = bo.LifeCycles.GetAll(aOqo).ToList()
            End If

            Return lifeCycles
        End Function

        <ActionExceptionMessage("GetEditableVersion")>
        Public Function GetEditableVersion(id As Decimal?) As LifeCycleFullDTO
            Dim bo = CreateUnitOfWork(EventManagerType.None)
            Return bo.LifeCycle.GetEditableVersion(id)
        End Function

        <ActionExceptionMessage("CreateNewVersion")>
        <HttpGet()>
        Public Function CreateNewVersion(id As Decimal?, version As Decimal?) As LifeCycleFullDTO
            Using bo = CreateUnitOfWork()
                Dim lifeCycle = bo.LifeCycle.CreateNewVersion(id, version)
                bo.SaveChanges()
                Return lifeCycle
            End Using
        End Function

        <ActionExceptionMessage("SubmitLifeCycle")>
        <HttpPost()>
        Public Function Submit(<FromBody> aChangeSet As IEnumerable(Of ChangeSetEntry)) As Net.Http.HttpResponseMessage
            Dim deserializedEntity, originalEntity As LifeCycleFullDTO
            ' Each entry is handled on its own, with its own unit of work and SaveChanges, so
            ' entries already saved stay saved if a later one fails.
            For Each ce In aChangeSet.ToList

                deserializedEntity = JsonConvert.DeserializeObject(Of LifeCycleFullDTO)(ce.Entity.ToString(), JsonSerializerSettings.Settings)
                ' The original state is read with a different serializer settings object than the
                ' edited entity.
                originalEntity = JsonConvert.DeserializeObject(Of LifeCycleFullDTO)(ce.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)

                Using bo = CreateUnitOfWork()
                    bo.LifeCycle.UpdateLifeCycle(deserializedEntity, originalEntity)
                    bo.SaveChanges()
                    ' The entry is rewritten with the updated entity and its original state
                    ' cleared, so the response carries only the saved state.
                    ce.Entity = deserializedEntity
                    ce.OriginalEntity = Nothing
                End Using

            Next
            ' Returns the whole change set, in its original order, with status 200.
            Return Request.CreateResponse(Net.HttpStatusCode.OK, aChangeSet.ToArray())
        End Function

    End Class

End Namespace
