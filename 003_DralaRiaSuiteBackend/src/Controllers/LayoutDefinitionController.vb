' Serves layout definitions over ASP.NET Web API: it reads empty layouts, header lists, full
' layouts, layout types and per-type field metadata, creates new layout versions and saves edited
' layouts. Every action opens a unit of work through the base controller's CreateUnitOfWork and
' forwards to that unit's Layout or Layouts member, returning its DTO as is. GetEmpty, GetHeaders,
' CreateNewVersion and Submit catch exceptions themselves, log them and turn them into HTTP error
' responses. The other actions catch nothing and carry an ActionExceptionMessage attribute naming
' the operation. SaveChanges is called only in CreateNewVersion and Submit.
Imports DralaRiaSuiteBackend
Imports System.Web.Http
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http.Controllers
Imports RnD.BusinessLayer.Interfaces.Model
Imports Newtonsoft.Json
Imports RnD.Common.Serialization
Imports JsonSerializerSettings = RnD.Common.Serialization.JsonSerializerSettings
Imports RnD.Common.Enums
Imports RnD.Common.Exceptions
Imports RnD.BusinessLayer.Interfaces.Factory
Imports System.Reflection
Imports RnDSuiteBackend.Filters


Namespace Global.RnDSuiteBackend.Controllers
    Public Class LayoutDefinitionController
        Inherits BaseController

        ''' <summary>
        ''' Builds the layout header through the Layout member and hands it back without calling
        ''' SaveChanges.
        ''' </summary>
        Function GetEmpty() As LayoutHeaderDTO
            Try
                ' Using disposes the unit of work once the return value has been produced, on both
                ' the success and failure paths.
                Using Factory = CreateUnitOfWork(EventManagerType.None)
                    Return Factory.Layout.CreateLayout()
                End Using
            Catch ex As Exception
                Log.Error("GetEmpty has failed!", ex)
                ' Any failure reaches the client as a 500 response whose body is the exception
                ' message, after the full exception has been logged.
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try
        End Function

        Function GetHeaders() As IQueryable(Of LayoutHeaderDTO)
            Try
                Using Factory = CreateUnitOfWork(EventManagerType.None)
                    ' ToList runs the query while the unit of work is still open. Returning the
                    ' query alone would defer its execution until after Using had disposed the
                    ' unit of work.
                    Return Factory.Layouts.GetHeaders().ToList().AsQueryable()
                End Using
            Catch ex As Exception
                Log.Error("GetHeaders for Layout Type has failed!", ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' From here on, the one-line actions have no Try block, so an exception leaves the method
        ''' unchanged; the attribute supplies the operation name.
        ''' </summary>
        <ActionExceptionMessage("GetFullLayout")>
        Function GetFull(id As Decimal, version As Decimal) As LayoutFullDTO
            Return CreateUnitOfWork(EventManagerType.None).Layouts.GetFull(id, version)
        End Function

        <ActionExceptionMessage("GetLayoutTypes")>
        Function GetLayoutTypes() As IQueryable(Of LayoutTypeDTO)
            Return CreateUnitOfWork(EventManagerType.None).Layouts.GetLayoutTypes()
        End Function

        <ActionExceptionMessage("GetLayoutTypeConfiguration")>
        Function GetLayoutTypeConfiguration(type As LayoutType) As LayoutConfigurationDTO
            Return CreateUnitOfWork(EventManagerType.None).Layouts.GetLayoutTypeConfiguration(type)
        End Function

        ''' <summary>
        ''' Goes through the singular Layout member, as GetEmpty, GetLayoutPreferenceConfiguration,
        ''' GetEditableVersion and CreateNewVersion do. The metadata lookups use Layouts.
        ''' </summary>
        <ActionExceptionMessage("GetBomHeaderLayoutWidth")>
        Function GetBomHeaderLayoutWidth(aLayoutTypeId As Decimal, aLayoutTypeVersion As Decimal) As Decimal
            Return CreateUnitOfWork(EventManagerType.None).Layout.GetBomHeaderLayoutWidth(aLayoutTypeId, aLayoutTypeVersion)
        End Function

        <ActionExceptionMessage("GetSamplePropertiesForLayoutType")>
        Function GetSamplePropertiesForLayoutType(type As LayoutType) As IQueryable(Of PropertyMetadataDTO)
            Return CreateUnitOfWork(EventManagerType.None).Layouts.GetSamplePropertiesForLayoutType(type)
        End Function

        <ActionExceptionMessage("GetMethodPropertiesForLayoutType")>
        Function GetMethodPropertiesForLayoutType(type As LayoutType) As IQueryable(Of PropertyMetadataDTO)
            Return CreateUnitOfWork(EventManagerType.None).Layouts.GetMethodPropertiesForLayoutType(type)
        End Function

        <ActionExceptionMessage("GetAttributesForLayoutType")>
        Function GetAttributesForLayoutType(type As LayoutType) As IQueryable(Of PropertyMetadataDTO)
            Return CreateUnitOfWork(EventManagerType.None).Layouts.GetAttributesForLayoutType(type)
        End Function

        <ActionExceptionMessage("GetDynamicAttributesForLayoutType")>
        Function GetDynamicAttributesForLayoutType(type As LayoutType) As IQueryable(Of PropertyMetadataDTO)
            Return CreateUnitOfWork(EventManagerType.None).Layouts.GetDynamicAttributesForLayoutType(type)
        End Function

        <ActionExceptionMessage("GetLocationsForLayoutType")>
        Function GetLocationsForLayoutType(type As LayoutType) As IQueryable(Of PropertyMetadataDTO)
            Return CreateUnitOfWork(EventManagerType.None).Layouts.GetLocationsForLayoutType(type)
        End Function

        <ActionExceptionMessage("GetDynamicAttributesForLayoutType")>
        Function GetSpecSetsForLayoutType(layoutType As LayoutType, specSetType As SpecSetType) As IQueryable(Of PropertyMetadataDTO)
            Return CreateUnitOfWork(EventManagerType.None).Layouts.GetSpecSetsForLayoutType(layoutType, specSetType)
        End Function

        ''' <summary>
        ''' FromUri binds type from the query string as a plain string, not as the LayoutType enum
        ''' the neighbouring actions take.
        ''' </summary>
        <ActionExceptionMessage("GetLayoutPreferenceConfiguration")>
        Function GetLayoutPreferenceConfiguration(<FromUri> type As String) As LayoutPreferenceConfigurationDTO
            Return CreateUnitOfWork(EventManagerType.None).Layout.GetLayoutPreferenceConfiguration(type)
        End Function

        <ActionExceptionMessage("GetMethodCellsForLayoutType")>
        Function GetMethodCellsForLayoutType(type As LayoutType) As IQueryable(Of PropertyMetadataDTO)
            Return CreateUnitOfWork(EventManagerType.None).Layouts.GetMethodCellsForLayoutType(type)
        End Function

        <ActionExceptionMessage("GetInfoFieldsForLayoutType")>
        Function GetInfoFieldsForLayoutType(type As LayoutType) As IQueryable(Of InfoFieldMetadataDTO)
            Return CreateUnitOfWork(EventManagerType.None).Layouts.GetInfoFieldsForLayoutType(type)
        End Function

        <ActionExceptionMessage("GetButtonsForLayoutType")>
        Function GetButtonsForLayoutType(type As LayoutType) As IQueryable(Of PropertyMetadataDTO)
            Return CreateUnitOfWork(EventManagerType.None).Layouts.GetButtonsForLayoutType(type)
        End Function

        <ActionExceptionMessage("GetPlantsForLayoutType")>
        Function GetPlantsForLayoutType(type As LayoutType) As IQueryable(Of PropertyMetadataDTO)
            Return CreateUnitOfWork(EventManagerType.None).Layouts.GetPlantsForLayoutType(type)
        End Function

        ''' <summary>
        ''' id is nullable and is passed on unchanged, so a request without an id reaches the
        ''' business layer as Nothing.
        ''' </summary>
        <ActionExceptionMessage("GetEditableVersion")>
        Function GetEditableVersion(id As Decimal?) As LayoutHeaderDTO
            Return CreateUnitOfWork(EventManagerType.None).Layout.GetEditableVersion(id)
        End Function

        ''' <summary>
        ''' Under Web API naming conventions only methods starting with Get answer GET by default,
        ''' so this attribute is what makes CreateNewVersion reachable by GET.
        ''' </summary>
        <HttpGet>
        Function CreateNewVersion(id As Decimal, version As Decimal) As LayoutFullDTO
            Try
                Using Factory = CreateUnitOfWork(EventManagerType.None)
                    ' The new version is created and saved in the same unit of work, so the DTO
                    ' returned to the client has already been persisted by SaveChanges.
                    Dim Layout = Factory.Layout.CreateNewVersion(id, version)
                    Factory.SaveChanges(Nothing, True)

                    Return Layout
                End Using

            Catch ex As Exception
                Log.Error("CreateNewVersion has failed!", ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.InternalServerError, ex.Message))
            End Try
        End Function

        <ActionExceptionMessage("GetMaterialPropertiesForLayoutType")>
        Function GetMaterialPropertiesForLayoutType(type As LayoutType) As IQueryable(Of PropertyMetadataDTO)
            Return CreateUnitOfWork(EventManagerType.None).Layouts.GetMaterialPropertiesForLayoutType(type)
        End Function

        <ActionExceptionMessage("GetMaterialAttributesForLayoutType")>
        Function GetMaterialAttributesForLayoutType(type As LayoutType) As IQueryable(Of PropertyMetadataDTO)
            Return CreateUnitOfWork(EventManagerType.None).Layouts.GetMaterialAttributesForLayoutType(type)
        End Function

        ''' <summary>
        ''' Applies each change-set entry as an update of a full layout and returns the entries with
        ''' the server's result in place of the client's data.
        ''' </summary>
        <HttpPost>
        Function Submit(<FromBody> aChangeSet As IEnumerable(Of Microsoft.Web.Http.Data.ChangeSetEntry)) As HttpResponseMessage
            Try
                ' The entries are copied to a list so each item can be modified in the loop and
                ' the same items returned as an array.
                Dim aChangeSetList = aChangeSet.ToList()
                'In this objects the response from the server side will be stored
                For Each item In aChangeSetList
                    ' The edited entity is read with Settings and the original with
                    ' SettingsWithoutValidation. UpdateLayout receives both, so it sees the
                    ' client's new state beside the state the client started from.
                    Dim LayoutHeadersFull As LayoutFullDTO = JsonConvert.DeserializeObject(Of LayoutFullDTO)(item.Entity.ToString(), JsonSerializerSettings.Settings)
                    Dim LayoutHeadersFullOriginal As LayoutFullDTO = JsonConvert.DeserializeObject(Of LayoutFullDTO)(item.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)
                    ' Each entry gets its own unit of work and its own save. If the third of five
                    ' entries fails, the first two are already saved when the error response goes
                    ' out.
                    Using Factory = CreateUnitOfWork(EventManagerType.None)
                        Factory.Layout.UpdateLayout(LayoutHeadersFull, LayoutHeadersFullOriginal)
                        Factory.SaveChanges(Nothing, True)
                        ' The entry now carries the DTO as UpdateLayout left it, and
                        ' OriginalEntity is cleared so the response holds a single copy per entry.
                        item.Entity = LayoutHeadersFull
                        item.OriginalEntity = Nothing
                    End Using
                Next
                Return Request.CreateResponse(HttpStatusCode.OK, aChangeSetList.ToArray())
            Catch ex As BusinessException
                Log.Error(String.Format("Layout update failed!"), ex)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.BadRequest, ex.Message))
            Catch ex As TargetInvocationException
                Log.Error(String.Format("Layout update failed!"), ex.InnerException)
                Throw New HttpResponseException(Request.CreateResponse(HttpStatusCode.BadRequest, ex.InnerException.Message))
            Catch ex As Exception
                Log.Error(String.Format("Layout update failed!"), ex)
                Throw
            End Try
        End Function

    End Class
End Namespace
