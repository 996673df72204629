' Reads, compares and saves the info cards of an Interspec specification. Specifications are
' addressed by id and version, apart from the bill-of-materials read, which takes a string spec
' value. Lazy variants return cards, or the fields under one card node, separately. Submit first
' deserializes every change entry into two parallel lists, of current and original cards. It then
' applies all of them in one UpdateInfoCards call with a single save, so a change set is written
' as one batch instead of entry by entry.
Imports DralaRiaSuiteBackend
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports Microsoft.Web.Http.Data
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.Common.Enums
Imports RnD.Common.Serialization
Imports JsonSerializerSettings = RnD.Common.Serialization.JsonSerializerSettings
Imports RnDSuiteBackend.Filters
Imports RnD.BusinessLayer.Interfaces.Interspec
Imports RnD.BusinessLayer.Interfaces.Interspec.Model
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Model
Imports System.Web.Http.OData.Query
Imports RnD.Security.Attributes

Namespace Global.RnDSuiteBackend.Controllers

    Public Class SpecificationInfoCardsController
        Inherits BaseController

        <ActionExceptionMessage("GetSpecificationInfoCards")>
        Public Function GetSpecificationInfoCards(ByVal aSpecId As Decimal,
                                                  ByVal aVersion As Decimal) As IQueryable(Of InfoCardFullDTO)
            ' The Using block disposes the unit of work as soon as the method returns the query.
            Using boe As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
                Return boe.Interspec.Specification.GetSpecificationInfoCards(aSpecId, aVersion)
            End Using
        End Function

        <ActionExceptionMessage("GetSpecificationInfoCardsLazy")>
        Public Function GetSpecificationInfoCardsLazy(ByVal aSpecId As Decimal,
                                                  ByVal aVersion As Decimal) As IQueryable(Of InfoCardFullDTO)
            Using boe As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
                Return boe.Interspec.Specification.GetSpecificationInfoCardsLazy(aSpecId, aVersion)
            End Using
        End Function
        ''' <summary>
        ''' aInfoCardNodeNumber picks the card whose fields are returned, so the fields can be
        ''' loaded one card at a time after GetSpecificationInfoCardsLazy.
        ''' </summary>
        <ActionExceptionMessage("GetSpecificationInfoFieldsLazy")>
        Public Function GetSpecificationInfoFieldsLazy(ByVal aSpecId As Decimal,
                                                  ByVal aVersion As Decimal, ByVal aInfoCardNodeNumber As Decimal) As IQueryable(Of InfoFieldFullDTO)
            Using boe As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
                Return boe.Interspec.Specification.GetSpecificationInfoFieldsLazy(aSpecId, aVersion, aInfoCardNodeNumber)
            End Using
        End Function

        ''' <summary>
        ''' Besides the exception message, this action is guarded by the user-license attribute for
        ''' the InterSpec application right. The specification is named by a string value here, not
        ''' by a numeric id.
        ''' </summary>
        <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterSpecApplication)>
        <ActionExceptionMessage("GetSpecificationBomInfoFields")>
        Public Function GetSpecificationBomInfoFields(ByVal aSpecValue As String, aVersion As Decimal) As IQueryable(Of BillOfMaterialFullDTO)
            Dim boe As IBusinessObjectFactory = CreateUnitOfWork(EventManagerType.None)
            Return boe.Interspec.Specification.GetSpecificationInfoFieldsOfTypeBoMLazy(aSpecValue, aVersion)
        End Function


        ''' <summary>
        ''' It compares two specification versions, given as two id/version pairs, and returns one
        ''' compare entry list from the business layer.
        ''' </summary>
        <HttpGet>
        <ActionExceptionMessage("CompareSpecificationInfoCards")>
        Public Function CompareSpecificationInfoCards(
            ByVal aOriginalSpecId As Decimal,
            ByVal aOriginalSpecVersion As Decimal,
            ByVal aComnparedSpecId As Decimal,
            ByVal aComparedSpecVersion As Decimal) As List(Of SpecificationInfoCardCompare)

            Using boe = CreateUnitOfWork(EventManagerType.None)
                Return boe.Interspec.Specification.CompareSpecificationInfoCards(
                    aOriginalSpecId,
                    aOriginalSpecVersion,
                    aComnparedSpecId,
                    aComparedSpecVersion)

            End Using

        End Function


        <HttpPost>
        <ValidationResponseFilter>
        <ActionExceptionMessage("SubmitSpecificationInfoCards")>
        Public Function Submit(<FromBody()> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage

            ' A null change set is answered with OK and an empty array, and no unit of work is
            ' created.
            If (aChangeSet Is Nothing) Then
                Return Request.CreateResponse(HttpStatusCode.OK, New List(Of ChangeSetEntry)().ToArray())
            End If

            Dim currentEntList = New List(Of InfoCardFullDTO)
            Dim originalEntList = New List(Of InfoCardFullDTO)

            Dim changes = aChangeSet.ToList()

            ' The first pass only deserializes. Index i in currentEntList and originalEntList
            ' always belongs to the same change, because both lists are appended together.
            For Each change In changes
                ' Current cards use the validating settings and originals use
                ' SettingsWithoutValidation, matching LocationController.Submit.
                Dim currentEntity = JsonConvert.DeserializeObject(Of InfoCardFullDTO)(change.Entity.ToString(), JsonSerializerSettings.Settings)
                Dim originalEntity = JsonConvert.DeserializeObject(Of InfoCardFullDTO)(change.OriginalEntity.ToString(), JsonSerializerSettings.SettingsWithoutValidation)

                currentEntList.Add(currentEntity)
                originalEntList.Add(originalEntity)

                ' Each entry is rewritten before anything is saved, so the response echoes the
                ' typed current card without its original.
                change.Entity = currentEntity
                change.OriginalEntity = Nothing

            Next

            ' An empty but non-null change set skips the unit of work entirely and still returns
            ' OK.
            If (changes.Any()) Then
                Using eventAwareBoe As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                    ' All cards go to the business layer in one call, followed by one save. The
                    ' third argument is Nothing and the fourth is a new blank
                    ' SpecificationFullDTO, not one loaded for these cards.
                    eventAwareBoe.Interspec.SpecificationInfoCards.UpdateInfoCards(currentEntList, originalEntList, Nothing, New SpecificationFullDTO())
                    eventAwareBoe.SaveChanges(Nothing, True)
                End Using
            End If


            Return Request.CreateResponse(HttpStatusCode.OK, changes.ToArray())

        End Function


    End Class

End Namespace
