' Exposes the formulation builder business layer over Web API. Every action opens its own unit of
' work with CreateUnitOfWork inside a Using block, forwards the request data to
' lBOF.FWB.FormulationBuilder, and returns that call's result. Leaving the Using block disposes
' the factory, so nothing created on it can be reused by a later request. Save is the only action
' here that calls SaveChanges, so it is the only one that commits changes through the unit of
' work. The nested parameter classes model the JSON bodies of the POST actions that need several
' inputs.
Option Explicit On

Imports DralaRiaSuiteBackend
Imports RnD.BusinessLayer.EF
Imports System.Web.Http
Imports RnD.BusinessLayer.Interfaces.FWB.Model
Imports RnD.BusinessLayer.Interfaces.Factory
Imports System.Net.Http
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Customization
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnDSuiteBackend.Filters
Imports RnD.Common
Imports System.Net

Namespace Global.RnDSuiteBackend

    Public Class FormulationBuilderController
        Inherits RnDSuiteBackend.Controllers.BaseController

        ''' <summary>
        ''' ActionExceptionMessage tags failures of this action with the given name. The attribute
        ''' is used the same way on the other actions.
        ''' </summary>
        <ActionExceptionMessage("LoadFormulationBuilder")>
        <HttpGetAttribute>
        Function LoadFormulationBuilder(aSheetId As Decimal) As FormulationBuilderDTO

            ' The Return inside Using evaluates the DTO first and disposes the factory afterwards,
            ' so the result must not depend on the factory once the method has returned.
            Using lBOF As IEventAwareObjectFactory = CreateUnitOfWork()
                Return lBOF.FWB.FormulationBuilder.LoadFormulationBuilder(aSheetId)
            End Using

        End Function

        <ActionExceptionMessage("LoadMaterialWithBOM")>
        <HttpPostAttribute>
        Function LoadMaterialWithBOM(<System.Web.Http.FromBodyAttribute> aParams As LoadMaterialWithBOMParameters) As FormulationBuilderLoadResultDTO
            ' A missing or unreadable body binds to Nothing; that case goes to the 400 branch
            ' instead of reaching the business layer.
            If aParams IsNot Nothing Then
                Using lBOF As IEventAwareObjectFactory = CreateUnitOfWork()
                    ' Takes the BOM explosion settings and the material rows, plus the parent
                    ' position and formulation columns inherited from LoadMaterialParametersBase.
                    Return lBOF.FWB.FormulationBuilder.LoadMaterialWithBOM(aParams.BomExplosionParameters, aParams.Materials, aParams.ParentId, aParams.ParentLvl, aParams.Formulations, aParams.IsLoadAsSpec, aParams.Cells)
                End Using
            Else
                ' HttpResponseException skips the normal return, and the client receives this 400
                ' response with its text as the body.
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.BadRequest, "Missing arguments"))
            End If

        End Function

        <ActionExceptionMessage("LoadMaterialWithoutBOM")>
        <HttpPostAttribute>
        Function LoadMaterialWithoutBOM(<System.Web.Http.FromBodyAttribute> aParams As LoadMaterialWithoutBOMParameters) As FormulationBuilderLoadResultDTO
            If aParams IsNot Nothing Then
                Using lBOF As IEventAwareObjectFactory = CreateUnitOfWork()
                    ' Uses the Parent row object rather than the ParentId and ParentLvl values
                    ' inherited from the base class; those two are not passed here.
                    Return lBOF.FWB.FormulationBuilder.LoadMaterialWithoutBOM(aParams.Parent, aParams.Material, aParams.Formulations, aParams.IsLoadAsSpec, aParams.Cells)
                End Using
            Else
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.BadRequest, "Missing arguments"))
            End If

        End Function

        ''' <summary>
        ''' rq and c come from the query string while the formulation columns come from the body, so
        ''' a single POST carries both.
        ''' </summary>
        <ActionExceptionMessage("LoadFormulaWorkbench")>
        <HttpPostAttribute>
        Function LoadFormulaWorkbench(<System.Web.Http.FromUri()> rq As Decimal, <System.Web.Http.FromUri()> c As Integer, <System.Web.Http.FromBodyAttribute> aFormulations As List(Of FormulationBuilderColumnDTO)) As FormulationBuilderLoadResultDTO

            Using lBOF As IEventAwareObjectFactory = CreateUnitOfWork()
                Return lBOF.FWB.FormulationBuilder.LoadFormulaWorkbench(rq, c, aFormulations)
            End Using

        End Function

        ''' <summary>
        ''' Asks the business layer for a new identifier, for example to key a material row the
        ''' client has just added.
        ''' </summary>
        <ActionExceptionMessage("GetFormulationBuilderMaterialUniqueID")>
        <HttpGetAttribute>
        Function GetFormulationBuilderMaterialUniqueID() As Decimal
            Using lBOF As IEventAwareObjectFactory = CreateUnitOfWork()
                Return lBOF.FWB.FormulationBuilder.GetFormulationBuilderMaterialUniqueID()
            End Using

        End Function

        <ActionExceptionMessage("GetFormulationBuilderFormulationUniqueID")>
        <HttpGetAttribute>
        Function GetFormulationBuilderFormulationUniqueID() As Decimal
            Using lBOF As IEventAwareObjectFactory = CreateUnitOfWork()
                Return lBOF.FWB.FormulationBuilder.GetFormulationBuilderFormulationUniqueID()
            End Using

        End Function

        ''' <summary>
        ''' aCells is passed through unchanged together with the sheet id, and the business layer
        ''' builds the new column from both.
        ''' </summary>
        <ActionExceptionMessage("GetNewFormulationColumn")>
        <HttpGetAttribute>
        Function GetNewFormulationColumn(aSheetId As Decimal, aCells As Integer) As NewFormulationResultDTO
            Using lBOF As IEventAwareObjectFactory = CreateUnitOfWork()
                Return lBOF.FWB.FormulationBuilder.GetNewFormulationColumn(aSheetId, aCells)
            End Using

        End Function

        <ActionExceptionMessage("GetFormulationsBuilderSheets")>
        <HttpPostAttribute>
        Function GetFormulationBuilderSheets(<FromBody> params As GetSheetsParameters) As FormulationBuilderData
            Using lBOF As IEventAwareObjectFactory = CreateUnitOfWork()
                ' Filter, Take and Skip pass straight through, so paging is done by the business
                ' layer; if the body omits Take or Skip, the missing value binds as 0.
                Return lBOF.FWB.FormulationBuilder.GetFormulationBuilderSheets(params.Filter, params.Take, params.Skip)
            End Using

        End Function
        <HttpPostAttribute>
        <ActionExceptionMessage("TriggerCalculations")>
        Function TriggerCalculations(<System.Web.Http.FromBodyAttribute> aParameters As FormulationBuilderTriggerCalculationsParameters) As FormulationBuilderResultDTO

            If aParameters IsNot Nothing Then
                ' This starting instance is replaced by the business layer's result before it is
                ' returned.
                Dim lRes = New FormulationBuilderResultDTO
                Using lBOF As IEventAwareObjectFactory = CreateUnitOfWork()
                    ' The whole parameter object goes to the business layer, which reads the
                    ' fields it needs.
                    lRes = lBOF.FWB.FormulationBuilder.TriggerCalculations(aParameters)
                End Using
                Return lRes
            Else
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.BadRequest, "Missing arguments"))
            End If

        End Function
        <HttpPostAttribute>
        <ActionExceptionMessage("TriggerCalculationsOnRemove")>
        Function TriggerCalculationsOnRemove(<System.Web.Http.FromBodyAttribute> aParameters As FormulationBuilderTriggerCalculationsOnRemoveParameters) As FormulationBuilderResultForAllDTO

            If aParameters IsNot Nothing Then
                ' The ForAll result type is used both here and in the material-move action, while
                ' the single-remove action returns a FormulationBuilderResultDTO.
                Dim lRes = New FormulationBuilderResultForAllDTO
                Using lBOF As IEventAwareObjectFactory = CreateUnitOfWork()
                    lRes = lBOF.FWB.FormulationBuilder.TriggerCalculationsOnRemove(aParameters)
                End Using
                Return lRes
            Else
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.BadRequest, "Missing arguments"))
            End If

        End Function

        <HttpPostAttribute>
        <ActionExceptionMessage("TriggerCalculationsOnMaterialMove")>
        Function TriggerCalculationsOnMaterialMove(<System.Web.Http.FromBodyAttribute> aParameters As FormulationBuilderTriggerCalculationsOnMaterialMoveParameters) As FormulationBuilderResultForAllDTO

            If aParameters IsNot Nothing Then
                Dim lRes = New FormulationBuilderResultForAllDTO
                Using lBOF As IEventAwareObjectFactory = CreateUnitOfWork()
                    lRes = lBOF.FWB.FormulationBuilder.TriggerCalculationsOnMaterialMove(aParameters)
                End Using
                Return lRes
            Else
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.BadRequest, "Missing arguments"))
            End If

        End Function

        <HttpPostAttribute>
        <ActionExceptionMessage("TriggerCalculationsOnRemoveSingle")>
        Function TriggerCalculationsOnRemoveSingle(<System.Web.Http.FromBodyAttribute> aParameters As FormulationBuilderTriggerCalculationsOnRemoveSingleParameters) As FormulationBuilderResultDTO

            If aParameters IsNot Nothing Then
                Dim lRes = New FormulationBuilderResultDTO
                Using lBOF As IEventAwareObjectFactory = CreateUnitOfWork()
                    lRes = lBOF.FWB.FormulationBuilder.TriggerCalculationsOnRemoveSingle(aParameters)
                End Using
                Return lRes
            Else
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.BadRequest, "Missing arguments"))
            End If

        End Function

        ''' <summary>
        ''' This is a plain GET that returns a string from the business layer. Unlike most actions
        ''' here, it has no ActionExceptionMessage attribute.
        ''' </summary>
        <HttpGetAttribute>
        Public Function GetAttributeDescription() As String
            Using lBOF As IEventAwareObjectFactory = CreateUnitOfWork()
                Return lBOF.FWB.FormulationBuilder.GetAttributeDescription()
            End Using
        End Function

        <HttpPostAttribute>
        <ActionExceptionMessage("SubmitFormulationBuilder")>
        Public Function Save(<System.Web.Http.FromBodyAttribute> aSaveData As FormulationBuilderSaveDTO) As HttpResponseMessage
            ' Declared outside the Using block so that the result can still be returned after the
            ' factory is disposed.
            Dim lRes As FormulationBuilderSaveResult
            Using lBOF As IEventAwareObjectFactory = CreateUnitOfWork()
                lRes = lBOF.FWB.FormulationBuilder.Save(aSaveData)
                ' Runs after Save so that the changes the business layer made on this unit of work
                ' are committed together; if Save throws, this line is skipped.
                lBOF.SaveChanges()
            End Using
            ' Unlike the other actions, this one builds the HttpResponseMessage itself and returns
            ' 200 with the save result as the body.
            Return ControllerContext.Request.CreateResponse(HttpStatusCode.OK, lRes)
        End Function

        ''' <summary>
        ''' Holds the fields shared by both material-load bodies. ParentId is nullable, so a body
        ''' can bind without a parent id.
        ''' </summary>
        Public Class LoadMaterialParametersBase
            Public Property ParentId As Decimal?
            Public Property ParentLvl As Decimal
            Public Property Formulations As List(Of FormulationBuilderColumnDTO)
            Public Property IsLoadAsSpec As Boolean
            Public Property Cells As Integer
        End Class

        Public Class LoadMaterialWithBOMParameters
            Inherits LoadMaterialParametersBase
            ''' <summary>
            ''' A list of rows, whereas the without-BOM variant carries one Material row and one
            ''' Parent row.
            ''' </summary>
            Public Property Materials As List(Of FormulationBuilderRowDTO)
            Public Property BomExplosionParameters As BillOfMaterialExplosionParametersDTO

        End Class

        Public Class LoadMaterialWithoutBOMParameters
            Inherits LoadMaterialParametersBase
            Public Property Material As FormulationBuilderRowDTO
            Public Property Parent As FormulationBuilderRowDTO
        End Class

        ''' <summary>
        ''' Binds the JSON body of GetFormulationBuilderSheets. Properties missing from the body
        ''' keep their defaults, which are Nothing for Filter and 0 for Take and Skip.
        ''' </summary>
        Public Class GetSheetsParameters


            Public Property Filter As String
            Public Property Take As Integer
            Public Property Skip As Integer

        End Class

    End Class


End Namespace
