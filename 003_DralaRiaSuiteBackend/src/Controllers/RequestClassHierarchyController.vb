' Serves request class hierarchy data and saves edits to it. Read actions each take a fresh unit
' of work and forward to the request template service. GetDependencies combines two checks into
' one numeric code built from the private enum. Submit saves hierarchy changes first and then
' brings life cycles, task types and launchpad widgets in line with the old and new request class
' lists.
Imports DralaRiaSuiteBackend
Imports System.Collections.Generic
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports Microsoft.Web.Http.Data
Imports Newtonsoft.Json
Imports RnD.Business.InvalidOperationExceptions
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.Common.Serialization
Imports JsonSerializerSettings = RnD.Common.Serialization.JsonSerializerSettings
Imports RnDSuiteBackend.Controllers
Imports RnDSuiteBackend.Filters
Imports RnD.Common.Enums

Namespace Global.RnDSuiteBackend.Controllers
Public Class RequestClassHierarchyController
    Inherits BaseController

    ''' <summary>
    ''' Members take the default values 0, 1 and 2, which is what GetDependencies sends to the
    ''' client.
    ''' </summary>
    Private Enum RequestClassDependencyType
        NoDependency
        HasRequestTemplate
        HasLifeCycle
    End Enum

#Region "Initialize Data"

    <ActionExceptionMessage("RequestClassHierarchy")>
    Public Function GetRequestClassHierarchy() As RequestClassHierarchyDTO
        Return CreateUnitOfWork().RequestTemplate.GetRequestTypes()
    End Function

    <ActionExceptionMessage("RequestClasses")>
    Public Function GetRequestClasses() As List(Of RequestClassDTO)
        ' These two actions differ only in the Boolean passed to GetRequestClasses: False here,
        ' True in the default-language variant.
        Return CreateUnitOfWork().RequestTemplate.GetRequestClasses(False)
    End Function

    <ActionExceptionMessage("RequestClasses")>
    Public Function GetRequestClassesOnDefaultLanguage() As List(Of RequestClassDTO)
        Return CreateUnitOfWork().RequestTemplate.GetRequestClasses(True)
    End Function

    <ActionExceptionMessage("CreateRequestClassHierarchy")>
    Public Function GetEmptyRequestClassHierarchy() As RequestClassHierarchyDTO
        Return CreateUnitOfWork().RequestTemplate.GetRequestClassHierarchy()
    End Function

    <ActionExceptionMessage("HasRequestTemplates")>
    Public Function GetRequestTemplates(ByVal RequestClassType As String) As Boolean
        Return CreateUnitOfWork().RequestTemplate.HasRequestTemplates(RequestClassType)
    End Function

    <ActionExceptionMessage("GetDependencies")>
    Public Function GetDependencies(ByVal RequestClassType As String) As Decimal

        ' Return RequestClassDependencyType.NoDependency as default state
        If CreateUnitOfWork().RequestTemplate.HasRequestTemplates(RequestClassType) Then
            GetDependencies = RequestClassDependencyType.HasRequestTemplate
        ElseIf CreateUnitOfWork().LifeCycles.HasLifeCycleOfLifeCycleType(RequestClassType) Then
            GetDependencies = RequestClassDependencyType.HasLifeCycle
        Else
            GetDependencies = RequestClassDependencyType.NoDependency
        End If

    End Function

#End Region

#Region "Change Set"

    <HttpPost>
    <ActionExceptionMessage("SubmitRequestTemplate")>
    Public Function Submit(<FromBody> ByVal aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
        Dim lChangeSetList As New List(Of ChangeSetEntry)(aChangeSet)
        Dim lRequestClassHierarchyInstance As RequestClassHierarchyDTO
        Dim lRequestClassHierarchyOriginalInstance As RequestClassHierarchyDTO

        For Each lChangeSetCandidate In lChangeSetList
            lRequestClassHierarchyInstance = JsonConvert.DeserializeObject(Of RequestClassHierarchyDTO)(lChangeSetCandidate.Entity.ToString(), JsonSerializerSettings.Settings)
            lRequestClassHierarchyOriginalInstance = JsonConvert.DeserializeObject(Of RequestClassHierarchyDTO)(lChangeSetCandidate.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)

            ' All steps for one entry share this unit of work but save three times, so a failure
            ' in a later step leaves the earlier saves in place.
            Using lObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork()
                lObjectFactory.RequestTemplate.UpdateRequestClassHierarchy(lRequestClassHierarchyInstance, lRequestClassHierarchyOriginalInstance)
                lObjectFactory.SaveChanges()
                ' Life cycles and task types are maintained only after the hierarchy update is
                ' saved, comparing the original and edited RequestClasses lists.
                lObjectFactory.LifeCycle.MaintainRequestClassLifeCycles(lRequestClassHierarchyOriginalInstance.RequestClasses, lRequestClassHierarchyInstance.RequestClasses)
                lObjectFactory.TaskTypes.MaintainRequestClassTaskTypes(lRequestClassHierarchyOriginalInstance.RequestClasses, lRequestClassHierarchyInstance.RequestClasses)
                lObjectFactory.SaveChanges()
                lObjectFactory.Launchpad.MaintainRequestClassWidgets(lRequestClassHierarchyOriginalInstance.RequestClasses, lRequestClassHierarchyInstance.RequestClasses)
                lObjectFactory.SaveChanges()
            End Using
        Next lChangeSetCandidate

        ' The response carries only status 200, without echoing the change set.
        Return Request.CreateResponse(HttpStatusCode.OK)
    End Function

#End Region


End Class
End Namespace
