' Exposes the formulation compare business layer over Web API. Each action forwards formulation
' ids and compare options to lBOF.FWB.FormulationCompare and returns the DTO it produces. Most
' actions do this inside a Using block, so the unit of work is disposed after the result is
' computed. The header actions copy their plain decimal ids into nullable-decimal lists before
' making the call. Where a body is required and arrives as Nothing, the action answers 400
' "Missing arguments".
Option Explicit On

Imports DralaRiaSuiteBackend
Imports RnD.BusinessLayer.EF
Imports System.Web.Http
Imports RnD.BusinessLayer.Interfaces.FWB.Model
Imports RnD.BusinessLayer.Interfaces.Factory
Imports System.Net.Http
Imports RnD.BusinessLayer.Interfaces.Databases
Imports RnD.BusinessLayer.Interfaces.Model.Shared
Imports RnD.BusinessLayer.Interfaces.Model.RnDSuiteGrid
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnDSuiteBackend.Filters
Imports RnD.Common

Namespace Global.RnDSuiteBackend

    Public Class FormulationCompareController
        Inherits RnDSuiteBackend.Controllers.BaseController

        ''' <summary>
        ''' This action has no verb attribute, so Web API's naming convention maps it to GET because
        ''' its name starts with Get. It calls the business layer on a unit of work created inline,
        ''' without a Using block.
        ''' </summary>
        Public Function GetFormulationLayoutProperties(aFM As Decimal) As IEnumerable(Of FormulationCompareDTO)
            Return CreateUnitOfWork().FWB.FormulationCompare.GetFormulationLayoutProperties(aFM)
        End Function

        <ActionExceptionMessage("GetFormulationCompareHeaderData")>
        <HttpPostAttribute>
        Function GetFormulationCompareHeaderData(<System.Web.Http.FromBodyAttribute()> formulations As List(Of Decimal)) As RnDSuiteTreeListCompareHeaderDTO
            ' The business layer takes a list of nullable decimals, so each id is copied across;
            ' for example, a body of [5, 7] becomes a nullable list holding 5 and 7.
            Dim lFormulations As New List(Of Nullable(Of Decimal))

            For Each lFM In formulations
                lFormulations.Add(lFM)
            Next
            Using lBOF As IEventAwareObjectFactory = CreateUnitOfWork()
                Return lBOF.FWB.FormulationCompare.LoadComparisonResultsHeader(lFormulations)
            End Using
        End Function
        <ActionExceptionMessage("GetFormulationComponentCompareHeaderData")>
        <HttpPostAttribute>
        Function GetFormulationComponentCompareHeaderData(<System.Web.Http.FromBodyAttribute()> formulations As List(Of Decimal)) As FormulationCompareGridHeaderDTO
            ' Same conversion as for the tree-list header, but the result here is the component
            ' grid header DTO.
            Dim lFormulations As New List(Of Nullable(Of Decimal))

            For Each lFM In formulations
                lFormulations.Add(lFM)
            Next
            Using lBOF As IEventAwareObjectFactory = CreateUnitOfWork()
                Return lBOF.FWB.FormulationCompare.LoadComponentComparisonResultsHeader(lFormulations)
            End Using
        End Function

        <ActionExceptionMessage("LoadSelectedFormulations")>
        <HttpPostAttribute>
        Function LoadSelectedFormulations(<System.Web.Http.FromBodyAttribute> aParams As FormulationCompareParameters) As FormulationCompareResultsTreeListDTO
            If aParams IsNot Nothing Then
                Using lBOF As IEventAwareObjectFactory = CreateUnitOfWork()
                    ' Passes the ids, value field, comparison type, format and grouping list from
                    ' the body in that order.
                    Return lBOF.FWB.FormulationCompare.LoadComparisonResults(aParams.Formulations, aParams.ValueField, aParams.ComparisonType, aParams.Format, aParams.GroupingList)
                End Using
            Else
                Throw New HttpResponseException(Request.CreateResponse(System.Net.HttpStatusCode.BadRequest, "Missing arguments"))
            End If

        End Function


        <ActionExceptionMessage("LoadComponentCompareData")>
        <HttpPostAttribute>
        Function LoadComponentCompareData(<System.Web.Http.FromBodyAttribute> aFormulationCompareParameters As FormulationComponentCompareParameters) As MaterialComponentCompareDTO
            If aFormulationCompareParameters IsNot Nothing Then
                Using lBOF As IEventAwareObjectFactory = CreateUnitOfWork()
                    ' Narrows the comparison to one material value at the given level across the
                    ' listed formulations.
                    Return lBOF.FWB.FormulationCompare.LoadComponentComparisonData(aFormulationCompareParameters.Formulations, aFormulationCompareParameters.MaterialValue, aFormulationCompareParameters.Level, aFormulationCompareParameters.ComparisonType)
                End Using
            Else
                Throw New HttpResponseException(Request.CreateResponse(System.Net.HttpStatusCode.BadRequest, "Missing arguments"))
            End If

        End Function

        <ActionExceptionMessage("LoadComponentCompareData")>
        <HttpPostAttribute>
        Function LoadFavoriteCompareHeaderData(<System.Web.Http.FromBodyAttribute> formulations As List(Of Nullable(Of Decimal))) As FormulationCompareGridHeaderDTO
            If formulations IsNot Nothing Then
                Using lBOF As IEventAwareObjectFactory = CreateUnitOfWork()
                    Return lBOF.FWB.FormulationCompare.GetFormulationFavoritesHeaderData(formulations)
                End Using
            Else
                Throw New HttpResponseException(Request.CreateResponse(System.Net.HttpStatusCode.BadRequest, "Missing arguments"))
            End If

        End Function

        <ActionExceptionMessage("FormulationHasFavorites")>
        <HttpGetAttribute>
        Function FormulationHasFavorites(aFM As Decimal) As Boolean
            Using lBOF As IEventAwareObjectFactory = CreateUnitOfWork()
                Return lBOF.FWB.FormulationCompare.FormulationHasFavorites(aFM)
            End Using
        End Function


        ''' <summary>
        ''' With no verb attribute and no verb prefix in its name, this action defaults to POST
        ''' under Web API conventions, which fits its body-bound list.
        ''' </summary>
        Function LoadFavoriteCompareData(<System.Web.Http.FromBodyAttribute> aFormulations As List(Of Nullable(Of Decimal))) As MaterialFavoriteCompareDTO
            If aFormulations IsNot Nothing Then
                Using lBOF As IEventAwareObjectFactory = CreateUnitOfWork()
                    Return lBOF.FWB.FormulationCompare.GetFormulationFavoritesComparisonData(aFormulations)
                End Using
            Else
                Throw New HttpResponseException(Request.CreateResponse(System.Net.HttpStatusCode.BadRequest, "Missing arguments"))
            End If

        End Function

    End Class


End Namespace
