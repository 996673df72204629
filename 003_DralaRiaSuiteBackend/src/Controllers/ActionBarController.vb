' Exposes the action bar over Web API: one endpoint lists the custom buttons, and the other runs a
' named custom function on the DTOs the client selected. Posted items arrive as loose JSON objects
' and become IBaseDTO instances before the business layer sees them. The function runs and saves
' in one unit of work, and the response carries that unit's transaction id beside the function's
' result.
Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports Newtonsoft.Json
Imports RnDSuiteBackend.Filters
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Interfaces

Namespace Global.RnDSuiteBackend.Controllers
Public Class ActionBarController
    Inherits BaseController

#Region "Public Methods"

    <ActionExceptionMessage("CustomActionBarButtons")>
    Public Function GetCustomActionBarButtons() As List(Of ActionBarButtonMetadataDTO)
        Return CreateUnitOfWork().ActionBar.GetCustomActionBarButtons()
    End Function

    <HttpPost>
    <ActionExceptionMessage("CustomActionBarButtons")>
    Public Function ExecuteActionBarCustomFunction(aCustomFunctionShortDescription As String, <FromBody()> aSelectedDTOs As List(Of Object)) As Object
        'Convert to IBaseDTO: A simple cast might not work
        Dim aSelectedIBaseDTOs = aSelectedDTOs.Select(Function(aSelectedDTO) GetDeserializedInstance(aSelectedDTO)).ToList()
        Dim aCustomFunctionResult As Object
        Dim aTransactionId As Long
        ' The transaction id is read before SaveChanges and before End Using disposes the factory,
        ' so it names the transaction that holds the custom function's changes.
        Using aFactory = CreateUnitOfWork
            aCustomFunctionResult = aFactory.ActionBar.ExecuteActionBarCustomFunction(aCustomFunctionShortDescription, aSelectedIBaseDTOs)
            aTransactionId = aFactory.FactorySession.TransactionId
            aFactory.SaveChanges($"ActionBar custom button '{aCustomFunctionShortDescription}'", True)
        End Using
        Return Request.CreateResponse(HttpStatusCode.OK, New With {.TransactionId = aTransactionId, .Result = aCustomFunctionResult})

    End Function

    Private Function GetDeserializedInstance(aSelectedDTO As Object) As IBaseDTO
        ' Turns the body element back into JSON text and lets BaseDTOConverter pick the concrete
        ' DTO type; Nothing entries stay Nothing in the list.
        Return If(aSelectedDTO Is Nothing, Nothing, JsonConvert.DeserializeObject(Of IBaseDTO)(aSelectedDTO.ToString, New RnDSuiteBackend.JsonConverters.BaseDTOConverter()))
    End Function
#End Region

End Class
End Namespace
