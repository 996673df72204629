Option Strict On

Imports DralaRiaSuiteBackend
Imports System.Runtime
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
Imports System.Net.Http
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces.Model
Imports Ninject
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Factory
Imports CastUtils.Cast
Imports RnD.CustomFunctionTypes

Namespace Global.RnDSuiteBackend.Controllers
''' <summary>
''' Custom Function Controller class
''' </summary>
Public Class CustomFunctionController
  Inherits BaseController

    ''' <summary>
    ''' Validate method cell after post back
    ''' </summary>
    ''' <param name="aMethodCellId">method cell id</param>
    ''' <param name="aTargetCf">custom function identifier</param>
    ''' <param name="aMethodFullDTO">method full DTO</param>
    ''' <returns>
    ''' <see cref="IValidationResultDTO(Of MethodFullDTO)">vailidation result object</see>
    ''' </returns>
    <HttpPost()>
    <ActionExceptionMessage("ValidateMethodCell")>
    Public Function ValidateMethodCell(aMethodCellId As Decimal, aTargetCf As String, <FromBody()> aMethodFullDTO As MethodFullDTO) As IValidationResultDTO(Of MethodFullDTO)
        ' Validation runs with the MethodCellValidate event manager type, and the unit is disposed
        ' once Validate returns.
        Using lUnit As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.MethodCellValidate)
            Return lUnit.SampleMethodCells.Validate(aMethodCellId, aTargetCf, aMethodFullDTO)
        End Using
    End Function

    ''' <summary>
    ''' Get list of registered custom function with post back of data
    ''' </summary>
    ''' <returns>List of custom functions which are registered</returns>
    Public Function GetCalculationPostBackFunctions() As List(Of String)
        Return CreateUnitOfWork(EventManagerType.Unknown).CustomFunction.GetPostBackCustomFunctions()
    End Function

    ''' <summary>
    ''' Get validation result of post back function
    ''' </summary>
    ''' <param name="cellId">method cell id</param>
    ''' <param name="t">post action type</param>
    ''' <param name="vcf">target custom function name</param>
    ''' <param name="aMethod">method full DTO</param>
    ''' <returns>post action result object</returns>
    <HttpPost()> _
    <ActionExceptionMessage("CalculationFunctionPostBack")> _
    Public Function CalculationFunctionPostBack(<FromUri()> cellId As Decimal?, ByVal t As PostActionType, ByVal aMethod As MethodFullDTO, Optional ByVal vcf As String = Nothing) As PostActionResult(Of MethodFullDTO)
        Using lUnit As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.MethodCellValidate)
            Return lUnit.CustomFunction.CalculationFunctionPostBack(cellId, vcf, aMethod, t)
        End Using
    End Function
    ''' <summary>
    ''' Execute simple calculation function
    ''' </summary>
    ''' <param name="aCalculationOptions">calculation options</param>
    ''' <returns>Method full DTO</returns>
    <HttpPost()> _
     <ActionExceptionMessage("ExecuteSimpleCalculation")> _
    Public Function ExecuteSimpleCalculation(ByVal aCalculationOptions As BasicCalculationDTO) As PostActionResult(Of MethodFullDTO)
        Using lUnit As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.MethodCellValidate)
            Return lUnit.CustomFunction.ExecuteSimpleNumericCalculation(aCalculationOptions)
        End Using
    End Function

    ''' <summary>
    ''' Runs the named generic function once for each context string. A failing context is caught
    ''' and added to Errors, and the remaining contexts still run. The method returns an object with
    ''' Errors and Results lists, or a plain message string when no context is given.
    ''' </summary>
    <HttpPost()> _
    Public Function Execute(<FromUri()> FunctionName As String, <FromBody()> FunctionContext As String(), <FromUri()> Optional ByVal aSkipSave As Boolean = False) As Object
        Dim lResults = New With {.Errors = New List(Of Exception), .Results = New List(Of Object)}

        ' A missing or empty body returns a message string instead of the result object, and no
        ' unit of work is created.
        If FunctionContext Is Nothing OrElse FunctionContext.Length <= 0 Then Return "FunctionContext is empty"

        Using lUnit As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.Unknown)
            Dim lFunction As IGenericFunction
            ' The function is resolved once and reused for every context.
            lFunction = lUnit.CustomFunctionResolver.GetCustomFunction(Of IGenericFunction)(FunctionName)
            For Each Context In FunctionContext
                Try
                    ' Results and Errors are separate lists. Once any context fails, a result's
                    ' index no longer matches its context's index. For example, if context 2 of 3
                    ' fails, Results holds the results of contexts 1 and 3.
                    lResults.Results.Add(lFunction.Execute(Context))
                Catch ex As Exception
                    lResults.Errors.Add(ex)
                End Try
            Next

            ' There is one save after all contexts have run, even when some of them failed.
            ' Passing aSkipSave as True leaves the changes unsaved.
            If aSkipSave = False Then
                lUnit.SaveChanges("Custom Function Executed")
            End If
        End Using
        Return lResults
    End Function

End Class
End Namespace
