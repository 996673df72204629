' Exposes read-only Web API actions that return the access-right headers for one kind of record
' each, such as samples, plates, workflows, requests, templates, documents and info cards. Every
' action opens its own unit of work through CreateUnitOfWork, asks the matching access-right
' repository on it for GetHeaders with the record's key values, copies the result into a List and
' disposes the unit of work when the Using block ends. No state is kept between calls, so the
' actions can be called in any order. Failures are handled by the ActionExceptionMessage filter,
' which turns them into a 500 response carrying the label given on each action.
Imports DralaRiaSuiteBackend
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web.Http
Imports RnD.Common.Enums
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.BusinessLayer.Interfaces.Infrastructure
Imports RnD.BusinessLayer.Interfaces.Factory
Imports System.Net.Http
Imports RnD.Common
Imports RnDSuiteBackend.Filters
Imports RnD.BusinessLayer.Interfaces.Extensions

Namespace Global.RnDSuiteBackend.Controllers

    ''' <summary>
    ''' The class holds no fields and only uses CreateUnitOfWork from BaseController, so each
    ''' request's data lives only inside the action's own Using block.
    ''' </summary>
    Public Class AccessRightController
        Inherits BaseController

        ''' <summary>
        ''' The label passed to the filter is appended to its generic error text and logged, so a
        ''' failed call can be traced to the action that threw.
        ''' </summary>
        <ActionExceptionMessage("GetSampleAccessRights failed! ")>
        Public Function GetSampleAccessRights(ByVal aSampleId As Decimal) As List(Of AccessRightDTO)
            ' The unit of work is created per call and is disposed by Using even when GetHeaders
            ' throws, before the exception reaches the filter.
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                ' ToList runs inside the Using so the rows are fully read before the unit of work
                ' is disposed; if GetHeaders yields lazily, returning the raw sequence would leave
                ' it to be enumerated against a disposed factory.
                Return uow.SampleAccessRights.GetHeaders(aSampleId).ToList()
            End Using
        End Function

        <ActionExceptionMessage("GetPlateAccessRights failed! ")>
        Public Function GetPlateAccessRights(ByVal aPlateId As Decimal) As List(Of AccessRightDTO)
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()

                Return uow.PlateAccessRights.GetHeaders(aPlateId).ToList()

            End Using
        End Function

        <ActionExceptionMessage("Get Workflow Access Rights failed! ")>
        Public Function GetWorkflowAccessRights(ByVal aWorkflowId As Decimal) As List(Of AccessRightDTO)
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                Return uow.WorkflowAccessRights.GetHeaders(aWorkflowId).ToList()
            End Using
        End Function

        <ActionExceptionMessage("GetParameterGroupAccessRights failed! ")>
        Public Function GetParameterGroupAccessRights(ByVal aSampleId As Decimal, ByVal aParameterGroup As Decimal, ByVal aParameterGroupNode As Decimal) As List(Of AccessRightDTO)
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                ' Parameter-group rights are keyed by the sample, the group and the group's node
                ' together, and all three values go to GetHeaders in that order.
                Return uow.SampleParameterGroupAccessRights.GetHeaders(aSampleId, aParameterGroup, aParameterGroupNode).ToList()
            End Using
        End Function

        <ActionExceptionMessage("GetInfoCardAccessRights failed! ")>
        Public Function GetSpecificationInfoCardAccessRights(ByVal aParentId As Decimal?, ByVal aParentVersion As Decimal?, ByVal aInfoCardId As Decimal?, ByVal aInfoCardNodeNumber As Decimal?) As List(Of AccessRightDTO)
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                ' Specification info cards are reached through the Interspec part of the unit of
                ' work and are keyed by parent id and parent version as well as card and node;
                ' every argument is nullable and is passed on unchanged.
                Return uow.Interspec.SpecificationInfoCardAccessRights.GetHeaders(aParentId, aParentVersion, aInfoCardId, aInfoCardNodeNumber).ToList()
            End Using
        End Function

        <ActionExceptionMessage("GetInfoCardAccessRights failed! ")>
        Public Function GetInfoCardAccessRights(ByVal aParentId As Decimal?, ByVal aInfoCardId As Decimal?, ByVal aInfoCardNodeNumber As Decimal?, ByVal aParentType As String) As List(Of AccessRightDTO)
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()

                ' The parent type picks the repository: SC goes to SampleInfoCardAccessRights, RQ
                ' to RequestInfoCardAccessRights, WS to WorksheetInfoCardAccessRights, PL to
                ' PlateInfoCardAccessRights and WF to WorkflowInfoCardAccessRights. Any other
                ' value, including Nothing, matches no Case, the Using block exits and the
                ' function returns Nothing.
                Select Case aParentType
                    Case "SC"
                        ' Each branch passes the same three keys and only the repository differs,
                        ' so adding a parent type means adding one Case with its repository.
                        Return uow.SampleInfoCardAccessRights.GetHeaders(aParentId, aInfoCardId, aInfoCardNodeNumber).ToList()
                    Case "RQ"
                        Return uow.RequestInfoCardAccessRights.GetHeaders(aParentId, aInfoCardId, aInfoCardNodeNumber).ToList()
                    Case "WS"
                        Return uow.WorksheetInfoCardAccessRights.GetHeaders(aParentId, aInfoCardId, aInfoCardNodeNumber).ToList()
                    Case "PL"
                        Return uow.PlateInfoCardAccessRights.GetHeaders(aParentId, aInfoCardId, aInfoCardNodeNumber).ToList()
                    Case "WF"
                        Return uow.WorkflowInfoCardAccessRights.GetHeaders(aParentId, aInfoCardId, aInfoCardNodeNumber).ToList()
                End Select

            End Using
        End Function


        <ActionExceptionMessage("GetParameterAccessRights failed! ")>
        Public Function GetParameterAccessRights(ByVal aSampleId As Decimal, ByVal aParameterGroup As Decimal, ByVal aParameterGroupNode As Decimal,
                                                            ByVal aParameter As Decimal, ByVal aParameterNode As Decimal) As List(Of AccessRightDTO)
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                ' Parameter rights need the full path from sample through group and group node to
                ' parameter and parameter node, five values in that order.
                Return uow.SampleParameterAccessRights.GetHeaders(aSampleId, aParameterGroup, aParameterGroupNode, aParameter, aParameterNode).ToList()
            End Using
        End Function

        <ActionExceptionMessage("GetMethodAccessRights failed! ")>
        Public Function GetMethodAccessRights(ByVal aSampleId As Decimal, ByVal aParameterGroup As Decimal, ByVal aParameterGroupNode As Decimal,
                                                            ByVal aParameter As Decimal, ByVal aParameterNode As Decimal, ByVal aMethod As Decimal, ByVal aMethodNode As Decimal) As List(Of AccessRightDTO)
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                ' Method rights extend the parameter path by method and method node, seven values
                ' in all; since every one is Decimal, the order must match GetHeaders exactly,
                ' because the compiler would not catch two swapped values.
                Return uow.SampleParameterMethodAccessRights.GetHeaders(aSampleId, aParameterGroup, aParameterGroupNode, aParameter, aParameterNode, aMethod, aMethodNode).ToList()
            End Using
        End Function


        <ActionExceptionMessage("GetRequestAccessRights failed! ")>
        Public Function GetRequestAccessRights(ByVal aRequestId As Decimal) As List(Of AccessRightDTO)
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                Return uow.RequestAccessRights.GetHeaders(aRequestId).ToList()
            End Using
        End Function

        <ActionExceptionMessage("GetParameterProfileAccessRights failed! ")>
        Public Function GetParameterProfileAccessRights(ByVal aParameterProfileId As Decimal, ByVal aVersion As Decimal, ByVal aContext As Decimal, ByVal aContextKey1 As String, ByVal aContextKey2 As String, ByVal aContextKey3 As String, ByVal aContextKey4 As String, ByVal aContextKey5 As String) As List(Of AccessRightDTO)
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                ' Parameter-profile rights take id, version and a context number followed by five
                ' string context keys, all handed on in the fixed positions GetHeaders expects.
                Return uow.ParameterProfileAccessRights.GetHeaders(aParameterProfileId, aVersion, aContext, aContextKey1, aContextKey2, aContextKey3, aContextKey4, aContextKey5).ToList()
            End Using
        End Function

        <ActionExceptionMessage("GetSampleTypeAccessRights failed! ")>
        Public Function GetSampleTypeAccessRights(ByVal aSampleTypeId As Decimal, ByVal aVersion As Decimal) As List(Of AccessRightDTO)
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                ' Versioned records such as sample types pass id and version together, so the same
                ' id at another version is a separate lookup.
                Return uow.SampleTypeAccessRights.GetHeaders(aSampleTypeId, aVersion).ToList()
            End Using
        End Function

        <ActionExceptionMessage("GetSchedulerTemplateAccessRights failed! ")>
        Public Function GetSchedulerTemplateAccessRights(ByVal aSchedulerTemplateId As Decimal, ByVal aVersion As Decimal) As List(Of AccessRightDTO)
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                Return uow.SchedulerTemplateAccessRights.GetHeaders(aSchedulerTemplateId, aVersion).ToList()
            End Using
        End Function

        <ActionExceptionMessage("GetWorksheetTypeAccessRights failed! ")>
        Public Function GetWorksheetTypeAccessRights(ByVal aWorksheetTypeId As Decimal, ByVal aVersion As Decimal) As List(Of AccessRightDTO)
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                Return uow.WorksheetTypeAccessRights.GetHeaders(aWorksheetTypeId, aVersion).ToList()
            End Using
        End Function

        <ActionExceptionMessage("GetPlateTypeAccessRights failed! ")>
        Public Function GetPlateTypeAccessRights(ByVal aPlateTypeId As Decimal, ByVal aVersion As Decimal) As List(Of AccessRightDTO)
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                Return uow.PlateTypeAccessRights.GetHeaders(aPlateTypeId, aVersion).ToList()
            End Using
        End Function

        <ActionExceptionMessage("GetWorkflowTemplateAccessRights failed! ")>
        Public Function GetWorkflowTemplateAccessRights(ByVal aWorkflowTemplateId As Decimal, ByVal aVersion As Decimal) As List(Of AccessRightDTO)
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                Return uow.WorkflowTemplateAccessRights.GetHeaders(aWorkflowTemplateId, aVersion).ToList()
            End Using
        End Function

        <ActionExceptionMessage("GetSpecificationAccessRights failed! ")>
        Public Function GetSpecificationAccessRights(ByVal aId As Decimal, ByVal aVersion As Decimal) As List(Of AccessRightDTO)
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                ' Specifications, like their info cards, are read through Interspec rather than
                ' through the top-level repositories used by the other actions.
                Return uow.Interspec.SpecificationAccessRights.GetHeaders(aId, aVersion).ToList()
            End Using
        End Function

        <ActionExceptionMessage("GetRequestTemplateAccessRights failed! ")>
        Public Function GetRequestTemplateAccessRights(ByVal aRequestTemplateId As Decimal, ByVal aVersion As Decimal) As List(Of AccessRightDTO)
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                Return uow.RequestTemplateAccessRights.GetHeaders(aRequestTemplateId, aVersion).ToList()
            End Using
        End Function

        <ActionExceptionMessage("GetSchedulerAccessRights failed! ")>
        Public Function GetSchedulerAccessRights(ByVal aSchedulerId As Decimal) As List(Of AccessRightDTO)
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                ' Schedulers take only an id, unlike scheduler templates, which also need a
                ' version.
                Return uow.SchedulerAccessRights.GetHeaders(aSchedulerId).ToList()
            End Using
        End Function

        <ActionExceptionMessage("GetDocumentAccessRights failed! ")>
        Public Function GetDocumentAccessRights(ByVal aDocumentId As Decimal, ByVal aDocumentVersion As Decimal) As List(Of AccessRightDTO)
            Using uow As IEventAwareObjectFactory = CreateUnitOfWork()
                ' Documents are keyed by id and version, in that order.
                Return uow.DocumentAccessRights.GetHeaders(aDocumentId, aDocumentVersion).ToList()
            End Using
        End Function

    End Class
End Namespace
