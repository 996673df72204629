' Provides HTTP actions for the methods attached to a sample parameter and for their method cells:
' listing methods and cells, checking whether cells exist and creating them, reading a cell's
' value list, logging a training-mode audit entry and asking whether reanalysis is allowed. A
' method is addressed by a chain of id and node pairs: sample, parameter group, parameter and then
' method, with a cell id added for a single cell. Each action opens a unit of work and delegates
' to its SampleParameterMethods or SampleMethodCells repository. Only CreateMethodCells and
' LogAuditForTrainigMode call SaveChanges. The class is declared Partial, so it can be extended by
' other partial declarations.
Imports DralaRiaSuiteBackend
Imports System.Web.Http
Imports RnD.BusinessLayer.Interfaces.Factory
Imports RnD.BusinessLayer.Interfaces.Model
Imports RnD.Common.Enums
Imports RnDSuiteBackend.Filters

Namespace Global.RnDSuiteBackend.Controllers

Partial Public Class MethodController
    Inherits BaseController

#Region " Methods "

    ''' <summary>
    ''' The first argument, id, stands in the sample position of the key chain passed to GetAll.
    ''' </summary>
    <ActionExceptionMessage("GetParameterMethods")>
    Function GetParameterMethods(id As Decimal, <FromUri()> parameterGroupId As Decimal, <FromUri()> parameterGroupNode As Decimal, <FromUri()> parameterId As Decimal, <FromUri()> parameterNode As Decimal) As IEnumerable(Of MethodFullDTO)
        Dim bo = CreateUnitOfWork(EventManagerType.None)
        ' No filter is applied: Nothing is passed as the filter list, together with a fixed True
        ' flag.
        Dim filter As List(Of String) = Nothing
        Return bo.SampleParameterMethods.GetAll(id, parameterGroupId, parameterGroupNode, parameterId, parameterNode, True, filter).ToList().AsQueryable()
    End Function

    <ActionExceptionMessage("CheckIfMethodCellsAreCreated")>
    Function CheckIfMethodCellsAreCreated(<FromBody()> aMethod As MethodHeaderDTO) As Boolean
        Dim bo = CreateUnitOfWork(EventManagerType.None)
        Return bo.SampleMethodCells.CheckIfMethodCellsAreCreated(aMethod)
    End Function

    <ActionExceptionMessage("CreateMethodCells")>
    Function CreateMethodCells(<FromBody()> methodHeaderDTO As MethodHeaderDTO) As IEnumerable(Of MethodCellHeaderDTO)
        Using bo = CreateUnitOfWork()
            Dim methodCells = bo.SampleMethodCells.CreateMethodCells(methodHeaderDTO)
            ' The text passed to SaveChanges labels this save as cell creation on demand.
            bo.SaveChanges("Create method cells on demand!")
            Return methodCells
        End Using
    End Function

    <ActionExceptionMessage("GetMethodCells")>
    Function GetMethodCells(sampleId As Decimal, parameterGroupId As Decimal, parameterGroupNode As Decimal,
                            parameterId As Decimal, parameterNode As Decimal, methodId As Decimal, methodNode As Decimal) As IEnumerable(Of MethodCellHeaderDTO)
        Using bo = CreateUnitOfWork()
            ' The seven keys together identify one method on one sample, and all of its cells are
            ' returned.
            Return bo.SampleMethodCells.GetAll(sampleId, parameterGroupId, parameterGroupNode, parameterId, parameterNode, methodId, methodNode)
        End Using
    End Function

    <ActionExceptionMessage("GetMethodReanalysis")>
    Function GetMethodReAnalysis(aSampleId As Decimal, aParameterGroupId As Decimal, aParameterGroupNode As Decimal,
                          aParameterId As Decimal, aParameterNode As Decimal, aMethodId As Decimal, aMethodNode As Decimal) As List(Of MethodHeaderDTO)
        Using bo = CreateUnitOfWork()
            ' Takes the same seven-key identification as GetMethodCells and returns a list of
            ' method headers.
            Return bo.SampleParameterMethods.GetMethodReAnalysis(aSampleId, aParameterGroupId, aParameterGroupNode, aParameterId, aParameterNode, aMethodId, aMethodNode)
        End Using
    End Function

#End Region


#Region " Method Cells "

    <ActionExceptionMessage("GetMethodCells")>
    Function GetMethodCell(aSampleId As Decimal, aParameterGroup As Decimal, aParameterGroupNode As Decimal,
                           aParameter As Decimal, aParameterNode As Decimal, aMethodID As Decimal, aMethodNode As Decimal, aCellId As Decimal) As MethodCellHeaderDTO
        Using bo = CreateUnitOfWork()
            ' Adds the cell id to the method's seven keys to select a single cell.
            Return bo.SampleMethodCells.GetMethodCell(aSampleId, aParameterGroup, aParameterGroupNode, aParameter, aParameterNode, aMethodID, aMethodNode, aCellId)
        End Using
    End Function

    <ActionExceptionMessage("GetValueListForMethodCell")>
    Function GetValueListForMethodCell(aMethodId As Decimal?, aCellId As Decimal?, aCellVersion As Decimal?) As ValueList(Of ValueListBaseDTO)
        Using bo = CreateUnitOfWork()
            Return bo.SampleMethodCells.GetValueListForMethodCell(aMethodId, aCellId, aCellVersion)
        End Using
    End Function

    <HttpPost()>
    <ActionExceptionMessage("LogAuditForTrainigMode")>
    <AuthorizeByUserLicense(FunctionalAccessRights.APPLIC.InterLimsClient)>
    Function LogAuditForTrainigMode(aSampleId As Decimal, aParameterGroup As Decimal, aParameterGroupNode As Decimal,
                                    aParameter As Decimal, aParameterNode As Decimal, aMethodID As Decimal, aMethodNode As Decimal) As Net.Http.HttpResponseMessage
        Using bo = CreateUnitOfWork()
            bo.SampleParameterMethods.LogAuditForTrainigMode(aSampleId, aParameterGroup, aParameterGroupNode, aParameter, aParameterNode, aMethodID, aMethodNode)
            ' The audit entry is persisted before the response is built; a failure here prevents
            ' the OK response.
            bo.SaveChanges()
        End Using

        ' The success body is a JSON object wrapping the text OK, not a bare string.
        Return Request.CreateResponse(Net.HttpStatusCode.OK, New RnD.Common.Entities.JsonObject(Of String)("OK"))
    End Function

    <HttpPost()>
    <ActionExceptionMessage("Methods ReanalysisAllowed failed! ")>
    Function ReanalysisAllowed(method As MethodHeaderDTO) As Boolean
        Using bo = CreateUnitOfWork()
            Return bo.SampleParameterMethods.ReanalysisAllowed(method)
        End Using
    End Function

#End Region


End Class

End Namespace
