' Exposes plate types over Web API. Reads return full records, header lists, detail grids and
' editable versions; writes create versions, save change sets and save detail rows. Every action
' gets a unit of work from CreateUnitOfWork with the default event manager and hands the work to
' its PlateType or PlateTypes members. Actions that change data call SaveChanges on that same unit
' of work after the domain call and only then build the response; reads never save. Some actions
' wrap the unit of work in Using, so it is disposed when they return, and others do not.
Imports DralaRiaSuiteBackend
Imports System.Web.Http
Imports System.Web.Http.ValueProviders
Imports System.Web.Http.OData.Query
Imports RnD.BusinessLayer.Interfaces.Model
Imports System.Net.Http
Imports System.Net
Imports System.Web.Http.Controllers
Imports Microsoft.Web.Http.Data
Imports Newtonsoft.Json
Imports RnD.Common
Imports RnD.Common.Enums

Namespace Global.RnDSuiteBackend.Controllers
    Public Class PlateTypeController
        Inherits BaseController
#Region "Queries"
        ''' <summary>
        ''' The id and version pair is passed through unchecked, so whatever GetFull does for an
        ''' unknown pair is what the client gets.
        ''' </summary>
        <Filters.ActionExceptionMessage("GetFullPlateType")>
        Public Function GetFull(id As Decimal, version As Decimal) As PlateTypeFullDTO
            Dim uow = CreateUnitOfWork(EventManagerType.Default)
            Return uow.PlateType.GetFull(id, version)
        End Function

        <Filters.ActionExceptionMessage("GetPlateTypes")>
        Public Function GetPlateTypes(<FromUri> filter() As TaskFilterDTO) As IQueryable(Of PlateTypeHeaderDTO)
            Dim uow = CreateUnitOfWork(EventManagerType.Default)
            ' OrderBy, Skip and Take are not declared in this class and are passed through with
            ' the filter array converted to a list; ToList on an array that is Nothing throws.
            Dim result = uow.PlateTypes.GetActiveHeaders(filter.ToList, OrderBy, Skip, Take, Nothing)
            ' Only the value part of the result is returned, wrapped as an in-memory queryable.
            Return result.value.AsQueryable
        End Function

        ''' <summary>
        ''' Bound to GET even though it writes. The DTO returned is the one CreateNewVersion
        ''' produced; it is not read again after SaveChanges.
        ''' </summary>
        <HttpGet>
        <Filters.ActionExceptionMessage("CreateNewVersion")>
        Public Function CreateNewVersion(id As Decimal?, version As Decimal?) As PlateTypeFullDTO
            Dim uow = CreateUnitOfWork(EventManagerType.Default)
            Dim result = uow.PlateType.CreateNewVersion(id, version)
            uow.SaveChanges(Nothing, True)
            Return result
        End Function

        <Filters.ActionExceptionMessage("GetEditableVersion")>
        Public Function GetEditableVersion(id As Decimal?) As PlateTypeFullDTO
            Dim uow = CreateUnitOfWork(EventManagerType.Default)
            Return uow.PlateType.GetEditableVersion(id)
        End Function

        <Filters.ActionExceptionMessage("GetPlateTypesHeader")>
        Public Function GetHeaders(aOqo As ODataQueryOptions(Of PlateTypeFullDTO)) As List(Of PlateTypeFullDTO)
            ' AreAttributesNeeded chooses between two header sources; each branch opens its own
            ' unit of work.
            If AreAttributesNeeded() Then
                ' The options are applied to the attribute-bearing query and the result is cast
                ' back. The cast holds only while the options keep PlateTypeFullDTO as the element
                ' type.
                Return CType(aOqo.ApplyTo(CreateUnitOfWork(EventManagerType.Default).PlateTypes.GetHeadersWithAttributes), IQueryable(Of PlateTypeFullDTO)).ToList()
            End If
            ' In this branch the options go to GetHeaders whole instead of being applied here.
            Return CreateUnitOfWork(EventManagerType.Default).PlateTypes.GetHeaders(aOqo).ToList
        End Function

#End Region

#Region "Commands"

        ''' <summary>
        ''' Builds a new plate type without saving it.
        ''' </summary>
        <Filters.ActionExceptionMessage("CreatePlateType")>
        Public Function GetEmpty() As PlateTypeFullDTO
            Dim uow = CreateUnitOfWork(EventManagerType.Default)
            Return uow.PlateType.CreatePlateType()
        End Function

        <Filters.ActionExceptionMessage("GetPlateTypeDetailsHeader")>
        Public Function GetPlateTypeDetailsHeader(aId As Decimal, aVersion As Decimal) As RnD.BusinessLayer.Interfaces.Model.RnDSuiteGrid.RnDSuiteMatrixHeaderDTO
            ' The return inside Using disposes the unit of work after GetPlateTypeDetailsHeaders
            ' has produced its value.
            Using uow = CreateUnitOfWork(EventManagerType.Default)
                Return uow.PlateType.GetPlateTypeDetailsHeaders(aId, aVersion)
            End Using
        End Function

        <Filters.ActionExceptionMessage("GetPlateTypeDetailsData")>
        Public Function GetPlateTypeDetailsData(aId As Decimal, aVersion As Decimal) As PlateTypeDetailsDataDTO
            Using uow = CreateUnitOfWork(EventManagerType.Default)
                Return uow.PlateType.GetPlateTypeDetailsData(aId, aVersion)
            End Using
        End Function


        <HttpPost>
        <Filters.ActionExceptionMessage("SubmitPlateType")>
        Public Function Submit(<FromBody()> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
            ' The entries are copied to a list so each one can be changed in place and the same
            ' list returned.
            Dim lEntries = aChangeSet.ToList()
            For Each lEntry As ChangeSetEntry In lEntries

                ' The edited entity and the original are read with two different serializer
                ' settings objects.
                Dim lPlateType = JsonConvert.DeserializeObject(Of PlateTypeFullDTO)(lEntry.Entity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)
                Dim lOriginal = JsonConvert.DeserializeObject(Of PlateTypeFullDTO)(lEntry.OriginalEntity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.SettingsWithoutValidation)

                ' Each entry gets its own unit of work and SaveChanges call. If a later entry
                ' throws, the SaveChanges calls for earlier entries have already run.
                Using uow = CreateUnitOfWork(EventManagerType.Default)
                    uow.PlateType.UpdatePlateType(lPlateType, lOriginal)
                    uow.SaveChanges(Nothing, True)
                    ' The response carries the deserialized object after UpdatePlateType and
                    ' SaveChanges, not the raw JSON. OriginalEntity is left as received.
                    lEntry.Entity = lPlateType
                End Using

            Next
            Return ControllerContext.Request.CreateResponse(HttpStatusCode.OK, lEntries.ToArray())

        End Function


        <HttpPost>
        <Filters.ActionExceptionMessage("UpdatePlateTypeDetails")>
        Public Function UpdatePlateTypeDetails(<FromUri()> Id As Decimal, <FromUri()> Version As Decimal,
                                             <FromBody()> aModel As PlateTypeDetailsDataDTO) As HttpResponseMessage
            ' A missing model or one with no rows returns 200 with no body, and no unit of work is
            ' created.
            If aModel Is Nothing OrElse aModel.Rows Is Nothing OrElse aModel.Rows.Count = 0 Then
                Return Request.CreateResponse(HttpStatusCode.OK)
            End If

            Dim lTransactionId As Decimal
            Using uow = CreateUnitOfWork(EventManagerType.Default)
                uow.PlateType.UpdateDetails(Id, Version, aModel)
                uow.SaveChanges("SavePlateTypeDetails", True)
                ' The transaction id is read while the unit of work is still open, before End
                ' Using disposes it.
                lTransactionId = uow.FactorySession.TransactionId
            End Using
            ' The anonymous object becomes a response body with a single TransactionId property.
            Return ControllerContext.Request.CreateResponse(HttpStatusCode.OK, New With {.TransactionId = lTransactionId})
        End Function
#End Region
    End Class
End Namespace
