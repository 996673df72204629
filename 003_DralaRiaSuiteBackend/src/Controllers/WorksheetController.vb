' Web API controller for worksheets that hands each request to a unit of work from BaseController
' and its Worksheet, WorksheetInfoCards or WorksheetInfoFields helpers. Read actions return the
' helper's DTO or query directly. Write actions run the helper call, then SaveChanges, and read
' the factory session's TransactionId, which is copied out inside the Using block and returned in
' an OK response. Submit handles a change set one entry at a time, each entry with its own unit of
' work, and sends back only the properties that changed.
Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports Microsoft.Web.Http.Data
Imports Microsoft.Web.Http.Data.ChangeSetExtensions
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.EF.Helpers
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Converter
Imports RnD.Common.Enums
Imports RnD.Common.Serialization
Imports RnDSuiteBackend.Filters

Namespace Global.RnDSuiteBackend.Controllers
  Public Class WorksheetController
    Inherits BaseController

    ''' <summary>
    ''' GET header/footer and static data from worksheet tables for worksheet details(get total row count)
    ''' </summary>
    ''' <param name="id">Worksheet Id</param>
    <ActionExceptionMessage("GetWorksheetHeader")> _
    Public Function GetWorksheetHeader(ByVal id As Decimal) As WorksheetHeaderDTO
      ' The id goes straight to the worksheet helper, and nothing is saved.
      Return CreateUnitOfWork.Worksheet.GetHeader(id)
    End Function

    ' READ ENTIRE WORKSHEET ITEM
    <ActionExceptionMessage("GetFullWorksheet")> _
    Public Function GetWorksheet(ByVal id As Decimal) As WorksheetFullDTO
      Return CreateUnitOfWork.Worksheet.GetFull(id)
    End Function

#Region "Details Grid"

    ''' <summary>
    ''' Get header columns data for worksheet details grid
    ''' </summary>
    ''' <param name="id">Worksheet Id</param>
    <ActionExceptionMessage("GetWorksheetDetailsHeader")> _
    Public Function GetWorksheetDetailsHeader(id As Decimal) As RnDSuiteGrid.RnDSuiteGridHeaderDTO
      Using uow = CreateUnitOfWork()
        ' Because the Return sits inside the Using block, the unit of work is disposed after the
        ' helper has built the header DTO.
        Return uow.Worksheet.GetWorksheetDetailsHeader(id)
      End Using
    End Function

    ''' <summary>
    ''' get worksheet data for worksheet details grid
    ''' </summary>
    ''' <param name="id">Worksheet Id</param>
    <ActionExceptionMessage("GetWorksheetData")> _
    Public Function GetWorksheetDetailsData(id As Decimal, aSkip As Integer, aTake As Integer) As WorksheetDetailsDataDTO
      Using uow = CreateUnitOfWork()
        ' aSkip and aTake are passed to the helper unchanged, to page the grid rows.
        Dim result = uow.Worksheet.GetWorksheetDetailsData(id, aSkip, aTake)
        ' SaveChanges runs even on this read, so anything the details query staged in the unit of
        ' work is committed before the page is returned.
        uow.SaveChanges()
        Return result
      End Using
    End Function

#End Region

#Region "Details View"

    ' READ ENTIRE WORKSHEET DETAILS ITEM
    <ActionExceptionMessage("GetWorksheet")> _
    Public Function GetWorksheetInfoDetailsLazy(ByVal id As Decimal) As WorksheetFullDTO
      Return CreateUnitOfWork.Worksheet.GetInfoDetailsLazy(id)
    End Function

    ' get workshet info cards for info details tree
    <ActionExceptionMessage("GetWorksheet")> _
    Public Function GetWorksheetInfoCards(ByVal id As Decimal) As IQueryable(Of InfoCardFullDTO)
      ' The unit of work is not wrapped in Using, so it is still alive when the returned
      ' IQueryable is enumerated during response serialization.
      Return CreateUnitOfWork.WorksheetInfoCards.GetLazy(id)
    End Function

    ''' <summary>
    ''' get info fields for special info card
    ''' </summary>
    ''' <param name="id">Worksheet Id</param>
    ''' <param name="infoCard">Worksheet infocard Id</param>
    ''' <param name="infoCardNodeNumber">Info Details special node id </param>
    <ActionExceptionMessage("GetRequestInfoFieldsLazy")> _
    Public Function GetWorksheetInfoFieldsLazy(ByVal id As Decimal, ByVal infoCard As Decimal, ByVal infoCardNodeNumber As Decimal) As IQueryable(Of InfoFieldFullDTO)
      ' Like the info cards call, this returns a query over a unit of work that is left open, with
      ' the three ids passed through as they are.
      Return CreateUnitOfWork.WorksheetInfoFields.GetLazy(id, infoCard, infoCardNodeNumber)
    End Function

#End Region

    <HttpGet()> _
    <ActionExceptionMessage("CreateWorksheet")> _
    Public Function CreateWorksheet(ByVal id As Decimal, ByVal version As Decimal, ByVal taskType As String, ByVal task As String, <FromUri()> ByVal filter As TaskFilterDTO()) As WorksheetFullDTO
      ' The unit of work opens in OnDemandReadOnly mode, yet SaveChanges is still called after the
      ' worksheet is created.
      Using uow = CreateUnitOfWork(DatabaseAccessMode.OnDemandReadOnly)
        ' The filter array bound from the URI is turned into a list for the helper.
        Dim result = uow.worksheet.CreateWorksheet(id, version, taskType, task, filter.ToList())
        Dim transactionId As Decimal = uow.FactorySession.TransactionId
        uow.SaveChanges()
        ' The transaction id is taken after SaveChanges and set on the returned DTO.
        result.TransactionId = uow.FactorySession.TransactionId
        Return result
      End Using
    End Function

    <HttpGet()>
    <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterLimsClient)>
    <ActionExceptionMessage("CompleteWorksheet")>
    Public Function CompleteWorksheet(ByVal id As Decimal) As HttpResponseMessage
      Dim transactionId As Decimal
      Using uow = CreateUnitOfWork()
        uow.Worksheet.CompleteWorksheet(id)
        ' Here the transaction id is read before SaveChanges. It is kept in a local so it is still
        ' available after the unit of work is disposed.
        transactionId = uow.FactorySession.TransactionId
        uow.SaveChanges()
      End Using
      ' The anonymous object is serialized as a body of the form {"TransactionId": value}.
      Return Request.CreateResponse(HttpStatusCode.OK, New With {.TransactionId = transactionId})
    End Function

    <HttpPost()>
    <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterLimsClient)>
    <ActionExceptionMessage("AssignMethodsToWorksheet")>
    Public Function AssignMethodsToWorksheet(<FromUri()> ByVal id As Decimal, <FromBody()> ByVal aMethods As List(Of MethodKeys)) As HttpResponseMessage
      Dim transactionId As Decimal
      Using uow = CreateUnitOfWork()
        uow.Worksheet.AssignMethods(id, aMethods)
        ' SaveChanges receives a label string, and the transaction id is read after the save.
        uow.SaveChanges("AssignMethodToWorksheet")
        transactionId = uow.FactorySession.TransactionId
      End Using
      Return Request.CreateResponse(HttpStatusCode.OK, New With {.TransactionId = transactionId})
    End Function

    <HttpPost()>
    <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterLimsClient)>
    <ActionExceptionMessage("RemoveMethodFromWorksheet")>
    Public Function RemoveMethod(<FromUri()> ByVal id As Decimal, <FromBody()> ByVal aMethod As MethodKeys) As HttpResponseMessage
      Dim transactionId As Decimal
      Using uow = CreateUnitOfWork()
        uow.Worksheet.RemoveMethod(id, aMethod)
        uow.SaveChanges("RemoveMethodFromWorksheet")
        transactionId = uow.FactorySession.TransactionId
      End Using

      Return Request.CreateResponse(HttpStatusCode.OK, New With {.TransactionId = transactionId})
    End Function

    <HttpPost()>
    <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterLimsClient)>
    <ActionExceptionMessage("CreateWorksheetAndAssignMethods")>
    Public Function CreateWorksheetAndAssignMethods(<FromUri()> ByVal id As Decimal, <FromUri()> version As Decimal, <FromBody()> ByVal aMethods As List(Of MethodKeys)) As HttpResponseMessage
      Dim transactionId As Decimal
      Dim shortDescription As String

      ' The unit of work is created with the WorksheetFull_CreateWorksheetFromMethod event manager
      ' type instead of the default.
      Using uow = CreateUnitOfWork(EventManagerType.WorksheetFull_CreateWorksheetFromMethod)
        Dim aWorksheet As WorksheetFullDTO = uow.Worksheet.CreateWorksheet(id, version)
        ' The new worksheet is saved before methods are assigned, so AssignMethods gets a stored
        ' worksheet. Its id comes from ID.Value, which throws if the DTO's nullable ID is empty.
        uow.SaveChanges()
        uow.Worksheet.AssignMethods(aWorksheet.ID.Value, aMethods)
        uow.SaveChanges()
        transactionId = uow.FactorySession.TransactionId
        shortDescription = aWorksheet.ShortDescription
      End Using

      ' Besides the transaction id, the response carries the new worksheet's ShortDescription so
      ' the caller can show it.
      Return Request.CreateResponse(HttpStatusCode.OK, New With {.TransactionId = transactionId, .ShortDescription = shortDescription})
    End Function

    <HttpPost()>
    <ActionExceptionMessage("UpdateWorkSheetDetails")>
    Public Function UpdateWorksheetDetails(<FromUri()> ByVal id As Decimal, <FromBody()> ByVal aModel As WorksheetDetailsSavableDataDTO) As HttpResponseMessage
      ' With no model or no rows, nothing is saved and an empty OK is returned.
      If (aModel Is Nothing) OrElse (aModel.Rows Is Nothing) OrElse (aModel.Rows.Count = 0) Then
        Return Request.CreateResponse(HttpStatusCode.OK)
      End If

      Dim transactionId As Decimal

      Using uow = CreateUnitOfWork()
        uow.Worksheet.UpdateWorksheetDetails(id, aModel)
        ' Every row in the model is applied before one labelled SaveChanges, so the update is
        ' saved as a single unit.
        uow.SaveChanges("UpdateWorkSheetDetails")
        transactionId = uow.FactorySession.TransactionId
      End Using

      Return Request.CreateResponse(HttpStatusCode.OK, New With {.TransactionId = transactionId})
    End Function

    ' WRITE WORKSHEET  
    <HttpPost()> _
    <ValidationResponseFilter()> _
    <ActionExceptionMessage("SubmitWorksheet")> _
    Public Function Submit(<FromBody> ByVal aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
      If (aChangeSet Is Nothing) Then
        ' When the body holds no change set, the response is OK with an empty array.
        Return Request.CreateResponse(HttpStatusCode.OK, New ChangeSetEntry() {}.ToList.ToArray)
      End If

      ' The entries are put into a list so that the same objects changed inside the loop are the
      ' ones returned at the end.
      Dim allChanges = aChangeSet.ToList()

      For Each changeEntry In allChanges
        ' originalObj and mainObj are parsed from the same JSON. originalObj is left untouched as
        ' the baseline, while mainObj is changed by the update and later compared against it.
        Dim originalObj As WorksheetFullDTO = _
         JsonConvert.DeserializeObject(Of WorksheetFullDTO)(changeEntry.Entity.ToString, RnD.Common.Serialization.JsonSerializerSettings.Settings)
        Dim mainObj As WorksheetFullDTO = _
          JsonConvert.DeserializeObject(Of WorksheetFullDTO)(changeEntry.Entity.ToString, RnD.Common.Serialization.JsonSerializerSettings.Settings)
        ' OriginalEntity holds the client's state before the edit, and it is parsed with
        ' SettingsWithoutValidation.
        Dim originalStateObj As WorksheetFullDTO = _
        JsonConvert.DeserializeObject(Of WorksheetFullDTO)(changeEntry.OriginalEntity.ToString, RnD.Common.Serialization.JsonSerializerSettings.SettingsWithoutValidation)
        ' Each entry gets its own unit of work and SaveChanges, so entries are saved one after
        ' another rather than together.
        Using uow = CreateUnitOfWork()
          ' Required comments are checked before UpdateWorksheet runs.
          uow.Worksheet.CheckRequiredComments(mainObj, mainObj.ID)
          uow.Worksheet.UpdateWorksheet(mainObj, originalStateObj)
          ' The event manager type is reset to NotSpecified before saving this entry.
          uow.EventManagerType = EventManagerType.NotSpecified
          uow.SaveChanges()
          ' The TransactionId is set on mainObj before the comparison, so it shows up among the
          ' changed properties sent back.
          mainObj.TransactionId = uow.FactorySession.TransactionId
          ' The entity is replaced by only the properties that differ between originalObj and
          ' mainObj. OriginalEntity is cleared so the response does not send it back.
          changeEntry.Entity = ResponseHelper.GetUpdatedProperties(originalObj, mainObj)
          changeEntry.OriginalEntity = Nothing
        End Using
      Next

      Return Request.CreateResponse(HttpStatusCode.OK, allChanges.ToArray)
    End Function


    <HttpPost()>
    <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterLimsClient)>
    <ActionExceptionMessage("GetWorksheetsForMethodAssignment")>
    Public Function GetWorksheetsForMethodAssignment(<FromBody()> methodIdSets As List(Of MethodKeys)) As WorksheetsWorksheetTypes
      Using uow = CreateUnitOfWork()
        ' This is a read: the method key sets go to the helper and nothing is saved.
        Return uow.Worksheet.GetWorksheetsForMethodAssignment(methodIdSets)
      End Using
    End Function
    ''' <summary>
    ''' method removes rows from worksheet
    ''' </summary>
    <HttpPost()>
    <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterLimsClient)>
    <ActionExceptionMessage("RemoveSampleFromWorksheet")>
    Public Function RemoveSampleFromWorksheet(<FromUri()> ByVal id As Decimal, <FromBody()> ByVal aRowDto As List(Of WorksheetDetailsSavableDataDTO.RowDTO)) As HttpResponseMessage
      Dim transactionId As Decimal
      Using uow = CreateUnitOfWork()
        ' Each row is removed by its SampleId and RowSeqNumber. For example, two rows mean two
        ' RemoveRow calls followed by a single SaveChanges, and an empty list removes nothing but
        ' still saves.
        For Each sampleDto In aRowDto
          uow.Worksheet.RemoveRow(id, sampleDto.SampleId, sampleDto.RowSeqNumber)
        Next
        uow.SaveChanges("RemoveSampleFromWorksheet")
        transactionId = uow.FactorySession.TransactionId
      End Using
      ' The transaction id was captured after the labelled save and is returned the same way as
      ' the other write actions.
      Return Request.CreateResponse(HttpStatusCode.OK, New With {.TransactionId = transactionId})
    End Function

  End Class
End Namespace
