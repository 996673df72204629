' Exposes read-only HTTP endpoints that look up layout headers, layout details and full layouts,
' each by delegating to the layout repositories of a unit of work obtained from the base
' controller. Most actions call ToList on the repository result and then wrap it with AsQueryable,
' so the query runs inside the action and any later query handling works on the in-memory list.
' Header searches take their paging window from the inherited Skip and Take values. Only
' GetHeaders catches its own errors; the other actions are tagged with an ActionExceptionMessage
' label naming the operation instead.
Imports DralaRiaSuiteBackend
Imports System.Web.Http
Imports System.Web.Http.OData
Imports System.Web.Http.OData.Query
Imports Microsoft.Web.Http.Data
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnDSuiteBackend.Filters
Imports RnD.Common.Enums
Imports RnD.Customizations.Interfaces.Model.Layout
Imports Newtonsoft.Json

Namespace Global.RnDSuiteBackend.Controllers

    Public Class LayoutTypeController
        Inherits BaseController

        ''' <summary>
        ''' Looks up layout details by a short description text rather than a numeric key, narrowed
        ''' to one LayoutType.
        ''' </summary>
        <ActionExceptionMessage("GetLayoutType")>
        Public Function GetLayoutType(ID As String, type As LayoutType) As IQueryable(Of LayoutDetailDTO)
            Dim bo = CreateUnitOfWork(EventManagerType.None)
            Dim layout = bo.Layout.GetLayoutDetailsByShortDescription(ID, type)
            Return layout.ToList().AsQueryable()
        End Function

        <ActionExceptionMessage("GetLayoutDetails")>
        Public Function GetLayoutDetails(id As Decimal, version As Decimal) As IQueryable(Of LayoutDetailDTO)
            Dim bo = CreateUnitOfWork(EventManagerType.None)
            ' A layout is identified by the pair of id and version, so both are needed to select
            ' one set of details.
            Return bo.Layout.GetLayoutDetails(id, version).ToList().AsQueryable()
        End Function

        <ActionExceptionMessage("GetLayoutForTaskType")>
        Public Function GetLayoutForTaskType(type As String, shortDescription As String, preference As String) As IQueryable(Of LayoutDetailDTO)
            Dim bo = CreateUnitOfWork(EventManagerType.None)
            Return bo.Layout.GetLayoutDetailsForTaskType(type, shortDescription, preference)
        End Function

        <ActionExceptionMessage("GetLayoutForTaskType")>
        Public Function GetLayoutForTaskType(type As String, taskId As Decimal, preference As String) As IQueryable(Of LayoutDetailDTO)
            Dim bo = CreateUnitOfWork(EventManagerType.None)
            ' Unlike the sibling actions, this returns the repository's IQueryable directly
            ' without first materialising it with ToList.
            Return bo.Layout.GetLayoutDetailsForTaskType(type, taskId, preference)
        End Function

        <ActionExceptionMessage("GetLayoutsByType")>
        Public Function GetLayoutsByType(aLayoutType As LayoutType, aActive As Boolean) As IQueryable(Of LayoutHeaderDTO)
            Dim bo = CreateUnitOfWork(EventManagerType.None)
            Return bo.Layouts.GetLayouts(aLayoutType, aActive).ToList().AsQueryable()
        End Function

        <ActionExceptionMessage("GetPlateTypeLayoutsByType")>
        Public Function GetPlateTypeLayoutsByPref(aPref As String) As IQueryable(Of LayoutHeaderDTO)
            Dim bo = CreateUnitOfWork(EventManagerType.None)
            Dim layouts = bo.Layouts.GetPlateTypeLayoutsByPref(aPref)
            Return layouts.ToList().AsQueryable()
        End Function

        <ActionExceptionMessage("GetLayouts")>
        Public Function GetLayouts(<FromUri> filter As String, <FromUri> layoutTypes As LayoutType()) As IQueryable(Of LayoutHeaderDTO)
            Dim bo = CreateUnitOfWork(EventManagerType.None)
            ' The final False is the only difference from GetActiveLayouts, which passes True;
            ' Skip and Take come from the base controller and limit the page returned.
            Dim items = bo.Layouts.GetHeaders(filter, layoutTypes.ToList, Skip, Take, False)
            Return items
        End Function

        <ActionExceptionMessage("GetActiveLayouts failed. ")>
        Public Function GetActiveLayouts(<FromUri> filter As String, <FromUri> layoutTypes As LayoutType()) As IQueryable(Of LayoutHeaderDTO)
            Dim bo = CreateUnitOfWork(EventManagerType.None)
            Dim items = bo.Layouts.GetHeaders(filter, layoutTypes.ToList, Skip, Take, True)
            Return items
        End Function


        Public Function GetHeaders() As IQueryable(Of LayoutHeaderDTO)
            Try
                ' The ToList runs inside the Using block, so the rows are read before the unit of
                ' work is disposed.
                Using bo = CreateUnitOfWork()
                    Dim layout = bo.Layouts.GetHeaders()
                    Return layout.ToList().AsQueryable()
                End Using
            Catch ex As Exception
                Log.Error("GetHeaders for Layout Typehas failed!", ex)
                ' Turns any failure into a 500 response whose body carries the exception message,
                ' after logging it.
                Throw New HttpResponseException(Request.CreateResponse(Net.HttpStatusCode.InternalServerError, ex.Message))
            End Try
        End Function

        <ActionExceptionMessage("GetFullLayout")>
        Public Function GetFull(id As Decimal, version As Decimal) As LayoutFullDTO
            Dim bo = CreateUnitOfWork(EventManagerType.None)
            Return bo.Layouts.GetFull(id, version)
        End Function


        <ActionExceptionMessage("GetLayouts")>
        Public Function GetLayoutsOfBomHeaderItems(<FromUri> aBomHeader As Object) As IQueryable(Of LayoutHeaderDTO)
            ' The BOM header key arrives from the query string as an untyped object; its text form
            ' is parsed as JSON into the key DTO before the lookup.
            Dim deserializedBomHeader As BillOfMaterialHeaderKeyDTO = JsonConvert.DeserializeObject(Of BillOfMaterialHeaderKeyDTO)(aBomHeader.ToString())

            Dim bo = CreateUnitOfWork(EventManagerType.None)
            Dim items = bo.Interspec.BillOfMaterial.GetLayoutsOfBomHeaderItems(deserializedBomHeader)
            Return items.AsQueryable()
        End Function

    End Class

End Namespace
