Imports DralaRiaSuiteBackend
Imports RnD
Imports RnD.Common
Imports RnD.Common.Enums
Imports RnD.Common.Interfaces
Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Interspec.Model
Imports RnD.BusinessLayer.Interfaces.Interspec

Namespace Global.RnDSuiteBackend.Controllers
    ''' <summary>
    ''' Answers lazy tree expansion: each call returns the direct neighbours of one node as a flat
    ''' List(Of BaseDTO) that mixes info cards and headers of different object types.
    ''' </summary>
    Public Class HierarchyController
        Inherits BaseController

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Returns the children of one node. Each type is gated by a functional access right, and a
        ''' missing right or an unhandled type such as any value not listed yields an empty list
        ''' instead of an error.
        ''' </summary>
        <Filters.ActionExceptionMessage("DownloadHierarchyFailed")>
        <System.Web.Http.HttpGet>
        Public Function GetChildObjects(aObjectId As Decimal, aObjectVersion As Decimal, aObjectType As Enums.ObjectType) As List(Of BaseDTO)

            Dim lResult As New List(Of BaseDTO)
            ' One unit of work serves every lookup of the call and is disposed before the list is
            ' returned.
            Using lUnitOfWork As BusinessLayer.Interfaces.Factory.IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)


                ' Call business layer method based on root node type
                Select Case aObjectType
                    ' The order of the AddRange calls is the order in the result. For a request
                    ' that is info cards, child requests, samples, assigned specifications and
                    ' then plates.
                    Case Enums.ObjectType.Request

                        ' Requests are gated under the InterSpecApplication application, samples
                        ' and plates under InterLimsClient, and specifications under InterSpecWeb.
                        If lUnitOfWork.FactorySession.User.FAR.UserHasFar(FunctionalAccessRights.APPLIC.InterSpecApplication, FunctionalAccessRights.FEATURE.Request, FunctionalAccessRights.TOPIC.Request) Then
                            lResult.AddRange(lUnitOfWork.RequestInfoCards.GetLazy(aObjectId).ToList)
                            lResult.AddRange(lUnitOfWork.Requests.GetChildRequestHeaders(aObjectId, Nothing).ToList)
                            lResult.AddRange(lUnitOfWork.Samples.GetHeaders(aObjectId))
                            lResult.AddRange(lUnitOfWork.Request.GetAssignedSpecifications(aObjectId))
                            lResult.AddRange(lUnitOfWork.Request.GetAssignedPlates(aObjectId))
                        End If
                    ' aObjectVersion is ignored for every type except Specification.
                    Case Enums.ObjectType.Sample
                        If lUnitOfWork.FactorySession.User.FAR.UserHasFar(FunctionalAccessRights.APPLIC.InterLimsClient, FunctionalAccessRights.FEATURE.Sample, FunctionalAccessRights.TOPIC.Sample) Then
                            lResult.AddRange(lUnitOfWork.SampleInfoCards.GetLazy(aObjectId))
                            lResult.AddRange(lUnitOfWork.Samples.GetChildSamplesHeaders(aObjectId))
                        End If
                    ' A plate gets only its info cards here and has no child objects of its own.
                    Case Enums.ObjectType.Plate
                        If lUnitOfWork.FactorySession.User.FAR.UserHasFar(FunctionalAccessRights.APPLIC.InterLimsClient, FunctionalAccessRights.FEATURE.Plate, FunctionalAccessRights.TOPIC.Plate) Then
                            lResult.AddRange(lUnitOfWork.PlateInfoCards.GetLazy(aObjectId))
                        End If
                    ' Specifications are versioned, so both the id and the version select the
                    ' node. For example, id 10 with version 2 lists only the children of version
                    ' 2.
                    Case Enums.ObjectType.Specification
                        If lUnitOfWork.FactorySession.User.FAR.UserHasFar(FunctionalAccessRights.APPLIC.InterSpecWeb, FunctionalAccessRights.FEATURE.Specification, FunctionalAccessRights.TOPIC.Specification) Then
                            lResult.AddRange(lUnitOfWork.Interspec.SpecificationInfoCards.GetLazy(aObjectId, aObjectVersion))
                            lResult.AddRange(lUnitOfWork.Interspec.Specification.GetAssignedSpecifications(aObjectId, aObjectVersion))
                        End If
                End Select
            End Using

            ' For example, a Plate node requested by a user without the Plate right returns an
            ' empty list.
            Return lResult
        End Function

        ''' <summary>
        ''' The mirror of GetChildObjects: it lists parents with the same per-type rights and no
        ''' info cards. A plate's only parents are requests.
        ''' </summary>
        <Filters.ActionExceptionMessage("DownloadHierarchyFailed")>
        <System.Web.Http.HttpGet>
        Public Function GetParentObjects(aObjectId As Decimal, aObjectVersion As Decimal, aObjectType As Enums.ObjectType) As List(Of BaseDTO)
            Dim lResult As New List(Of BaseDTO)

            Using lUnitOfWork As BusinessLayer.Interfaces.Factory.IEventAwareObjectFactory = CreateUnitOfWork(EventManagerType.None)

                ' Call business layer method based on root node type
                Select Case aObjectType
                    Case Enums.ObjectType.Request

                        If lUnitOfWork.FactorySession.User.FAR.UserHasFar(FunctionalAccessRights.APPLIC.InterSpecApplication, FunctionalAccessRights.FEATURE.Request, FunctionalAccessRights.TOPIC.Request) Then
                            lResult.AddRange(lUnitOfWork.Requests.GetParentRequestHeaders(aObjectId).ToList)
                        End If
                    ' Parent requests come first, then parent samples.
                    Case Enums.ObjectType.Sample
                        If lUnitOfWork.FactorySession.User.FAR.UserHasFar(FunctionalAccessRights.APPLIC.InterLimsClient, FunctionalAccessRights.FEATURE.Sample, FunctionalAccessRights.TOPIC.Sample) Then
                            lResult.AddRange(lUnitOfWork.Samples.GetParentRequestsHeaders(aObjectId).ToList)
                            lResult.AddRange(lUnitOfWork.Samples.GetParentSamplesHeaders(aObjectId).ToList)
                        End If
                    ' Parent specifications come first, then the requests that reference this
                    ' version.
                    Case Enums.ObjectType.Specification
                        If lUnitOfWork.FactorySession.User.FAR.UserHasFar(FunctionalAccessRights.APPLIC.InterSpecWeb, FunctionalAccessRights.FEATURE.Specification, FunctionalAccessRights.TOPIC.Specification) Then
                            lResult.AddRange(lUnitOfWork.Interspec.Specification.GetParentSpecifications(aObjectId, aObjectVersion).ToList)
                            lResult.AddRange(lUnitOfWork.Interspec.Specification.GetParentRequests(aObjectId, aObjectVersion).ToList)
                        End If
                    Case Enums.ObjectType.Plate
                        If lUnitOfWork.FactorySession.User.FAR.UserHasFar(FunctionalAccessRights.APPLIC.InterLimsClient, FunctionalAccessRights.FEATURE.Plate, FunctionalAccessRights.TOPIC.Plate) Then
                            lResult.AddRange(lUnitOfWork.Plates.GetParentRequests(aObjectId).ToList)
                        End If
                End Select
            End Using

            Return lResult
        End Function

    End Class

End Namespace
