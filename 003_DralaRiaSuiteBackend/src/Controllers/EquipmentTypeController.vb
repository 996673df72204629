Option Strict On

Imports DralaRiaSuiteBackend
Imports System.Web.Http
Imports Microsoft.Web.Http.Data
Imports RnDSuiteBackend.Filters

Imports System.Net
Imports System.Net.Http
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces.Model
Imports System.Web.Http.OData.Query
Imports System.Collections.Generic
Imports System.Web.Http.OData

Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Factory
Imports System.Web
Imports RnD.Common.Serialization
Imports RnD.Common.Enums

Namespace Global.RnDSuiteBackend.Controllers
''' <summary>
''' Equipement Type Controller class
''' </summary>
Public Class EquipmentTypeController
  Inherits BaseController

    ''' <summary>
    ''' gets the full equipment type with the given id
    ''' </summary>
    ''' <param name="id">Identifier of the equipment type to get</param>
    ''' <returns>Serialized version of EquipmentTypeFullDTO containing the full data of the derived equipment type</returns>
    <ActionExceptionMessage("GetFullEquipmentType")>
    Public Function GetFull(id As Decimal) As EquipmentTypeHeaderDTO
        Return CreateUnitOfWork(EventManagerType.Unknown).EquipmentType.GetFull(id)
    End Function

    ''' <summary>
    ''' gets a serialized list of EquipmentTypeHeaderDTO containing the header data of the derived equipment types
    ''' </summary>
    ''' <param name="filter">Filter</param>
    ''' <returns>List of EquipmentTypeHeaderDTO of all equipmenttypes</returns>
    <ActionExceptionMessage("GetEquipmentTypes")> _
    Public Function GetEquipmentTypes(ByVal filter As String) As IQueryable(Of EquipmentTypeHeaderDTO)
        ' The filter text and the Skip and Take values are all passed to GetHeaders. Skip and Take
        ' are not parameters of this action.
        Return CreateUnitOfWork(EventManagerType.Unknown).EquipmentTypes.GetHeaders(filter, Skip, Take)
    End Function

    ''' <summary>
    ''' gets a serialized list of EquipmentTypeHeaderDTO containing the header data of the derived equipment types
    ''' </summary>
    ''' <param name="aOqo">oData query options</param>
    ''' <returns>List of EquipmentTypeHeaderDTO of all equipmenttypes</returns>
    <ActionExceptionMessage("GetEquipmentTypesHeaders")> _
    Public Function GetHeaders(ByVal aOqo As ODataQueryOptions(Of EquipmentTypeHeaderDTO)) As List(Of EquipmentTypeHeaderDTO)
        ' The OData query options are handed to the business layer, and the result is materialized
        ' into a list.
        Return CreateUnitOfWork(EventManagerType.Unknown).EquipmentTypes.GetHeaders(aOqo).ToList()
    End Function


    ''' <summary>
    ''' Creates an empty equipment type
    ''' </summary>
    ''' <returns>Serialized representation of an empty EquipmentTypeFullDTO</returns>
    <ActionExceptionMessage("CreateEquipmentType")> _
    Public Function GetEmpty() As EquipmentTypeFullDTO
        ' Returns a new equipment type from CreateEquipmentType. SaveChanges is not called here.
        Using lUnit As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.Unknown)
            Return lUnit.EquipmentType.CreateEquipmentType()
        End Using
    End Function

    ''' <summary>
    ''' Each entry is updated and saved in its own unit of work, so entries before a failing one
    ''' stay saved. The entries are not changed, and the response is a bare 200 with no body.
    ''' </summary>
    <HttpPost()> _
     <ActionExceptionMessage("SubmitEquipmentType")> _
    Public Function Submit(<FromBody()> ByVal aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
        Dim res = aChangeSet.ToList()
        For Each entry As ChangeSetEntry In res
            ' The edited state is read with the validating serializer settings.
            Dim itemAsDTO = JsonConvert.DeserializeObject(Of EquipmentTypeFullDTO)(entry.Entity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)
            ' The original state is read without validation, so only the edited state is checked.
            Dim itemAsOriginalDTO = JsonConvert.DeserializeObject(Of EquipmentTypeFullDTO)(entry.OriginalEntity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.SettingsWithoutValidation)
            Using lUnit As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.Unknown)
                lUnit.EquipmentType.UpdateEquipmentType(itemAsDTO, itemAsOriginalDTO)
                lUnit.SaveChanges()
            End Using
        Next
        Return Me.ControllerContext.Request.CreateResponse(HttpStatusCode.OK)
    End Function
End Class
End Namespace
