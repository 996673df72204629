' Exposes task select-dialog operations over Web API. Each action creates a unit of work with the
' default event manager, passes its arguments to the TaskSelectDialog component and returns that
' result unchanged.
Imports DralaRiaSuiteBackend
Imports RnD.BusinessLayer.Interfaces.Enums
Imports RnD.Common
Imports RnD.BusinessLayer.Interfaces.Model
Imports System.Web.Http

Namespace Global.RnDSuiteBackend.Controllers
  Public Class SelectDialogController
    Inherits BaseController

#Region "ODATA calls"
    ''' <summary>
    ''' Returns the dialog data as the string that GetSelectDialogResult produces from the task id,
    ''' version and substitution values.
    ''' </summary>
    <Filters.ActionExceptionMessage("GetSelectDialogData")>
    Function GetSelectDialogData(aTaskId As Decimal, aVersion As Decimal, aSubstitutionValues As String) As String
      Return CreateUnitOfWork(Enums.EventManagerType.Default).TaskSelectDialog.GetSelectDialogResult(aTaskId, aVersion, aSubstitutionValues)
    End Function

    <Filters.ActionExceptionMessage("OnOpenDialog")>
    Function OnOpenDialog(<FromUri> aTaskId As Decimal, <FromUri> aInfoFieldId As Decimal, <FromUri> aInfoFieldNodeNumber As Decimal, <FromUri> aInfoCardId As Decimal, <FromUri> aInfoCardNodeNumber As Decimal, <FromBody> aRootDto As Object) As TaskDefinitionFullDTO
      ' The body arrives as an untyped object, so its text form is deserialized into IHasInfoCards
      ' before the business layer receives it.
      Dim lIHasInfoCards = RnD.BusinessLayer.Interfaces.ExtensionMethods.ExtensionMethods.Deserialize(Of RnD.BusinessLayer.Interfaces.Model.Interfaces.IHasInfoCards)(aRootDto.ToString())
      Dim lResult = CreateUnitOfWork(Enums.EventManagerType.Default).TaskSelectDialog.OnOpenDialog(aTaskId, aInfoFieldId, aInfoFieldNodeNumber, aInfoCardId, aInfoCardNodeNumber, lIHasInfoCards)
      Return lResult
    End Function

#End Region

  End Class
End Namespace
