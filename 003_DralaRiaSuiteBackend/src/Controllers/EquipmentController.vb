' Serves equipment data over Web API: each action gets a unit of work from the inherited
' CreateUnitOfWork and passes the call to its Equipment, Equipments, EquipmentConstants or
' EquipmentInterventions service. Read actions return single DTOs, lookup lists or header lists,
' and the header lists are materialized so OData query options apply in memory. Write actions
' either process a change set entry by entry, saving each in its own unit of work, or validate or
' invalidate an intervention and save it. Several POST actions reject a null or empty body with a
' BusinessException before any unit is created.
Option Strict On

Imports DralaRiaSuiteBackend
Imports RnD.Common
Imports RnD.BusinessLayer
Imports RnD.Common.Model
Imports RnD.BusinessLayer.Extensions
Imports RnD.BusinessLayer.Model
Imports RnD.Common.Enums
Imports System.Web.Http
Imports Microsoft.Web.Http.Data
Imports RnDSuiteBackend.Filters

Imports RnDSuiteBackend
Imports RnDSuiteBackend.Models
Imports System.Web.Http.OData
Imports System.Net
Imports System.Net.Http
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces.Model
Imports System.Data.Entity.SqlServer
Imports RnD.BusinessLayer.EntityFramework
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Factory

Namespace Global.RnDSuiteBackend.Controllers
''' <summary>
''' Equipement Controller class
''' </summary>
Public Class EquipmentController
  Inherits BaseController
    ''' <summary>
    ''' Get full equipment
    ''' </summary>
    ''' <param name="id">equipment identifier</param>
    ''' <param name="version">equipment version</param>
    ''' <returns>
    ''' <see cref="EquipmentFullDTO">full Equipment DTO</see>
    ''' </returns>
    <ActionExceptionMessage("GetFullEquipment")>
    Public Function GetFull(id As Decimal, version As Decimal) As EquipmentFullDTO
        ' Equipment is looked up by both identifier and version.
        Return CreateUnitOfWork(EventManagerType.Unknown).Equipment.GetFull(id, version)
    End Function

    ''' <summary>
    ''' return a list of equipment Equipment headers list
    ''' </summary>
    ''' <returns>List of equipment DTO objects</returns>
    <ActionExceptionMessage("GetEquipmentHeaders")>
    <EnableQuery(MaxNodeCount:=450)>
    Public Function GetHeaders() As IQueryable(Of EquipmentFullDTO)
        ' AreAttributesNeeded picks between the header query that includes attributes and the
        ' plain one. Both are materialized with ToList, so EnableQuery applies the client's OData
        ' options, capped at 450 nodes, to an in-memory list.
        If AreAttributesNeeded() Then
            Return CreateUnitOfWork(EventManagerType.Unknown).Equipments.GetHeadersAttributes().ToList().AsQueryable()
        Else
            Return CreateUnitOfWork(EventManagerType.Unknown).Equipments.GetHeaders().ToList().AsQueryable()
        End If
    End Function

    ''' <summary>
    ''' Create empty equipment
    ''' </summary>
    ''' <returns>
    ''' <see cref="EquipmentFullDTO">equipment full DTO</see>
    ''' </returns>
    <ActionExceptionMessage("CreateEquipment")>
    Public Function GetEmpty() As EquipmentFullDTO
        Using lUnit As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.Unknown)
            ' CreateEquipment supplies the new DTO, and the Using block disposes the unit once the
            ' return value is produced.
            Return lUnit.Equipment.CreateEquipment()
        End Using
    End Function

    <ActionExceptionMessage("GetEquipments")>
    Public Function GetCategory() As List(Of CategoryDTO)
        ' Category and currency lookups are returned as concrete lists, so no OData query options
        ' apply to them.
        Return CreateUnitOfWork(EventManagerType.Unknown).Equipment.GetCategory().ToList()
    End Function

    <ActionExceptionMessage("GetEquipments")>
    Public Function GetCurrency() As List(Of CurrencyDTO)
        Return CreateUnitOfWork(EventManagerType.Unknown).Equipment.GetCurrency().ToList()
    End Function

    <ActionExceptionMessage("GetChildEquipmentHeaders")>
    Public Function GetChildEquipments(<FromUri()> equipmentId As Integer, <FromUri()> equipmentVersion As Integer) As IQueryable(Of EquipmentFullDTO)
        ' Any exception thrown while creating the unit or getting the child headers is logged and
        ' turned into a 500 response whose body is the exception message.
        Try
            Using lUnit As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.Unknown)
                Return lUnit.Equipment.GetChildEquipmentHeaders(equipmentId, equipmentVersion)
            End Using
        Catch ex As Exception
            Log.Error(String.Format("Cannot retrieve the list of Equipments!"), ex)
            Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
        End Try
    End Function

    <ActionExceptionMessage("GetCustomFunctionUnitsFailed")>
    Public Function GetCustomFunctionUnits(functionName As String) As CustomFunctionUnitsDTO
        ' The unit lookup goes through the intervention service and is keyed only by function
        ' name.
        Return CreateUnitOfWork(EventManagerType.Unknown).EquipmentInterventions.GetCustomFunctionUnits(functionName)
    End Function


    <HttpPost()> _
     <ActionExceptionMessage("SubmitEquipment")> _
    Public Function Submit(<FromBody()> ByVal aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
        Dim res = aChangeSet.ToList()
        ' Each entry gets its own unit and SaveChanges. For entries A, B and C where B fails, A is
        ' already saved and C is never processed. The current entity is parsed with Settings and
        ' the original with SettingsWithoutValidation.
        For Each entry As ChangeSetEntry In res
            Dim itemAsDTO = JsonConvert.DeserializeObject(Of EquipmentFullDTO)(entry.Entity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)
            Dim itemAsOriginalDTO = JsonConvert.DeserializeObject(Of EquipmentFullDTO)(entry.OriginalEntity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.SettingsWithoutValidation)
            Using lUnit As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.Unknown)
                lUnit.Equipment.UpdateEquipment(itemAsDTO, itemAsOriginalDTO)
                lUnit.SaveChanges()
                ' The returned entry holds the DTO handed to UpdateEquipment, with its original
                ' snapshot cleared.
                entry.Entity = itemAsDTO
                entry.OriginalEntity = Nothing
            End Using
        Next
        ' Returns 200 with every entry in input order, and is reached only if all entries were
        ' saved.
        Return Request.CreateResponse(Of ChangeSetEntry())(HttpStatusCode.OK, res.ToArray())
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' gets a list of action constants 
    ''' </summary>
    ''' ----------------------------------------------------------------------------
    <HttpPost()>
      <ActionExceptionMessage("GetEquipmentConstants")>
    Public Function GetEquipmentConstants(<FromBody()> ByVal aEquipmentType As Object) As List(Of String)
        ' A null body yields an empty list without opening a unit of work.
        If aEquipmentType Is Nothing Then
            Return New List(Of String)
        End If
        ' The body arrives as an untyped object. It is parsed again from its ToString form as a
        ' list of type links, using the default serializer settings rather than the shared ones
        ' used by Submit.
        Dim EquipmentType As List(Of EquipmentTypeLinkDTO) = JsonConvert.DeserializeObject(Of List(Of EquipmentTypeLinkDTO))(aEquipmentType.ToString())
        Using lUnit As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.Unknown)
            Return lUnit.Equipment.GetEquipmentConstants(EquipmentType)
        End Using
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' gets a list of assigned constants and allowed actionconstants for the actionconstants of the given actions 
    ''' </summary>
    ''' ----------------------------------------------------------------------------
    <HttpPost()>
      <ActionExceptionMessage("GetEquipmentConstants")>
    Public Function GetEquipmentConstantsForEquipment(<FromUri()> EquipmentId As Decimal, <FromUri()> EquipmentVersion As Decimal) As IEnumerable(Of EquipmentConstantDTO)
        Using lUnit As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.Unknown)
            ' ToList runs the query before the Using block disposes the unit.
            Return lUnit.EquipmentConstants.GetAssignedConstants(EquipmentId, EquipmentVersion).ToList()
        End Using
    End Function

    ''' <summary>
    ''' Get equipments for method
    ''' </summary>
    ''' <param name="aMethod">Method header DTO</param>
    ''' <returns>List of Equipment header DTO objects</returns>
    <HttpPost()> _
    <ActionExceptionMessage("GetEquipmentsForMethod")> _
    Public Function GetEquipmentsForMethod(<FromBody()> ByVal aMethod As MethodHeaderDTO) As IEnumerable(Of EquipmentHeaderDTO)
        ' A null body fails with a BusinessException before any unit is created.
        If aMethod Is Nothing Then
            Throw New RnD.Common.Exceptions.BusinessException("The given method is null!")
        End If
        ' GetEquipments is called with a method header here and with a method cell header in
        ' GetEquipmentsForMethodCell.
        Return CreateUnitOfWork(EventManagerType.Unknown).Equipment.GetEquipments(aMethod).AsEnumerable()
    End Function

    ''' <summary>
    ''' gets a list of equipments assigned to the given MethodCell 
    ''' </summary>
    ''' <param name="aMethodCell">MethodCellHeaderDTO</param>
    ''' <returns>JSON string of the list containing the assigned equipments. Format: List(Of EquipmentHeaderDTO)</returns>
    <HttpPost()> _
             <ActionExceptionMessage("GetEquipmentsForMethodCell")> _
    Public Function GetEquipmentsForMethodCell(<FromBody()> ByVal aMethodCell As MethodCellHeaderDTO) As IEnumerable(Of EquipmentHeaderDTO)
        ' Uses the same null guard as GetEquipmentsForMethod, with a message naming the method
        ' cell.
        If aMethodCell Is Nothing Then
            Throw New RnD.Common.Exceptions.BusinessException("The given methodcell is null!")
        End If
        Return CreateUnitOfWork(EventManagerType.Unknown).Equipment.GetEquipments(aMethodCell).AsEnumerable()
    End Function

    <HttpPost()> _
       <ActionExceptionMessage("EquipmentGetConstants")> _
       Public Function GetConstants(<FromBody()> aConstantIds As List(Of EquipmentConstantDTO)) As IEnumerable(Of EquipmentConstantDTO)
        ' Both a missing list and an empty one, such as [], are rejected with a BusinessException.
        If aConstantIds Is Nothing OrElse aConstantIds.Count = 0 Then Throw New RnD.Common.Exceptions.BusinessException("No constants provided!")
        Return CreateUnitOfWork(EventManagerType.Unknown).EquipmentConstants.GetConstants(aConstantIds)
    End Function

    <HttpPost()> _
             <ActionExceptionMessage("ValidateIntervention")> _
    Public Function ValidateIntervention(<FromBody()> aIntervention As InterventionDTO) As HttpResponseMessage
        If aIntervention Is Nothing Then Throw New RnD.Common.Exceptions.BusinessException("No intervention provided!")

        ' Validation and save share one unit, so the plain OK response is sent only after both
        ' succeed.
        Using lUnit As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.Unknown)
            lUnit.EquipmentInterventions.ValidateIntervention(aIntervention)
            lUnit.SaveChanges()
        End Using
        Return Me.Request.CreateResponse(Of String)(HttpStatusCode.OK, "OK")
    End Function


    <HttpPost()> _
     <ActionExceptionMessage("InvalidateIntervention")> _
    Public Function InvalidateIntervention(<FromBody()> aIntervention As InterventionDTO) As HttpResponseMessage
        If aIntervention Is Nothing Then Throw New RnD.Common.Exceptions.BusinessException("No intervention provided!")

        ' Mirrors ValidateIntervention: the invalidation is saved in its own unit before the OK
        ' response.
        Using lUnit As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.Unknown)
            lUnit.EquipmentInterventions.InvalidateIntervention(aIntervention)
            lUnit.SaveChanges()
        End Using
        Return Me.Request.CreateResponse(Of String)(HttpStatusCode.OK, "OK")
    End Function

End Class
End Namespace
