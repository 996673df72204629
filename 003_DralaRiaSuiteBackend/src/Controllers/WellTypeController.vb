' Serves well types: header lists shaped by OData options, single records, blank records, a list
' of decimals from GetSampleWellType, saving change sets and removal. Each action hands its work
' to the WellType or WellTypes members of a unit of work from CreateUnitOfWork. Submit and
' RemoveWellType are the only actions that call SaveChanges, and both dispose their unit of work.
Imports DralaRiaSuiteBackend
Imports System.Web.Http
Imports System.Web.Http.OData.Query
Imports RnD.BusinessLayer.Interfaces.Model
Imports System.Net.Http
Imports System.Net
Imports System.Web.Http.ValueProviders
Imports Newtonsoft.Json
Imports Microsoft.Web.Http.Data
Imports RnD.Common
Imports RnD.Common.Enums

Namespace Global.RnDSuiteBackend.Controllers
    Public Class WellTypeController
        Inherits BaseController

        ''' <summary>
        ''' Shares the exception message name GetWellTypes with GetFilteredHeaders, so a failure
        ''' message does not tell the two apart.
        ''' </summary>
        <Filters.ActionExceptionMessage("GetWellTypes")>
        Public Function GetHeaders(aOqo As ODataQueryOptions(Of WellTypeDTO)) As List(Of WellTypeDTO)
            Return CreateUnitOfWork(EventManagerType.Default).WellTypes.GetHeaders(aOqo).ToList
        End Function

        <Filters.ActionExceptionMessage("GetWellTypes")>
        Public Function GetFilteredHeaders(aOqo As ODataQueryOptions(Of WellTypeDTO)) As List(Of WellTypeDTO)
            ' The same options go to GetFilteredHeaders instead of GetHeaders; ToList runs the
            ' query before the response is written.
            Return CreateUnitOfWork(EventManagerType.Default).WellTypes.GetFilteredHeaders(aOqo).ToList
        End Function

        <Filters.ActionExceptionMessage("GetWellType")>
        Public Function GetWellType(id As Decimal) As WellTypeDTO
            Return CreateUnitOfWork(EventManagerType.Default).WellType.GetFull(id)
        End Function


        <Filters.ActionExceptionMessage("GetEmptyWellType")>
        Public Function GetEmpty() As WellTypeDTO
            ' Builds a new well type without saving it.
            Return CreateUnitOfWork(EventManagerType.Default).WellType.CreateWellType()
        End Function

        <Filters.ActionExceptionMessage("GetSampleWellType")>
        Public Function GetSampleWellType() As List(Of Decimal)
            ' The decimal list is returned as GetSampleWellType produced it, with no further
            ' shaping here.
            Return CreateUnitOfWork(EventManagerType.Default).WellType.GetSampleWellType()
        End Function


        <HttpPost>
        <Filters.ActionExceptionMessage("SubmitWellType")>
        Public Function Submit(<FromBody()> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
            Dim lEntries = aChangeSet.ToList()
            For Each lEntry As ChangeSetEntry In lEntries

                ' The edited well type and the original are read with two different serializer
                ' settings objects.
                Dim lWellType = JsonConvert.DeserializeObject(Of WellTypeDTO)(lEntry.Entity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)
                Dim lOriginal = JsonConvert.DeserializeObject(Of WellTypeDTO)(lEntry.OriginalEntity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.SettingsWithoutValidation)

                ' Each entry is saved in its own unit of work. A failure partway leaves
                ' SaveChanges already called for earlier entries.
                Using uow = CreateUnitOfWork(EventManagerType.Default)
                    uow.WellType.UpdateWellType(lWellType, lOriginal)
                    uow.SaveChanges(Nothing, True)
                    ' Entity is replaced with the deserialized DTO after the save, while
                    ' OriginalEntity is left as received and echoed back.
                    lEntry.Entity = lWellType
                End Using

            Next
            Return ControllerContext.Request.CreateResponse(HttpStatusCode.OK, lEntries.ToArray())

        End Function

        <HttpPost>
        <Filters.ActionExceptionMessage("RemoveWellType")>
        Public Function RemoveWellType(aWellType As Decimal) As Boolean
            Using uow = CreateUnitOfWork(EventManagerType.Default)
                uow.WellType.RemoveWellType(aWellType)
                uow.SaveChanges(Nothing, True)
                Return True
            End Using
        End Function
    End Class
End Namespace
