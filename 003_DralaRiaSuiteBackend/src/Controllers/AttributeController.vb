' Serves attribute definitions, and the attributes attached to other records, through controller
' actions. Each action opens its own factory with CreateUnitOfWork(EventManagerType.None) and
' hands the call to one of that factory's repositories. Read actions turn their results into lists
' with ToList before returning, so each query runs while its factory is open. The header queries
' page with the Skip and Take values. The per-owner lookups pass the owner's key parts straight
' from the request: id, version, node numbers and context keys. Only CreateNewVersion and Submit
' call SaveChanges, and Submit does so once for each change-set entry.
Imports DralaRiaSuiteBackend
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.BusinessLayer.Interfaces.Factory
Imports System.Web.Mvc
Imports RnD.Common.Enums
Imports RnDSuiteBackend.Filters
Imports System.Web.Http.OData
Imports System.Web.Http.OData.Query
Imports RnD.Common
Imports Microsoft.Web.Http.Data
Imports Newtonsoft.Json
Imports System.Net.Http
Namespace Global.RnDSuiteBackend.Controllers
    ''' <summary>
    ''' The class declares no fields, and every action builds a fresh factory, so no state carries
    ''' over from one action call to the next.
    ''' </summary>
    Public Class AttributeController
        Inherits BaseController

        <ActionExceptionMessage("GetAttributesHeaders")>
        Public Function GetAttributes(filter As String) As IQueryable(Of AttributeDTO)
            Dim lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
            ' The filter text and the paging values go to GetFilteredHeaders together, so paging
            ' is done by that repository. ToList runs the query once, and AsQueryable only rewraps
            ' the in-memory list to fit the return type.
            Return lEventAwareObjectFactory.Attributes.GetFilteredHeaders(filter, Skip, Take).ToList().AsQueryable()
        End Function

        <ActionExceptionMessage("GetAttributesHeaders")>
        Public Function GetActiveAttributes() As IQueryable(Of AttributeDTO)
            Dim lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
            ' Sorting by ShortDescription comes before Skip and Take, so each page is a fixed
            ' slice of the sorted list. With Skip 20 and Take 10, the caller gets the 21st to 30th
            ' active attributes by short description. Without the OrderBy, the page would follow
            ' whatever order GetActiveHeaders yields.
            Return lEventAwareObjectFactory.Attributes.GetActiveHeaders _
                                       .OrderBy(Function(x) x.ShortDescription) _
                                       .Skip(Skip) _
                                       .Take(Take) _
                                       .ToList().AsQueryable()
        End Function

        <ActionExceptionMessage("GetAttributesHeaders")>
        Public Function GetAttributes(aOqo As ODataQueryOptions(Of AttributeDTO)) As IQueryable(Of AttributeDTO)
            Dim lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
            ' The OData options object is passed to GetHeaders as received, so the client's
            ' filtering, ordering and paging are interpreted there. Unlike the other two header
            ' actions, this one does not use Skip and Take.
            Return lEventAwareObjectFactory.Attributes.GetHeaders(aOqo).ToList().AsQueryable()
        End Function

        <ActionExceptionMessage("GetAttribute")>
        Public Function GetAttribute(id As Decimal, version As Decimal, Optional evaluateValueList As Boolean = True, Optional aFillFixedValueListTranslations As Boolean = False) As AttributeDTO
            Dim lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
            ' GetFull gets True as its last argument here, and that is the only difference from
            ' GetAttributeWithoutValueList, which passes False. When the caller omits the optional
            ' flags, both actions evaluate the value list and do not fill fixed value list
            ' translations.
            Return lEventAwareObjectFactory.Attribute.GetFull(id, version, evaluateValueList, aFillFixedValueListTranslations, True)
        End Function

        <ActionExceptionMessage("GetAttribute")>
        Public Function GetAttributeWithoutValueList(id As Decimal, version As Decimal, Optional evaluateValueList As Boolean = True, Optional aFillFixedValueListTranslations As Boolean = False) As AttributeDTO
            Dim lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
            ' This is the same GetFull call as in GetAttribute, except that the last argument is
            ' False; the optional flags keep the same defaults.
            Return lEventAwareObjectFactory.Attribute.GetFull(id, version, evaluateValueList, aFillFixedValueListTranslations, False)
        End Function

        <ActionExceptionMessage("GetAttributeList")>
        Public Function GetAttributeList(<System.Web.Http.FromUri()> ids As List(Of Object)) As List(Of AttributeDTO)
            Dim lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
            ' Each id arrives as an untyped object and becomes a Decimal through
            ' Convert.ToDecimal. A string "12" becomes 12 and a null entry becomes 0, while a
            ' non-numeric entry throws before GetList is reached. The converted list keeps the
            ' request's order and any duplicates.
            Return lEventAwareObjectFactory.Attribute.GetList((From id In ids Select Convert.ToDecimal(id)).ToList())
        End Function

        Public Function GetValueListForAttribute(aId As Decimal, aVersion As Decimal) As ValueList(Of ValueListBaseDTO)
            Dim lValueList As ValueList(Of ValueListBaseDTO)
            Using lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                ' The value list is stored in lValueList inside the Using block and returned only
                ' after End Using, so the factory is already disposed when the caller receives the
                ' result.
                lValueList = lEventAwareObjectFactory.Attribute.GetValueListForAttribute(aId, aVersion)
            End Using
            Return lValueList
        End Function

        <ActionExceptionMessage("GetEmptyAttribute")>
        Public Function GetEmpty() As AttributeDTO
            Dim lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
            ' Nothing is saved here. The attribute built by CreateNewAttribute is only returned to
            ' the client, and no SaveChanges follows on this factory.
            Return lEventAwareObjectFactory.Attribute.CreateNewAttribute()
        End Function

        <System.Web.Http.HttpGet()>
        <ActionExceptionMessage("CreateNewVersion")>
        Public Function CreateNewVersion(id As Decimal?, version As Decimal?) As AttributeDTO
            Dim lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
            ' Both ids are nullable and are passed on unchanged, so any handling of a missing id
            ' or version is left to CreateNewVersion.
            Dim lNewVersion As AttributeDTO = lEventAwareObjectFactory.Attribute.CreateNewVersion(id, version)
            ' SaveChanges runs after the new version is built and before it is returned, so the
            ' client only receives a version that this factory has already committed. If saving
            ' throws, no DTO is returned.
            lEventAwareObjectFactory.SaveChanges(Nothing, True)
            Return lNewVersion
        End Function

        <ActionExceptionMessage("GetEditableVersion")>
        Public Function GetEditableVersion(id As Decimal?) As AttributeDTO
            Dim lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
            ' Unlike CreateNewVersion, no SaveChanges call follows here; the factory is used only
            ' to read the editable version.
            Return lEventAwareObjectFactory.Attribute.GetEditableVersion(id)
        End Function

        <ActionExceptionMessage("GetSampleAttributes failed! ")>
        <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterLimsClient)>
        Public Function GetSampleAttributes(aSampleId As Decimal) As List(Of AttributeDTO)
            Using lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                ' ToList runs inside the Using block, before the factory is disposed at End Using.
                ' If GetHeaders yields a deferred query, returning it unenumerated would postpone
                ' the read until after disposal. Every owner-specific lookup below follows the
                ' same pattern.
                Return lEventAwareObjectFactory.SampleAttributes.GetHeaders(aSampleId).ToList()
            End Using
        End Function

        <ActionExceptionMessage("GetPriceAttributes failed! ")>
        <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterSpecApplication)>
        Public Function GetPriceAttributes(aPriceId As Decimal) As List(Of AttributeDTO)
            Using lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                ' This has the same shape as the sample lookup, keyed by the price id, but it
                ' carries a different license right than the sample, plate and request lookups.
                Return lEventAwareObjectFactory.PriceAttributes.GetHeaders(aPriceId).ToList()
            End Using
        End Function

        <ActionExceptionMessage("GetPlateAttributes failed! ")>
        <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterLimsClient)>
        Public Function GetPlateAttributes(aPlateId As Decimal) As List(Of AttributeDTO)
            Using lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                Return lEventAwareObjectFactory.PlateAttributes.GetHeaders(aPlateId).ToList()
            End Using
        End Function

        <ActionExceptionMessage("GetRequestAttributes failed! ")>
        <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterLimsClient)>
        Public Function GetRequestAttributes(aRequestId As Decimal) As List(Of AttributeDTO)
            Using lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                Return lEventAwareObjectFactory.RequestAttributes.GetHeaders(aRequestId).ToList()
            End Using
        End Function

        <ActionExceptionMessage("GetSpecificationAttributes failed! ")>
        Public Function GetWorkflowAttributes(aId As Decimal) As List(Of AttributeDTO)
            Using lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                ' Workflow attributes are keyed by a single id, with no version part.
                Return lEventAwareObjectFactory.WorkflowAttributes.GetHeaders(aId).ToList()
            End Using
        End Function

        <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC_INTERSPEC)>
        <ActionExceptionMessage("GetSpecificationAttributes failed! ")>
        Public Function GetSpecificationAttributes(aId As Decimal, aVersion As Decimal) As List(Of AttributeDTO)
            Using lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                ' Specification attributes are read through the Interspec group of repositories
                ' and keyed by id plus version, whereas material attributes below use only the id.
                Return lEventAwareObjectFactory.Interspec.SpecificationAttributes.GetHeaders(aId, aVersion).ToList()
            End Using
        End Function

        <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC_INTERSPEC)>
        <ActionExceptionMessage("GetMaterialAttributes failed! ")>
        Public Function GetMaterialAttributes(aId As Decimal) As List(Of AttributeDTO)
            Using lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                Return lEventAwareObjectFactory.Interspec.MaterialAttributes.GetHeaders(aId).ToList()
            End Using
        End Function
        <ActionExceptionMessage("GetParameterGroupAttributes failed! ")>
        <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterLimsClient)>
        Public Function GetParameterGroupAttributes(aSampleId As Decimal, aParameterGroup As Decimal, aParameterGroupNode As Decimal) As List(Of AttributeDTO)
            Using lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                ' The key grows with each level of the sample tree. A parameter group is named by
                ' sample, group and group node. GetParameterAttributes adds parameter and
                ' parameter node, and GetMethodAttributes adds method and method node, seven
                ' values in all.
                Return lEventAwareObjectFactory.SampleParameterGroupAttributes.GetAll(aSampleId, aParameterGroup, aParameterGroupNode).ToList()
            End Using
        End Function
        <ActionExceptionMessage("GetInfoCardAttributes failed! ")>
        <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterLimsClient)>
        Public Function GetInfoCardAttributes(aParentId As Decimal, aInfoCardId As Decimal, aInfoCardNodeNumber As Decimal, aParentType As String) As List(Of AttributeDTO)
            Using lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                ' aParentType picks the repository: SC reads sample, RQ request, WS worksheet and
                ' PL plate info card attributes, each with the same parent id, info card id and
                ' node number. Any other code, including an empty or missing one, matches no Case,
                ' so control leaves the Using block and the action returns Nothing rather than an
                ' empty list.
                Select Case aParentType
                    Case "SC"
                        Return lEventAwareObjectFactory.SampleInfoCardAttributes.GetAll(aParentId, aInfoCardId, aInfoCardNodeNumber).ToList()
                    Case "RQ"
                        Return lEventAwareObjectFactory.RequestInfoCardAttributes.GetAll(aParentId, aInfoCardId, aInfoCardNodeNumber).ToList()
                    Case "WS"
                        Return lEventAwareObjectFactory.WorksheetInfoCardAttributes.GetAll(aParentId, aInfoCardId, aInfoCardNodeNumber).ToList()
                    Case "PL"
                        Return lEventAwareObjectFactory.PlateInfoCardAttributes.GetAll(aParentId, aInfoCardId, aInfoCardNodeNumber).ToList()
                End Select
            End Using
            Return Nothing
        End Function
        <ActionExceptionMessage("GetInfoCardAttributes failed! ")>
        <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC_INTERSPEC)>
        Public Function GetSpecificationInfoCardAttributes(aParentId As Decimal, aParentVersion As Decimal, aInfoCardId As Decimal, aInfoCardNodeNumber As Decimal) As List(Of AttributeDTO)
            Using lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                ' Unlike GetInfoCardAttributes, this lookup also takes the parent version and
                ' reads only from the Interspec specification repository.
                Return lEventAwareObjectFactory.Interspec.SpecificationInfoCardAttributes.GetAll(aParentId, aParentVersion, aInfoCardId, aInfoCardNodeNumber).ToList()
            End Using
        End Function
        <ActionExceptionMessage("GetParameterAttributes failed! ")>
        <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterLimsClient)>
        Public Function GetParameterAttributes(aSampleId As Decimal, aParameterGroup As Decimal, aParameterGroupNode As Decimal, aParameter As Decimal, aParameterNode As Decimal) As List(Of AttributeDTO)
            Using lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                Return lEventAwareObjectFactory.SampleParameterAttributes.GetAll(aSampleId, aParameterGroup, aParameterGroupNode, aParameter, aParameterNode).ToList()
            End Using
        End Function
        <ActionExceptionMessage("GetMethodAttributes failed! ")>
        <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterLimsClient)>
        Public Function GetMethodAttributes(aSampleId As Decimal, aParameterGroup As Decimal, aParameterGroupNode As Decimal, aParameter As Decimal, aParameterNode As Decimal, aMethod As Decimal, aMethodNode As Decimal) As List(Of AttributeDTO)
            Using lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                Return lEventAwareObjectFactory.SampleParameterMethodAttributes.GetAll(aSampleId, aParameterGroup, aParameterGroupNode, aParameter, aParameterNode, aMethod, aMethodNode).ToList()
            End Using
        End Function
        <ActionExceptionMessage("GetParameterProfileAttributes failed! ")>
        Public Function GetParameterProfileAttributes(aParameterProfileId As Decimal, aVersion As Decimal, aContext As Decimal, aContextKey1 As String, aContextKey2 As String, aContextKey3 As String, aContextKey4 As String, aContextKey5 As String) As List(Of AttributeDTO)
            Using lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                ' The five context keys are passed on exactly as received, even when null or
                ' empty. GetSampleTypeParameterProfileAttributes instead replaces such keys with a
                ' single space.
                Return lEventAwareObjectFactory.ParameterProfileAttributes.GetHeaders(aParameterProfileId, aVersion, aContext, aContextKey1, aContextKey2, aContextKey3, aContextKey4, aContextKey5).ToList()
            End Using
        End Function
        <ActionExceptionMessage("GetParameterProfileAttributes failed! ")>
        Public Function GetParameterProfileParameterDefinitionAttributes(aParameterProfileId As Decimal, aVersion As Decimal, aContext As Decimal, aContextKey1 As String, aContextKey2 As String, aContextKey3 As String, aContextKey4 As String, aContextKey5 As String, aParamDefId As Decimal, aParamDefVersion As Decimal, aSeq As Decimal) As List(Of AttributeDTO)
            Using lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                ' This extends the parameter profile key with the parameter definition id, its
                ' version and a sequence number, eleven values in all.
                Return lEventAwareObjectFactory.ParameterProfileParameterDefinitionAttributes.GetHeaders(aParameterProfileId, aVersion, aContext, aContextKey1, aContextKey2, aContextKey3, aContextKey4, aContextKey5, aParamDefId, aParamDefVersion, aSeq).ToList()
            End Using
        End Function
        <ActionExceptionMessage("GetParameterProfileAttributes failed! ")>
        Public Function GetSampleTypeAttributes(aSampleTypeId As Decimal, aVersion As Decimal) As List(Of AttributeDTO)
            Using lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                Return lEventAwareObjectFactory.SampleTypeAttributes.GetHeaders(aSampleTypeId, aVersion).ToList()
            End Using
        End Function
        <ActionExceptionMessage("GetParameterProfileAttributes failed! ")>
        Public Function GetSchedulerTemplateAttributes(aSchedulerTemplateId As Decimal, aVersion As Decimal) As List(Of AttributeDTO)
            Using lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                Return lEventAwareObjectFactory.SchedulerTemplateAttributes.GetHeaders(aSchedulerTemplateId, aVersion).ToList()
            End Using
        End Function
        <ActionExceptionMessage("GetWorksheetTypeAttributes failed! ")>
        Public Function GetWorksheetTypeAttributes(aWorksheetTypeId As Decimal, aVersion As Decimal) As List(Of AttributeDTO)
            Using lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                Return lEventAwareObjectFactory.WorksheetTypeAttributes.GetHeaders(aWorksheetTypeId, aVersion).ToList()
            End Using
        End Function
        <ActionExceptionMessage("GetPlateTypeAttributes failed! ")>
        Public Function GetPlateTypeAttributes(aPlateTypeId As Decimal, aVersion As Decimal) As List(Of AttributeDTO)
            Using lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                Return lEventAwareObjectFactory.PlateTypeAttributes.GetHeaders(aPlateTypeId, aVersion).ToList()
            End Using
        End Function
        <ActionExceptionMessage("GetWorkflowTemplateAttributes failed! ")>
        Public Function GetWorkflowTemplateAttributes(aWorkflowTemplateId As Decimal, aVersion As Decimal) As List(Of AttributeDTO)
            Using lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                Return lEventAwareObjectFactory.WorkflowTemplateAttributes.GetHeaders(aWorkflowTemplateId, aVersion).ToList()
            End Using
        End Function

        <ActionExceptionMessage("GetParameterProfileAttributes failed! ")>
        Public Function GetSampleTypeParameterProfileAttributes(aSampleTypeId As Decimal, aVersion As Decimal, aParameterProfileId As Decimal, aParameterProfileVersion As Decimal, aContext As Decimal, aContextKey1 As String, aContextKey2 As String, aContextKey3 As String, aContextKey4 As String, aContextKey5 As String, aSeq As Decimal) As List(Of AttributeDTO)
            Using lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                ' The flat request values are packed into one SampleTypeParameterProfileFullDTO,
                ' because this repository's GetHeaders takes the whole context as a single object.
                Dim lContextInfo As New SampleTypeParameterProfileFullDTO
                lContextInfo.ST = aSampleTypeId
                lContextInfo.Version = aVersion
                lContextInfo.PP = aParameterProfileId
                lContextInfo.PP_Version = aParameterProfileVersion
                lContextInfo.Context = aContext
                ' A null or empty context key is replaced by a single space, and any other value,
                ' including one made only of blanks, is kept as given. The same rule is applied to
                ' all five keys.
                lContextInfo.ContextKey1 = If(String.IsNullOrEmpty(aContextKey1), " ", aContextKey1)
                lContextInfo.ContextKey2 = If(String.IsNullOrEmpty(aContextKey2), " ", aContextKey2)
                lContextInfo.ContextKey3 = If(String.IsNullOrEmpty(aContextKey3), " ", aContextKey3)
                lContextInfo.ContextKey4 = If(String.IsNullOrEmpty(aContextKey4), " ", aContextKey4)
                lContextInfo.ContextKey5 = If(String.IsNullOrEmpty(aContextKey5), " ", aContextKey5)
                lContextInfo.Sequence = aSeq
                ' The list is assigned to the function name rather than returned, so it is built
                ' inside the Using block and handed back when the function ends after End Using.
                ' ToList makes sure the rows are read before the factory is disposed.
                GetSampleTypeParameterProfileAttributes = lEventAwareObjectFactory.SampleTypeParameterProfileAttributes.GetHeaders(lContextInfo).ToList()
            End Using
        End Function
        <ActionExceptionMessage("GetParameterProfileAttributes failed! ")>
        Public Function GetSampleTypeInfoProfileAttributes(aSampleTypeId As Decimal, aVersion As Decimal, aIp As Decimal, aIpVersion As Decimal, aSequence As Decimal) As List(Of AttributeDTO)
            Using lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                ' The info profile lookups share one key shape: the owner's id and version, the
                ' info profile id and version, and a sequence. The request template, worksheet
                ' type, plate type and workflow template variants below take the same five values.
                Return lEventAwareObjectFactory.SampleTypeInfoProfileAttributes.GetHeaders(aSampleTypeId, aVersion, aIp, aIpVersion, aSequence).ToList()
            End Using
        End Function
        <ActionExceptionMessage("GetRequestTemplateAttributes failed! ")>
        Public Function GetRequestTemplateAttributes(aRequestTemplateId As Decimal, aVersion As Decimal) As List(Of AttributeDTO)
            Using lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                Return lEventAwareObjectFactory.RequestTemplateAttributes.GetHeaders(aRequestTemplateId, aVersion).ToList()
            End Using
        End Function
        <ActionExceptionMessage("GetRequestTemplateInfoProfileAttributes failed! ")>
        Public Function GetRequestTemplateInfoProfileAttributes(aRequestTemplateId As Decimal, aVersion As Decimal, aIp As Decimal, aIpVersion As Decimal, aSequence As Decimal) As List(Of AttributeDTO)
            Using lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                Return lEventAwareObjectFactory.RequestTemplateInfoProfileAttributes.GetHeaders(aRequestTemplateId, aVersion, aIp, aIpVersion, aSequence).ToList()
            End Using
        End Function
        Public Function GetWorksheetTypeInfoProfileAttributes(aWorksheetTypeId As Decimal, aVersion As Decimal, aIp As Decimal, aIpVersion As Decimal, aSequence As Decimal) As List(Of AttributeDTO)
            Using lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                Return lEventAwareObjectFactory.WorksheetTypeInfoProfileAttributes.GetHeaders(aWorksheetTypeId, aVersion, aIp, aIpVersion, aSequence).ToList()
            End Using
        End Function
        Public Function GetPlateTypeInfoProfileAttributes(aPlateTypeId As Decimal, aVersion As Decimal, aIp As Decimal, aIpVersion As Decimal, aSequence As Decimal) As List(Of AttributeDTO)
            Using lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                Return lEventAwareObjectFactory.PlateTypeInfoProfileAttributes.GetHeaders(aPlateTypeId, aVersion, aIp, aIpVersion, aSequence).ToList()
            End Using
        End Function
        Public Function GetWorkflowTemplateInfoProfileAttributes(aWorkflowTemplateId As Decimal, aVersion As Decimal, aIp As Decimal, aIpVersion As Decimal, aSequence As Decimal) As List(Of AttributeDTO)
            Using lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                Return lEventAwareObjectFactory.WorkflowTemplateInfoProfileAttributes.GetHeaders(aWorkflowTemplateId, aVersion, aIp, aIpVersion, aSequence).ToList()
            End Using
        End Function

        Public Function GetDocumentAttributes(aId As Decimal, aVersion As Decimal) As List(Of AttributeDTO)
            Using lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                ' Document attributes are keyed by id and version and follow the same
                ' read-then-dispose pattern as the other lookups.
                Return lEventAwareObjectFactory.DocumentAttributes.GetHeaders(aId, aVersion).ToList()
            End Using
        End Function

#Region "submit OData"


        <System.Web.Http.HttpPost()>
        <ActionExceptionMessage("SubmitAttribute")>
        Public Function Submit(<System.Web.Http.FromBody()> aChangeSet As IEnumerable(Of ChangeSetEntry)) As HttpResponseMessage
            ' ToList fixes the change set once, so the entries updated in the loop are the same
            ' objects placed in the response. If aChangeSet were enumerated again, it could yield
            ' entries that lack those updates.
            Dim lChangedEntries = aChangeSet.ToList()
            For Each lEntry In lChangedEntries
                ' The entity's string form is parsed as JSON with the validating serializer
                ' settings. The original, on the next line, is parsed without validation, so only
                ' the new state is held to those checks.
                Dim lAttribute As AttributeDTO = JsonConvert.DeserializeObject(Of AttributeDTO)(lEntry.Entity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.Settings)
                Dim lOriginalAttribute As AttributeDTO = JsonConvert.DeserializeObject(Of AttributeDTO)(lEntry.OriginalEntity.ToString(), RnD.Common.Serialization.JsonSerializerSettings.SettingsWithoutValidation)
                ' Each entry gets its own factory and its own SaveChanges, so entries are
                ' committed one at a time. If the third of five fails, the first two stay saved,
                ' and the exception ends the action before any response is built.
                Using lEventAwareObjectFactory As IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)
                    ' UpdateAttribute receives both the new and the original state of the entry.
                    lEventAwareObjectFactory.Attribute.UpdateAttribute(lAttribute, lOriginalAttribute)
                    lEventAwareObjectFactory.SaveChanges(Nothing, True)
                    ' The entry is rewritten to hold the attribute object as it stands after the
                    ' update and save, and OriginalEntity is cleared. The response therefore
                    ' carries only the resulting state of each entry.
                    lEntry.Entity = lAttribute
                    lEntry.OriginalEntity = Nothing
                End Using
            Next
            ' The reply is status 200 with every entry in request order; an empty change set
            ' yields 200 with an empty array.
            Return ControllerContext.Request.CreateResponse(System.Net.HttpStatusCode.OK, lChangedEntries.ToArray())
        End Function
#End Region


    End Class

End Namespace
