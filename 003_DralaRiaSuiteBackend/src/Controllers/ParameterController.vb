' Exposes Web API actions that read and change the parameters of a sample, each addressed by a
' sample ID, a parameter group and a parameter, together with their node numbers. Every action
' opens a unit of work through the inherited CreateUnitOfWork and hands the request to one
' repository on it, such as SampleParameters, SampleParameterMethods or SampleResultValidation.
' The two document actions open a ReadWrite unit of work, call the repository and then call
' SaveChanges with the DTO's LastComment. Because of that order, a change is saved only when the
' repository call returns without throwing. Most actions carry AuthorizeByUserLicense for
' InterLimsClient, and many also carry an ActionExceptionMessage label.
Imports DralaRiaSuiteBackend
Imports System
Imports System.Linq
Imports System.Net.Http
Imports System.Web.Http.ModelBinding
Imports RnD

Imports RnD.Common.Attributes
Imports RnD.BusinessLayer.Interfaces.Model

Imports RnD.BusinessLayer.Interfaces
Imports RnD.BusinessLayer.Interfaces.Model.RnDSuiteGrid
Imports RnD.BusinessLayer.Interfaces.Factory
Imports System.Web.Http
Imports RnD.Common.Serialization
Imports JsonSerializerSettings = RnD.Common.Serialization.JsonSerializerSettings
Imports RnD.Common.Utilities.Helpers
Imports Newtonsoft.Json
Imports RnD.BusinessLayer.Interfaces.Composer
Imports RnDSuiteBackend.Filters

Namespace Global.RnDSuiteBackend.Controllers
    Partial Public Class ParameterController
        Inherits BaseController


        <ActionExceptionMessage("GetParameterMethodDefinition")>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.InterLimsClient)>
        Public Function GetMethodDefinitions(ByVal aSampleId As Decimal, ByVal aParameterGroup As Decimal, ByVal aParameterGroupNode As Decimal, ByVal aParameter As Decimal, ByVal aParameterNode As Decimal) As IEnumerable(Of MixedMethodDTO)
            ' ToList runs the query inside this call, so the caller gets an in-memory list wrapped
            ' as IQueryable rather than a deferred database query.
            Return CreateUnitOfWork.SampleTypeMethodDefinitions.GetAssignableMethodDefinitions(aSampleId, aParameterGroup, aParameterGroupNode, aParameter, aParameterNode).ToList().AsQueryable()
        End Function

        <ActionExceptionMessage("GetMethodsParameter")>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.InterLimsClient)>
        Public Function GetMethods(ByVal aSampleId As Decimal, ByVal aParameterGroup As Decimal, ByVal aParameterGroupNode As Decimal, ByVal aParameter As Decimal, ByVal aParameterNode As Decimal) As IEnumerable(Of MixedMethodDTO)
            ' OrderBy sorts the methods by MethodNode in ascending order when the result is
            ' enumerated, so nodes 3, 1, 2 come back as 1, 2, 3.
            Return CreateUnitOfWork.SampleParameterMethods.GetMethods(aSampleId, aParameterGroup, aParameterGroupNode, aParameter, aParameterNode).OrderBy(Function(x) x.MethodNode)
        End Function

        <ActionExceptionMessage("GetMethodParameter")>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.InterLimsClient)>
        Public Function GetMethod(ByVal aSampleId As Decimal, ByVal aParameterGroup As Decimal, ByVal aParameterGroupNode As Decimal, ByVal aParameter As Decimal, ByVal aParameterNode As Decimal, ByVal aMethodId As Decimal, ByVal aMethodNode As Decimal) As MethodFullDTO
            ' The full path from sample to parameter node, plus the method ID and method node,
            ' selects the single method that is returned.
            Return CreateUnitOfWork.SampleParameterMethods.GetMethod(aSampleId, aParameterGroup, aParameterGroupNode, aParameter, aParameterNode, aMethodId, aMethodNode)
        End Function

        <ActionExceptionMessage("GetLayoutBasedAttributes")>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.InterLimsClient)>
        Public Function GetLayoutBasedAttributes(ByVal aSample As Decimal, ByVal aParameterGroup As Decimal, ByVal aParameterGroupNode As Decimal, ByVal aParameter As Decimal, ByVal aParameterNode As Decimal) As List(Of AttributeDTO)
            ' The repository returns a List, so the result is complete before the Using block
            ' disposes the factory on return.
            Using lFactory As IEventAwareObjectFactory = Me.CreateUnitOfWork()
                Return lFactory.SampleParameterAttributes.GetLayoutBasedAttributes(aSample, aParameterGroup, aParameterGroupNode, aParameter, aParameterNode)
            End Using
        End Function

        <ActionExceptionMessage("GetAllSpecs failed! ")>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.InterLimsClient)>
        Public Function GetAllSpecs(ByVal aSample As Decimal, ByVal aParameterGroup As Decimal, ByVal aParameterGroupNode As Decimal, ByVal aParameter As Decimal, ByVal aParameterNode As Decimal) As List(Of SpecSetDTO)
            Using lFactory As IEventAwareObjectFactory = Me.CreateUnitOfWork()
                ' Only the spec set headers from GetSpecHeaders are returned for the addressed
                ' parameter, whatever the action's name suggests.
                Return lFactory.SampleParametersSpecs.GetSpecHeaders(aSample, aParameterGroup, aParameterGroupNode, aParameter, aParameterNode)
            End Using
        End Function

        <ActionExceptionMessage("GetParameterReAnalysis")>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.InterLimsClient)>
        Public Function GetParameterReAnalysis(ByVal aSampleId As Decimal, ByVal aParameterGroupId As Decimal, ByVal aParameterGroupNode As Decimal, ByVal aParameterId As Decimal, ByVal aParameterNode As Decimal) As List(Of ParameterHeaderDTO)
            Using lFactory As IEventAwareObjectFactory = Me.CreateUnitOfWork()
                ' The same five-part key used by the other read actions selects the parameter
                ' whose reanalysis headers are listed.
                Return lFactory.SampleParameters.GetParameterReAnalysis(aSampleId, aParameterGroupId, aParameterGroupNode, aParameterId, aParameterNode)
            End Using
        End Function

        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.InterLimsClient)>
        Public Function GetAll(<FromUri> ByVal aSampleId As Decimal, <FromUri> ByVal aParameterGroup As Decimal, <FromUri> ByVal aParameterGroupNode As Decimal, <FromUri> Optional ByVal aMethodLayoutFields As List(Of String) = Nothing) As IEnumerable(Of ParameterFullDTO)
            ' All four arguments bind from the URI. When the query string has no
            ' aMethodLayoutFields, it stays Nothing and is forwarded as Nothing. The fourth
            ' repository argument is always False here.
            Return CreateUnitOfWork.SampleParameters.GetAll(aSampleId, aParameterGroup, aParameterGroupNode, False, aMethodLayoutFields)
        End Function

        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.InterLimsClient)>
        Public Function CheckSampleHasResultValidationContext(ByVal context As Decimal) As Boolean
            ' The context value is forwarded unchanged, and the Boolean answer comes straight from
            ' the result validation repository.
            Return CreateUnitOfWork.SampleResultValidation.CheckSampleHasResultValidationContext(context)
        End Function

        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.InterLimsClient)>
        Public Function GetResultValidationData(ByVal context As Decimal, aAttributeValue As String, ByVal aSkip As Integer, ByVal aTake As Integer) As ResultValidationGridDTO
            ' aAttributeValue, aSkip and aTake are passed through without checks, so any range
            ' handling is left to the repository.
            Return CreateUnitOfWork.SampleResultValidation.GetResultValidationData(context, aAttributeValue, aSkip, aTake)
        End Function

        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.InterLimsClient)>
        Public Function GetResultValidationHeader(ByVal context As Decimal, aAttributeValue As String, ByVal aSkip As Integer, ByVal aTake As Integer) As RnDSuitePivotTableHeaderDTO
            ' This takes the same four arguments as GetResultValidationData, so a client can ask
            ' for the header and the rows with matching values.
            Return CreateUnitOfWork.SampleResultValidation.GetResultValidationHeader(context, aAttributeValue, aSkip, aTake)
        End Function

        Public Function GetUserAttributesForResultValidation() As IEnumerable(Of String)
            Using lFactory As IEventAwareObjectFactory = Me.CreateUnitOfWork()
                ' The user ID comes from the factory's session rather than from the request, so
                ' the attributes returned belong to the calling user.
                Dim lUserId As Decimal = lFactory.FactorySession.User.UserId

                Return lFactory.SampleResultValidation.GetUserAttributesForResultValidation(lUserId)
            End Using
        End Function

        <ActionExceptionMessage("ParameterAssignDocument")>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.InterLimsClient)>
        <HttpPost>
        Public Function AssignDocument(<FromBody> ByVal aParameterDocumentObj As Object) As ParameterDocumentDTO
            Dim lRet As New ParameterDocumentDTO

            ' The body is bound as Object, turned back into JSON text with ToString and then
            ' deserialized with the shared serializer settings, so the project's own JSON rules
            ' apply instead of the default model binding.
            Dim lParameterDocument As ParameterDocumentDTO = JsonConvert.DeserializeObject(Of ParameterDocumentDTO)(aParameterDocumentObj.ToString(), JsonSerializerSettings.Settings)

            ' ReadWrite access is needed because the repository changes data. If AssignDocument
            ' throws, SaveChanges is never reached and nothing is saved.
            Using lFactory = Me.CreateUnitOfWork(Common.Enums.DatabaseAccessMode.ReadWrite)
                lRet = lFactory.SampleParameters.AssignDocument(lParameterDocument)
                Dim lTransactionId As Decimal = lFactory.FactorySession.TransactionId
                ' Saving passes the DTO's LastComment along with True after the assignment has
                ' been made.
                lFactory.SaveChanges(lParameterDocument.LastComment, True)
            End Using

            ' The returned DTO is the one built by the repository, not the deserialized input.
            Return lRet
        End Function

        <ActionExceptionMessage("ParameterRemoveDocument")>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.InterLimsClient)>
        <HttpPost>
        Public Function RemoveDocument(<FromBody> ByVal aParameterDocumentObj As ParameterDocumentDTO) As HttpResponseMessage

            ' This is declared outside the Using block so that it is still in scope for the
            ' response after the factory has been disposed.
            Dim lTransactionId As Decimal

            Using lFactory = Me.CreateUnitOfWork(Common.Enums.DatabaseAccessMode.ReadWrite)
                lFactory.SampleParameters.RemoveDocument(aParameterDocumentObj)
                ' The transaction ID is read from the session before SaveChanges is called.
                lTransactionId = lFactory.FactorySession.TransactionId
                lFactory.SaveChanges(aParameterDocumentObj.LastComment, True)
            End Using

            ' The response is status 200 with an anonymous body that holds the posted DTO as Model
            ' and the transaction ID. For example, a removal in transaction 57 returns the model
            ' together with TransactionId 57.
            Return Request.CreateResponse(Net.HttpStatusCode.OK, New With {.Model = aParameterDocumentObj, .TransactionId = lTransactionId})
        End Function

        <ActionExceptionMessage("ValidateParameter")>
        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.InterLimsClient)>
        <HttpPost>
        Public Function ValidateParameter(<FromBody()> ByVal aParameter As ParameterFullDTO) As ParameterValidationResultDTO
            ' No SaveChanges follows CustomValidate, so this action only reports a validation
            ' result and stores nothing itself.
            Return CreateUnitOfWork().SampleParameters.CustomValidate(aParameter)
        End Function

        <AuthorizeByUserLicense(Common.Enums.FunctionalAccessRights.APPLIC.InterLimsClient)>
        <HttpPost>
        Public Function Cancel(<FromBody()> ByVal aParameter As ParameterFullDTO) As ParameterFullDTO
            Dim result As ParameterFullDTO = Nothing

            ' This opens the unit of work in the default access mode, unlike the document actions,
            ' which ask for ReadWrite.
            Using lFactory As IEventAwareObjectFactory = CreateUnitOfWork()
                result = lFactory.SampleParameters.Cancel(aParameter)
                ' SaveChanges is called without a comment, right after the repository has
                ' cancelled the parameter.
                lFactory.SaveChanges()
            End Using

            ' The repository's cancelled DTO is returned. It stays Nothing only if Cancel itself
            ' returned Nothing.
            Return result
        End Function

    End Class
End Namespace
